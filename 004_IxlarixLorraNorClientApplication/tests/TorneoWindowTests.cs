using System;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using FenbeBex;
using Ixlarix.LorraNor.ClientApplication;
using Ixlarix.LorraNor.ClientApplication.Controls;
using Ixlarix.LorraNor.Server.Tests;
using ServerHost = Ixlarix.LorraNor.Server.Tests.Server;
using Xunit;

namespace Ixlarix.LorraNor.ClientApplication.Tests
{
    /// <summary>
    /// In the window: a tournament made through FenbeBex (server-tests/Tournament.cs),
    /// its round started by the administrator from "Gestisci torneo", the players called to their
    /// seats and the standings in the "Classifica" tab; the other players are ClientHost processes.
    /// </summary>
    public class TorneoWindowTests
    {
        static readonly string[] Names = { "TorFabio", "TorGina", "TorIvo", "TorLea", "TorMax" };

        /// <summary>
        /// The server, a tournament of the first four members (all admitted, the window's user an
        /// administrator), the window logged in as that user and in the room "Torneo", and the
        /// other players as ClientHost processes in the room.
        /// </summary>
        static void InTorneo(int durata, string windowUser, Action<Ui, LorraNorMainWnd, int, Host[]> body, string absent = null)
        {
            Ui.NewProfile();
            Host[] hosts = new Host[Names.Length];
            int torneoID = 0;
            try
            {
                int[] members = new int[Names.Length];
                for (int i = 0; i < Names.Length; i++)
                    members[i] = Db.AddMember(Names[i], "secret", 1);
                Db.Sql("UPDATE aspnet_users SET isadmin = 1 WHERE LoweredUserName = ?name", "?name", windowUser.ToLower());
                torneoID = Tournament.Make(Turno.Tipo.MITCHELL, durata, new int[] { members[0], members[1], members[2], members[3] });
                using (ServerHost server = new ServerHost())
                {
                    GameServer.SetPort(server.Port);
                    try
                    {
                        for (int i = 0; i < Names.Length; i++)
                        {
                            if (Names[i] == windowUser || Names[i] == absent)
                                continue;
                            hosts[i] = server.Client(Names[i], "secret");
                            hosts[i].Expect("ready");
                            hosts[i].Send("join Torneo");
                            hosts[i].Expect("in Torneo");
                        }
                        Ui.Run(ui =>
                        {
                            LorraNorMainWnd window = ui.Start(true);
                            ui.Expect(form => form is LoginDialog, form =>
                            {
                                ((TextBox)form.Controls.Find("txtUsername", true)[0]).Text = windowUser;
                                ((TextBox)form.Controls.Find("txtPassword", true)[0]).Text = "secret";
                                Ui.Press(form, "btnOK");
                            });
                            Ui.Field<ToolStripItem>(window, "mnuFileConnect").PerformClick();
                            Until(() => Ui.Field<ToolStripStatusLabel>(window, "mainStatusLabel").Text.StartsWith("Connesso come " + windowUser + " nella stanza"));
                            try
                            {
                                // the room chosen in the rooms list
                                OnlineTests.JoinRoom(window, "Torneo");
                                body(ui, window, torneoID, hosts);
                            }
                            finally
                            {
                                Ui.Field<ToolStripItem>(window, "mnuFileDisconnect").PerformClick();
                            }
                        });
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
        /// "Gestisci torneo", shown to an administrator: the tournament's number typed, then the
        /// answers to the message boxes that follow.
        /// </summary>
        static void Manage(Ui ui, LorraNorMainWnd window, int torneoID, Action answers)
        {
            ToolStripItem menu = Ui.Field<ToolStripItem>(window, "gestisciTorneoToolStripMenuItem");
            Assert.True(menu.Available);
            ui.Expect(form => form.Text == "Gestisci torneo" && Box(form) != null, form =>
            {
                Box(form).Text = torneoID.ToString();
                Ui.PressText(form, "OK");
            });
            answers();
            menu.PerformClick();
            ui.Wait();
        }

        static TextBox Box(Form form)
        {
            foreach (Control control in form.Controls)
                if (control is TextBox)
                    return (TextBox)control;
            return null;
        }

        static void Until(Func<bool> condition)
        {
            DateTime end = DateTime.Now.AddSeconds(30);
            while (!condition() && DateTime.Now < end)
            {
                Application.DoEvents();
                Thread.Sleep(50);
            }
            Assert.True(condition());
        }

        static string Tables(LorraNorMainWnd window)
        {
            StringBuilder text = new StringBuilder();
            foreach (Control child in Ui.Field<Control>(window, "tablesListView").Controls)
                if (child is XPTable.Models.Table)
                    foreach (XPTable.Models.Row row in ((XPTable.Models.Table)child).TableModel.Rows)
                        foreach (XPTable.Models.Cell cell in row.Cells)
                            text.Append(cell.Text).Append('|');
            return text.ToString();
        }

        [Fact]
        public void TheAdministratorStartsTheRoundAndIsSeatedAtHisTable()
        {
            InTorneo(600, "TorFabio", (ui, window, torneoID, p) =>
            {
                Manage(ui, window, torneoID, () => ui.ExpectMessageBox("Gestisci torneo"));
                Until(() => Tables(window).Contains("Tavolo") && Tables(window).Contains("TorFabio"));
                p[1].Expect("seat Torneo TorFabio Nord");
                for (int i = 1; i < 4; i++)
                    p[i].Expect("seatresult Libero");
                // his seat's table window
                Until(() => Application.OpenForms["BurracoTableWindow"] != null);
                Assert.StartsWith("Nord: TorFabio", Ui.Field<Label>(Application.OpenForms["BurracoTableWindow"], "lblNord").Text);
            });
        }

        [Fact]
        public void TheStandingsAreShownInTheClassificaTab()
        {
            InTorneo(1, "TorMax", (ui, window, torneoID, p) =>
            {
                Manage(ui, window, torneoID, () => ui.ExpectMessageBox("Gestisci torneo"));
                for (int i = 0; i < 4; i++)
                    p[i].Expect("seatresult Libero");
                Tournament.Play(p, Names);
                ListView standings = Ui.Field<ListView>(Ui.Field<TorneoListView>(window, "torneoListView1"), "lvTorneo");
                Until(() => standings.Items.Count == 2);
                Assert.Contains("TorFabio-TorGina", standings.Items[0].SubItems[1].Text + standings.Items[1].SubItems[1].Text);
                Assert.Equal(20, int.Parse(standings.Items[0].SubItems[4].Text) + int.Parse(standings.Items[1].SubItems[4].Text));
            });
        }

        /// <summary>
        /// The round's time closes the match at the window user's table with the hand
        /// under way; the score dialog shows the score the match ended with and the round's
        /// victory points, and the window stays open.
        /// </summary>
        [Fact]
        public void TheRoundsTimeClosesTheMatchAtTheWindowUsersTable()
        {
            InTorneo(3, "TorFabio", (ui, window, torneoID, p) =>
            {
                LorraNorConfiguration.YourTurnSoundEnabled = LorraNorConfiguration.StartSetSoundEnabled = LorraNorConfiguration.EndSetSoundEnabled = false;
                LorraNorConfiguration.WinnersSoundEnabled = LorraNorConfiguration.LoosersSoundEnabled = false;
                Manage(ui, window, torneoID, () => ui.ExpectMessageBox("Gestisci torneo"));
                for (int i = 1; i < 4; i++)
                    p[i].Expect("seatresult Libero");
                Until(() => Application.OpenForms["BurracoTableWindow"] != null);
                BurracoTableWindow table = (BurracoTableWindow)Application.OpenForms["BurracoTableWindow"];
                OnlineTests.Call(table, "btnReady_Click", null, EventArgs.Empty);
                for (int i = 1; i < 4; i++)
                    p[i].Send("ready");
                string dealer = TableTests.Expect(p[1], "dealer ");
                if (dealer.EndsWith(" TorFabio"))
                {
                    Until(() => Ui.Field<Button>(table, "btnStart").Enabled);
                    OnlineTests.Call(table, "btnStart_Click", null, EventArgs.Empty);
                }
                else
                    p[Array.IndexOf(Names, dealer.Substring(7))].Send("start");

                System.Xml.XmlDocument content = null;
                ui.Expect(form => form is ScoreDialog, form =>
                {
                    content = (System.Xml.XmlDocument)OnlineTests.Call(form, "RenderScoresToXml");
                    Ui.Press(form, "btnOK");
                });
                string line;
                while ((line = TableTests.Expect(p[1], "turn ", "matchscore ")).StartsWith("turn "))
                {
                    if (line == "turn TorFabio")
                    {
                        // the round's last turn may end the match as the window's turn comes
                        if (Status(table, "Tocca a te"))
                        {
                            OnlineTests.Call(table, "btnDraw_Click", null, EventArgs.Empty);
                            if (Status(table, "Cala o scarta una carta."))
                            {
                                TableTests.ClickCard(table, 0);
                                OnlineTests.Call(table, "btnDiscard_Click", null, EventArgs.Empty);
                            }
                        }
                        continue;
                    }
                    Host player = p[Array.IndexOf(Names, line.Substring(5))];
                    player.Send("draw");
                    string drawn = TableTests.Expect(player, "drawn ", "matchscore ");
                    if (drawn.StartsWith("drawn "))
                        player.Send("discard 0");
                    else if (player == p[1])
                    {
                        line = drawn;
                        break;
                    }
                }
                ui.Wait();
                string[] score = line.Split(' ');
                Assert.Equal(score[1], content.SelectSingleNode("/scores/@nsGrandTotal").Value);
                Assert.Equal(score[2], content.SelectSingleNode("/scores/@eoGrandTotal").Value);
                Assert.Equal(20, int.Parse(content.SelectSingleNode("/scores/@nsEuroWeb").Value) + int.Parse(content.SelectSingleNode("/scores/@eoEuroWeb").Value));
                Assert.True(window.Visible);
                ListView standings = Ui.Field<ListView>(Ui.Field<TorneoListView>(window, "torneoListView1"), "lvTorneo");
                Until(() => standings.Items.Count == 2);
                Assert.Contains("TorFabio-TorGina", standings.Items[0].SubItems[1].Text + standings.Items[1].SubItems[1].Text);
            });
        }

        /// <summary>
        /// Waits until the table's status starts with this text (true) or tells that the match ended.
        /// </summary>
        static bool Status(BurracoTableWindow table, string start)
        {
            Until(() => Ui.Field<Label>(table, "lblStatus").Text.StartsWith(start) || Ui.Field<Label>(table, "lblStatus").Text == "La partita è finita.");
            return Ui.Field<Label>(table, "lblStatus").Text.StartsWith(start);
        }

        [Fact]
        public void TheAdministratorRemovesTheAbsentPlayers()
        {
            InTorneo(600, "TorMax", (ui, window, torneoID, p) =>
            {
                Manage(ui, window, torneoID, () =>
                {
                    // "Il turno non può iniziare perchè mancano TorLea. Eliminarli dal torneo?"
                    ui.Expect(form => form.Text == "Gestisci torneo" && Box(form) == null, form => Ui.PressText(form, "Yes"));
                    ui.ExpectMessageBox("Gestisci torneo");
                });
                Assert.Equal(3, Partecipante.GetItems("TorneoID=" + torneoID).Count);
                Assert.Empty(Turno.GetItems("TorneoID=" + torneoID));
            }, "TorLea");
        }
    }
}
