Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Threading
Imports System.Threading.Tasks
Imports MySql.Data.MySqlClient

' Sfida keeps one shared scoring view (dvPunti) that every loaded match filters: the test classes
' of this assembly run one by one.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The FenbeBex jobs that the example shows beyond FenbeBexTests: renumbering pairs, the MITCHELL
' and DANESE rounds after the first, one-against-all rounds with standings by player, the best
' archived rounds and bans. Standings rows are written directly with the victory points given.
Public Class TournamentRoundsTests

    Public Sub New()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("it-IT")
    End Sub

    Private Shared Function NewTorneo(ByVal participants As Integer, ByVal ncg As Integer) As Integer
        Dim t As New Torneo
        t.Descrizione = "Turni " & Guid.NewGuid().ToString("N").Substring(0, 8)
        t.TorneoInizioData = "01/03/2030"
        t.NCG = ncg
        Dim torneoID As Integer = t.AddNew()
        For i As Integer = 1 To participants
            Dim p As New Partecipante
            p.TorneoID = torneoID
            Using conn As MySqlConnection = New CalmeTec.MySQLConnection("").GetConn()
                Dim cmd As New MySqlCommand("Insert into aspnet_users (UserName, LoweredUserName) values (?n, LOWER(?n))", conn)
                cmd.Parameters.AddWithValue("?n", "tr" & Guid.NewGuid().ToString("N").Substring(0, 12))
                cmd.ExecuteNonQuery()
                p.AssociatoID = CInt(cmd.LastInsertedId)
            End Using
            p.AddNew()
        Next
        Return torneoID
    End Function

    ' Pairs 1..n of consecutive participants, round 1.
    Private Shared Sub AddPairs(ByVal torneoID As Integer, ByVal pairs As Integer)
        Dim ids As List(Of Integer) = Partecipante.GetItems("TorneoID=" & torneoID, "PartecipanteID").Select(Function(p) p.PartecipanteID).ToList()
        For n As Integer = 1 To pairs
            Dim c As New Coppia
            c.TorneoID = torneoID
            c.TurnoID = 1
            c.CoppiaNumerazione = n
            c.Partecipante1ID = ids(2 * n - 2)
            c.Partecipante2ID = ids(2 * n - 1)
            c.AddNew()
        Next
    End Sub

    Private Shared Sub AddTurno(ByVal torneoID As Integer, ByVal turnoID As Integer, ByVal tipo As Turno.Tipo)
        Dim turno As New Turno
        turno.TurnoID = turnoID
        turno.TorneoID = torneoID
        turno.TurnoTipo = tipo
        turno.TurnoData = "01/03/2030"
        turno.AddNew()
    End Sub

    ' Each pair's victory points and margin in a round, in the order pair 1, 2, ...
    Private Shared Sub Score(ByVal torneoID As Integer, ByVal turnoID As Integer, ByVal ParamArray vpAndMargin() As Integer)
        For i As Integer = 0 To vpAndMargin.Length - 1 Step 2
            Dim cla As ClassificaPosizione = ClassificaPosizione.GetItem(torneoID, turnoID, i \ 2 + 1)
            cla.Punteggio = vpAndMargin(i)
            cla.Risultato = vpAndMargin(i + 1)
            cla.Update()
        Next
    End Sub

    Private Shared Function Tables(ByVal torneoID As Integer, ByVal turnoID As Integer) As String()
        Return Turno.GetItem(turnoID, torneoID).Sfide.Select(Function(s) s.Coppia1Numero & "-" & s.Coppia2Numero & " g" & s.Girone).ToArray()
    End Function

    <Fact>
    Public Sub NumeraCoppieClosesAndOpensGaps()
        Dim torneoID As Integer = NewTorneo(6, 0)
        AddPairs(torneoID, 3)
        Coppia.Delete(Coppia.GetItems("TorneoID=" & torneoID & " and CoppiaNumerazione=2")(0).CoppiaID)
        Coppia.NumeraCoppie(torneoID, 3)
        Assert.Equal(New Integer() {1, 2}, Coppia.GetItems("TorneoID=" & torneoID, "CoppiaNumerazione").Select(Function(c) c.CoppiaNumerazione))
        Coppia.NumeraCoppie(torneoID, 2, True)
        Assert.Equal(New Integer() {1, 3}, Coppia.GetItems("TorneoID=" & torneoID, "CoppiaNumerazione").Select(Function(c) c.CoppiaNumerazione))
    End Sub

    <Fact>
    Public Sub MitchellRotatesThenDaneseSeatsByStandingsInGroups()
        Dim torneoID As Integer = NewTorneo(8, 2)
        AddPairs(torneoID, 4)
        AddTurno(torneoID, 1, Turno.Tipo.MITCHELL)
        TorneoClassifica.DefinisciPrimoTurno(torneoID)
        Score(torneoID, 1, 5, -40, 15, 40, 15, 60, 5, -60)

        AddTurno(torneoID, 2, Turno.Tipo.MITCHELL)
        TorneoClassifica.DefinisciProssimoTurno(TorneoClassifica.GetItem(torneoID))
        Assert.Equal(New String() {"1-4 g0", "3-2 g0"}, Tables(torneoID, 2))
        Score(torneoID, 2, 15, 70, 10, 0, 10, 0, 5, -70)

        ' Totals 20, 25 (+40), 25 (+60), 10: ranks 3, 2, 1, 4 make groups {3, 2} and {1, 4}.
        AddTurno(torneoID, 3, Turno.Tipo.DANESE)
        TorneoClassifica.DefinisciProssimoTurno(TorneoClassifica.GetItem(torneoID))
        Assert.Equal(New String() {"3-2 g1", "1-4 g2"}, Tables(torneoID, 3))
        Assert.Equal(New Integer() {3, 2, 1, 4}, TorneoClassifica.GetCoppiePunti(Torneo.GetItem(torneoID), 2).Select(Function(p) p.CoppiaNumero))
        Score(torneoID, 3, 5, -5, 15, 50, 5, -50, 15, 5)

        ' Groups stay: 2 (40) now leads 3 (30); 1 (25, +25) leads 4 (25, -125) by margin.
        AddTurno(torneoID, 4, Turno.Tipo.DANESE)
        TorneoClassifica.DefinisciProssimoTurno(TorneoClassifica.GetItem(torneoID))
        Assert.Equal(New String() {"2-3 g1", "1-4 g2"}, Tables(torneoID, 4))
    End Sub

    <Fact>
    Public Sub OneAgainstAllDrawsPairsAndRanksPlayers()
        Dim torneoID As Integer = NewTorneo(8, 0)
        AddTurno(torneoID, 1, Turno.Tipo.UNOCONNTROTUTTI)
        TorneoClassifica.DefinisciTurnoUNOCONTROTUTTI(torneoID, 1)

        Dim pairs As Collection(Of Coppia) = Coppia.GetItems("TorneoID=" & torneoID & " and TurnoID=1", "CoppiaNumerazione")
        Assert.Equal(New Integer() {1, 2, 3, 4}, pairs.Select(Function(c) c.CoppiaNumerazione))
        Dim seated As IEnumerable(Of Integer) = pairs.SelectMany(Function(c) New Integer() {c.Partecipante1ID, c.Partecipante2ID})
        Assert.Equal(Partecipante.GetItems("TorneoID=" & torneoID, "PartecipanteID").Select(Function(p) p.PartecipanteID), seated.OrderBy(Function(id) id))
        Dim seats() As String = Tables(torneoID, 1)
        Assert.Equal(2, seats.Length)
        Assert.Equal("1234", String.Concat(seats.SelectMany(Function(t) t.Substring(0, 3).Split("-"c)).OrderBy(Function(n) n)))

        Score(torneoID, 1, 15, 90, 5, -90, 12, 30, 8, -30)
        For Each p As Partecipante In Partecipante.GetItems("TorneoID=" & torneoID)
            Partecipante.UpdateScores(p.PartecipanteID, torneoID)
        Next
        Dim standings As DataTable = TorneoClassifica.GetDTClassificaUCT(torneoID)
        Assert.Equal(New Integer() {15, 15, 12, 12, 8, 8, 5, 5}, standings.Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("vp"))))

        TorneoTurnoClassifica.ArchiviaTorneo(torneoID)
        Dim best As DataTable = TorneoTurnoClassifica.GetBestTurni("TorneoID=" & torneoID, 3, "Punteggio")
        Assert.Equal(New Integer() {12, 15, 15}, best.Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("Punteggio"))))

        ' Six players, or seven with one left unpaired, make three pairs: one table, and the third
        ' pair waits for the next round.
        For Each players As Integer In New Integer() {6, 7}
            Dim oddID As Integer = NewTorneo(players, 0)
            AddTurno(oddID, 1, Turno.Tipo.UNOCONNTROTUTTI)
            Assert.True(Task.Run(Sub() TorneoClassifica.DefinisciTurnoUNOCONTROTUTTI(oddID, 1)).Wait(TimeSpan.FromSeconds(30)))
            Assert.Equal(3, Coppia.GetItems("TorneoID=" & oddID & " and TurnoID=1").Count)
            Assert.Single(Tables(oddID, 1))
        Next
    End Sub

    <Fact>
    Public Sub BannedPlayersAreListedUntilDeleted()
        Dim ban As New TorneoBan
        ban.Username = "ban" & Guid.NewGuid().ToString("N").Substring(0, 12)
        Assert.True(ban.AddNew() > 0)
        Assert.Equal(ban.TorneoBanID, TorneoBan.GetItems("Username='" & ban.Username & "'").Single().TorneoBanID)
        TorneoBan.Delete(ban.TorneoBanID)
        Assert.Empty(TorneoBan.GetItems("Username='" & ban.Username & "'"))
    End Sub

End Class
