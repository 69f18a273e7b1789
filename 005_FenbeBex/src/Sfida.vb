' Sfida holds one match of a tournament round between two pairs: the pair numbers and their
' results, table, round, group, date, time and state, stored as rows of TblTorneoSfida. The shared
' loaders (GetDS, GetItems and both GetItem overloads) build a select, copy each row into private
' fields and then call CalcolaPunteggioSfida, which fills Sfida_Esito with winner, loser and
' points. AddNew and Update write the fields back, passing text through SqlText. Scoring reads the
' shared dvPunti view, loaded from Torneo._NMT when the class is initialized; every scoring call
' rewrites that view's RowFilter, so all instances share its state.
Imports System.Collections.ObjectModel

Public Class Sfida
    ''' <summary>
    ''' Row key: GetItem(ID) and Delete match on it, but AddNew never writes it and Update finds its
    ''' row by SfidaNumero, TorneoID, Turno and Girone instead.
    ''' </summary>
    Private m_SfidaID As Integer = 0
    ''' <summary>
    ''' Update returns this value on success, so a caller sees the match number rather than a row
    ''' count.
    ''' </summary>
    Private m_SfidaNumero As Integer = 0

    Private m_TorneoID As Integer = 0
    Private m_TavoloNumero As Integer = 0
    Private m_Coppia1Numero As Integer = 0
    Private m_Coppia2Numero As Integer = 0
    Private m_Turno As Integer = 0
    ''' <summary>
    ''' Update forces a result to 0 before saving whenever the matching pair number is 0, and also
    ''' changes the value kept in the object.
    ''' </summary>
    Private m_coppia1Risultato As Integer = 0
    Private m_coppia2Risultato As Integer = 0
    ''' <summary>
    ''' Kept as text; it passes through FormatData both when read from the row and when written
    ''' back.
    ''' </summary>
    Private m_SfidaData As String = "" '(05/09/2009)

    ''' <summary>
    ''' An empty time is saved as "00:00" by AddNew and Update.
    ''' </summary>
    Private m_SfidaOra As String = "" '(05/09/2009)

    ''' <summary>
    ''' CalcolaPunteggioSfida sets this object's members through Sfida_Esito and never replaces it,
    ''' so winner and points stay 0 until scoring runs.
    ''' </summary>
    Private m_SfidaEsito As New SfidaEsito(0, 0)
    ''' <summary>
    ''' Saved as its integer value (Creata 0, InCorso 1, Conclusa 2); the loaders cast the Stato
    ''' column back, so a NULL or empty column gives Creata.
    ''' </summary>
    Enum SfidaStato
        Creata
        InCorso
        Conclusa
    End Enum
    Private m_Stato As SfidaStato = SfidaStato.Creata
    ''' <summary>
    ''' One of the four columns Update uses to find the row to overwrite.
    ''' </summary>
    Private m_Girone As Integer = 0

    Public Property SfidaID() As Integer
        Get
            Return m_SfidaID
        End Get
        Set(ByVal value As Integer)
            m_SfidaID = value
        End Set
    End Property

    Public Property SfidaNumero() As Integer
        Get
            Return m_SfidaNumero
        End Get
        Set(ByVal value As Integer)
            m_SfidaNumero = value
        End Set
    End Property

    Public Property TorneoID() As Integer
        Get
            Return m_TorneoID
        End Get
        Set(ByVal value As Integer)
            m_TorneoID = value
        End Set
    End Property
    Public Property TavoloNumero() As Integer
        Get
            Return m_TavoloNumero
        End Get
        Set(ByVal value As Integer)
            m_TavoloNumero = value
        End Set
    End Property
    Public Property Coppia1Numero() As Integer
        Get
            Return m_Coppia1Numero
        End Get
        Set(ByVal value As Integer)
            m_Coppia1Numero = value
        End Set
    End Property
    Public Property Coppia2Numero() As Integer
        Get
            Return m_Coppia2Numero
        End Get
        Set(ByVal value As Integer)
            m_Coppia2Numero = value
        End Set
    End Property

    Public Property Turno() As Integer
        Get
            Return m_Turno
        End Get
        Set(ByVal value As Integer)
            m_Turno = value
        End Set
    End Property

    Public Property Coppia1Risultato() As Integer
        Get
            Return m_coppia1Risultato
        End Get
        Set(ByVal value As Integer)
            m_coppia1Risultato = value
        End Set
    End Property
    Public Property Coppia2Risultato() As Integer
        Get
            Return m_coppia2Risultato
        End Get
        Set(ByVal value As Integer)
            m_coppia2Risultato = value
        End Set
    End Property
    Public Property SfidaData() As String '(05/09/2009)

        Get
            Return m_SfidaData
        End Get
        Set(ByVal value As String) '(05/09/2009)

            m_SfidaData = value
        End Set
    End Property
    Public Property SfidaOra() As String '(05/09/2009)

        Get
            Return m_SfidaOra
        End Get
        Set(ByVal value As String) '(05/09/2009)

            m_SfidaOra = value
        End Set
    End Property
    ''' <summary>
    ''' Assigning a new object here makes the next CalcolaPunteggioSfida write into that object.
    ''' </summary>
    Public Property Sfida_Esito() As SfidaEsito
        Get
            Return m_SfidaEsito
        End Get
        Set(ByVal value As SfidaEsito)
            m_SfidaEsito = value
        End Set
    End Property

    Property Stato() As SfidaStato
        Get
            Return m_Stato
        End Get
        Set(ByVal value As SfidaStato)
            m_Stato = value
        End Set
    End Property

    Property Girone() As Integer
        Get
            Return m_Girone
        End Get
        Set(ByVal value As Integer)
            m_Girone = value
        End Set
    End Property

    ''' <summary>
    ''' FilterString goes after "where" and SortString after "Order by" exactly as given, so each
    ''' must be valid SQL text. If the query throws, the DataSet created here, which has no tables,
    ''' is returned.
    ''' </summary>
    Public Shared Function GetDS(Optional ByVal FilterString As String = "", Optional ByVal SortString As String = "") As DataSet
        Dim i As Integer = 0
        Dim myQuery As String = ""
        Dim db As New CalmeTec.MySQLConnection("")
        Dim ds As New DataSet

        myQuery = "Select * from TblTorneoSfida "
        If FilterString.Trim() <> "" Then
            myQuery &= " where  " & FilterString
        End If
        If SortString.Trim <> "" Then
            myQuery &= " Order by " & SortString
        End If
        Try
            ds = db.GetDS(myQuery)
        Catch objException As Exception
            Return ds
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Returns an empty collection if the query throws; otherwise it adds one new Sfida per row, in
    ''' the order the rows come back.
    ''' </summary>
    Public Shared Function GetItems(Optional ByVal FilterString As String = "", Optional ByVal SortString As String = "") As Collection(Of Sfida)
        Dim objSfidaCollection As New Collection(Of Sfida)
        Dim obj As New Sfida
        Dim i As Integer = 0
        Dim myQuery As String = ""
        Dim db As New CalmeTec.MySQLConnection("")
        Dim ds As New DataSet
        Dim row As DataRow

        myQuery = "Select * from TblTorneoSfida "
        If FilterString.Trim() <> "" Then
            myQuery &= " where  " & FilterString
        End If
        If SortString.Trim <> "" Then
            myQuery &= " Order by " & SortString
        End If
        Try
            ds = db.GetDS(myQuery)
        Catch objException As Exception
            Return objSfidaCollection
        End Try

        If ds.Tables(0).Rows.Count > 0 Then
            With ds.Tables(0)
                ' A new object per row keeps the items independent; reusing obj would add the same
                ' instance many times.
                For i = 0 To ds.Tables(0).Rows.Count - 1
                    row = ds.Tables(0).Rows(i)
                    obj = New Sfida
                    ' A NULL column concatenates to "" and so becomes 0; for example, a NULL
                    ' Girone loads as group 0.
                    obj.m_TorneoID = CInt(IIf(("" & row("TorneoID")) = "", 0, row("TorneoID")))
                    obj.m_Turno = CInt(IIf(("" & row("Turno")) = "", 0, row("Turno")))
                    obj.m_SfidaID = CInt(IIf(("" & row("SfidaID")) = "", 0, row("SfidaID")))
                    obj.m_SfidaNumero = CInt(IIf(("" & row("SfidaNumero")) = "", 0, row("SfidaNumero")))
                    obj.m_TavoloNumero = CInt(IIf(("" & row("TavoloNumero")) = "", 0, row("TavoloNumero")))
                    obj.m_Girone = CInt(IIf(("" & row("Girone")) = "", 0, row("Girone")))
                    obj.m_Coppia1Numero = CInt(IIf(("" & row("Coppia1Numero")) = "", 0, row("Coppia1Numero")))
                    obj.m_Coppia2Numero = CInt(IIf(("" & row("Coppia2Numero")) = "", 0, row("Coppia2Numero")))
                    obj.m_coppia1Risultato = CInt(IIf(("" & row("Coppia1Risultato")) = "", 0, row("Coppia1Risultato")))
                    obj.m_coppia2Risultato = CInt(IIf(("" & row("Coppia2Risultato")) = "", 0, row("Coppia2Risultato")))
                    obj.m_SfidaOra = "" & row("SfidaOra") '(05/09/2009)

                    obj.m_SfidaData = CalmeTec.DBFunctions.FormatData("" & row("SfidaData"))
                    ' The column's integer is cast to the enum; for example, 2 becomes Conclusa.
                    obj.m_Stato = CType(IIf(("" & row("Stato")) = "", 0, row("Stato")), SfidaStato)
                    'Calcola punteggio della sfida
                    Try
                        ' Scoring runs only after every field is set, because it reads the pair
                        ' numbers and results. A failure is ignored, so the row is still added
                        ' with whatever Sfida_Esito held.
                        obj.CalcolaPunteggioSfida()
                    Catch objException As Exception
                    End Try

                    objSfidaCollection.Add(obj)
                    row = Nothing
                Next
            End With
        End If
        Return objSfidaCollection
    End Function
    ''' <summary>
    ''' When the query throws or no row matches, the default Sfida made here (SfidaID 0) is
    ''' returned, never Nothing, so callers should test SfidaID.
    ''' </summary>
    Public Shared Function GetItem(ByVal ID As Integer) As Sfida
        Dim obj As New Sfida
        Dim i As Integer = 0
        Dim myQuery As String = ""
        Dim db As New CalmeTec.MySQLConnection("")
        Dim ds As New DataSet

        myQuery = "Select * from TblTorneoSfida "
        myQuery &= " where SfidaID=" & ID
        Try
            ds = db.GetDS(myQuery)
        Catch objException As Exception
            Return obj
        End Try

        ' Only the first returned row is read.
        If ds.Tables(0).Rows.Count > 0 Then
            With ds.Tables(0)
                Dim row As DataRow = ds.Tables(0).Rows(0)
                obj = New Sfida
                obj.m_TorneoID = CInt(IIf(("" & row("TorneoID")) = "", 0, row("TorneoID")))
                obj.m_Turno = CInt(IIf(("" & row("Turno")) = "", 0, row("Turno")))
                obj.m_SfidaID = CInt(IIf(("" & row("SfidaID")) = "", 0, row("SfidaID")))
                obj.m_SfidaNumero = CInt(IIf(("" & row("SfidaNumero")) = "", 0, row("SfidaNumero")))
                obj.m_TavoloNumero = CInt(IIf(("" & row("TavoloNumero")) = "", 0, row("TavoloNumero")))
                obj.m_Girone = CInt(IIf(("" & row("Girone")) = "", 0, row("Girone")))
                obj.m_Coppia1Numero = CInt(IIf(("" & row("Coppia1Numero")) = "", 0, row("Coppia1Numero")))
                obj.m_Coppia2Numero = CInt(IIf(("" & row("Coppia2Numero")) = "", 0, row("Coppia2Numero")))
                obj.m_coppia1Risultato = CInt(IIf(("" & row("Coppia1Risultato")) = "", 0, row("Coppia1Risultato")))
                obj.m_coppia2Risultato = CInt(IIf(("" & row("Coppia2Risultato")) = "", 0, row("Coppia2Risultato")))
                obj.m_SfidaOra = "" & row("SfidaOra") '(05/09/2009)

                obj.m_SfidaData = CalmeTec.DBFunctions.FormatData("" & row("SfidaData"))
                obj.m_Stato = CType(IIf(("" & row("Stato")) = "", 0, row("Stato")), SfidaStato)
                'Calcola punteggio della sfida
                Try
                    obj.CalcolaPunteggioSfida()
                Catch objException As Exception
                End Try
                row = Nothing
            End With
        End If
        Return obj
    End Function
    ''' <summary>
    ''' Girone is not in the filter, so if several groups share a match number the first returned
    ''' row is used. Unlike the other loaders, an exception from scoring is not caught here and
    ''' reaches the caller.
    ''' </summary>
    Public Shared Function GetItem(ByVal TorneoID As Integer, ByVal TurnoID As Integer, ByVal SfidaNumero As Integer) As Sfida
        Dim obj As New Sfida
        Dim i As Integer = 0
        Dim myQuery As String = ""
        Dim db As New CalmeTec.MySQLConnection("")
        Dim ds As New DataSet

        myQuery = "Select * from TblTorneoSfida "
        myQuery &= " where TorneoID=" & TorneoID & " AND Turno=" & TurnoID & " AND SfidaNumero=" & SfidaNumero
        Try
            ds = db.GetDS(myQuery)
        Catch objException As Exception
            Return obj
        End Try

        If ds.Tables(0).Rows.Count > 0 Then
            With ds.Tables(0)
                Dim row As DataRow = ds.Tables(0).Rows(0)
                obj = New Sfida
                obj.m_TorneoID = CInt(IIf(("" & row("TorneoID")) = "", 0, row("TorneoID")))
                obj.m_Turno = CInt(IIf(("" & row("Turno")) = "", 0, row("Turno")))
                obj.m_SfidaID = CInt(IIf(("" & row("SfidaID")) = "", 0, row("SfidaID")))
                obj.m_SfidaNumero = CInt(IIf(("" & row("SfidaNumero")) = "", 0, row("SfidaNumero")))
                obj.m_TavoloNumero = CInt(IIf(("" & row("TavoloNumero")) = "", 0, row("TavoloNumero")))
                obj.m_Girone = CInt(IIf(("" & row("Girone")) = "", 0, row("Girone")))
                obj.m_Coppia1Numero = CInt(IIf(("" & row("Coppia1Numero")) = "", 0, row("Coppia1Numero")))
                obj.m_Coppia2Numero = CInt(IIf(("" & row("Coppia2Numero")) = "", 0, row("Coppia2Numero")))
                obj.m_coppia1Risultato = CInt(IIf(("" & row("Coppia1Risultato")) = "", 0, row("Coppia1Risultato")))
                obj.m_coppia2Risultato = CInt(IIf(("" & row("Coppia2Risultato")) = "", 0, row("Coppia2Risultato")))
                obj.m_SfidaOra = "" & row("SfidaOra") '(05/09/2009)

                obj.m_SfidaData = CalmeTec.DBFunctions.FormatData("" & row("SfidaData"))
                obj.m_Stato = CType(IIf(("" & row("Stato")) = "", 0, row("Stato")), SfidaStato)
                'Calcola punteggio della sfida
                obj.CalcolaPunteggioSfida()
                row = Nothing
            End With
        End If
        Return obj
    End Function
    ''' <summary>
    ''' Prepares text for a single-quoted SQL literal by doubling backslashes and then single
    ''' quotes, so a'b\c becomes a''b\\c. Nothing becomes "".
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then
            Return ""
        End If
        Return value.Replace("\", "\\").Replace("'", "''")
    End Function
    ''' <summary>
    ''' Inserts every field except SfidaID. It returns whatever InsertSQL yields, or 0 if the insert
    ''' throws.
    ''' </summary>
    Function AddNew() As Integer
        Dim db As New CalmeTec.MySQLConnection("")
        Dim myQuery As String = ""
        myQuery = "Insert into TblTorneoSfida ("
        myQuery &= "TorneoID," & vbNewLine
        myQuery &= "Turno," & vbNewLine
        myQuery &= "SfidaNumero," & vbNewLine
        myQuery &= "TavoloNumero," & vbNewLine
        myQuery &= "Girone," & vbNewLine
        myQuery &= "Coppia1Numero," & vbNewLine
        myQuery &= "Coppia2Numero," & vbNewLine
        myQuery &= "coppia1Risultato," & vbNewLine
        myQuery &= "coppia2Risultato, " & vbNewLine
        myQuery &= "SfidaData, " & vbNewLine
        myQuery &= "SfidaOra, " & vbNewLine
        myQuery &= "Stato " & vbNewLine
        myQuery &= " ) values ("
        myQuery &= m_TorneoID & "," & vbNewLine
        myQuery &= m_Turno & "," & vbNewLine
        myQuery &= m_SfidaNumero & "," & vbNewLine
        myQuery &= m_TavoloNumero & "," & vbNewLine
        myQuery &= m_Girone & "," & vbNewLine
        myQuery &= m_Coppia1Numero & "," & vbNewLine
        myQuery &= m_Coppia2Numero & "," & vbNewLine
        myQuery &= m_coppia1Risultato & "," & vbNewLine
        myQuery &= m_coppia2Risultato & "," & vbNewLine
        ' The date is normalized by FormatData and then escaped, in the same way as in Update.
        myQuery &= "'" & SqlText(CalmeTec.DBFunctions.FormatData(m_SfidaData)) & "'," & vbNewLine
        myQuery &= "'" & SqlText(CStr(IIf(m_SfidaOra.Equals(String.Empty), "00:00", m_SfidaOra))) & "'," & vbNewLine
        ' Stato is written as its integer value, matching the cast the loaders use when reading.
        myQuery &= m_Stato & " " & vbNewLine
        myQuery &= ")"
        Try
            Return db.InsertSQL(myQuery)
        Catch objException As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' The where clause uses SfidaNumero, TorneoID, Turno and Girone. Changing any of them on a
    ''' loaded object points Update at a different row, or at none. It returns SfidaNumero whether
    ''' or not a row matched, and 0 only if ExecuteSQL throws.
    ''' </summary>
    Function Update() As Integer
        Dim db As New CalmeTec.MySQLConnection("")
        Dim myQuery As String = ""
        Dim i As Integer = 0
        ' Clears the result of an empty slot (pair 0) so that no score is saved for a pair that is
        ' not there.
        If m_Coppia1Numero = 0 Then m_coppia1Risultato = 0
        If m_Coppia2Numero = 0 Then m_coppia2Risultato = 0
        myQuery = "Update TblTorneoSfida set "
        myQuery &= "SfidaNumero=" & m_SfidaNumero & "," & vbNewLine
        myQuery &= "TorneoID=" & m_TorneoID & "," & vbNewLine
        myQuery &= "Turno=" & m_Turno & "," & vbNewLine
        myQuery &= "TavoloNumero=" & m_TavoloNumero & "," & vbNewLine
        myQuery &= "Girone=" & m_Girone & "," & vbNewLine
        myQuery &= "Coppia1Numero=" & m_Coppia1Numero & "," & vbNewLine
        myQuery &= "Coppia2Numero=" & m_Coppia2Numero & "," & vbNewLine
        myQuery &= "coppia1Risultato=" & m_coppia1Risultato & "," & vbNewLine
        myQuery &= "coppia2Risultato=" & m_coppia2Risultato & ", " & vbNewLine
        myQuery &= "SfidaData='" & SqlText(CalmeTec.DBFunctions.FormatData(m_SfidaData)) & "', " & vbNewLine
        myQuery &= "SfidaOra='" & SqlText(CStr(IIf(m_SfidaOra.Equals(String.Empty), "00:00", m_SfidaOra))) & "', " & vbNewLine
        myQuery &= "Stato=" & m_Stato & " " & vbNewLine
        myQuery &= "where SfidaNumero=" & m_SfidaNumero & " and TorneoID=" & m_TorneoID & " and Turno=" & m_Turno & " and Girone=" & m_Girone
        Try
            i = db.ExecuteSQL(myQuery)
            Update = Me.SfidaNumero
        Catch objException As Exception
            Return 0
        End Try
        Return Me.SfidaNumero
    End Function
    ''' <summary>
    ''' Returns the value ExecuteSQL yields. If it throws, i is still 0 and that is returned.
    ''' </summary>
    Public Shared Function Delete(ByVal ID As Integer) As Integer
        Dim db As New CalmeTec.MySQLConnection("")
        Dim myQuery As String = ""
        Dim i As Integer
        myQuery = "Delete from TblTorneoSfida where SfidaID=" & ID
        Try
            i = db.ExecuteSQL(myQuery)
        Catch objException As Exception
            Return i
        End Try
        Return i
    End Function
    ''' <summary>
    ''' A pair number of -1 marks a side with no opponent: the other pair wins 14 to 0 and the
    ''' points table is not read. Pair 1 is checked first, so if both are -1 the winner is -1.
    ''' </summary>
    Public Sub CalcolaPunteggioSfida()
        Dim scostamento As Integer = 0
        'Controlla se una delle due coppie vale -1
        'In caso positivo la vincente è sempre quella diversa da -1
        If Coppia1Numero = -1 Then
            Sfida_Esito.CoppiaVincenteNumero = Coppia2Numero
            Sfida_Esito.CoppiaPerdenteNumero = -1
            Sfida_Esito.CoppiaVincentePunteggio = 14
            Sfida_Esito.CoppiaPerdentePunteggio = 0
            Exit Sub
        ElseIf Coppia2Numero = -1 Then
            Sfida_Esito.CoppiaVincenteNumero = Coppia1Numero
            Sfida_Esito.CoppiaPerdenteNumero = -1
            Sfida_Esito.CoppiaVincentePunteggio = 14
            Sfida_Esito.CoppiaPerdentePunteggio = 0
            Exit Sub
        End If

        'Calcola scostamento punteggio sfida
        If Coppia1Risultato > Coppia2Risultato Then
            Sfida_Esito.CoppiaVincenteNumero = Coppia1Numero
            Sfida_Esito.CoppiaPerdenteNumero = Coppia2Numero
            scostamento = Coppia1Risultato - Coppia2Risultato
        ElseIf Coppia2Risultato > Coppia1Risultato Then
            Sfida_Esito.CoppiaVincenteNumero = Coppia2Numero
            Sfida_Esito.CoppiaPerdenteNumero = Coppia1Numero
            scostamento = Coppia2Risultato - Coppia1Risultato
        ElseIf Coppia2Risultato = Coppia1Risultato Then
            Sfida_Esito.CoppiaVincenteNumero = Coppia1Numero
            Sfida_Esito.CoppiaPerdenteNumero = Coppia2Numero
            scostamento = 0
        End If

        ' The margin picks the row whose range contains it. For example, results 120 and 95 give
        ' 25, so the filter keeps rows with PunteggioValoreMin <= 25 <= PunteggioValoreMax and the
        ' first of them supplies both points. The view is sorted by PunteggioValoreMax, so when
        ' ranges overlap the smallest maximum wins. If dvPunti is Nothing or empty, the points
        ' keep their previous values.
        If dvPunti IsNot Nothing AndAlso dvPunti.Count > 0 Then
            dvPunti.RowFilter = scostamento & " >= PunteggioValoreMin and " & scostamento & " <= PunteggioValoreMax"
            Sfida_Esito.CoppiaVincentePunteggio = CInt(dvPunti(0)("PunteggioVittoria"))
            Sfida_Esito.CoppiaPerdentePunteggio = CInt(dvPunti(0)("PunteggioSconfitta"))
        End If
    End Sub

    ''' <summary>
    ''' Joins the tournament to its points table via tblTorneo.nmt = punteggioID and returns the
    ''' winning points for the range holding Differenza. If the query throws it returns 10.
    ''' </summary>
    Public Shared Function GetVPByTorneoID(ByVal TorneoID As Integer, ByVal Differenza As Integer) As Integer
        Dim i As Integer = 0
        Dim myQuery As String = ""
        Dim db As New CalmeTec.MySQLConnection("")
        Dim ds As New DataSet

        myQuery = "Select PunteggioVittoria from " & vbNewLine
        myQuery &= "tblTorneo,TblTorneoPunteggio " & vbNewLine
        myQuery &= "where torneoId=" & TorneoID & " " & vbNewLine
        myQuery &= "and tblTorneo.nmt = punteggioID " & vbNewLine
        myQuery &= "and " & Differenza & ">=PunteggioValoreMin and " & Differenza & "<=PunteggioValoreMax " & vbNewLine
        myQuery &= vbNewLine
        myQuery &= vbNewLine

        Try
            Return db.ExecuteScalar(myQuery)
        Catch objException As Exception
            Return 10
        End Try
    End Function

    ''' <summary>
    ''' Loaded once when the class is initialized, from the table chosen by Torneo._NMT. It is
    ''' Nothing when that value is 0, the query fails or no rows match. Assigning a view from
    ''' LoadTabellaPunti changes scoring for every instance.
    ''' </summary>
    Public Shared dvPunti As DataView = LoadTabellaPunti(Torneo._NMT)
    ''' <summary>
    ''' Returns a view over one points table, ordered by PunteggioValoreMax. A value of 0 returns
    ''' Nothing without querying, and a failed or empty query also gives Nothing.
    ''' </summary>
    Public Shared Function LoadTabellaPunti(Optional ByVal _nmt As Integer = 2) As DataView
        If _nmt = 0 Then
            Return Nothing
        End If

        Dim i As Integer = 0
        Dim myQuery As String = ""
        Dim db As New CalmeTec.MySQLConnection("")
        Dim ds As New DataSet

        myQuery = "select PunteggioVittoria, PunteggioSconfitta, PunteggioValoreMin, PunteggioValoreMax from TblTorneopunteggio where PunteggioID = " & _nmt & " order by PunteggioValoreMax "

        Try
            ds = db.GetDS(myQuery)
        Catch objException As Exception
            Return Nothing
        End Try

        If ds.Tables(0).Rows.Count > 0 Then
            Dim dv As DataView = New DataView(ds.Tables(0))
            Return dv
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The loaders build each instance with this constructor and then set the private fields
    ''' directly, so the property setters are not used when loading.
    ''' </summary>
    Sub New()
    End Sub
End Class
