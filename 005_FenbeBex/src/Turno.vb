' Maps a tournament round (Turno) to rows of TblTorneoTurno. It loads a round together with its
' Sfida list and its two comma-separated lists of pairs, and writes it back. The shared loaders
' build SQL text, run it through MySQLConnection and fill the private fields directly, turning
' null or empty columns into 0 and parsing the type name with getTipoTurno. AddNew and Update
' store the pair lists by joining them with commas, so a list survives a save and reload only if
' no entry contains a comma. The database methods catch exceptions from the query call and return
' a default (empty DataSet, empty collection, default Turno, or 0) instead of rethrowing.
Imports System.Collections.ObjectModel
Imports CalmeTec

Public Class Turno


#Region "Class Members"

    ''' <summary>
    ''' Members are saved by name through ToString and read back with getTipoTurno, so renaming one
    ''' makes stored rows with the old name load as MITCHELL.
    ''' </summary>
    Public Enum Tipo
        MITCHELL
        DANESE
        UNOCONNTROTUTTI
    End Enum
    ''' <summary>
    ''' Values are saved as their underlying numbers (Creato 0, InCorso 1, Concluso 2), so
    ''' reordering the members changes the meaning of stored rows.
    ''' </summary>
    Public Enum  TurnoStato
        Creato
        InCorso
        Concluso
    End Enum

    Private m_TurnoID As Int32 = 0
    ' Id Turno (auto nell'ambito del torneo)
    Private m_TorneoID As Int32 = 0
    ' Id Torneo dove si trova il turno
    Private m_TurnoTipo As Tipo = Tipo.MITCHELL
    ' Tipo del turno: DANESE (coppie fisse) Mitchell
    Private m_coppieSXTavolo As New ArrayList ' Array con le coppie lato sx tavolo simmetrico 
    ' Lato DX: 3-2-1-4        -  lato SX 1-2-3-4
    Private m_coppieDXTavolo As New ArrayList ' Array con le coppie lato dx tavolo simmetrico
    Private m_TurnoData As String = ""
    ' Data inizio Turno (essendo sequenziale per ogni torneo, serve a verificare l'ordine)
    ' e anche a capire quando è disputato un turno. Il turno è modificabile fino a quando
    ' non sono disputate tutte le sfide al suo interno.
    Private m_Sfide As Collection(Of Sfida) = New Collection(Of Sfida)
    ' Array delle Sfide previste per il Turno
    Private m_TurnoConcluso As TurnoStato = TurnoStato.Creato ' Stato del turno.
    Private m_CarteUguali As Integer = 0

    ''' <summary>
    ''' Compares the text case-insensitively against the member names and falls back to MITCHELL for
    ''' anything unrecognized. Example: "danese" gives DANESE, and "Swiss" gives MITCHELL.
    ''' </summary>
    Public Shared Function getTipoTurno(ByVal _tipo As String) As Tipo

        Select Case UCase(_tipo)
            Case Tipo.DANESE.ToString().ToUpper()
                Return Tipo.DANESE
            Case Tipo.MITCHELL.ToString().ToUpper()
                Return Tipo.MITCHELL
            Case Tipo.UNOCONNTROTUTTI.ToString().ToUpper()
                Return Tipo.UNOCONNTROTUTTI
            Case Else
                Return Tipo.MITCHELL
        End Select


    End Function


#End Region

#Region "Class Properties"

    Public Property TurnoID() As Int32
        Get
            Return m_TurnoID
        End Get
        Set(ByVal Value As Int32)
            m_TurnoID = Value
        End Set
    End Property

    Public Property TorneoID() As Int32
        Get
            Return m_TorneoID
        End Get
        Set(ByVal Value As Int32)
            m_TorneoID = Value
        End Set
    End Property

    Public Property TurnoTipo() As Tipo
        Get
            Return m_TurnoTipo
        End Get
        Set(ByVal Value As Tipo)
            m_TurnoTipo = Value
        End Set
    End Property

    ''' <summary>
    ''' Entries must be Strings, because AddNew and Update convert the list with
    ''' ToArray(GetType(String)) before joining it with commas.
    ''' </summary>
    Public Property coppieSXTavolo() As ArrayList
        Get
            Return m_coppieSXTavolo
        End Get
        Set(ByVal Value As ArrayList)
            m_coppieSXTavolo = Value
        End Set
    End Property

    Public Property coppieDXTavolo() As ArrayList
        Get
            Return m_coppieDXTavolo
        End Get
        Set(ByVal Value As ArrayList)
            m_coppieDXTavolo = Value
        End Set
    End Property

    Public Property TurnoData() As String
        Get
            Return m_TurnoData
        End Get
        Set(ByVal Value As String)
            m_TurnoData = Value
        End Set
    End Property

    ''' <summary>
    ''' Filled by the loaders through Sfida.GetItems; AddNew and Update do not write the Sfide.
    ''' </summary>
    Public Property Sfide() As Collection(Of Sfida)
        Get
            Return m_Sfide
        End Get
        Set(ByVal Value As Collection(Of Sfida))
            m_Sfide = Value
        End Set
    End Property

    Public Property TurnoConcluso() As TurnoStato
        Get
            Return m_TurnoConcluso
        End Get
        Set(ByVal Value As TurnoStato)
            m_TurnoConcluso = Value
        End Set
    End Property

    Public Property CarteUguali() As Int32
        Get
            Return m_CarteUguali
        End Get
        Set(ByVal Value As Int32)
            m_CarteUguali = Value
        End Set
    End Property

#End Region

#Region "Shared Methods"

    ''' <summary>
    ''' Returns the raw rows of TblTorneoTurno. FilterString is appended after WHERE and SortString
    ''' after ORDER BY exactly as given, so each must be a valid SQL fragment; a blank one is left
    ''' out. If the query throws, the result is an empty DataSet with no tables.
    ''' </summary>
    Public Shared Function GetDS(Optional ByVal FilterString As String = "", _
                Optional ByVal SortString As String = "") As DataSet

        Dim intCounter As Int32 = 0
        Dim SQL As String = ""

        Dim DBA As New MySQLConnection("")
        Const TABLE_NAME As String = "TblTorneoTurno"
        Dim ds As New DataSet

        SQL = "Select * from " & TABLE_NAME & " "

        If FilterString.Trim <> "" Then
            SQL += " where  " + FilterString
        End If

        If SortString.Trim <> "" Then
            SQL += " Order by " & SortString
        End If

        Try
            ds = DBA.GetDS(SQL)
        Catch ex As Exception
            Return ds
        End Try

        Return ds

    End Function


    ''' <summary>
    ''' Runs the same query as GetDS but turns each row into a Turno with its Sfide and pair lists
    ''' loaded, so one extra Sfida query runs per row. A failed query returns the empty collection
    ''' before Tables(0) is touched.
    ''' </summary>
    Public Shared Function GetItems(Optional ByVal FilterString As String = "", _
                Optional ByVal SortString As String = "") As Collection(Of Turno)

        Dim coll As New Collection(Of Turno)
        Dim o As New Turno
        Dim intCounter As Int32 = 0
        Dim SQL As String = ""

        Dim DBA As New MySQLConnection("")
        Const TABLE_NAME As String = "TblTorneoTurno"
        Dim ds As New DataSet

        SQL = "Select * from " & TABLE_NAME & " "

        If FilterString.Trim <> "" Then
            SQL += " where  " + FilterString
        End If

        If SortString.Trim <> "" Then
            SQL += " Order by " & SortString
        End If

        Try
            ds = DBA.GetDS(SQL)
        Catch ex As Exception
            Return coll
        End Try

        If ds.Tables(0).Rows.Count > 0 Then

            For intCounter = 0 To ds.Tables(0).Rows.Count - 1

                With ds.Tables(0).Rows(intCounter)

                    o = New Turno
                    ' Prefixing "" turns a DBNull column into an empty string, so a null numeric
                    ' column loads as 0 instead of failing the conversion.
                    o.m_TurnoID = IIf(("" & .Item("TurnoID")) = "", 0, .Item("TurnoID"))
                    o.m_TorneoID = IIf(("" & .Item("TorneoID")) = "", 0, .Item("TorneoID"))

                    ' The type is stored as text, so it goes through getTipoTurno rather than a
                    ' numeric cast.
                    o.m_TurnoTipo = Turno.getTipoTurno(CStr(.Item("TurnoTipo")))
                    o.m_TurnoConcluso = IIf(("" & .Item("TurnoConcluso")) = "", 0, .Item("TurnoConcluso"))
                    ' The date stays a string and passes through DBFunctions.FormatData both here
                    ' and when it is saved.
                    o.m_TurnoData = DBFunctions.FormatData("" & .Item("TurnoData"))
                    o.m_CarteUguali = IIf(("" & .Item("CarteUguali")) = "", 0, .Item("CarteUguali"))
                    ' Carico nel turno l'elenco delle sfide disputate
                    o.m_Sfide = Sfida.GetItems("Turno=" & o.m_TurnoID & " AND TorneoID=" & o.m_TorneoID, "TavoloNumero, SfidaNumero")
                    ' Carico le coppie dei tavoli Lato SX
                    Dim s As String = "" & .Item("CoppieSXTavolo")
                    ' The column holds the comma-joined text written by AddNew or Update. An empty
                    ' column leaves the list empty rather than adding one blank entry. Example:
                    ' "3,2,1,4" gives four entries.
                    If s <> "" Then
                        Dim arr() As String = s.Split(",")
                        Dim cnt As Integer = 0
                        For cnt = 0 To arr.Length - 1
                            o.m_coppieSXTavolo.Add(arr(cnt))
                        Next
                    End If
                    ' Carico le coppie dei tavoli Lato DX
                    s = "" & .Item("CoppieDXTavolo")
                    If s <> "" Then
                        Dim arr() As String = s.Split(",")
                        Dim cnt As Integer = 0
                        For cnt = 0 To arr.Length - 1
                            o.m_coppieDXTavolo.Add(arr(cnt))
                        Next
                    End If

                    coll.Add(o)

                End With

            Next intCounter

        End If

        Return coll

    End Function


    ''' <summary>
    ''' Loads one round by TurnoID and TorneoID. If the query fails or finds no row, the returned
    ''' Turno keeps its initial values (TurnoID 0, MITCHELL, empty lists). Unlike GetItems, it
    ''' orders the sfide by Turno and then SfidaNumero, which is effectively SfidaNumero order
    ''' because Turno is fixed by the filter.
    ''' </summary>
    Public Shared Function GetItem(ByVal ID As Int32, ByVal TorneoID As Int32) As Turno

        Dim riga As New Turno
        Dim intCounter As Int32 = 0
        Dim SQL As String = ""

        Dim DBA As New MySQLConnection("")
        Const TABLE_NAME As String = "TblTorneoTurno"
        Dim ds As New DataSet

        SQL = "Select * from " & TABLE_NAME & " "
        SQL += " where TurnoID=" & ID & " AND TorneoID=" & TorneoID
        Try
            ds = DBA.GetDS(SQL)
        Catch ex As Exception
            Return riga
        End Try

        If ds.Tables(0).Rows.Count > 0 Then

            With ds.Tables(0).Rows(0)

                riga = New Turno
                riga.m_TurnoID = IIf(("" & .Item("TurnoID")) = "", 0, .Item("TurnoID"))
                riga.m_TorneoID = IIf(("" & .Item("TorneoID")) = "", 0, .Item("TorneoID"))
                riga.m_TurnoTipo = Turno.getTipoTurno(.Item("TurnoTipo"))
                riga.m_TurnoConcluso = IIf(("" & .Item("TurnoConcluso")) = "", 0, .Item("TurnoConcluso"))
                riga.m_TurnoData = DBFunctions.FormatData("" & .Item("TurnoData"))
                riga.m_CarteUguali = IIf(("" & .Item("CarteUguali")) = "", 0, .Item("CarteUguali"))
                ' Carico nel turno l'elenco delle sfide disputate
                riga.m_Sfide = Sfida.GetItems("Turno=" & riga.m_TurnoID & " AND TorneoID=" & riga.m_TorneoID, "Turno, SfidaNumero")
                ' Carico le coppie dei tavoli Lato SX
                riga.m_coppieSXTavolo = New ArrayList
                Dim s As String = "" & .Item("CoppieSXTavolo")
                If s <> "" Then
                    Dim arr() As String = s.Split(",")
                    Dim cnt As Integer = 0
                    For cnt = 0 To arr.Length - 1
                        riga.m_coppieSXTavolo.Add(arr(cnt))
                    Next
                End If
                ' Carico le coppie dei tavoli Lato DX
                riga.m_coppieDXTavolo = New ArrayList
                s = "" & .Item("CoppieDXTavolo")
                If s <> "" Then
                    Dim arr() As String = s.Split(",")
                    Dim cnt As Integer = 0
                    For cnt = 0 To arr.Length - 1
                        riga.m_coppieDXTavolo.Add(arr(cnt))
                    Next
                End If

            End With

        End If

        Return riga

    End Function

    ''' <summary>
    ''' Counts the round's sfide, then reruns the same query with stato=2 appended and compares the
    ''' two counts. A round with no sfide counts as completed because 0 equals 0. A failed query
    ''' counts as 0.
    ''' </summary>
    Public Shared Function IsCompleted(ByVal TurnoNumero As Int32, ByVal TorneoID As Int32) As Boolean

        Dim riga As New Turno
        Dim intCounter As Int32 = 0
        Dim SQL As String = ""
        Dim DBA As New MySQLConnection("")

        Dim NumSfide, NumSfideConcluse As Int32

        NumSfide = 0
        NumSfideConcluse = 0

        SQL = " Select count(*) from TblTorneoSfida "
        SQL += " where Turno=" & TurnoNumero & " AND TorneoID=" & TorneoID

        Try
            NumSfide = DBA.ExecuteScalar(SQL)
        Catch ex As Exception
            NumSfide = 0
        End Try

        ' Appending to the existing SQL keeps the Turno and TorneoID filter, so the second count
        ' is a subset of the first.
        SQL += " and stato=" & 2

        Try
            NumSfideConcluse = DBA.ExecuteScalar(SQL)
        Catch ex As Exception
            NumSfideConcluse = 0
        End Try

        If NumSfideConcluse = NumSfide Then
            Return True
        Else
            Return False
        End If

    End Function

#End Region

#Region "Instance Methods"

    ''' <summary>
    ''' Inserts the round with its own TurnoID, which the caller must set beforehand. The pair lists
    ''' are joined with commas and their single quotes doubled; the type goes in as its name and
    ''' TurnoConcluso as its number. Example: pairs "1","2","3" are stored as '1,2,3'. Returns the
    ''' ExecuteSQL result.
    ''' </summary>
    Public Function AddNew() As Integer


        Dim DBA As New MySQLConnection("")
        Dim SQL As String = ""
        Dim strSXtavolo As String = ""
        Dim strDXTavolo As String = ""
        Dim SXtavolo() As String
        Dim DXtavolo() As String

        SXtavolo = m_coppieSXTavolo.ToArray(GetType(String))
        DXtavolo = m_coppieDXTavolo.ToArray(GetType(String))

        strSXtavolo = Replace(Join(SXtavolo, ","), "'", "''")
        strDXTavolo = Replace(Join(DXtavolo, ","), "'", "''")
        SQL = "Insert into TblTorneoTurno ("
        SQL += "TurnoID,"
        SQL += vbNewLine
        SQL += "TorneoID,"
        SQL += vbNewLine
        SQL += "TurnoConcluso,"
        SQL += vbNewLine
        SQL += "TurnoTipo, "
        SQL += vbNewLine
        SQL += "coppieSXTavolo,"
        SQL += vbNewLine
        SQL += "coppieDXTavolo, "
        SQL += vbNewLine
        SQL += "TurnoData, "
        SQL += vbNewLine
        SQL += "CarteUguali "
        SQL += vbNewLine
        SQL += " ) values ("
        SQL += m_TurnoID & "," + vbNewLine
        SQL += m_TorneoID & "," + vbNewLine
        SQL += m_TurnoConcluso & "," + vbNewLine
        SQL += "'" & m_TurnoTipo.ToString() & "'," + vbNewLine
        SQL += "'" & strSXtavolo & "'," + vbNewLine
        SQL += "'" & strDXTavolo & "'," + vbNewLine
        SQL += "'" & Replace(DBFunctions.FormatData(m_TurnoData), "'", "''") & "'," + vbNewLine
        SQL += "" & m_CarteUguali & "" + vbNewLine
        SQL += ")"

        Try
            Return DBA.ExecuteSQL(SQL)
        Catch ex As Exception
            ' Inside a Function, the function's own name reads its implicit return value, which is
            ' still 0 here, so a failed insert returns 0.
            Return AddNew
        End Try

    End Function

    ''' <summary>
    ''' Rewrites every column of the row matched by TurnoID and TorneoID and serializes the lists
    ''' the same way as AddNew. On an exception, intResult is still 0 and that value is returned.
    ''' </summary>
    Public Function Update() As Integer
        Dim DBA As New MySQLConnection("")
        Dim intResult As Int32
        Dim SQL As String = ""
        Dim strSXtavolo As String = ""
        Dim strDXTavolo As String = ""
        Dim SXtavolo() As String
        Dim DXtavolo() As String


        SXtavolo = m_coppieSXTavolo.ToArray(GetType(String))
        DXtavolo = m_coppieDXTavolo.ToArray(GetType(String))

        strSXtavolo = Replace(Join(SXtavolo, ","), "'", "''")
        strDXTavolo = Replace(Join(DXtavolo, ","), "'", "''")

        SQL = "Update TblTorneoTurno set "
        SQL += "TorneoID=" & m_TorneoID & "," + vbNewLine
        SQL += "TurnoConcluso=" & m_TurnoConcluso & "," + vbNewLine
        SQL += "TurnoTipo='" & m_TurnoTipo.ToString() & "'," + vbNewLine
        SQL += "coppieSXTavolo='" & strSXtavolo & "'," + vbNewLine
        SQL += "coppieDXTavolo='" & strDXTavolo & "'," + vbNewLine
        SQL += "TurnoData='" & Replace(DBFunctions.FormatData(m_TurnoData), "'", "''") & "'," + vbNewLine
        SQL += "CarteUguali=" & m_CarteUguali & " " + vbNewLine
        SQL += "where TurnoID=" & m_TurnoID & " " + vbNewLine
        SQL += "AND TorneoID=" & m_TorneoID

        Try
            intResult = DBA.ExecuteSQL(SQL)
        Catch ex As Exception
            Return intResult
        End Try
        Return intResult

    End Function

    ''' <summary>
    ''' Removes the round's dependent rows first (classification positions, sfide, pairs) and then
    ''' the round itself. Errors in the first three deletes are ignored so that the last one still
    ''' runs. Only the last statement's result is returned.
    ''' </summary>
    Public Shared Function Delete(ByVal ID As Integer, ByVal torneoid As Integer) As Integer

        Dim DBA As New MySQLConnection("")
        Dim SQL As String = ""
        Dim intResult As Int32
        SQL = "Delete from tbltorneoclassificaposizione where Turno=" & ID & " and TorneoID=" & torneoid
        Try
            intResult = DBA.ExecuteSQL(SQL)
        Catch ex As Exception

        End Try
        SQL = "Delete from tbltorneosfida where Turno=" & ID & " and TorneoID=" & torneoid
        Try
            intResult = DBA.ExecuteSQL(SQL)
        Catch ex As Exception

        End Try
        ' This table is filtered on a TurnoID column, while the two deletes before it use a column
        ' named Turno.
        SQL = "Delete from tblTorneoCoppia where TurnoID=" & ID & " and TorneoID=" & torneoid
        Try
            intResult = DBA.ExecuteSQL(SQL)
        Catch ex As Exception

        End Try
        SQL = "Delete from TblTorneoTurno where TurnoID=" & ID & " and TorneoID=" & torneoid
        Try
            intResult = DBA.ExecuteSQL(SQL)
        Catch ex As Exception
            Return intResult
        End Try
        Return intResult

    End Function

#End Region


End Class
