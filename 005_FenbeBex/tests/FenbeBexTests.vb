Imports System.Data
Imports System.Globalization
Imports System.Threading
Imports MySql.Data.MySqlClient

' The tournament jobs the game server calls, against the MariaDB of db/start.sh (FenbeBex reads it
' through CalmeTec.MySQLConnection and the ApplicationSettings.xml copied beside CalmeTec.dll).
' Each test makes its own players and tournament; the scoring table 9101 is laid anew.
Public Class FenbeBexTests

    Private Const Punteggio As Integer = 9101

    Public Sub New()
        ' FormatData reads and writes dates as the it-IT culture does.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("it-IT")
        Execute("Delete from TblTorneoPunteggio where PunteggioID=?p0", Punteggio)
        For Each band As Integer() In New Integer()() {New Integer() {0, 0, 10, 10}, New Integer() {1, 50, 12, 8}, New Integer() {51, 9999, 15, 5}}
            Execute("Insert into TblTorneoPunteggio (PunteggioID, Nome, NMT, PunteggioValoreMin, PunteggioValoreMax, PunteggioVittoria, PunteggioSconfitta) " &
                    "values (?p0, 'Prova', 4, ?p1, ?p2, ?p3, ?p4)", Punteggio, band(0), band(1), band(2), band(3))
        Next
        Sfida.dvPunti = Sfida.LoadTabellaPunti(Punteggio)
    End Sub

    Private Shared Function Execute(ByVal sql As String, ByVal ParamArray values() As Object) As Integer
        Using conn As MySqlConnection = New CalmeTec.MySQLConnection("").GetConn()
            Dim cmd As New MySqlCommand(sql, conn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("?p" & i, values(i))
            Next
            cmd.ExecuteNonQuery()
            cmd = New MySqlCommand("Select LAST_INSERT_ID()", conn)
            Return CInt(cmd.ExecuteScalar())
        End Using
    End Function

    Private Shared Function NewName() As String
        Return "fb" & Guid.NewGuid().ToString("N").Substring(0, 12)
    End Function

    ' Four members in two pairs (1: names(0)-names(1), 2: names(2)-names(3)) of a one-round
    ' tournament on scoring table 9101, with round 1 defined: one match, pair 1 against pair 2.
    Private Shared Function NewTournament(ByVal names() As String) As Integer
        Dim t As New Torneo
        t.Descrizione = "Torneo " & names(0)
        t.TorneoInizioData = "01/03/2030"
        t.TurniNumero = 1
        t.NMT = Punteggio
        Dim torneoID As Integer = t.AddNew()

        Dim ids(3) As Integer
        For i As Integer = 0 To 3
            names(i) = NewName()
            Dim p As New Partecipante
            p.TorneoID = torneoID
            p.AssociatoID = Execute("Insert into aspnet_users (UserName, LoweredUserName) values (?p0, LOWER(?p0))", names(i))
            ids(i) = p.AddNew()
        Next
        For n As Integer = 1 To 2
            Dim c As New Coppia
            c.TorneoID = torneoID
            c.TurnoID = 1
            c.CoppiaNumerazione = n
            c.Partecipante1ID = ids(2 * n - 2)
            c.Partecipante2ID = ids(2 * n - 1)
            c.AddNew()
        Next
        Dim turno As New Turno
        turno.TurnoID = 1
        turno.TorneoID = torneoID
        turno.TurnoData = "01/03/2030"
        turno.AddNew()
        TorneoClassifica.DefinisciPrimoTurno(torneoID)
        Return torneoID
    End Function

    ' What the server does when the match ends: results on the match, victory points and margins
    ' on both standings rows.
    Private Shared Sub PlayMatch(ByVal torneoID As Integer, ByVal risultato1 As Integer, ByVal risultato2 As Integer)
        Dim s As Sfida = Sfida.GetItem(torneoID, 1, 1)
        s.Coppia1Risultato = risultato1
        s.Coppia2Risultato = risultato2
        s.Stato = Sfida.SfidaStato.Conclusa
        s.Update()
        s = Sfida.GetItem(s.SfidaID)
        For Each n As Integer In New Integer() {1, 2}
            Dim cla As ClassificaPosizione = ClassificaPosizione.GetItem(torneoID, 1, n)
            Dim vinta As Boolean = (n = s.Sfida_Esito.CoppiaVincenteNumero)
            cla.Punteggio = If(vinta, s.Sfida_Esito.CoppiaVincentePunteggio, s.Sfida_Esito.CoppiaPerdentePunteggio)
            cla.Risultato = If(n = 1, risultato1 - risultato2, risultato2 - risultato1)
            cla.Update()
        Next
    End Sub

    <Fact>
    Public Sub TournamentFromPairsToStandings()
        Dim names(3) As String
        Dim torneoID As Integer = NewTournament(names)
        Dim primo As Turno = Turno.GetItem(1, torneoID)
        Assert.Equal(1, primo.Sfide.Count)
        Assert.Equal(1, primo.Sfide(0).Coppia1Numero)
        Assert.Equal(2, primo.Sfide(0).Coppia2Numero)
        Assert.Equal(2, ClassificaPosizione.GetItems("TorneoID=" & torneoID).Count)
        Assert.False(Turno.IsCompleted(1, torneoID))

        PlayMatch(torneoID, 95, 160)

        Dim dt As DataTable = TorneoClassifica.GetDTClassifica(torneoID)
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal(names(2), dt.Rows(0)("UsernameI"))
        Assert.Equal(names(3), dt.Rows(0)("UsernameII"))
        Assert.Equal(15, CInt(dt.Rows(0)("VP")))
        Assert.Equal(65, CInt(dt.Rows(0)("Risultato")))
        Assert.Equal(5, CInt(dt.Rows(1)("VP")))

        Assert.True(Turno.IsCompleted(1, torneoID))
        primo.TurnoConcluso = Turno.TurnoStato.Concluso
        primo.Update()
        Assert.True(Torneo.IsCompleted(torneoID))
        Assert.Equal(Types.TorneoStato.Terminato, Torneo.GetItem(torneoID).Stato)
    End Sub

    <Fact>
    Public Sub VictoryPointsComeFromTheScoringTable()
        Dim s As New Sfida
        s.Coppia1Numero = 1
        s.Coppia2Numero = 2
        s.Coppia1Risultato = 120
        s.Coppia2Risultato = 95
        s.CalcolaPunteggioSfida()
        Assert.Equal(1, s.Sfida_Esito.CoppiaVincenteNumero)
        Assert.Equal(2, s.Sfida_Esito.CoppiaPerdenteNumero)
        Assert.Equal(12, s.Sfida_Esito.CoppiaVincentePunteggio)
        Assert.Equal(8, s.Sfida_Esito.CoppiaPerdentePunteggio)

        s.Coppia2Risultato = 120
        s.CalcolaPunteggioSfida()
        Assert.Equal(1, s.Sfida_Esito.CoppiaVincenteNumero)
        Assert.Equal(2, s.Sfida_Esito.CoppiaPerdenteNumero)
        Assert.Equal(10, s.Sfida_Esito.CoppiaPerdentePunteggio)

        s.Coppia1Numero = -1
        s.CalcolaPunteggioSfida()
        Assert.Equal(2, s.Sfida_Esito.CoppiaVincenteNumero)
        Assert.Equal(14, s.Sfida_Esito.CoppiaVincentePunteggio)

        Dim t As New Torneo
        t.NMT = Punteggio
        Assert.Equal(15, Sfida.GetVPByTorneoID(t.AddNew(), 80))
    End Sub

    <Fact>
    Public Sub ScoringTablesByNameAndHands()
        Execute("Delete from TblTorneoPunteggio where PunteggioID=?p0", Punteggio + 1)
        Execute("Insert into TblTorneoPunteggio (PunteggioID, Nome, NMT, PunteggioValoreMin, PunteggioValoreMax, PunteggioVittoria, PunteggioSconfitta) " &
                "values (?p0, 'Unica', 2, 0, 9999, 1, 0)", Punteggio + 1)
        Assert.Equal("Unica", Torneo.GetNMTNomeByPunteggioID(Punteggio + 1))
        Assert.Equal("Prova", Torneo.GetNMTNomeByPunteggioID(Punteggio))
        Assert.Equal(4, Torneo.GetNMTByID(Punteggio))
        Assert.NotEmpty(Torneo.GetNMT().ToTable().Select("nmt=4"))
    End Sub

    <Fact>
    Public Sub MatchBlackListKeepsPairsApart()
        Dim a As String = NewName(), b As String = NewName(), c As String = NewName(), d As String = NewName()
        For Each entry As String() In New String()() {
                New String() {a.ToUpper(), b, Today.AddDays(-1).ToShortDateString(), Today.AddDays(1).ToShortDateString(), "Burraco 1"},
                New String() {c, d, Today.AddDays(-1).ToShortDateString(), Today.ToShortDateString(), "Tutte"},
                New String() {a, c, Today.AddDays(-10).ToShortDateString(), Today.AddDays(-1).ToShortDateString(), "Tutte"}}
            Dim m As New MatchBlackList
            m.Username1 = entry(0)
            m.Username2 = entry(1)
            m.FromData = entry(2)
            m.ToData = entry(3)
            m.Room = entry(4)
            Assert.True(m.AddNew() > 0)
        Next

        Assert.False(MatchBlackList.CanTakePosition(a, b, "burraco 1"))
        Assert.False(MatchBlackList.CanTakePosition(b, a, "Burraco 1"))
        Assert.True(MatchBlackList.CanTakePosition(a, b, "Burraco 2"))
        Assert.False(MatchBlackList.CanTakePosition(d, c, "Burraco 2"))
        Assert.True(MatchBlackList.CanTakePosition(a, c, "Burraco 1"))
    End Sub

    <Fact>
    Public Sub ArchivedRoundsGiveStandingsByPlayer()
        Dim names(3) As String
        Dim torneoID As Integer = NewTournament(names)
        PlayMatch(torneoID, 130, 100)
        ' The winners' names sort after the losers': the positions follow the score.
        For i As Integer = 0 To 1
            Execute("Update aspnet_users set UserName = ?p0 where UserName = ?p1", "zz" & names(i), names(i))
            names(i) = "zz" & names(i)
        Next

        Assert.Equal("Torneo importato correttamente", TorneoTurnoClassifica.ArchiviaTorneo(torneoID))
        Dim dt As DataTable = TorneoTurnoClassifica.GetClassificaTurni("TorneoID=" & torneoID)
        Assert.Equal(4, dt.Rows.Count)
        Dim first As DataRowView = dt.DefaultView(0)
        Assert.Contains(first("Username"), New String() {names(0), names(1)})
        Assert.Equal(12, first("Punteggio"))
        Assert.Equal(30, first("Risultato"))
        Assert.Equal(1, first("Turni"))
        Assert.Equal(New String() {"1", "2", "3", "4"}, dt.DefaultView.Cast(Of DataRowView)().Select(Function(r) CStr(r("Posizione"))))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheTournamentWithItsRows()
        Dim names(3) As String
        Dim torneoID As Integer = NewTournament(names)
        Torneo.Delete(torneoID)

        Dim filter As String = "TorneoID=" & torneoID
        Assert.Equal(0, Torneo.GetItem(torneoID).TorneoID)
        Assert.Empty(Turno.GetItems(filter))
        Assert.Empty(Sfida.GetItems(filter))
        Assert.Empty(ClassificaPosizione.GetItems(filter))
        Assert.Empty(Coppia.GetItems(filter))
        Assert.Empty(Partecipante.GetItems(filter))
    End Sub

End Class
