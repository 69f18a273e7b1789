using System;
using System.Reflection;
using System.Windows.Forms;
using Ixlarix.GameManagement;
using Ixlarix.GameManagement.Client;
using Ixlarix.GameManagement.Types;
using Ixlarix.LorraNor.ClientApplication;
using Ixlarix.LorraNor.ClientApplication.Controls;
using Ixlarix.LorraNor.Server.Tests;
using ServerHost = Ixlarix.LorraNor.Server.Tests.Server;
using Xunit;

namespace Ixlarix.LorraNor.ClientApplication.Tests
{
    /// <summary>
    /// In the main window: suspended matches listed and resumed, the match lost with the
    /// connection offered at the next login, a table's poll answered, the site's pages of the
    /// played matches. The other players are ClientHost processes.
    /// </summary>
    public class StoredMatchWindowTests : IDisposable
    {
        const string Anna = "SosWAnna", Bruno = "SosWBruno", Password = "segreta";
        readonly ServerHost server;

        public StoredMatchWindowTests()
        {
            foreach (string name in new string[] { Anna, Bruno })
                Clear(Db.AddMember(name, Password, 1), name);
            server = new ServerHost();
            Ui.NewProfile();
            GameServer.SetPort(server.Port);
        }

        public void Dispose()
        {
            server.Dispose();
            foreach (string name in new string[] { Anna, Bruno })
            {
                object id = Db.Sql("SELECT UserId FROM aspnet_users WHERE LoweredUserName = ?lowered", "?lowered", name.ToLower());
                if (id != null)
                    Clear(Convert.ToInt32(id), name);
                Db.RemoveMember(name);
            }
        }

        internal static void Clear(int userId, string name)
        {
            Db.Sql("DELETE FROM `match` WHERE MatchID IN (SELECT MatchID FROM playersinmatch WHERE UserId = ?id)", "?id", userId);
            Db.Sql("DELETE FROM playersinmatch WHERE UserId = ?id", "?id", userId);
            Db.Sql("DELETE FROM TblUserLeavedMatch WHERE UserId = ?name", "?name", name);
            Db.Sql("DELETE FROM TblLocalStats WHERE Username = ?name", "?name", name);
        }

        Host Client(string name)
        {
            Host host = server.Client(name, Password);
            host.Expect("ready");
            host.Send("join Azzurra");
            host.Expect("in Azzurra");
            return host;
        }

        /// <summary>
        /// Both players at a Burraco table of Azzurra, Anna Nord and Bruno Est, the hand dealt.
        /// </summary>
        static void Deal(Host anna, Host bruno)
        {
            anna.Send("create Azzurra T1 Burraco TwoPlayer DueSet True");
            bruno.Expect("table Azzurra T1");
            anna.Send("sit Azzurra T1 Nord");
            anna.Expect("seatresult Libero");
            bruno.Send("sit Azzurra T1 Est");
            bruno.Expect("seatresult Libero");
            anna.Expect("seated " + Bruno + " Est");
            anna.Send("ready");
            bruno.Send("ready");
            (anna.Expect("dealer ").EndsWith(Anna) ? anna : bruno).Send("start");
            anna.Expect("cards ");
            bruno.Expect("cards ");
        }

        /// <summary>
        /// A seat button of the stored row of the tables list pressed, as its grid raises it.
        /// </summary>
        static void ClickStored(LorraNorMainWnd window, int column)
        {
            Control list = Ui.Field<Control>(window, "tablesListView");
            XPTable.Models.Row stored = null;
            foreach (XPTable.Models.Row row in Ui.Field<XPTable.Models.TableModel>(list, "tblModelTables").Rows)
                if ((int)row.Cells[0].Tag != -1)
                    stored = row;
            list.GetType().GetMethod("OnCellButtonClicked", BindingFlags.NonPublic | BindingFlags.Instance)
                .Invoke(list, new object[] { null, new XPTable.Events.CellButtonEventArgs(stored.Cells[column], column) });
        }

        /// <summary>
        /// "Partite sospese" lists the user's suspended match in the tables list, each name under
        /// its seat (mend: the stored row lacked the lock cell, so the names stood one column to
        /// the left); the user's own seat resumes it, and the table is in every client's list.
        /// </summary>
        [Fact]
        public void SuspendedMatchesAreListedAndResumed()
        {
            using (Host anna = Client(Anna))
            using (Host bruno = Client(Bruno))
            {
                Deal(anna, bruno);
                anna.Send("suspend");
                bruno.Expect("poll ");
                bruno.Send("answer 6");
                bruno.Expect("suspended");
                anna.Send("quit");
                anna.Expect("bye");
                bruno.Send("leavetable");
                Ui.Run(ui =>
                {
                    LorraNorMainWnd window = OnlineTests.LogIn(ui, Anna, Password);
                    try
                    {
                        OnlineTests.Item(window, "retrieveStoredMatchesToolStripButton").PerformClick();
                        string rows = OnlineTests.Rows(window, "tablesListView");
                        Assert.Contains("| |" + Anna + "|" + Bruno + "|||Osserva|", rows);
                        ClickStored(window, TablesListView.BUTTON_NORTH);
                        bruno.Expect("table Azzurra T1 Burraco TwoPlayer DueSet True");
                        OnlineTests.Until(() => OnlineTests.Rows(window, "tablesListView").Contains("T1 \r\n2 set"));
                        // the user's seat taken again, the table window with the hand held there
                        OnlineTests.Until(() => Application.OpenForms["BurracoTableWindow"] != null);
                        Assert.Equal(11, Ui.Field<System.Collections.Generic.List<Card>>(Application.OpenForms["BurracoTableWindow"], "handCards").Count);
                    }
                    finally
                    {
                        OnlineTests.Item(window, "mnuFileDisconnect").PerformClick();
                    }
                });
            }
        }

        /// <summary>
        /// A user whose connection dropped in a match logs in again: the window offers the match,
        /// takes the seat again with the hand the user held, and shows the report of what happened
        /// meanwhile in the main chat.
        /// </summary>
        [Fact]
        public void TheMatchLostWithTheConnectionIsOfferedAtTheNextLogin()
        {
            using (Host anna = Client(Anna))
            {
                Host bruno = Client(Bruno);
                Deal(anna, bruno);
                bruno.Kill();
                Db.Sql("INSERT INTO TblLocalStats (Username, LocalStats) VALUES (?name, 'il tavolo ha atteso')", "?name", Bruno);
                Ui.Run(ui =>
                {
                    LorraNorMainWnd window = ui.Start(true);
                    OnlineTests.ExpectLogin(ui, Bruno, Password);
                    ui.Expect(form => form.Text == "Partita interrotta", form => Ui.PressText(form, "Yes"));
                    try
                    {
                        OnlineTests.Item(window, "mnuFileConnect").PerformClick();
                        ui.Wait();
                        anna.Expect("seated " + Bruno + " Est");
                        OnlineTests.Until(() => Application.OpenForms["BurracoTableWindow"] != null);
                        // the table as the server holds it: the stack after the deal, the discard (mend: a full stack, no discard)
                        ClientMatch match = Ui.Field<ClientMatch>(Application.OpenForms["BurracoTableWindow"], "match");
                        Assert.Equal(63, match.PlayingCardStackNumber);
                        Assert.Equal(1, match.DiscardCardSet.NumberOfCards);
                        // the main chat's system messages (its events document)
                        Control chat = Ui.Field<Control>(window, "chatPanelMain");
                        OnlineTests.Until(() => Ui.Field<System.Xml.XmlDocument>(chat, "documentEvent").OuterXml.Contains("il tavolo ha atteso"));
                    }
                    finally
                    {
                        OnlineTests.Item(window, "mnuFileDisconnect").PerformClick();
                    }
                });
            }
        }

        /// <summary>
        /// "Sospendi" in the table window, allowed by the other player: the match is stored with
        /// its seats and the table window closes.
        /// </summary>
        [Fact]
        public void ASuspensionAskedFromTheTableWindowStoresTheMatch()
        {
            using (Host bruno = Client(Bruno))
            {
                bruno.Send("create Azzurra T1 Burraco TwoPlayer DueSet True");
                bruno.Send("sit Azzurra T1 Est");
                bruno.Expect("seatresult Libero");
                Ui.Run(ui =>
                {
                    LorraNorMainWnd window = OnlineTests.LogIn(ui, Anna, Password);
                    // no sounds (no Sounds folder beside the test runner)
                    LorraNorConfiguration.StartSetSoundEnabled = LorraNorConfiguration.YourTurnSoundEnabled = false;
                    try
                    {
                        OnlineTests.Call(window, "PlayAt", Ui.Field<ClientMatchChannel>(window, "currentChannel").GetMatchId("T1"), TablesListView.BUTTON_NORTH);
                        Form table = Application.OpenForms["BurracoTableWindow"];
                        OnlineTests.Call(table, "btnReady_Click", null, EventArgs.Empty);
                        bruno.Send("ready");
                        if (TableTests.Expect(bruno, "dealer ").EndsWith(Anna))
                        {
                            OnlineTests.Until(() => Ui.Field<Button>(table, "btnStart").Enabled);
                            OnlineTests.Call(table, "btnStart_Click", null, EventArgs.Empty);
                        }
                        else
                            bruno.Send("start");
                        TableTests.Expect(bruno, "cards ");
                        OnlineTests.Call(table, "btnSuspend_Click", null, EventArgs.Empty);
                        TableTests.Expect(bruno, "poll 6=Consenti_sospensione");
                        bruno.Send("answer 6");
                        OnlineTests.Until(() => Application.OpenForms["BurracoTableWindow"] == null);
                        Assert.Equal("T1", Db.Sql("SELECT m.MatchName FROM `match` m JOIN playersinmatch p ON p.MatchID = m.MatchID JOIN aspnet_users u ON u.UserId = p.UserId WHERE u.LoweredUserName = ?name", "?name", Anna.ToLower()));
                    }
                    finally
                    {
                        OnlineTests.Item(window, "mnuFileDisconnect").PerformClick();
                    }
                });
            }
        }

        /// <summary>
        /// The Tressette and Scopone table window: the other player's request to suspend answered
        /// in the main window's poll (refused), then "Sospendi" allowed by the other player: the
        /// match is stored and the table window closes.
        /// </summary>
        [Theory]
        [InlineData("Tressette", "TwoPlayer To31")]
        [InlineData("Scopone", "TwoPlayer To21")]
        public void ATressetteOrScoponeMatchIsSuspendedFromTheTableWindow(string room, string table)
        {
            using (Host bruno = server.Client(Bruno, Password))
            {
                bruno.Expect("ready");
                bruno.Send("join " + room);
                bruno.Expect("in " + room);
                Ui.Run(ui =>
                {
                    LorraNorMainWnd window = OnlineTests.LogIn(ui, Anna, Password);
                    // no sounds (no Sounds folder beside the test runner)
                    LorraNorConfiguration.StartSetSoundEnabled = LorraNorConfiguration.YourTurnSoundEnabled = false;
                    try
                    {
                        OnlineTests.JoinRoom(window, room);
                        bruno.Send("create " + room + " T1 " + room + " " + table + " True");
                        bruno.Send("sit " + room + " T1 Est");
                        TableTests.Expect(bruno, "seatresult Libero");
                        Guid matchId = Guid.Empty;
                        OnlineTests.Until(() => (matchId = Ui.Field<TablesListView>(window, "tablesListView").FindUserInTables(Bruno)) != Guid.Empty);
                        OnlineTests.Call(window, "PlayAt", matchId, TablesListView.BUTTON_NORTH);
                        OnlineTests.Until(() => Application.OpenForms["TressetteTableWindow"] != null);
                        Form tableWindow = Application.OpenForms["TressetteTableWindow"];
                        // the member form of the start, left to the finalizer, would now turn off Mono's
                        // browsers, and the poll's dialog could not disable the table window's chat
                        GC.Collect();
                        GC.WaitForPendingFinalizers();
                        OnlineTests.Call(tableWindow, "OnReadyClick", null, EventArgs.Empty);
                        bruno.Send("ready");
                        TableTests.Expect(bruno, "cards ");
                        ui.Expect(form => form.Text == "Sondaggio", form => Ui.Press(form, "btnPoll7"));
                        bruno.Send("suspend");
                        ui.Wait();
                        TableTests.Expect(bruno, "suspension refused");
                        OnlineTests.Call(tableWindow, "OnSuspendClick", null, EventArgs.Empty);
                        TableTests.Expect(bruno, "poll 6=Consenti_sospensione");
                        bruno.Send("answer 6");
                        OnlineTests.Until(() => Application.OpenForms["TressetteTableWindow"] == null);
                        Assert.Equal("T1", Db.Sql("SELECT m.MatchName FROM `match` m JOIN playersinmatch p ON p.MatchID = m.MatchID JOIN aspnet_users u ON u.UserId = p.UserId WHERE u.LoweredUserName = ?name", "?name", Anna.ToLower()));
                    }
                    finally
                    {
                        OnlineTests.Item(window, "mnuFileDisconnect").PerformClick();
                    }
                });
            }
        }

        /// <summary>
        /// A table's poll, as the table window hands it to the main window: the question with its
        /// answers, the one pressed sent to the server.
        /// </summary>
        [Fact]
        public void ATablesPollIsAnswered()
        {
            using (Host bruno = Client(Bruno))
            {
                Ui.Run(ui =>
                {
                    LorraNorMainWnd window = OnlineTests.LogIn(ui, Anna, Password);
                    try
                    {
                        bruno.Send("create Azzurra T1 Burraco TwoPlayer DueSet True");
                        bruno.Send("sit Azzurra T1 Est");
                        bruno.Expect("seatresult Libero");
                        OnlineTests.Until(() => OnlineTests.Rows(window, "tablesListView").Contains("T1"));
                        // the table window's part: the seat taken, the match's polls handed over
                        ClientMatchChannel room = Ui.Field<ClientMatchChannel>(window, "currentChannel");
                        ClientMatch match = room.RetrieveMatchByID(room.GetMatchId("T1"));
                        match.PollRequested += (s, e) => window.AnswerPoll(match, e);
                        match.JoinMatch(Ui.Field<ClientPlayer>(window, "ownerPlayer").PlayerId, Anna);
                        MatchSetPositionResult result;
                        match.SetPlayerPosition(Ui.Field<ClientPlayer>(window, "ownerPlayer").PlayerId, OnTablePosition.Nord, out result);
                        ui.Expect(form => form.Text == "Sondaggio", form => Ui.Press(form, "btnPoll6"));
                        bruno.Send("suspend");
                        ui.Wait();
                        bruno.Expect("suspension allowed");
                    }
                    finally
                    {
                        OnlineTests.Item(window, "mnuFileDisconnect").PerformClick();
                    }
                });
            }
        }

        /// <summary>
        /// "Visualizza una partita salvata", "Visualizza il log delle partite" and "Storico
        /// partite": nothing in the code shows a stored match or the match steps outside a table,
        /// so they open their pages of the site.
        /// </summary>
        [Fact]
        public void PlayedMatchesOpenTheirPagesOfTheSite()
        {
            Ui.Run(ui =>
            {
                LorraNorMainWnd window = ui.Start(true);
                string[,] pages = {
                    { "visualizzToolStripMenuItem", "/User/PartiteSalvate.aspx?u=" },
                    { "visualizzaIlLogDellePartiteToolStripMenuItem", "/User/StoricoPartite.aspx?u=" },
                    { "LogtoolStripButton", "/User/StoricoPartite.aspx?u=" } };
                for (int i = 0; i < pages.GetLength(0); i++)
                {
                    Assert.Equal("http://www.cardgames.example" + pages[i, 1], Ui.PageOpenedBy(OnlineTests.Item(window, pages[i, 0]).PerformClick));
                }
            });
        }
    }
}
