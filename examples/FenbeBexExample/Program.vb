Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Threading
Imports MySql.Data.MySqlClient
Imports FenbeBex

' FenbeBex's tournaments from start to standings, as the tournament site and the game server call
' them, against the MariaDB of db/start.sh (read through CalmeTec's ApplicationSettings.xml).
Module Program

    Private Const Punteggio As Integer = 9201
    Private ReadOnly Run As String = Guid.NewGuid().ToString("N").Substring(0, 5)

    ' The site's own rows that FenbeBex reads: a scoring table and the member accounts.
    Private Function Sql(ByVal text As String, ByVal ParamArray values() As Object) As Integer
        Using conn As MySqlConnection = New CalmeTec.MySQLConnection("").GetConn()
            Dim cmd As New MySqlCommand(text, conn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("?p" & i, values(i))
            Next
            cmd.ExecuteNonQuery()
            Return CInt(New MySqlCommand("Select LAST_INSERT_ID()", conn).ExecuteScalar())
        End Using
    End Function

    Sub Main()
        ' FenbeBex writes and reads its dates as day/month/year.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("it-IT")
        Sql("Delete from TblTorneoPunteggio where PunteggioID=?p0", Punteggio)
        For Each band As Integer() In New Integer()() {New Integer() {0, 0, 10, 10}, New Integer() {1, 50, 12, 8}, New Integer() {51, 9999, 15, 5}}
            Sql("Insert into TblTorneoPunteggio (PunteggioID, Nome, NMT, PunteggioValoreMin, PunteggioValoreMax, PunteggioVittoria, PunteggioSconfitta) " &
                "values (?p0, 'Esempio', 4, ?p1, ?p2, ?p3, ?p4)", Punteggio, band(0), band(1), band(2), band(3))
        Next
        Dim members As New List(Of String)
        Dim memberIDs As New List(Of Integer)
        For i As Integer = 1 To 10
            members.Add("giocatore" & i & "_" & Run)
            memberIDs.Add(Sql("Insert into aspnet_users (UserName, LoweredUserName) values (?p0, LOWER(?p0))", members.Last()))
        Next

        ' Fixed pairs: two MITCHELL rounds, then two DANESE rounds in groups of NCG pairs.
        Dim t As New Torneo
        t.Descrizione = "Coppie " & Run
        t.TorneoInizioData = Today.ToShortDateString()
        t.TurniNumero = 4
        t.NCG = 2
        t.NMT = Punteggio
        Dim torneoID As Integer = t.AddNew()
        Console.WriteLine("Torneo {0} '{1}', scoring table '{2}'", torneoID, t.Descrizione, Torneo.GetNMTNomeByPunteggioID(Punteggio))
        Dim pairs As New List(Of Coppia)
        For n As Integer = 1 To 5
            Dim c As New Coppia
            c.TorneoID = torneoID
            c.TurnoID = 1
            c.CoppiaNumerazione = n
            c.Partecipante1ID = AddPartecipante(torneoID, memberIDs(2 * n - 2))
            c.Partecipante2ID = AddPartecipante(torneoID, memberIDs(2 * n - 1))
            c.AddNew()
            pairs.Add(c)
        Next
        ' Pair 3 withdraws; NumeraCoppie moves the pairs after it down one number.
        Coppia.Delete(pairs(2).CoppiaID)
        Coppia.NumeraCoppie(torneoID, 4)
        Console.WriteLine("Pairs after pair 3 withdrew: " & String.Join(", ", Coppia.GetItems("TorneoID=" & torneoID, "CoppiaNumerazione").Select(Function(c) c.CoppiaNumerazione & " (" & c.Partecipante1ID & "+" & c.Partecipante2ID & ")")))

        AddTurno(torneoID, 1, Turno.Tipo.MITCHELL)
        TorneoClassifica.DefinisciPrimoTurno(torneoID)
        Play(torneoID, 1)
        AddTurno(torneoID, 2, Turno.Tipo.MITCHELL)
        TorneoClassifica.DefinisciProssimoTurno(TorneoClassifica.GetItem(torneoID))
        Play(torneoID, 2)
        For turnoID As Integer = 3 To 4
            AddTurno(torneoID, turnoID, Turno.Tipo.DANESE)
            TorneoClassifica.DefinisciProssimoTurno(TorneoClassifica.GetItem(torneoID))
            Play(torneoID, turnoID)
        Next
        Console.WriteLine("GetCoppiePunti: " & String.Join(", ", TorneoClassifica.GetCoppiePunti(Torneo.GetItem(torneoID)).Select(Function(p) p.Posizione & ". pair " & p.CoppiaNumero & " " & p.Punteggio & " VP")))
        Console.WriteLine("GetDTClassifica (by group, then VP):")
        For Each row As DataRow In TorneoClassifica.GetDTClassifica(torneoID).Rows
            Console.WriteLine("  group {0} pair {1} {2} - {3}: {4} VP, {5:+0;-0;0}", row("Girone"), row("CoppiaNumerazione"), row("UsernameI"), row("UsernameII"), row("VP"), row("Risultato"))
        Next
        Console.WriteLine("Torneo.IsCompleted: " & Torneo.IsCompleted(torneoID))

        ' One against all: new pairs are drawn for every round, and standings are by player.
        Dim uct As New Torneo
        uct.Descrizione = "Uno contro tutti " & Run
        uct.TorneoInizioData = Today.ToShortDateString()
        uct.TurniNumero = 2
        uct.NMT = Punteggio
        Dim uctID As Integer = uct.AddNew()
        Console.WriteLine("Torneo {0} '{1}'", uctID, uct.Descrizione)
        For i As Integer = 0 To 7
            AddPartecipante(uctID, memberIDs(i))
        Next
        For turnoID As Integer = 1 To 2
            AddTurno(uctID, turnoID, Turno.Tipo.UNOCONNTROTUTTI)
            TorneoClassifica.DefinisciTurnoUNOCONTROTUTTI(uctID, turnoID)
            Console.WriteLine("Round {0} pairs drawn by CalcolaCoppieUCT: {1}", turnoID, String.Join(", ", Coppia.GetItems("TorneoID=" & uctID & " and TurnoID=" & turnoID, "CoppiaNumerazione").Select(Function(c) c.CoppiaNumerazione & " (" & c.Partecipante1ID & "+" & c.Partecipante2ID & ")")))
            Play(uctID, turnoID)
            For Each p As Partecipante In Partecipante.GetItems("TorneoID=" & uctID)
                Partecipante.UpdateScores(p.PartecipanteID, uctID)
            Next
        Next
        Console.WriteLine("GetDTClassificaUCT: " & String.Join(", ", TorneoClassifica.GetDTClassificaUCT(uctID).Rows.Cast(Of DataRow)().Select(Function(r) r("Username") & " " & r("vp") & " VP")))

        Console.WriteLine("ArchiviaTorneo: " & TorneoTurnoClassifica.ArchiviaTorneo(uctID))
        Dim turni As DataTable = TorneoTurnoClassifica.GetClassificaTurni("TorneoID=" & uctID)
        Console.WriteLine("GetClassificaTurni: " & String.Join(", ", turni.DefaultView.Cast(Of DataRowView)().Select(Function(r) r("Username") & " " & r("Punteggio") & " VP in " & r("Turni") & " rounds")))
        Console.WriteLine("GetBestTurni (3 best): " & String.Join(", ", TorneoTurnoClassifica.GetBestTurni("TorneoID=" & uctID, 3, "Punteggio desc").Rows.Cast(Of DataRow)().Select(Function(r) "user " & r("UserID") & " round " & r("TurnoID") & " " & r("Punteggio") & " VP")))

        ' Players kept out of tournaments, and pairs kept apart at the tables.
        Dim ban As New TorneoBan
        ban.Username = members(9)
        ban.AddNew()
        Console.WriteLine("TorneoBan: {0} banned: {1}", members(9), TorneoBan.GetItems("Username='" & members(9) & "'").Count = 1)
        TorneoBan.Delete(ban.TorneoBanID)
        Dim black As New MatchBlackList
        black.Username1 = members(0)
        black.Username2 = members(1)
        black.FromData = Today.AddDays(-1).ToShortDateString()
        black.ToData = Today.AddDays(1).ToShortDateString()
        black.Room = "Burraco 1"
        black.AddNew()
        Console.WriteLine("MatchBlackList.CanTakePosition: in 'Burraco 1' {0}, in 'Burraco 2' {1}",
                          MatchBlackList.CanTakePosition(members(1), members(0), "Burraco 1"), MatchBlackList.CanTakePosition(members(1), members(0), "Burraco 2"))
        MatchBlackList.Delete(black.MatchBlackListID)
    End Sub

    Private Function AddPartecipante(ByVal torneoID As Integer, ByVal associatoID As Integer) As Integer
        Dim p As New Partecipante
        p.TorneoID = torneoID
        p.AssociatoID = associatoID
        Return p.AddNew()
    End Function

    Private Sub AddTurno(ByVal torneoID As Integer, ByVal turnoID As Integer, ByVal tipo As Turno.Tipo)
        Dim turno As New Turno
        turno.TurnoID = turnoID
        turno.TorneoID = torneoID
        turno.TurnoTipo = tipo
        turno.TurnoData = Today.ToShortDateString()
        turno.AddNew()
    End Sub

    ' What the game server does at the end of each match: results on the match, victory points and
    ' margins on both standings rows; then the round is closed.
    Private Sub Play(ByVal torneoID As Integer, ByVal turnoID As Integer)
        Dim turno As Turno = Turno.GetItem(turnoID, torneoID)
        Console.WriteLine("Round {0} ({1}):", turnoID, turno.TurnoTipo)
        For Each s As Sfida In turno.Sfide
            If s.Coppia2Numero = -1 Then
                Console.WriteLine("  table {0}: pair {1} has a bye", s.TavoloNumero, s.Coppia1Numero)
                Continue For
            End If
            s.Coppia1Risultato = 50 + 23 * ((s.Coppia1Numero * 3 + turnoID * 7) Mod 11)
            s.Coppia2Risultato = 50 + 19 * ((s.Coppia2Numero * 5 + turnoID * 3) Mod 13)
            s.Stato = Sfida.SfidaStato.Conclusa
            s.Update()
            s.CalcolaPunteggioSfida()
            For Each n As Integer In New Integer() {s.Coppia1Numero, s.Coppia2Numero}
                Dim cla As ClassificaPosizione = ClassificaPosizione.GetItem(torneoID, turnoID, n)
                Dim vinta As Boolean = (n = s.Sfida_Esito.CoppiaVincenteNumero)
                cla.Punteggio = If(vinta, s.Sfida_Esito.CoppiaVincentePunteggio, s.Sfida_Esito.CoppiaPerdentePunteggio)
                cla.Risultato = If(n = s.Coppia1Numero, 1, -1) * (s.Coppia1Risultato - s.Coppia2Risultato)
                cla.PartiteGiocate = 1
                cla.Update()
            Next
            Console.WriteLine("  table {0}{1}: pair {2} - pair {3}  {4}-{5}  VP {6}-{7}", s.TavoloNumero, If(s.Girone > 0, " (group " & s.Girone & ")", ""),
                              s.Coppia1Numero, s.Coppia2Numero, s.Coppia1Risultato, s.Coppia2Risultato,
                              ClassificaPosizione.GetItem(torneoID, turnoID, s.Coppia1Numero).Punteggio, ClassificaPosizione.GetItem(torneoID, turnoID, s.Coppia2Numero).Punteggio)
        Next
        turno.TurnoConcluso = Turno.TurnoStato.Concluso
        turno.Update()
    End Sub

End Module
