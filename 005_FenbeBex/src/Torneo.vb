Imports System.Data
Imports System.Data.OleDb
Imports FenbeBex.Types
Imports CalmeTec

''' <summary>
''' Maps rows of the TblTorneo table to Torneo objects and back. GetItems and GetItem build SELECT
''' text, read each column with null or empty values replaced by defaults, and fill the private
''' fields directly; AddNew and Update write every field back through INSERT and UPDATE statements
''' built by string concatenation. The shared TblTorneoPunteggio functions return lookups keyed by
''' PunteggioID and the distinct nmt values. Delete clears five dependent tables before the
''' TblTorneo row, and IsCompleted marks a tournament Terminato once enough turns are concluded. The
''' shared _NMT is written by both the NMT setter and GetItem, so it holds whichever value was set
''' or loaded last, for every caller.
''' </summary>
Public Class Torneo

    Private m_TorneoID As Integer = 0
    Private m_Descrizione As String = ""
    ''' <summary>
    ''' Dates are kept as strings and pass through FormatData both when read in GetItems/GetItem and
    ''' when written in AddNew/Update, so the stored text and the in-memory text go through the same
    ''' conversion.
    ''' </summary>
    Private m_TorneoInizioData As String = ""
    Private m_TorneoInizioOra As String = ""
    Private m_TorneoFineData As String = ""
    Private m_TorneoFineOra As String = ""
    Private m_PartecipantiNumero As Integer = 0
    Private m_TurniNumero As Integer = 0
    Private m_Turno1ClassAvursa As Integer = 0
    Private m_Turno2ClassAvursa As Integer = 0
    Private m_NCG As Integer = 0
    Private m_NMT As Integer = 0
    Private m_TorneoTipologia As Integer = 0
    ''' <summary>
    ''' A new instance starts as Aperto; a row whose Stato column is empty loads as the enum value 0
    ''' instead.
    ''' </summary>
    Private m_Stato As TorneoStato = TorneoStato.Aperto
    Private m_Username As String = ""

    ''' <summary>
    ''' An unsaved instance starts at 0, but a row whose DurataTurno column is null or empty loads
    ''' as 120, not 0.
    ''' </summary>
    Private m_DurataTurno As Integer = 0
    Private m_MassimoPartecipanti As Integer = 0
    Private m_TimeLessFourCards As Integer = 0
    Private m_TimeLessTenCards As Integer = 0
    Private m_TimeMoreTenCards As Integer = 0


    Property TorneoID() As Integer
        Get
            Return m_TorneoID
        End Get
        Set(ByVal Value As Integer)
            m_TorneoID = Value
        End Set
    End Property

    Property Descrizione() As String
        Get
            Return m_Descrizione
        End Get
        Set(ByVal Value As String)
            m_Descrizione = Value
        End Set
    End Property

    Property TorneoInizioData() As String
        Get
            Return m_TorneoInizioData
        End Get
        Set(ByVal Value As String)
            m_TorneoInizioData = Value
        End Set
    End Property

    Property TorneoInizioOra() As String
        Get
            Return m_TorneoInizioOra
        End Get
        Set(ByVal Value As String)
            m_TorneoInizioOra = Value
        End Set
    End Property

    Property TorneoFineData() As String
        Get
            Return m_TorneoFineData
        End Get
        Set(ByVal Value As String)
            m_TorneoFineData = Value
        End Set
    End Property

    Property TorneoFineOra() As String
        Get
            Return m_TorneoFineOra
        End Get
        Set(ByVal Value As String)
            m_TorneoFineOra = Value
        End Set
    End Property

    Property PartecipantiNumero() As Integer
        Get
            Return m_PartecipantiNumero
        End Get
        Set(ByVal Value As Integer)
            m_PartecipantiNumero = Value
        End Set
    End Property

    Property TurniNumero() As Integer
        Get
            Return m_TurniNumero
        End Get
        Set(ByVal Value As Integer)
            m_TurniNumero = Value
        End Set
    End Property

    Property Turno1ClassAvursa() As Integer
        Get
            Return m_Turno1ClassAvursa
        End Get
        Set(ByVal Value As Integer)
            m_Turno1ClassAvursa = Value
        End Set
    End Property

    Property Turno2ClassAvursa() As Integer
        Get
            Return m_Turno2ClassAvursa
        End Get
        Set(ByVal Value As Integer)
            m_Turno2ClassAvursa = Value
        End Set
    End Property

    Property NCG() As Integer
        Get
            Return m_NCG
        End Get
        Set(ByVal Value As Integer)
            m_NCG = Value
        End Set
    End Property


    ''' <summary>
    ''' Besides the instance field, the setter overwrites the shared _NMT, so setting NMT on any
    ''' instance changes the value all other code reads from Torneo._NMT.
    ''' </summary>
    Property NMT() As Integer
        Get
            Return m_NMT
        End Get
        Set(ByVal Value As Integer)
            m_NMT = Value
            _NMT = Value
        End Set
    End Property


    Property TorneoTipologia() As Integer
        Get
            Return m_TorneoTipologia
        End Get
        Set(ByVal Value As Integer)
            m_TorneoTipologia = Value
        End Set
    End Property


    Property Stato() As TorneoStato
        Get
            Return m_Stato
        End Get
        Set(ByVal Value As TorneoStato)
            m_Stato = Value
        End Set
    End Property

    Property Username() As String
        Get
            Return m_Username
        End Get
        Set(ByVal Value As String)
            m_Username = Value
        End Set
    End Property

    Property DurataTurno() As Integer
        Get
            Return m_DurataTurno
        End Get
        Set(ByVal Value As Integer)
            m_DurataTurno = Value
        End Set
    End Property


    Property MassimoPartecipanti() As Integer
        Get
            Return m_MassimoPartecipanti
        End Get
        Set(ByVal Value As Integer)
            m_MassimoPartecipanti = Value
        End Set
    End Property

    Property TimeLessFourCards() As Integer
        Get
            Return m_TimeLessFourCards
        End Get
        Set(ByVal Value As Integer)
            m_TimeLessFourCards = Value
        End Set
    End Property

    Property TimeLessTenCards() As Integer
        Get
            Return m_TimeLessTenCards
        End Get
        Set(ByVal Value As Integer)
            m_TimeLessTenCards = Value
        End Set
    End Property

    Property TimeMoreTenCards() As Integer
        Get
            Return m_TimeMoreTenCards
        End Get
        Set(ByVal Value As Integer)
            m_TimeMoreTenCards = Value
        End Set
    End Property

    ''' <summary>
    ''' FilterString is appended verbatim after WHERE and SortString after ORDER BY; an empty or
    ''' whitespace-only argument leaves its clause out. For example, GetDS("Stato=1", "TorneoID")
    ''' runs "Select * from TblTorneo  where  Stato=1 Order by TorneoID".
    ''' </summary>
    Public Shared Function GetDS(Optional ByVal FilterString As String = "", Optional ByVal SortString As String = "") As DataSet
        Dim I As Integer = 0
        Dim Q As String = ""
        Dim DBCreadential As New MySQLConnection("")
        Dim Ds As New DataSet

        Q = "Select * from TblTorneo "

        If FilterString.Trim <> "" Then Q = Q & " where  " & FilterString
        If SortString.Trim <> "" Then Q = Q & " Order by " & SortString

        Try
            Ds = DBCreadential.GetDS(Q)
        Catch ex As Exception
            ' On an exception the DataSet created above is returned unchanged, so callers get a
            ' DataSet with no tables.
            Return Ds
        End Try

        Return Ds
    End Function

    ''' <summary>
    ''' Returns each distinct PunteggioID/Nome pair ordered by nmt; on an exception the result is a
    ''' new DataTable with no columns or rows.
    ''' </summary>
    Public Shared Function GetNMT_DS() As DataTable
        Dim Q As String = ""
        Dim DBCreadential As New MySQLConnection("")
        Dim Ds As New DataSet
        Q = "Select distinct PunteggioID,Nome from TblTorneoPunteggio order by nmt asc"
        Try
            Ds = DBCreadential.GetDS(Q)
        Catch ex As Exception
            Return New DataTable
        End Try
        Return Ds.Tables(0)
    End Function

    ''' <summary>
    ''' limit 0,1 keeps at most the first matching row, and any exception yields an empty string.
    ''' </summary>
    Public Shared Function GetNMTNomeByPunteggioID(ByVal PPunteggioID As Integer) As String
        Dim Q As String = ""
        Dim DBCreadential As New MySQLConnection("")
        Dim Ds As New DataSet
        Q = "Select Nome from TblTorneoPunteggio "
        Q = Q & "where PunteggioID=" & PPunteggioID
        Q = Q & " limit 0,1"
        Try
            Return DBCreadential.ExecuteString(Q)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the distinct nmt values in ascending order wrapped in a DataView; on an exception
    ''' the DataView is new and has no table behind it.
    ''' </summary>
    Public Shared Function GetNMT() As DataView
        Dim Q As String = ""
        Dim DBCreadential As New MySQLConnection("")
        Dim Ds As New DataSet
        Q = "Select distinct nmt from TblTorneoPunteggio order by nmt asc"
        Try
            Ds = DBCreadential.GetDS(Q)
        Catch ex As Exception
            Return New DataView
        End Try
        Return New DataView(Ds.Tables(0))
    End Function

    ''' <summary>
    ''' The scalar result is converted implicitly to Integer on return. On an exception the function
    ''' returns 1, not 0.
    ''' </summary>
    Public Shared Function GetNMTByID(ByVal PPunteggioID As Integer) As Integer
        Dim Q As String = ""
        Dim DBCreadential As New MySQLConnection("")
        Dim Ds As New DataSet

        Q = "Select distinct nmt from TblTorneoPunteggio "
        Q = Q & "where PunteggioID=" & PPunteggioID

        Try
            Return DBCreadential.ExecuteScalar(Q)
        Catch ex As Exception
            Return 1
        End Try

    End Function

    ''' <summary>
    ''' Runs the same SELECT as GetDS, with the same filter and sort rules, and turns each row into
    ''' a Torneo. An exception from the query returns the empty collection; no rows also gives an
    ''' empty collection.
    ''' </summary>
    Public Shared Function GetItems(Optional ByVal FilterString As String = "", Optional ByVal SortString As String = "") As Collections.ObjectModel.Collection(Of Torneo)
        Dim I As Integer = 0
        Dim Q As String = ""
        Dim Items As New Collections.ObjectModel.Collection(Of Torneo)

        Dim Item As New Torneo
        Dim DBCreadential As New MySQLConnection("")
        Dim Ds As New DataSet

        Q = "Select * from TblTorneo "

        If FilterString.Trim <> "" Then Q = Q & " where  " & FilterString
        If SortString.Trim <> "" Then Q = Q & " Order by " & SortString

        Try
            Ds = DBCreadential.GetDS(Q)
        Catch ex As Exception
            Return Items
        End Try


        If Ds.Tables(0).Rows.Count > 0 Then
            For I = 0 To Ds.Tables(0).Rows.Count - 1
                Dim Dtr As DataRow = Ds.Tables(0).Rows(I)
                ' A fresh instance per row is required; reusing one object would fill the
                ' collection with many references to the same Torneo holding only the last row's
                ' values.
                Item = New Torneo
                ' Prefixing "" turns a DBNull column into an empty string, so a null or empty
                ' column becomes 0; otherwise the value is passed to CInt. The same pattern is
                ' repeated for every integer column below.
                Item.m_TorneoID = CInt(IIf("" & Dtr("TorneoID") = "", 0, Dtr("TorneoID")))
                Item.m_Descrizione = "" & Dtr("Descrizione")
                Item.m_TorneoInizioData = FormatData("" & Dtr("TorneoInizioData"))
                Item.m_TorneoInizioOra = "" & Dtr("TorneoInizioOra")
                Item.m_TorneoFineData = FormatData("" & Dtr("TorneoFineData"))
                Item.m_TorneoFineOra = "" & Dtr("TorneoFineOra")
                Item.m_PartecipantiNumero = CInt(IIf("" & Dtr("PartecipantiNumero") = "", 0, Dtr("PartecipantiNumero")))
                Item.m_TurniNumero = CInt(IIf("" & Dtr("TurniNumero") = "", 0, Dtr("TurniNumero")))
                Item.m_Turno1ClassAvursa = CInt(IIf("" & Dtr("Turno1ClassAvursa") = "", 0, Dtr("Turno1ClassAvursa")))
                Item.m_Turno2ClassAvursa = CInt(IIf("" & Dtr("Turno2ClassAvursa") = "", 0, Dtr("Turno2ClassAvursa")))
                Item.m_NCG = CInt(IIf("" & Dtr("NCG") = "", 0, Dtr("NCG")))
                Item.m_NMT = CInt(IIf("" & Dtr("NMT") = "", 0, Dtr("NMT")))
                Item.m_TorneoTipologia = CInt(IIf("" & Dtr("TorneoTipologia") = "", 0, Dtr("TorneoTipologia")))
                ' The integer from the row is converted implicitly to the TorneoStato enum.
                Item.m_Stato = CInt(IIf("" & Dtr("Stato") = "", 0, Dtr("Stato")))

                Item.m_Username = "" & Dtr("Username")
                ' DurataTurno is the only column whose empty default is 120 instead of 0; a row
                ' loaded with a null DurataTurno therefore writes 120 back on the next Update.
                Item.m_DurataTurno = CInt(IIf("" & Dtr("DurataTurno") = "", 120, Dtr("DurataTurno")))
                Item.m_MassimoPartecipanti = CInt(IIf("" & Dtr("MassimoPartecipanti") = "", 0, Dtr("MassimoPartecipanti")))
                Item.m_TimeLessFourCards = CInt(IIf("" & Dtr("TimeLessFourCards") = "", 0, Dtr("TimeLessFourCards")))
                Item.m_TimeLessTenCards = CInt(IIf("" & Dtr("TimeLessTenCards") = "", 0, Dtr("TimeLessTenCards")))
                Item.m_TimeMoreTenCards = CInt(IIf("" & Dtr("TimeMoreTenCards") = "", 0, Dtr("TimeMoreTenCards")))

                Items.Add(Item)
                Dtr = Nothing
            Next
        End If

        Return Items

    End Function

    ''' <summary>
    ''' Returns the row whose TorneoID matches. When nothing matches, the result is a default Torneo
    ''' with TorneoID 0. When the query throws, the result is also a default Torneo, but its
    ''' Descrizione carries the exception message.
    ''' </summary>
    Public Shared Function GetItem(ByVal PTorneoID As Integer) As Torneo
        Dim I As Integer = 0
        Dim Q As String = ""
        Dim Item As New Torneo
        Dim DBCreadential As New MySQLConnection("")
        Dim Ds As New DataSet

        Q = "Select * from TblTorneo "
        Q = Q & " where TorneoID=" & PTorneoID
        Try
            Ds = DBCreadential.GetDS(Q)
        Catch ex As Exception
            Item.Descrizione = ex.Message
            Return Item
        End Try

        If Ds.Tables(0).Rows.Count > 0 Then
            Dim Dtr As DataRow = Ds.Tables(0).Rows(0)
            ' The instance is replaced here, so field values come only from the row and none are
            ' carried over from the earlier object.
            Item = New Torneo
            Item.m_TorneoID = CInt(IIf("" & Dtr("TorneoID") = "", 0, Dtr("TorneoID")))
            Item.m_Descrizione = "" & Dtr("Descrizione")
            Item.m_TorneoInizioData = FormatData("" & Dtr("TorneoInizioData"))
            Item.m_TorneoInizioOra = "" & Dtr("TorneoInizioOra")
            Item.m_TorneoFineData = FormatData("" & Dtr("TorneoFineData"))
            Item.m_TorneoFineOra = "" & Dtr("TorneoFineOra")
            Item.m_PartecipantiNumero = CInt(IIf("" & Dtr("PartecipantiNumero") = "", 0, Dtr("PartecipantiNumero")))
            Item.m_TurniNumero = CInt(IIf("" & Dtr("TurniNumero") = "", 0, Dtr("TurniNumero")))
            Item.m_Turno1ClassAvursa = CInt(IIf("" & Dtr("Turno1ClassAvursa") = "", 0, Dtr("Turno1ClassAvursa")))
            Item.m_Turno2ClassAvursa = CInt(IIf("" & Dtr("Turno2ClassAvursa") = "", 0, Dtr("Turno2ClassAvursa")))
            Item.m_NCG = CInt(IIf("" & Dtr("NCG") = "", 0, Dtr("NCG")))
            Item.m_NMT = CInt(IIf("" & Dtr("NMT") = "", 0, Dtr("NMT")))
            Item.m_TorneoTipologia = CInt(IIf("" & Dtr("TorneoTipologia") = "", 0, Dtr("TorneoTipologia")))
            Item.m_Stato = CInt(IIf("" & Dtr("Stato") = "", 0, Dtr("Stato")))

            Item.m_Username = "" & Dtr("Username")
            Item.m_DurataTurno = CInt(IIf("" & Dtr("DurataTurno") = "", 120, Dtr("DurataTurno")))
            Item.m_MassimoPartecipanti = CInt(IIf("" & Dtr("MassimoPartecipanti") = "", 0, Dtr("MassimoPartecipanti")))
            Item.m_TimeLessFourCards = CInt(IIf("" & Dtr("TimeLessFourCards") = "", 0, Dtr("TimeLessFourCards")))
            Item.m_TimeLessTenCards = CInt(IIf("" & Dtr("TimeLessTenCards") = "", 0, Dtr("TimeLessTenCards")))
            Item.m_TimeMoreTenCards = CInt(IIf("" & Dtr("TimeMoreTenCards") = "", 0, Dtr("TimeMoreTenCards")))


            ' Loading a tournament also overwrites the shared _NMT. Any call to GetItem, including
            ' the one inside IsCompleted, changes what other code reads from Torneo._NMT.
            _NMT = Item.m_NMT
            Dtr = Nothing
        End If
        Return Item

    End Function

    ''' <summary>
    ''' One value shared by all instances and callers; it is written by the NMT setter and by
    ''' GetItem.
    ''' </summary>
    Public Shared Shadows _NMT As Integer = 0

    ''' <summary>
    ''' Inserts every field except TorneoID and stores the value returned by InsertSQL as this
    ''' instance's TorneoID. String fields have single quotes doubled, so a Descrizione of
    ''' "L'Aquila" is written as 'L''Aquila'. Integer and enum fields are concatenated as their
    ''' numeric text.
    ''' </summary>
    Public Function AddNew() As Integer
        Dim Id As Integer
        Dim DBCreadential As New MySQLConnection("")
        Dim Sql As String = ""

        Sql = "Insert into TblTorneo ("
        Sql = Sql & "Descrizione," & vbCrLf
        Sql = Sql & "TorneoInizioData," & vbCrLf
        Sql = Sql & "TorneoInizioOra," & vbCrLf
        Sql = Sql & "TorneoFineData," & vbCrLf
        Sql = Sql & "TorneoFineOra," & vbCrLf
        Sql = Sql & "PartecipantiNumero," & vbCrLf
        Sql = Sql & "TurniNumero," & vbCrLf
        Sql = Sql & "Turno1ClassAvursa," & vbCrLf
        Sql = Sql & "Turno2ClassAvursa," & vbCrLf
        Sql = Sql & "NCG," & vbCrLf
        Sql = Sql & "NMT," & vbCrLf
        Sql = Sql & "TorneoTipologia," & vbCrLf
        Sql = Sql & "Stato, " & vbCrLf
        Sql = Sql & "Username, " & vbCrLf
        Sql = Sql & "DurataTurno, " & vbCrLf
        Sql = Sql & "MassimoPartecipanti, " & vbCrLf
        Sql = Sql & "TimeLessFourCards, " & vbCrLf
        Sql = Sql & "TimeLessTenCards, " & vbCrLf
        Sql = Sql & "TimeMoreTenCards " & vbCrLf
        Sql = Sql & " ) values ("
        Sql = Sql & "'" & m_Descrizione.Replace("'", "''") & "'," & vbCrLf
        Sql = Sql & "'" & FormatData(m_TorneoInizioData) & "'," & vbCrLf
        Sql = Sql & "'" & m_TorneoInizioOra.Replace("'", "''") & "'," & vbCrLf
        Sql = Sql & "'" & FormatData(m_TorneoFineData) & "'," & vbCrLf
        Sql = Sql & "'" & m_TorneoFineOra.Replace("'", "''") & "'," & vbCrLf
        Sql = Sql & m_PartecipantiNumero & "," & vbCrLf
        Sql = Sql & m_TurniNumero & "," & vbCrLf
        Sql = Sql & m_Turno1ClassAvursa & "," & vbCrLf
        Sql = Sql & m_Turno2ClassAvursa & "," & vbCrLf
        Sql = Sql & m_NCG & "," & vbCrLf
        Sql = Sql & m_NMT & "," & vbCrLf
        Sql = Sql & m_TorneoTipologia & "," & vbCrLf
        Sql = Sql & m_Stato & ", " & vbCrLf
        Sql = Sql & "'" & m_Username.Replace("'", "''") & "', " & vbCrLf
        Sql = Sql & m_DurataTurno & "," & vbCrLf
        Sql = Sql & m_MassimoPartecipanti & "," & vbCrLf
        Sql = Sql & m_TimeLessFourCards & "," & vbCrLf
        Sql = Sql & m_TimeLessTenCards & "," & vbCrLf
        Sql = Sql & m_TimeMoreTenCards & " " & vbCrLf
        Sql = Sql & ")"
        Try
            Id = DBCreadential.InsertSQL(Sql)
            m_TorneoID = Id
        Catch ex As Exception
            ' On an exception Id is still 0 and m_TorneoID keeps its earlier value.
            Return Id
        End Try
        Return Id
    End Function

    ''' <summary>
    ''' Overwrites every column of the row whose TorneoID equals m_TorneoID, using the same quoting
    ''' and FormatData conversion as AddNew. It returns ExecuteSQL's result, or 0 when an exception
    ''' occurs. An instance that was never loaded or inserted has TorneoID 0, so the statement
    ''' targets TorneoID=0.
    ''' </summary>
    Public Function Update() As Integer
        Dim DBCreadential As New MySQLConnection("")
        Dim Result As Integer
        Dim Sql As String = ""

        Sql = "Update TblTorneo set "
        Sql = Sql & "Descrizione='" & m_Descrizione.Replace("'", "''") & "'," & vbCrLf
        Sql = Sql & "TorneoInizioData='" & FormatData(m_TorneoInizioData) & "'," & vbCrLf
        Sql = Sql & "TorneoInizioOra='" & m_TorneoInizioOra.Replace("'", "''") & "'," & vbCrLf
        Sql = Sql & "TorneoFineData='" & FormatData(m_TorneoFineData) & "'," & vbCrLf
        Sql = Sql & "TorneoFineOra='" & m_TorneoFineOra.Replace("'", "''") & "'," & vbCrLf
        Sql = Sql & "PartecipantiNumero=" & m_PartecipantiNumero & "," & vbCrLf
        Sql = Sql & "TurniNumero=" & m_TurniNumero & "," & vbCrLf
        Sql = Sql & "Turno1ClassAvursa=" & m_Turno1ClassAvursa & "," & vbCrLf
        Sql = Sql & "Turno2ClassAvursa=" & m_Turno2ClassAvursa & "," & vbCrLf
        Sql = Sql & "NCG=" & m_NCG & "," & vbCrLf
        Sql = Sql & "NMT=" & m_NMT & "," & vbCrLf
        Sql = Sql & "TorneoTipologia=" & m_TorneoTipologia & "," & vbCrLf
        Sql = Sql & "Stato=" & m_Stato & ", " & vbCrLf
        Sql = Sql & "Username='" & m_Username.Replace("'", "''") & "', " & vbCrLf
        Sql = Sql & "DurataTurno=" & m_DurataTurno & ", " & vbCrLf
        Sql = Sql & "MassimoPartecipanti=" & m_MassimoPartecipanti & ", " & vbCrLf
        Sql = Sql & "TimeLessFourCards=" & m_TimeLessFourCards & ", " & vbCrLf
        Sql = Sql & "TimeLessTenCards=" & m_TimeLessTenCards & ", " & vbCrLf
        Sql = Sql & "TimeMoreTenCards=" & m_TimeMoreTenCards & " " & vbCrLf

        Sql = Sql & "where TorneoID=" & m_TorneoID
        Try
            Result = DBCreadential.ExecuteSQL(Sql)
        Catch ex As Exception
            Return Result
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Removes the tournament's turns, standings, matches, pairs and participants before the
    ''' TblTorneo row itself. Each delete has its own Try with the error discarded, so a failure in
    ''' one table does not stop the others.
    ''' </summary>
    Public Shared Function Delete(ByVal PID As Integer) As Integer
        Dim DBCreadential As New MySQLConnection("")
        Dim Result As Integer
        Dim Sql As String = ""

        Sql = "Delete from TblTorneoTurno where TorneoID=" & PID
        Try
            Result = DBCreadential.ExecuteSQL(Sql)
        Catch ex As Exception
        End Try

        'Cancella classifiche
        Sql = "Delete from TblTorneoClassificaPosizione where TorneoID=" & PID
        Try
            Result = DBCreadential.ExecuteSQL(Sql)
        Catch ex As Exception
        End Try
        Sql = "Delete from TblTorneoSfida where TorneoID=" & PID
        Try
            Result = DBCreadential.ExecuteSQL(Sql)
        Catch ex As Exception
        End Try
        Sql = "Delete from TblTorneoCoppia where TorneoID=" & PID
        Try
            Result = DBCreadential.ExecuteSQL(Sql)
        Catch ex As Exception
        End Try
        Sql = "Delete from TblTorneoPartecipante where TorneoID=" & PID
        Try
            Result = DBCreadential.ExecuteSQL(Sql)
        Catch ex As Exception
        End Try

        ' Result normally reflects this final delete. If this statement throws, Result still holds
        ' the value from the last child delete that succeeded.
        Sql = "Delete from TblTorneo where TorneoID=" & PID
        Try
            Result = DBCreadential.ExecuteSQL(Sql)
        Catch ex As Exception
            Return Result
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Returns True when the number of turns with TurnoConcluso = 2 equals TurniNumero; in that
    ''' case it also sets Stato to Terminato and saves the tournament. For example, with TurniNumero
    ''' 5 and five concluded turns it returns True and runs Update. With four concluded turns it
    ''' returns False and writes nothing.
    ''' </summary>
    Public Shared Function IsCompleted(ByVal TorneoID As Integer) As Boolean
        Dim CountCompleted As Integer = 0
        Dim DBCreadential As New MySQLConnection("")
        ' Loading through GetItem also resets the shared _NMT to this tournament's NMT.
        Dim Torneo As Torneo = GetItem(TorneoID)
        Dim MySQLCount As Integer = 0
        Dim Sql As String = ""

        Sql = "select count(turnoID)  " & vbCrLf
        Sql = Sql & "from tbltorneoturno " & vbCrLf
        Sql = Sql & "where TorneoID=" & TorneoID & " " & vbCrLf
        Sql = Sql & "and TurnoConcluso =" & 2 & " " & vbCrLf
        Try
            MySQLCount = CType(DBCreadential.ExecuteScalar(Sql), Integer)
        Catch ex As Exception
            ' A failed count is treated as 0, which matches a tournament whose TurniNumero is 0.
            MySQLCount = 0
        End Try

        ' The test is strict equality, so a count above TurniNumero returns False.
        If MySQLCount = Torneo.TurniNumero Then
            Torneo.Stato = Types.TorneoStato.Terminato
            ' Update's result is not checked; True is returned even if the status could not be
            ' saved.
            Torneo.Update()
            Return True
        End If
        Return False

    End Function

End Class
