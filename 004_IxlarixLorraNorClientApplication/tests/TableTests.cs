using System;
using System.Collections;
using System.Collections.Generic;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using System.Xml;
using Ixlarix.GameManagement.Client;
using Ixlarix.GameManagement.Types;
using Ixlarix.LorraNor.ClientApplication.Controls;
using Ixlarix.LorraNor.Server.Tests;
using ServerHost = Ixlarix.LorraNor.Server.Tests.Server;
using Xunit;

namespace Ixlarix.LorraNor.ClientApplication.Tests
{
    /// <summary>
    /// The game server program with the users of the table tests; the score dialog reads
    /// Themes/score.xsl beside the program, here the test runner.
    /// </summary>
    public class TableServer : IDisposable
    {
        public const string Player = "BurAnna", Other = "BurBruno";
        internal readonly ServerHost Server;

        public TableServer()
        {
            Db.AddMember(Player, GameServer.Password, 1);
            Db.AddMember(Other, GameServer.Password, 1);
            Server = new ServerHost();
        }

        public void Dispose()
        {
            Server.Dispose();
        }
    }

    /// <summary>
    /// Tables created, seats taken, a match observed and a Burraco hand played from the
    /// main window and its table window, the other player a ClientHost.
    /// </summary>
    public class TableTests : IClassFixture<TableServer>
    {
        readonly TableServer game;

        public TableTests(TableServer game)
        {
            this.game = game;
            Ui.NewProfile();
            GameServer.SetPort(game.Server.Port);
        }

        /// <summary>
        /// The other player in a room, as a ClientHost.
        /// </summary>
        Host Other(string room)
        {
            Host other = game.Server.Client(TableServer.Other, GameServer.Password);
            other.Expect("ready");
            other.Send("join " + room);
            other.Expect("in " + room);
            return other;
        }

        /// <summary>
        /// A line of a ClientHost, while the window goes on handling what the network brings it.
        /// </summary>
        internal static string Expect(Host host, params string[] starts)
        {
            string line = null;
            Exception failure = null;
            Thread waiter = new Thread(() => { try { line = host.Expect(starts); } catch (Exception e) { failure = e; } });
            waiter.Start();
            while (waiter.IsAlive)
            {
                Application.DoEvents();
                Thread.Sleep(20);
            }
            if (failure != null)
                throw failure;
            return line;
        }

        static T Open<T>() where T : Form
        {
            T form = null;
            OnlineTests.Until(() => (form = (T)Application.OpenForms[typeof(T).Name]) != null);
            return form;
        }

        static string Text(Form form, string label)
        {
            return Ui.Field<Label>(form, label).Text;
        }

        /// <summary>
        /// A click on a cell of a table's row in the window's tables list, as the mouse gives it.
        /// </summary>
        internal static void Click(LorraNorMainWnd window, string name, int column)
        {
            XPTable.Models.Table table = Ui.Field<XPTable.Models.Table>(Ui.Field<TablesListView>(window, "tablesListView"), "tblTables");
            int row = 0;
            while (!table.TableModel.Rows[row].Cells[0].Text.StartsWith(name + " "))
                row++;
            System.Drawing.Rectangle cell = table.CellRect(row, column);
            MouseEventArgs click = new MouseEventArgs(MouseButtons.Left, 1, cell.X + cell.Width / 2, cell.Y + cell.Height / 2, 0);
            OnlineTests.Call(table, "OnMouseDown", click);
            OnlineTests.Call(table, "OnMouseUp", click);
        }

        [Fact]
        public void ATableIsCreatedWithTheRoomsGameAndSeenInAnotherClientsList()
        {
            using (Host other = Other("Azzurra"))
            {
                OnlineTests.Online(TableServer.Player, (ui, window) =>
                {
                    // "Crea una partita" in a Burraco room: two players, two sets, Nord
                    ui.Expect(form => form is CreateMatch, form =>
                    {
                        Ui.Field<RadioButton>(form, "rdoTwoSets").Checked = true;
                        Ui.Press(form, "btnOK");
                    });
                    OnlineTests.Item(window, "creaUnaPartitaDueGiocatoriToolStripMenuItem").PerformClick();
                    Expect(other, "table Azzurra " + TableServer.Player + " Burraco TwoPlayer DueSet True");
                    Expect(other, "seat Azzurra " + TableServer.Player + " Nord");
                    other.Send("tables Azzurra");
                    Assert.Contains(TableServer.Player + ":TwoPlayer:" + TableServer.Player + ":::", Expect(other, "tables "));
                    Assert.Contains("2 set| |" + TableServer.Player + "|Gioca|||Osserva|", OnlineTests.Rows(window, "tablesListView"));
                    Assert.Equal("Nord: " + TableServer.Player + " (0 carte)", Text(Open<BurracoTableWindow>(), "lblNord"));
                });
            }
        }

        [Fact]
        public void ATableOfTheTressetteRoomIsCreatedWithItsDialogAndGame()
        {
            using (Host other = Other("Tressette"))
            {
                OnlineTests.Online(TableServer.Player, (ui, window) =>
                {
                    OnlineTests.JoinRoom(window, "Tressette");
                    ui.Expect(form => form is TressetteCreateMatch, form => Ui.Press(form, "btnOK"));
                    OnlineTests.Item(window, "creaUnaPartitaDueGiocatoriToolStripMenuItem").PerformClick();
                    Expect(other, "table Tressette " + TableServer.Player + " Tressette FourPlayer To31 True");
                    Expect(other, "seat Tressette " + TableServer.Player + " Nord");
                });
            }
        }

        [Fact]
        public void ASeatIsTakenFromTheTablesListAndFillsInEveryList()
        {
            using (Host other = Other("Azzurra"))
            {
                other.Send("create Azzurra TS Burraco TwoPlayer DueSet True");
                other.Send("sit Azzurra TS Est");
                other.Expect("seatresult Libero");
                OnlineTests.Online(TableServer.Player, (ui, window) =>
                {
                    // the table as the room lists it on entering, with its seat taken
                    Assert.Contains("| |Gioca|" + TableServer.Other + "|||Osserva|", OnlineTests.Rows(window, "tablesListView"));
                    Click(window, "TS", TablesListView.BUTTON_NORTH);
                    Expect(other, "seat Azzurra " + TableServer.Player + " Nord");
                    Expect(other, "seated " + TableServer.Player + " Nord");
                    Assert.Contains("|" + TableServer.Player + "|" + TableServer.Other + "|", OnlineTests.Rows(window, "tablesListView"));
                    BurracoTableWindow table = Open<BurracoTableWindow>();
                    Assert.Equal("Nord: " + TableServer.Player + " (0 carte)", Text(table, "lblNord"));
                    Assert.Equal("Est: " + TableServer.Other + " (0 carte)", Text(table, "lblEst"));
                    Assert.True(Ui.Field<Button>(table, "btnReady").Enabled);
                    Assert.False(Ui.Field<Button>(table, "btnStart").Enabled);
                });
            }
        }

        [Fact]
        public void AMatchIsObservedFromTheActionsMenu()
        {
            using (Host other = Other("Azzurra"))
            {
                other.Send("create Azzurra TO Burraco TwoPlayer DueSet True");
                other.Send("sit Azzurra TO Nord");
                other.Expect("seatresult Libero");
                OnlineTests.Online(TableServer.Player, (ui, window) =>
                {
                    Click(window, "TO", 0);
                    OnlineTests.Item(window, "osservaLaPartitaToolStripMenuItem").PerformClick();
                    Expect(other, "observer " + TableServer.Player);
                    BurracoTableWindow table = Open<BurracoTableWindow>();
                    Assert.Equal("Stai osservando la partita.", Text(table, "lblStatus"));
                    Assert.Equal("Nord: " + TableServer.Other + " (0 carte)", Text(table, "lblNord"));
                    Assert.False(Ui.Field<Button>(table, "btnReady").Enabled);
                });
            }
        }

        /// <summary>
        /// The places in a hand (cards as ClientHost names them) of the first three cards of one
        /// value, not jolly or two.
        /// </summary>
        static List<int> Meld(IList<string> hand)
        {
            Dictionary<string, List<int>> values = new Dictionary<string, List<int>>();
            for (int i = 0; i < hand.Count; i++)
            {
                string value = System.Text.RegularExpressions.Regex.Match(hand[i], "^[A-Z][a-z]+").Value;
                if (value == "Jolly" || value == "Two")
                    continue;
                if (!values.ContainsKey(value))
                    values[value] = new List<int>();
                values[value].Add(i);
                if (values[value].Count == 3)
                    return values[value];
            }
            return null;
        }

        /// <summary>
        /// A Burraco hand played to its end: the window's player (Nord) and a ClientHost (Est) each
        /// draw from the stack, put down three cards of a value when the hand holds them and
        /// discard the first card; the window's moves are its buttons and clicks on its cards. The
        /// hand's score in the window's score dialog is the score the ClientHost receives, and the
        /// match's is the server's.
        /// </summary>
        [Fact]
        public void ABurracoHandIsPlayedFromTheTableWindow()
        {
            using (Host other = Other("Azzurra"))
            {
                other.Send("create Azzurra TH Burraco TwoPlayer DueSet True");
                other.Send("sit Azzurra TH Est");
                other.Expect("seatresult Libero");
                OnlineTests.Online(TableServer.Player, (ui, window) =>
                {
                    // the sounds off, as the options give it: with no sound card Mono's
                    // SoundPlayer keeps a pool thread for each sound it plays
                    LorraNorConfiguration.YourTurnSoundEnabled = LorraNorConfiguration.StartSetSoundEnabled = LorraNorConfiguration.EndSetSoundEnabled = false;
                    LorraNorConfiguration.BurracoSoundEnabled = LorraNorConfiguration.PinellaSoundEnabled = LorraNorConfiguration.PozzettoSoundEnabled = LorraNorConfiguration.WrongMoveSoundEnabled = false;
                    Click(window, "TH", TablesListView.BUTTON_NORTH);
                    BurracoTableWindow table = Open<BurracoTableWindow>();
                    // the seat taken before the window opened (mend: the window showed it free)
                    Assert.StartsWith("Est: " + TableServer.Other, Text(table, "lblEst"));
                    // the table chat, as its panel sends it
                    OnlineTests.Call(table, "OnTableChatMessageSent", null, new ChatPanelEventArgs("ciao tavolo"));
                    OnlineTests.Until(() => Ui.Field<XmlDocument>(Ui.Field<Control>(table, "chatPanelTable"), "documentChat").OuterXml.Contains("ciao tavolo"));
                    OnlineTests.Call(table, "btnReady_Click", null, EventArgs.Empty);
                    other.Send("ready");
                    if (Expect(other, "dealer ").EndsWith(TableServer.Player))
                    {
                        OnlineTests.Until(() => Ui.Field<Button>(table, "btnStart").Enabled);
                        OnlineTests.Call(table, "btnStart_Click", null, EventArgs.Empty);
                    }
                    else
                        other.Send("start");

                    XmlDocument content = null;
                    ui.Expect(form => form is ScoreDialog, form =>
                    {
                        content = (XmlDocument)OnlineTests.Call(form, "RenderScoresToXml");
                        Ui.Press(form, "btnOK");
                    });
                    int melds = 0;
                    string line;
                    while ((line = Expect(other, "turn ", "handscore ")).StartsWith("turn "))
                    {
                        if (line == "turn " + TableServer.Player)
                            melds += PlayTurn(table);
                        else
                            PlayTurn(other);
                    }
                    Assert.True(melds > 0);

                    string[] score = line.Split(' ');
                    ui.Wait();
                    Assert.Equal(score[1], content.SelectSingleNode("/scores/set/ns/totalScore").InnerText);
                    Assert.Equal(score[2], content.SelectSingleNode("/scores/set/eo/totalScore").InnerText);
                    Assert.Equal("Nord-Sud " + score[3] + " - Est-Ovest " + score[4], Text(table, "lblScore"));
                    other.Send("score");
                    Expect(other, "serverscore " + score[3] + " " + score[4]);
                    // a poll after the score dialog (mend: the dialog closed modeless made it fail)
                    ui.Expect(form => form.Text == "Sondaggio", form => Ui.Press(form, "btnPoll7"));
                    other.Send("suspend");
                    ui.Wait();
                    Expect(other, "suspension refused");
                });
            }
        }

        static int PlayTurn(BurracoTableWindow table)
        {
            int melds = 0;
            OnlineTests.Until(() => Text(table, "lblStatus").StartsWith("Tocca a te"));
            OnlineTests.Call(table, "btnDraw_Click", null, EventArgs.Empty);
            OnlineTests.Until(() => Text(table, "lblStatus") == "Cala o scarta una carta.");
            List<Card> hand = Ui.Field<List<Card>>(table, "handCards");
            List<int> meld = Meld(hand.ConvertAll(card => card.ToString().Trim()));
            if (meld != null)
            {
                foreach (int i in meld)
                    ClickCard(table, i);
                OnlineTests.Call(table, "btnPutDown_Click", null, EventArgs.Empty);
                if (Text(table, "lblStatus") == "Cala o scarta una carta.")
                {
                    OnlineTests.Until(() => Text(table, "lblStatus") == "Cala ancora o scarta una carta.");
                    melds++;
                    // a hand put down whole is followed by the pozzetto
                    OnlineTests.Until(() => Ui.Field<List<Card>>(table, "handCards").Count > 0);
                }
                else
                {
                    // refused by the rule: the cards are let go
                    foreach (int i in meld)
                        ClickCard(table, i);
                }
            }
            AddToATris(table);
            // the first card with no other of its value, so the hand keeps its pairs for a tris
            List<string> names = Ui.Field<List<Card>>(table, "handCards").ConvertAll(card => System.Text.RegularExpressions.Regex.Match(card.ToString().Trim(), "^[A-Z][a-z]+").Value);
            ClickCard(table, Math.Max(0, names.FindIndex(name => names.FindAll(other => other == name).Count == 1)));
            OnlineTests.Call(table, "btnDiscard_Click", null, EventArgs.Empty);
            return melds;
        }

        /// <summary>
        /// A card of the hand added to a tris of the player's side that has its value: the set
        /// chosen with a click on it, then the card.
        /// </summary>
        static void AddToATris(BurracoTableWindow table)
        {
            Hashtable sets = Ui.Field<ClientMatch>(table, "match").NSCardSetOnTable;
            List<Guid> setIds = Ui.Field<List<Guid>>(table, "ownSetIds");
            List<Card> hand = Ui.Field<List<Card>>(table, "handCards");
            for (int column = 0; column < setIds.Count; column++)
            {
                CardSet set = (CardSet)sets[setIds[column]];
                int card = hand.FindIndex(c => c.CardValue == set.GetCard(set.NumberOfCards - 1).CardValue && c.CardValue != CardValue.Jolly && c.CardValue != CardValue.Two);
                if (!set.IsTris || card == -1 || hand.Count == 1)
                    continue;
                int count = set.NumberOfCards;
                MouseEventArgs onSet = new MouseEventArgs(MouseButtons.Left, 1, 7 + column * (CardView.CARD_WIDTH + 4), 297, 0);
                OnlineTests.Call(table, "pnlTable_MouseDown", null, onSet);
                ClickCard(table, card);
                OnlineTests.Call(table, "btnAddToSet_Click", null, EventArgs.Empty);
                if (!Text(table, "lblStatus").StartsWith("Cala "))
                {
                    // refused by the rule (a hand left to close with no burraco): card and set let go
                    ClickCard(table, card);
                    OnlineTests.Call(table, "pnlTable_MouseDown", null, onSet);
                    return;
                }
                // the hand shown again without the card (or with the pozzetto)
                Card added = hand[card];
                OnlineTests.Until(() => !Ui.Field<List<Card>>(table, "handCards").Contains(added) && Ui.Field<List<Card>>(table, "handCards").Count > 0);
                Assert.Equal(count + 1, ((CardSet)Ui.Field<ClientMatch>(table, "match").NSCardSetOnTable[set.CardSetId]).NumberOfCards);
                return;
            }
        }

        /// <summary>
        /// A click on a card of the hand, on its part that the next card leaves in sight.
        /// </summary>
        internal static void ClickCard(BurracoTableWindow table, int index)
        {
            CardView card = Ui.Field<List<CardView>>(table, "handViews")[index];
            OnlineTests.Call(table, "pnlTable_MouseDown", null, new MouseEventArgs(MouseButtons.Left, 1, card.Left + 2, card.Top + 2, 0));
        }

        static void PlayTurn(Host other)
        {
            string name = TableServer.Other;
            other.Send("draw");
            Expect(other, "drawn ");
            other.Send("hand");
            string[] hand = Expect(other, "hand ").Split(' ');
            List<int> meld = Meld(new List<string>(hand).GetRange(1, hand.Length - 1));
            if (meld != null)
            {
                other.Send("putdown " + string.Join(" ", meld.ConvertAll(i => i.ToString()).ToArray()));
                if (Expect(other, "putdown " + name, "refused ").StartsWith("putdown "))
                {
                    other.Send("hand");
                    if (Expect(other, "hand ") == "hand ")
                        Expect(other, "pozzettocards ");
                }
            }
            other.Send("discard 0");
            Expect(other, "discarded " + name);
        }
    }
}
