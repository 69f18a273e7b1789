using System;
using Xunit;

namespace Ixlarix.LorraNor.Server.Tests
{
    /// <summary>
    /// Suspended and stored matches, a lost connection and abandons against LorraNorServer.exe,
    /// each player a ClientHost process that sends each request and poll answer through the game's
    /// client match, as the table window sends them.
    /// </summary>
    public class StoredMatchTests
    {
        static readonly string[] Names = { "SosAnna", "SosBruno" };

        /// <summary>
        /// Two members seated at a new table of the game in Azzurra, the hand dealt; the test then
        /// runs with the server and both clients; their stored matches are removed after.
        /// </summary>
        static void Dealt(string table, Action<Server, Host[]> test)
        {
            Host[] p = new Host[2];
            try
            {
                foreach (string name in Names)
                    ClearMatches(Db.AddMember(name, "secret", 1), name);
                using (Server server = new Server())
                {
                    try
                    {
                        for (int i = 0; i < 2; i++)
                        {
                            p[i] = server.Client(Names[i], "secret");
                            p[i].Expect("ready");
                            p[i].Send("join Azzurra");
                            p[i].Expect("in Azzurra");
                        }
                        p[0].Send("create Azzurra " + table);
                        p[1].Expect("table Azzurra");
                        p[0].Expect("table Azzurra");
                        p[0].Send("sit Azzurra T1 Nord");
                        p[0].Expect("seatresult Libero");
                        p[1].Send("sit Azzurra T1 Est");
                        p[1].Expect("seatresult Libero");
                        p[0].Send("ready");
                        p[1].Send("ready");
                        p[0].Expect("started");
                        if (table.Contains("Burraco"))
                            (p[0].Expect("dealer ").EndsWith(Names[0]) ? p[0] : p[1]).Send("start");
                        dealt = new string[] { p[0].Expect("cards "), p[1].Expect("cards ") };
                        test(server, p);
                    }
                    finally
                    {
                        foreach (Host host in p)
                            if (host != null)
                                host.Dispose();
                    }
                }
            }
            finally
            {
                foreach (string name in Names)
                {
                    object id = Db.Sql("SELECT UserId FROM aspnet_users WHERE LoweredUserName = ?lowered", "?lowered", name.ToLower());
                    if (id != null)
                        ClearMatches(Convert.ToInt32(id), name);
                    Db.RemoveMember(name);
                }
            }
        }

        static string[] dealt;

        static void ClearMatches(int userId, string name)
        {
            Db.Sql("DELETE FROM `match` WHERE MatchID IN (SELECT MatchID FROM playersinmatch WHERE UserId = ?id)", "?id", userId);
            Db.Sql("DELETE FROM playersinmatch WHERE UserId = ?id", "?id", userId);
            Db.Sql("DELETE FROM TblUserLeavedMatch WHERE UserId = ?name", "?name", name);
            Db.Sql("DELETE FROM TblLocalStats WHERE Username = ?name", "?name", name);
        }

        /// <summary>
        /// The poll line's code for the answer whose text starts with the given words.
        /// </summary>
        static string Answer(string poll, string words)
        {
            foreach (string answer in poll.Split(' '))
                if (answer.Contains("=" + words.Replace(' ', '_')))
                    return answer.Substring(0, answer.IndexOf('='));
            throw new Exception("no answer \"" + words + "\" in " + poll);
        }

        /// <summary>
        /// One player asks to suspend, the other allows it: the match is stored with its players and
        /// seats, and listed among the player's suspended matches.
        /// </summary>
        [Theory]
        [InlineData("T1 Burraco TwoPlayer DueSet True")]
        [InlineData("T1 Tressette TwoPlayer To31 True")]
        [InlineData("T1 Scopone TwoPlayer To21 True")]
        public void AMatchIsSuspendedOnConsentAndStored(string table)
        {
            Dealt(table, (server, p) =>
            {
                p[0].Send("suspend");
                p[1].Send("answer " + Answer(p[1].Expect("poll "), "Consenti"));
                p[0].Expect("suspension allowed");
                p[1].Expect("suspended");
                p[0].Send("stored Azzurra");
                Assert.EndsWith(":T1:TwoPlayer:" + table.Split(' ')[3] + ":Nord:SosAnna/SosBruno", p[0].Expect("stored "));
            });
        }

        [Fact]
        public void ASuspensionIsRefused()
        {
            Dealt("T1 Burraco TwoPlayer DueSet True", (server, p) =>
            {
                p[0].Send("suspend");
                p[1].Send("answer " + Answer(p[1].Expect("poll "), "Rifiuta"));
                p[0].Expect("suspension refused");
                p[1].Expect("pollresult 7 ");
                p[0].Send("stored Azzurra");
                p[0].Expect("stored ");
            });
        }

        /// <summary>
        /// A suspended Burraco match (the one game ResumeStoredMatch creates) is taken again from the
        /// list by the same players in their seats, each with the hand it held, and can be left.
        /// </summary>
        [Fact]
        public void AStoredMatchIsResumed()
        {
            Dealt("T1 Burraco TwoPlayer DueSet True", (server, p) =>
            {
                p[0].Send("suspend");
                p[1].Send("answer " + Answer(p[1].Expect("poll "), "Consenti"));
                p[1].Expect("suspended");
                p[0].Send("leavetable");
                p[1].Send("leavetable");
                p[0].Send("stored Azzurra");
                string stored = p[0].Expect("stored ");
                p[0].Send("resume Azzurra " + stored.Split(' ', ':')[1]);
                p[1].Expect("table Azzurra T1 Burraco TwoPlayer DueSet True");
                p[0].Send("sit Azzurra T1 Nord");
                p[0].Expect("seatresult Libero");
                p[1].Send("sit Azzurra T1 Est");
                p[1].Expect("seatresult Libero");
                p[1].Send("substitute");
                Assert.Equal(dealt[1].Substring(6), p[1].Expect("hand ").Substring(5));
                p[1].Send("leavetable");
                // the room sees the seat freed: taken, left, taken again on resuming and left again
                for (int i = 0; i < 4; i++)
                    p[0].Expect("seat Azzurra " + Names[1] + " Est");
            });
        }

        /// <summary>
        /// A player whose connection drops in a match logs in again: the login asks for the match it
        /// lost and gets the report of what happened meanwhile, and the player takes its seat again.
        /// </summary>
        [Fact]
        public void ALostPlayerTakesItsSeatAgain()
        {
            Dealt("T1 Burraco TwoPlayer DueSet True", (server, p) =>
            {
                p[0].Expect("seat Azzurra SosBruno Est");
                p[1].Kill();
                // the seat left, as the tables list shows it
                p[0].Expect("seat Azzurra SosBruno Est");
                Db.Sql("INSERT INTO TblLocalStats (Username, LocalStats) VALUES (?name, 'SosAnna ha atteso')", "?name", Names[1]);
                p[1] = server.Client(Names[1], "secret");
                p[1].Expect("ready");
                p[1].Send("leaved");
                Assert.NotEqual("leavedmatch " + Guid.Empty + " 0", p[1].Expect("leavedmatch "));
                p[1].Expect("report SosAnna ha atteso");
                p[1].Send("join Azzurra");
                p[1].Send("rejoin Azzurra");
                p[1].Expect("seatresult Libero");
                p[1].Send("substitute");
                Assert.Equal(dealt[1].Substring(6), p[1].Expect("hand ").Substring(5));
            });
        }

        /// <summary>
        /// An abandon asked and allowed; a technical abandon asked and allowed by both.
        /// </summary>
        [Fact]
        public void AnAbandonIsAskedAndAllowed()
        {
            Dealt("T1 Burraco TwoPlayer DueSet True", (server, p) =>
            {
                p[0].Send("abandon");
                p[1].Send("answer " + Answer(p[1].Expect("poll "), "Consenti abbandono"));
                p[0].Expect("abandon allowed");
                p[1].Expect("pollresult ");
                p[1].Send("technical");
                foreach (Host host in p)
                    host.Send("answer " + Answer(host.Expect("poll "), "Consenti abbandono tecnico"));
                p[1].Expect("technical allowed");
            });
        }

        /// <summary>
        /// A player who leaves a match with no reason is refused the seat of the next table.
        /// </summary>
        [Fact]
        public void AnAbandonWithNoReasonBansTheNextSeat()
        {
            Dealt("T1 Burraco TwoPlayer DueSet True", (server, p) =>
            {
                p[0].Send("noreason");
                p[0].Send("leavetable");
                p[0].Send("create Azzurra T2 Burraco TwoPlayer DueSet True");
                p[0].Expect("table Azzurra T2");
                p[0].Send("sit Azzurra T2 Nord");
                p[0].Expect("seatresult Banned");
            });
        }
    }
}
