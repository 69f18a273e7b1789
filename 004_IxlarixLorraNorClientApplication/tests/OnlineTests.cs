using System;
using System.Configuration;
using System.IO;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using System.Xml;
using Ixlarix.CommunicationLayer;
using Ixlarix.GameManagement.Client;
using Ixlarix.LorraNor.ClientApplication;
using Ixlarix.LorraNor.ClientApplication.Controls;
using Ixlarix.LorraNor.Server.Tests;
using ServerHost = Ixlarix.LorraNor.Server.Tests.Server;
using Xunit;

namespace Ixlarix.LorraNor.ClientApplication.Tests
{
    /// <summary>
    /// The game server program in its own process (server-tests/Hosts.cs) with the users of the
    /// online tests; the window's settings point at its port.
    /// </summary>
    public class GameServer : IDisposable
    {
        public const string Member = "h7mario", Other = "h7anna", Free = "h7luisa", Password = "segreta";
        internal readonly ServerHost Server;
        readonly SmtpListener smtp = new SmtpListener();

        public GameServer()
        {
            Db.AddMember(Member, Password, 1);
            Db.AddMember(Other, Password, 1);
            Db.AddFreeUser(Free, Password);
            // a sponsor of the lobby chat: the server reads the list once, at its first request
            Db.Sql("DELETE FROM tblsponsor WHERE Nome = 'LobSponsor'");
            Db.Sql("INSERT INTO tblsponsor (Nome, Descrizione, ImagePath, WebsiteLink, Ordine, Attivo) VALUES (?nome, ?descrizione, ?image, ?link, 1, 1)",
                "?nome", "LobSponsor", "?descrizione", "Carte Lob", "?image", "lob.png", "?link", "http://lob.example");
            Server = new ServerHost();
            SetPort(Server.Port);
        }

        /// <summary>
        /// The client's settings are read from the entry program's config (here the test runner's):
        /// the port is set as App.config would set it.
        /// </summary>
        public static void SetPort(int port)
        {
            object settings = typeof(LorraNorMainWnd).Assembly.GetType("Ixlarix.LorraNor.ClientApplication.App").GetProperty("Default").GetValue(null);
            ((ApplicationSettingsBase)settings)["ServerPort"] = port;
        }

        public void Dispose()
        {
            Server.Dispose();
            Db.Sql("DELETE FROM tblsponsor WHERE Nome = 'LobSponsor'");
            smtp.Dispose();
        }
    }

    /// <summary>
    /// The main window against the game server program, one test per job.
    /// </summary>
    public class OnlineTests : IClassFixture<GameServer>
    {
        readonly GameServer game;

        public OnlineTests(GameServer game)
        {
            this.game = game;
            Ui.NewProfile();
            GameServer.SetPort(game.Server.Port);
        }

        internal static ToolStripItem Item(LorraNorMainWnd window, string name)
        {
            return Ui.Field<ToolStripItem>(window, name);
        }

        internal static string Status(LorraNorMainWnd window)
        {
            return Ui.Field<ToolStripStatusLabel>(window, "mainStatusLabel").Text;
        }

        /// <summary>
        /// A room chosen in the rooms list, as its double click hands it on; gives the room's id.
        /// </summary>
        internal static Guid JoinRoom(LorraNorMainWnd window, string room)
        {
            Guid id = Ui.Field<ClientMatchChannelContainer>(window, "rootChannel").GetMatchChannelId(room);
            Call(window, "OnUserJoiningChannel", null, new ChannelsListEventArgs(id, room));
            return id;
        }

        internal static object Call(object owner, string method, params object[] args)
        {
            return owner.GetType().GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(owner, args);
        }

        /// <summary>
        /// A test body on the window logged in as this user; the window logs out at the end
        /// whatever happens, so the next test finds the user free.
        /// </summary>
        internal static void Online(string username, Action<Ui, LorraNorMainWnd> body)
        {
            Ui.Run(ui =>
            {
                LorraNorMainWnd window = LogIn(ui, username);
                try { body(ui, window); }
                finally
                {
                    if (Ui.Field<object>(window, "rootChannel") != null)
                        Item(window, "mnuFileDisconnect").PerformClick();
                }
            });
        }

        /// <summary>
        /// "Accedi...": the login dialog answered as the user types, then the window handles what
        /// the network threads handed it until it shows the user in a room.
        /// </summary>
        internal static LorraNorMainWnd LogIn(Ui ui, string username, string password = GameServer.Password)
        {
            LorraNorMainWnd window = ui.Start(true);
            ExpectLogin(ui, username, password);
            Item(window, "mnuFileConnect").PerformClick();
            Until(() => Status(window).StartsWith("Connesso come " + username + " nella stanza"));
            return window;
        }

        internal static void ExpectLogin(Ui ui, string username, string password)
        {
            ui.Expect(form => form is LoginDialog, form =>
            {
                ((TextBox)form.Controls.Find("txtUsername", true)[0]).Text = username;
                ((TextBox)form.Controls.Find("txtPassword", true)[0]).Text = password;
                Ui.Press(form, "btnOK");
            });
        }

        internal static void Until(Func<bool> condition)
        {
            DateTime end = DateTime.Now.AddSeconds(30);
            while (!condition() && DateTime.Now < end)
            {
                Application.DoEvents();
                Thread.Sleep(50);
            }
            Assert.True(condition());
        }

        /// <summary>
        /// The rows of a list view (its XPTable grid), one line per row with its cells' texts.
        /// </summary>
        internal static string Rows(Control list)
        {
            StringBuilder text = new StringBuilder();
            foreach (Control child in list.Controls)
            {
                if (child is XPTable.Models.Table)
                    foreach (XPTable.Models.Row row in ((XPTable.Models.Table)child).TableModel.Rows)
                    {
                        foreach (XPTable.Models.Cell cell in row.Cells)
                            text.Append(cell.Text).Append('|');
                        text.Append('\n');
                    }
                else
                    text.Append(Rows(child));
            }
            return text.ToString();
        }

        internal static string Rows(LorraNorMainWnd window, string list)
        {
            return Rows(Ui.Field<Control>(window, list));
        }

        internal static string Chat(Control owner, string panel)
        {
            // the chat tab's XML and the complete one's (a trill reaches the complete one first)
            Control chatPanel = Ui.Field<Control>(owner, panel);
            return Ui.Field<XmlDocument>(chatPanel, "documentChat").OuterXml + Ui.Field<XmlDocument>(chatPanel, "document").OuterXml;
        }

        static Host Other(GameServer game, string name = GameServer.Other)
        {
            Host other = game.Server.Client(name, GameServer.Password);
            other.Expect("ready");
            return other;
        }

        [Fact]
        public void LoginRefusedThenMemberGetsIn()
        {
            Ui.Run(ui =>
            {
                LorraNorMainWnd window = ui.Start(true);
                ExpectLogin(ui, GameServer.Member, "sbagliata");
                ui.ExpectMessageBox("LorraNor");
                Item(window, "mnuFileConnect").PerformClick();
                ui.Wait();
                Assert.Equal(CommProtocolStatusCodes.InvalidCredentials, Ui.Field<CommProtocolStatusCodes>(window, "currentResponse"));
                Assert.Equal("Disconnesso.", Status(window));

                ExpectLogin(ui, GameServer.Member, GameServer.Password);
                Item(window, "mnuFileConnect").PerformClick();
                Until(() => Status(window).StartsWith("Connesso come " + GameServer.Member));
                Assert.Equal(UserRole.BurracoPlayer, Ui.Field<UserRole>(window, "currentRole"));
                Assert.Equal(CommProtocolStatusCodes.OK, Ui.Field<CommProtocolStatusCodes>(window, "currentResponse"));
                Item(window, "mnuFileDisconnect").PerformClick();
            });
        }

        [Fact]
        public void FreeUserGetsInToTheFreeRooms()
        {
            // the trial is kept by this machine's serial, which the client sends after the password
            // (its first network card's address, the server's "disk-cpu" with no cpu part)
            string serial = null;
            foreach (System.Net.NetworkInformation.NetworkInterface card in System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces())
                if (serial == null && card.NetworkInterfaceType != System.Net.NetworkInformation.NetworkInterfaceType.Loopback && card.GetPhysicalAddress().GetAddressBytes().Length > 0)
                    serial = card.GetPhysicalAddress() + "-";
            serial = serial ?? Environment.MachineName + "-";
            Db.Sql("DELETE FROM aspnet_serials WHERE SerialNumber = ?serial", "?serial", serial);
            Ui.Run(ui =>
            {
                LorraNorMainWnd window = ui.Start(true);
                ExpectLogin(ui, GameServer.Free, GameServer.Password);
                ui.ExpectMessageBox("LorraNor");
                Item(window, "mnuFileConnect").PerformClick();
                Until(() => Status(window).StartsWith("Connesso come " + GameServer.Free + " nella stanza"));
                Assert.Equal(CommProtocolStatusCodes.FreeRoomAccess, Ui.Field<CommProtocolStatusCodes>(window, "currentResponse"));
                Assert.Equal(UserRole.TresettePlayer, Ui.Field<UserRole>(window, "currentRole"));
                Item(window, "mnuFileDisconnect").PerformClick();
            });
            Assert.Equal(GameServer.Free, Db.Sql("SELECT Username FROM aspnet_serials WHERE SerialNumber = ?serial", "?serial", serial));
        }

        [Fact]
        public void AfterLoginUsersRoomsTablesAndMenus()
        {
            using (Host other = Other(game))
            {
                other.Send("table Azzurra T7");
                other.Expect("table Azzurra T7");
                Online(GameServer.Member, (ui, window) =>
                {
                    Assert.Contains(GameServer.Other, Rows(window, "usersOnlineList"));
                    Assert.Contains(GameServer.Member, Rows(window, "usersOnlineList"));
                    Assert.Contains("Azzurra", Rows(window, "channelsList"));
                    Assert.Contains("Tressette", Rows(window, "channelsList"));
                    Assert.Contains("T7", Rows(window, "tablesListView"));
                    Assert.Equal("LorraNor - " + GameServer.Member + " - Azzurra", window.Text);
                    Assert.Equal("Utenti online: 2", Ui.Field<ToolStripStatusLabel>(window, "usersOnlineStatusLabel").Text);
                    Assert.False(Item(window, "mnuFileConnect").Enabled);
                    Assert.True(Item(window, "mnuFileDisconnect").Enabled);
                });
            }
        }

        [Fact]
        public void JoinAnotherRoomAndLeaveIt()
        {
            using (Host other = Other(game))
            {
                other.Send("join Tressette");
                other.Expect("in Tressette");
                other.Send("create Tressette T3 Tressette TwoPlayer To31 True");
                other.Expect("table Tressette T3");
                Online(GameServer.Member, (ui, window) =>
                {
                    Guid tressette = JoinRoom(window, "Tressette");
                    Until(() => Rows(window, "usersInChannelList").Contains(GameServer.Other));
                    Assert.Contains("T3", Rows(window, "tablesListView"));
                    Assert.Equal("Chat Tressette", Ui.Field<TabPage>(window, "tabRoomChat").Text);
                    other.Send("roomchat Tressette ciao stanza");
                    Until(() => Chat(window, "chatPanelChannel").Contains("ciao stanza"));

                    Call(window, "OnUserLeavingChannel", null, new ChannelsListEventArgs(tressette, "Tressette"));
                    other.Expect("left Tressette " + GameServer.Member);
                    Assert.DoesNotContain(GameServer.Other, Rows(window, "usersInChannelList"));
                    Assert.Contains(GameServer.Member, Rows(window, "usersInChannelList"));
                    Assert.DoesNotContain("T3", Rows(window, "tablesListView"));
                    Assert.DoesNotContain("ciao stanza", Chat(window, "chatPanelChannel"));
                    Assert.Equal("Chat Azzurra", Ui.Field<TabPage>(window, "tabRoomChat").Text);
                });
            }
        }

        [Fact]
        public void JoiningARoomShowsThePlayersAndTablesOfEachRoom()
        {
            using (Host other = Other(game))
            {
                Online(GameServer.Member, (ui, window) =>
                {
                    other.Send("join Rossa");
                    other.Expect("in Rossa");
                    other.Send("table Rossa C1");
                    other.Expect("table Rossa C1");
                    JoinRoom(window, "Gialla");
                    XPTable.Models.Table channels = Ui.Field<XPTable.Models.Table>(Ui.Field<Control>(window, "channelsList"), "tblChannels");
                    XPTable.Models.Row rossa = null;
                    foreach (XPTable.Models.Row row in channels.TableModel.Rows)
                        if (row.Cells[1].Text == "Rossa")
                            rossa = row;
                    Assert.Equal("1 1", rossa.Cells[2].Data + " " + rossa.Cells[3].Data);
                });
            }
        }

        [Fact]
        public void TablesCreatedAndTakenInABurstShowTheirSeats()
        {
            using (Host other = Other(game))
            {
                other.Send("join Tressette");
                other.Expect("in Tressette");
                Online(GameServer.Member, (ui, window) =>
                {
                    JoinRoom(window, "Tressette");
                    for (int i = 0; i < 12; i++)
                    {
                        other.Send("create Tressette B" + i + " Tressette TwoPlayer To31 True");
                        other.Send("sit Tressette B" + i + " Est");
                    }
                    // the events reach the window while its thread is busy
                    for (int i = 0; i < 12; i++)
                        other.Expect("seatresult");
                    // each table in the list with the host at Est (mend: with four dispatch threads a
                    // seat's event was handled before its table's and lost)
                    Until(() => Rows(window, "tablesListView").Split(new[] { "|Gioca|" + GameServer.Other + "|" }, StringSplitOptions.None).Length == 13);
                });
            }
        }

        [Fact]
        public void LobbyChatSentReceivedAndSaved()
        {
            using (Host other = Other(game))
            {
                Online(GameServer.Member, (ui, window) =>
                {
                    other.Send("chat ciao a tutti :)");
                    Until(() => Chat(window, "chatPanelMain").Contains("ciao a tutti"));
                    Assert.Contains(GameServer.Other, Chat(window, "chatPanelMain"));

                    // the sponsors read at the login, in the lobby chat only
                    Assert.Contains("<sponsor filename=\"lob.png\" description=\"Carte Lob\" websiteLink=\"http://lob.example\"", Chat(window, "chatPanelMain"));
                    Assert.DoesNotContain("<sponsor", Chat(window, "chatPanelChannel"));

                    // sent through the panel: the anti-flood rule keeps three emoticons, each made an <emo> tag
                    Control panel = Ui.Field<Control>(window, "chatPanelMain");
                    Ui.Field<RichTextBox>(panel, "rtxtMessage").Text = "buongiorno :) :) :) :) :)";
                    Ui.Field<Button>(panel, "btnSendMessage").PerformClick();
                    string sent = other.Expect("chat " + GameServer.Member);
                    Assert.StartsWith("chat " + GameServer.Member + " buongiorno", sent);
                    Assert.Equal(3, sent.Split(new[] { "<emo id=\":)\" />" }, StringSplitOptions.None).Length - 1);

                    // a received emoticon is rendered as its image, or as its text once the emoticons are off
                    other.Send("chat sorriso <emo id=\":)\" />");
                    Until(() => Chat(window, "chatPanelMain").Contains("sorriso <emo id=\":)\" />"));
                    Item(window, "EmoticonStripButton").PerformClick();
                    other.Send("chat testo <emo id=\":)\" />");
                    Until(() => Chat(window, "chatPanelMain").Contains("testo :)"));

                    // "save conversation": the HTML of the whole conversation
                    string saved = Path.Combine(Path.GetTempPath(), "lob-chat-" + Guid.NewGuid().ToString("N") + ".html");
                    ui.Expect(form => form.Text == "Save As", form =>
                    {
                        foreach (Control control in form.Controls)
                        {
                            if (control is ComboBox && ((ComboBox)control).DropDownStyle == ComboBoxStyle.DropDown)
                                control.Text = saved;
                        }
                        foreach (Control control in form.Controls)
                        {
                            if (control is Button && control.Text.Replace("&", "") == "Save")
                                ((Button)control).PerformClick();
                        }
                    });
                    Call(window, "OnSaveConversation", panel, EventArgs.Empty);
                    string html = File.ReadAllText(saved);
                    File.Delete(saved);
                    Assert.Contains("ciao a tutti", html);
                    Assert.Contains("<img src=\"http://www.cardgame-portal.example/images/emoticons/:).gif\"", html);
                    Assert.Contains("<a href=\"http://lob.example\" target=\"_blank\"><img src=\"lob.png\" alt=\"Carte Lob\"", html);
                });
            }
        }

        [Fact]
        public void PersonalStatusFromTheFileMenuAndTheTray()
        {
            // 002 carries no personal status to the lobby (ClientPlayer.ChangeStatus sets it here
            // only), but the match of the table the user is at carries it to its players
            using (Host other = Other(game))
            {
                other.Send("join Azzurra");
                other.Expect("in Azzurra");
                other.Send("create Azzurra T6 Burraco TwoPlayer DueSet True");
                other.Send("sit Azzurra T6 Est");
                other.Expect("seatresult Libero");
                Online(GameServer.Member, (ui, window) =>
                {
                    Ixlarix.GameManagement.Client.ClientPlayer own = Ui.Field<Ixlarix.GameManagement.Client.ClientPlayer>(window, "ownerPlayer");
                    Item(window, "occupatoToolStripMenuItem").PerformClick();
                    Assert.Equal(Ixlarix.GameManagement.Types.PlayerPersonalStatus.Busy, own.PlayerStatus);
                    Call(window, "PlayAt", Ui.Field<Ixlarix.GameManagement.Client.ClientMatchChannel>(window, "currentChannel").GetMatchId("T6"), TablesListView.BUTTON_NORTH);
                    Item(window, "nonAlComputerToolStripMenuItem1").PerformClick();
                    Assert.Equal(Ixlarix.GameManagement.Types.PlayerPersonalStatus.Away, own.PlayerStatus);
                    Assert.Equal("status " + GameServer.Member + " Away", TableTests.Expect(other, "status "));
                });
            }
        }

        [Fact]
        public void PrivateMessageAndTrill()
        {
            using (Host other = Other(game))
            {
                Online(GameServer.Member, (ui, window) =>
                {
                    other.Expect("connected " + GameServer.Member);
                    other.Send("private " + GameServer.Member + " ciao Mario");
                    MessengerDialog messenger = null;
                    Until(() => (messenger = (MessengerDialog)Application.OpenForms["MessengerDialog"]) != null && Chat(messenger, "cpMessenger").Contains("ciao Mario"));
                    Call(messenger, "OnMainChatMessageSent", null, new ChatPanelEventArgs("ciao Anna"));
                    Assert.Equal("private " + GameServer.Member + " ciao Anna", other.Expect("private "));

                    other.Send("trill " + GameServer.Member + " drin");
                    Until(() => Chat(window, "chatPanelMain").Contains("drin"));
                });
            }
        }

        [Fact]
        public void ProfileFavouritesBlackListAndStatistics()
        {
            const string carlo = "LobCarlo";
            Db.AddMember(carlo, GameServer.Password, 1);
            Db.Sql("INSERT INTO community_user_friends (UserID, FriendID) SELECT m.UserId, o.UserId FROM aspnet_users m, aspnet_users o WHERE m.LoweredUserName = ?m AND o.LoweredUserName = ?o",
                "?m", GameServer.Member.ToLower(), "?o", GameServer.Other.ToLower());
            Db.Sql("INSERT INTO community_user_blacklist (UserID, BlackListedID) SELECT m.UserId, o.UserId FROM aspnet_users m, aspnet_users o WHERE m.LoweredUserName = ?m AND o.LoweredUserName = ?o",
                "?m", GameServer.Member.ToLower(), "?o", carlo.ToLower());
            using (Host other = Other(game))
            using (Host blacklisted = Other(game, carlo))
            {
                Online(GameServer.Member, (ui, window) =>
                {
                    Assert.Contains(GameServer.Other, Rows(window, "favouriteUsersList"));
                    Assert.DoesNotContain(carlo, Rows(window, "favouriteUsersList"));
                    Assert.Contains(carlo, Rows(window, "blackListedUsersList"));
                    object rooms = Ui.Field<object>(window, "rootChannel");
                    Guid anna = (Guid)rooms.GetType().GetMethod("GetPlayerId").Invoke(rooms, new object[] { GameServer.Other });
                    UsersListEventArgs annaArgs = new UsersListEventArgs(anna, GameServer.Other, 0, 70);
                    Call(window, "OnUsersListShowProfile", null, annaArgs);
                    Assert.Equal(GameServer.Other, Ui.Field<Label>(window, "lblUsername").Text);
                    Assert.True(Ui.Field<Panel>(window, "pnlProfile").Visible);
                    Call(window, "btlFormTrill_Click", null, EventArgs.Empty);
                    other.Expect("trill " + GameServer.Member);

                    Assert.Equal("http://www.cardgames.example/User/Profilo.aspx?u=" + GameServer.Other, Ui.PageOpenedBy(Ui.Field<Button>(window, "btnFormProfile").PerformClick));
                    // Anna's row in the favourites list, clicked, and two items of the list's menu
                    UsersListView favourites = Ui.Field<UsersListView>(window, "favouriteUsersList");
                    XPTable.Models.Table users = Ui.Field<XPTable.Models.Table>(favourites, "tblUsers");
                    int row = 0;
                    while (users.TableModel.Rows[row].Tag.ToString() != anna.ToString())
                        row++;
                    System.Drawing.Rectangle cell = users.CellRect(row, 1);
                    Call(users, "OnMouseDown", new MouseEventArgs(MouseButtons.Left, 1, cell.X + 2, cell.Y + 2, 0));
                    Assert.Equal("http://www.cardgames.example/Community/Preferiti.aspx?remove=" + GameServer.Other, Ui.PageOpenedBy(Ui.Field<ToolStripMenuItem>(favourites, "removeFromFavouritesMenuItem").PerformClick));
                    Assert.Equal("http://www.cardgames.example/Community/ListaNera.aspx?add=" + GameServer.Other, Ui.PageOpenedBy(Ui.Field<ToolStripMenuItem>(favourites, "addToBlackListMenuItem").PerformClick));
                    Assert.True(window.Visible);

                    Call(window, "OnUsersListShowStatistic", null, annaArgs);
                    Form statistics = Application.OpenForms["StatisticsDialog"];
                    Assert.Equal("Le statistiche di " + GameServer.Other, statistics.Text);
                    statistics.Close();
                    // a player no longer online: the dialog has no name to show, and no error
                    Call(window, "OnUsersListShowStatistic", null, new UsersListEventArgs(Guid.NewGuid(), "", 0, 70));
                    statistics = Application.OpenForms["StatisticsDialog"];
                    if (statistics != null)
                        statistics.Close();
                });
            }
        }

        [Fact]
        public void ServerClosingClearsTheWindow()
        {
            ServerHost own = new ServerHost();
            try
            {
                GameServer.SetPort(own.Port);
                Ui.Run(ui =>
                {
                    LorraNorMainWnd window = LogIn(ui, GameServer.Member);
                    own.Dispose();
                    Until(() => Status(window) == "Disconnesso.");
                    Assert.Equal("", Rows(window, "usersOnlineList"));
                    Assert.Equal("", Rows(window, "channelsList"));
                    Assert.Equal("LorraNor", window.Text);
                    Assert.True(Item(window, "mnuFileConnect").Enabled);
                    Assert.False(Item(window, "mnuFileDisconnect").Enabled);
                });
            }
            finally
            {
                own.Dispose();
            }
        }
    }
}
