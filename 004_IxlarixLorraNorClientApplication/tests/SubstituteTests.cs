using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using Ixlarix.GameManagement;
using Ixlarix.GameManagement.Client;
using Ixlarix.GameManagement.Types;
using Ixlarix.LorraNor.ClientApplication.Controls;
using Ixlarix.LorraNor.Server.Tests;
using ServerHost = Ixlarix.LorraNor.Server.Tests.Server;
using Xunit;

namespace Ixlarix.LorraNor.ClientApplication.Tests
{
    /// <summary>
    /// A Burraco table of Azzurra and a Scopone table of the room Scopone, each of two ClientHosts
    /// (Nord and Est) with the hand dealt, whose Est drops. The server asks the players left what
    /// to do two minutes after a drop, so both tables are made once for the tests of the class,
    /// and wait for that poll together.
    /// </summary>
    public class DroppedTables : IDisposable
    {
        internal const string Substitute = "SubCarla";
        static readonly string[] Names = { "SubAnna", "SubBruno", "SubSara", "SubSergio", Substitute };
        internal readonly ServerHost Server = new ServerHost();
        internal readonly Host Burraco, Scopone;
        internal readonly List<string> BurracoHand, ScoponeHand;
        internal readonly string BurracoPoll, ScoponePoll;
        readonly List<Host> hosts = new List<Host>();

        public DroppedTables()
        {
            foreach (string name in Names)
                StoredMatchWindowTests.Clear(Db.AddMember(name, GameServer.Password, 1), name);
            Burraco = Client(Names[0], "Azzurra");
            BurracoHand = Dealt(Burraco, Client(Names[1], "Azzurra"), "Azzurra", "Burraco TwoPlayer DueSet True", Names[1]);
            Scopone = Client(Names[2], "Scopone");
            ScoponeHand = Dealt(Scopone, Client(Names[3], "Scopone"), "Scopone", "Scopone TwoPlayer To21 True", Names[3]);
            BurracoPoll = Burraco.ExpectWithin(150, "poll ");
            ScoponePoll = Scopone.ExpectWithin(150, "poll ");
        }

        Host Client(string name, string room)
        {
            Host host = Server.Client(name, GameServer.Password);
            hosts.Add(host);
            host.Expect("ready");
            host.Send("join " + room);
            host.Expect("in " + room);
            return host;
        }

        /// <summary>
        /// Table T1 of the room, the hand dealt; Est's cards, sorted, then Est's connection dropped.
        /// </summary>
        static List<string> Dealt(Host nord, Host est, string room, string table, string estName)
        {
            nord.Send("create " + room + " T1 " + table);
            est.Expect("table " + room + " T1");
            nord.Send("sit " + room + " T1 Nord");
            nord.Expect("seatresult Libero");
            est.Send("sit " + room + " T1 Est");
            est.Expect("seatresult Libero");
            nord.Expect("seated " + estName + " Est");
            nord.Send("ready");
            est.Send("ready");
            if (table.StartsWith("Burraco"))
                (nord.Expect("dealer ").EndsWith(estName) ? est : nord).Send("start");
            nord.Expect("cards ");
            List<string> hand = new List<string>(est.Expect("cards ").Substring(6).Split(' '));
            hand.Sort();
            est.Kill();
            return hand;
        }

        /// <summary>
        /// The poll the server sent after the drop, answered "Consenti subentro".
        /// </summary>
        internal static void AllowSubstitute(Host host, string poll)
        {
            host.Send("answer " + Regex.Match(poll, "([0-9]+)=Consenti_subentro").Groups[1].Value);
            host.Expect("pollresult ");
        }

        public void Dispose()
        {
            foreach (Host host in hosts)
                host.Dispose();
            Server.Dispose();
            foreach (string name in Names)
            {
                object id = Db.Sql("SELECT UserId FROM aspnet_users WHERE LoweredUserName = ?lowered", "?lowered", name.ToLower());
                if (id != null)
                    StoredMatchWindowTests.Clear(Convert.ToInt32(id), name);
                Db.RemoveMember(name);
            }
        }
    }

    /// <summary>
    /// The players left allow a substitute, and the window's user, not at the table
    /// before, takes the freed seat: the table window shows the hand the server kept for it, and
    /// play goes on with a card from that hand.
    /// </summary>
    public class SubstituteTests : IClassFixture<DroppedTables>
    {
        readonly DroppedTables tables;

        public SubstituteTests(DroppedTables tables)
        {
            this.tables = tables;
            Ui.NewProfile();
            GameServer.SetPort(tables.Server.Port);
        }

        [Fact]
        public void ASubstituteTakesTheFreedBurracoSeatWithItsHand()
        {
            Host anna = tables.Burraco;
            OnlineTests.Online(DroppedTables.Substitute, (ui, window) =>
            {
                // refused until the players left allow a substitute; the next try is not refused
                // for a user already in the match (mend: its second join failed and ended the client)
                ui.ExpectMessageBox("LorraNor");
                TableTests.Click(window, "T1", TablesListView.BUTTON_EAST);
                ui.Wait();
                Assert.Null(Application.OpenForms["BurracoTableWindow"]);
                Task allowed = Task.Run(() => DroppedTables.AllowSubstitute(anna, tables.BurracoPoll));
                while (!allowed.IsCompleted)
                {
                    Application.DoEvents();
                    Thread.Sleep(20);
                }
                allowed.Wait();
                TableTests.Click(window, "T1", TablesListView.BUTTON_EAST);
                OnlineTests.Until(() => Application.OpenForms["BurracoTableWindow"] != null);
                BurracoTableWindow table = (BurracoTableWindow)Application.OpenForms["BurracoTableWindow"];
                List<string> hand = Ui.Field<List<Card>>(table, "handCards").ConvertAll(card => card.ToString().Trim());
                hand.Sort();
                Assert.Equal(tables.BurracoHand, hand);
                if (!Ui.Field<bool>(table, "isInTurn"))
                {
                    anna.Send("draw");
                    TableTests.Expect(anna, "drawn ");
                    anna.Send("discard 0");
                }
                OnlineTests.Until(() => Ui.Field<Label>(table, "lblStatus").Text.StartsWith("Tocca a te"));
                OnlineTests.Call(table, "btnDraw_Click", null, EventArgs.Empty);
                OnlineTests.Until(() => Ui.Field<Label>(table, "lblStatus").Text == "Cala o scarta una carta.");
                string discarded = Ui.Field<List<Card>>(table, "handCards")[0].ToString().Trim();
                TableTests.ClickCard(table, 0);
                OnlineTests.Call(table, "btnDiscard_Click", null, EventArgs.Empty);
                TableTests.Expect(anna, "discarded " + DroppedTables.Substitute + " " + discarded);
            });
        }

        [Fact]
        public void ASubstituteTakesTheFreedScoponeSeatWithItsHand()
        {
            Host sara = tables.Scopone;
            DroppedTables.AllowSubstitute(sara, tables.ScoponePoll);
            OnlineTests.Online(DroppedTables.Substitute, (ui, window) =>
            {
                OnlineTests.JoinRoom(window, "Scopone");
                TableTests.Click(window, "T1", TablesListView.BUTTON_EAST);
                OnlineTests.Until(() => Application.OpenForms["TressetteTableWindow"] != null);
                TressetteTableWindow table = (TressetteTableWindow)Application.OpenForms["TressetteTableWindow"];
                ClientPlayer owner = Ui.Field<ClientPlayer>(table, "ownerPlayer");
                List<string> hand = new List<string>();
                foreach (object held in owner.ScoponePlayingCardSet.ListOfPlayingCards)
                    hand.Add(held.ToString().Trim());
                hand.Sort();
                Assert.Equal(tables.ScoponeHand, hand);
                if (Ui.Field<Guid>(table, "playerInTurn") != owner.PlayerId)
                {
                    sara.Send("legal");
                    sara.Send("play " + TableTests.Expect(sara, "legal ").Split(' ', '+')[1]);
                }
                OnlineTests.Until(() => Ui.Field<Guid>(table, "playerInTurn") == owner.PlayerId);
                string played = owner.ScoponePlayingCardSet.ListOfPlayingCards[0].ToString().Trim();
                ScoponeCardView card = Ui.Field<ScoponeCardSetView>(table, "scoponeHand").GetCardAt(0);
                OnlineTests.Call(table, "OnTableMouseClick", null, new MouseEventArgs(MouseButtons.Left, 1, card.Left + 1, card.Top + 1, 0));
                TableTests.Expect(sara, "discarded " + DroppedTables.Substitute + " " + played);
            });
        }
    }
}
