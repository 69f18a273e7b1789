using System;
using System.Collections.Generic;
using FenbeBex;
using Xunit;

namespace Ixlarix.LorraNor.Server.Tests
{
    /// <summary>
    /// A tournament made through FenbeBex (as examples/FenbeBexExample makes it) and run by
    /// LorraNorServer.exe: the administrator's commands 70 and 71, the players called to their
    /// seats in the room "Torneo", the matches scored into FenbeBex and the standings (1030).
    /// </summary>
    public class TorneoTests
    {
        static readonly string[] Names = { "TorAnna", "TorBruno", "TorCarlo", "TorDora", "TorEzio" };
        /// <summary>
        /// Runs a test with the server, a tournament of the first four members and the first count
        /// members logged in and in the room "Torneo"; the tournament is deleted after.
        /// </summary>
        static void InTorneo(Turno.Tipo tipo, int durata, int count, Action<int, Host[]> test)
        {
            Host[] hosts = new Host[count];
            int torneoID = 0;
            try
            {
                int[] members = new int[Names.Length];
                for (int i = 0; i < Names.Length; i++)
                    members[i] = Db.AddMember(Names[i], "secret", 1);
                torneoID = Tournament.Make(tipo, durata, new int[] { members[0], members[1], members[2], members[3] });
                using (Server server = new Server())
                {
                    try
                    {
                        for (int i = 0; i < count; i++)
                        {
                            hosts[i] = server.Client(Names[i], "secret");
                            hosts[i].Expect("ready");
                            hosts[i].Send("join Torneo");
                            hosts[i].Expect("in Torneo");
                        }
                        test(torneoID, hosts);
                    }
                    finally
                    {
                        foreach (Host host in hosts)
                            if (host != null)
                                host.Dispose();
                    }
                }
            }
            finally
            {
                if (torneoID > 0)
                    Torneo.Delete(torneoID);
                foreach (string name in Names)
                    Db.RemoveMember(name);
            }
        }

        /// <summary>
        /// The round's table in the room "Torneo", each player called to his seat and seated (the
        /// match's first pair Nord-Sud, the second Est-Ovest): a pairs tournament's MITCHELL and
        /// DANESE rounds, and a one-against-all one, whose pairs FenbeBex draws for the round.
        /// </summary>
        [Theory]
        [InlineData(Turno.Tipo.MITCHELL)]
        [InlineData(Turno.Tipo.DANESE)]
        [InlineData(Turno.Tipo.UNOCONNTROTUTTI)]
        public void TheRoundStartsWithEachPlayerSeatedAtHisTable(Turno.Tipo tipo)
        {
            InTorneo(tipo, 600, 5, (torneoID, p) =>
            {
                p[4].Send("torneo " + torneoID);
                p[4].Expect("torneo 1 ");
                int round = tipo == Turno.Tipo.DANESE ? 2 : 1, ramo = tipo == Turno.Tipo.UNOCONNTROTUTTI ? 1 : 0;
                Sfida sfida = Turno.GetItem(round, torneoID).Sfide[0];
                Coppia[] pairs = { Coppia.GetCoppiaCognomiClass(torneoID, sfida.Coppia1Numero, ramo)[0], Coppia.GetCoppiaCognomiClass(torneoID, sfida.Coppia2Numero, ramo)[0] };
                string[] seats = { "Nord", "Sud", "Est", "Ovest" };
                string[] players = { pairs[0].UsernameI, pairs[0].UsernameII, pairs[1].UsernameI, pairs[1].UsernameII };
                for (int i = 0; i < 4; i++)
                {
                    Host player = p[Array.IndexOf(Names, players[i])];
                    Assert.EndsWith(" 1 " + seats[i], player.Expect("called Tavolo N"));
                    player.Expect("seatresult Libero");
                }
                Assert.Equal(Sfida.SfidaStato.InCorso, Turno.GetItem(round, torneoID).Sfide[0].Stato);
            });
        }

        [Fact]
        public void AnAbsentPlayerStopsTheRoundAndIsRemoved()
        {
            // Dora is not in the room: the round does not start; removed, she leaves the
            // tournament, and its round and pairs are deleted with the tournament open again
            InTorneo(Turno.Tipo.MITCHELL, 600, 3, (torneoID, p) =>
            {
                p[2].Send("torneo " + torneoID);
                p[2].Expect("torneo 4 1 TorDora");
                p[2].Send("assenti " + torneoID + " False");
                p[2].Expect("assenti 4 TorDora");
                Assert.Equal(3, Partecipante.GetItems("TorneoID=" + torneoID).Count);
                Assert.Empty(Turno.GetItems("TorneoID=" + torneoID));
                Assert.Empty(Coppia.GetItems("TorneoID=" + torneoID));
                Assert.Equal(FenbeBex.Types.TorneoStato.Aperto, Torneo.GetItem(torneoID).Stato);
            });
        }

        /// <summary>
        /// The match blacklist keeps Carlo from Anna's table in a room, but not from the
        /// tournament's table that the round gives them (ServerMatch.CanTakePositionInMatch). No
        /// code of the servers reads TorneoBan: a ban keeps a player out of the tournaments the
        /// site lets him enter, not out of the game server.
        /// </summary>
        [Fact]
        public void TheMatchBlacklistKeepsAPlayerFromATableButNotFromTheTournaments()
        {
            MatchBlackList black = new MatchBlackList();
            black.Username1 = "TorAnna";
            black.Username2 = "TorCarlo";
            black.FromData = DateTime.Today.AddDays(-1).ToShortDateString();
            black.ToData = DateTime.Today.AddDays(1).ToShortDateString();
            black.Room = "tutte";
            black.AddNew();
            try
            {
                InTorneo(Turno.Tipo.MITCHELL, 600, 4, (torneoID, p) =>
                {
                    p[0].Send("join Azzurra");
                    p[2].Send("join Azzurra");
                    p[0].Send("create Azzurra T1 Burraco FourPlayer DueSet True");
                    p[2].Expect("table Azzurra T1");
                    p[0].Send("sit Azzurra T1 Nord");
                    p[0].Expect("seatresult Libero");
                    p[2].Send("sit Azzurra T1 Est");
                    p[2].Expect("seatresult Blacked");
                    p[3].Send("torneo " + torneoID);
                    p[3].Expect("torneo 1 ");
                    p[0].Expect("called Tavolo N");
                    p[2].Expect("called Tavolo N");
                    p[0].Expect("seatresult Libero");
                    p[2].Expect("seatresult Libero");
                });
            }
            finally
            {
                MatchBlackList.Delete(black.MatchBlackListID);
            }
        }

        /// <summary>
        /// Mend: the standings went out as a command, which the client's room ignores.
        /// </summary>
        [Fact]
        public void TheMatchIsScoredIntoTheTournamentAndTheStandingsSentToTheRoom()
        {
            // a round of one second: six discards after it the match ends (ServerMatch.CheckLastTurn);
            // each player draws and discards his first card
            InTorneo(Turno.Tipo.MITCHELL, 1, 5, (torneoID, p) =>
            {
                p[4].Send("torneo " + torneoID);
                for (int i = 0; i < 4; i++)
                    p[i].Expect("seatresult Libero");
                Tournament.Play(p, Names);
                string standings = p[4].Expect("standings ");
                for (int i = 0; i < 4; i++)
                    Assert.Equal(standings, p[i].Expect("standings "));
                Sfida sfida = Turno.GetItem(1, torneoID).Sfide[0];
                Assert.Equal(Sfida.SfidaStato.Conclusa, sfida.Stato);
                int vp1 = ClassificaPosizione.GetItem(torneoID, 1, 1).Punteggio, vp2 = ClassificaPosizione.GetItem(torneoID, 1, 2).Punteggio;
                Assert.Equal(20, vp1 + vp2);
                Assert.Contains("coppia=\"TorAnna-TorBruno\" pg=\"1\" vp=\"" + vp1 + "\"", standings);
                Assert.Equal(Turno.TurnoStato.Concluso, Turno.GetItem(1, torneoID).TurnoConcluso);
            });
        }
    }
}
