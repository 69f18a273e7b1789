using System;
using System.Drawing;
using System.Linq;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using Ixlarix.LorraNor.ClientApplication;
using Ixlarix.LorraNor.ClientApplication.Extenders;
using Ixlarix.LorraNor.OtherCards;
using Microsoft.Win32;
using Xunit;

namespace Ixlarix.LorraNor.ClientApplication.Tests
{
    /// <summary>
    /// The jobs of the main window that need no server, each through its menu, button or tray
    /// item, on a new registry profile.
    /// </summary>
    public class MainWindowTests
    {
        public MainWindowTests()
        {
            Ui.NewProfile();
        }

        private static ToolStripItem Item(LorraNorMainWnd window, string name)
        {
            return Ui.Field<ToolStripItem>(window, name);
        }

        [Fact]
        public void LicenceAcceptedIsStoredAndNotAskedAgain()
        {
            Ui.Run(ui =>
            {
                Assert.True(ui.Start(true).Visible);
                Assert.Equal(1, Ui.RegistryValue(@"General\LicenseAcceptedNew"));
            });
            // The next start asks for the member form only.
            Ui.Run(ui =>
            {
                ui.Expect<DialogSocio>(null);
                ui.ExpectMessageBox("Scheda socio non compilata");
                Assert.True(ui.Start(false).Visible);
                Assert.Equal(new[] { "Verifica dati socio", "Scheda socio non compilata" }, ui.Seen.ToArray());
            });
        }

        [Fact]
        public void LicenceRefusedEndsTheProgram()
        {
            Ui.Run(ui =>
            {
                ui.Expect<LicenseDialog>("cmdNonAccetto");
                LorraNorMainWnd window = Ui.NewWindow();
                Application.Run(window);
                Assert.True(window.IsDisposed);
                Assert.Null(Ui.RegistryValue(@"General\LicenseAcceptedNew"));
            });
        }

        [Fact]
        public void MemberFormClosedCountsItsGraceThenEndsTheProgram()
        {
            Ui.Run(ui => ui.Start(true));
            Assert.Equal(2, Ui.RegistryValue(@"General\SocioCompiledFailedTimes"));

            Registry.CurrentUser.SetValue(@"Software\LorraNor.it\LorraNor\General\SocioCompiledFailedTimes", 5);
            Ui.Run(ui =>
            {
                ui.Expect<DialogSocio>(null);
                ui.ExpectMessageBox("Scheda socio non compilata");
                ui.Expect(form => form.Text == "Conferma uscita", form => Ui.PressText(form, "Yes"));
                LorraNorMainWnd window = Ui.NewWindow();
                Application.Run(window);
                Assert.True(window.IsDisposed);
            });
        }

        [Fact]
        public void OfflineMenusAndStatusHints()
        {
            Ui.Run(ui =>
            {
                LorraNorMainWnd window = ui.Start(true);
                Assert.True(Item(window, "mnuFileConnect").Enabled);
                Assert.True(Item(window, "toolStripConnect").Enabled);
                Assert.False(Item(window, "mnuFileDisconnect").Enabled);
                Assert.False(Item(window, "statoPersonaleToolStripMenuItem").Enabled);
                Assert.False(Item(window, "creaUnaPartitaDueGiocatoriToolStripMenuItem").Enabled);
                Assert.True(Item(window, "opzioniToolStripMenuItem").Enabled);

                ToolStripItem connect = Item(window, "mnuFileConnect");
                ToolStripStatusLabel status = Ui.Field<ToolStripStatusLabel>(window, "mainStatusLabel");
                typeof(ToolStripItem).GetMethod("OnMouseEnter", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(connect, new object[] { EventArgs.Empty });
                Assert.Equal("Apre il pannello per effettuare la connessione al server.", status.Text);
                typeof(ToolStripItem).GetMethod("OnMouseLeave", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(connect, new object[] { EventArgs.Empty });
                Assert.Equal("Disconnesso.", status.Text);
            });
        }

        private static T Find<T>(Control form, string name) where T : Control
        {
            return (T)form.Controls.Find(name, true)[0];
        }

        private static void Invoke(Control control, string method, EventArgs e)
        {
            typeof(Control).GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(control, new object[] { e });
        }

        [Fact]
        public void OptionsAreStoredAndReadBackAtTheNextStart()
        {
            Ui.Run(ui =>
            {
                LorraNorMainWnd window = ui.Start(true);
                ui.Expect(form => form is OptionsDialog, form =>
                {
                    Find<ComboBox>(form, "cmbCardDimension").SelectedIndex = Find<ComboBox>(form, "cmbCardDimension").Items.Count - 1;
                    Find<ComboBox>(form, "cmbCardsType").SelectedItem = OtherCardsType.Francesi;
                    Find<ComboBox>(form, "cmbOwnSideColor").SelectedIndex = Find<ComboBox>(form, "cmbOwnSideColor").Items.Count - 1;
                    Find<CheckedListBox>(form, "lstSounds").SetItemChecked(0, false);
                    Find<CheckBox>(form, "chkEmoticons").Checked = false;
                    Find<Button>(form, "btnChatFont").PerformClick();
                    Find<Button>(form, "btnChatColor").PerformClick();
                    Find<Button>(form, "btnOK").PerformClick();
                });
                // Mono's font dialog: size 14; its colour dialog: a colour of the palette.
                ui.Expect(form => form.Text == "Font", form =>
                {
                    foreach (Control control in form.Controls)
                        if (control is ListBox && ((ListBox)control).Items.Contains("14"))
                            ((ListBox)control).SelectedItem = "14";
                    Ui.PressText(form, "OK");
                });
                ui.Expect(form => form.Text == "Color", form =>
                {
                    foreach (Control control in form.Controls)
                        if (control.GetType().Name == "BaseColorControl")
                        {
                            Invoke(control.Controls[5], "OnMouseDown", new MouseEventArgs(MouseButtons.Left, 1, 3, 3, 0));
                            Invoke(control.Controls[5], "OnClick", EventArgs.Empty);
                        }
                    Ui.PressText(form, "OK");
                });
                Item(window, "opzioniToolStripMenuItem").PerformClick();
                ui.Wait();

                ColorDialog colorDialog = Ui.Field<ColorDialog>(window, "colorDialog1");
                Assert.Equal(2, Ui.RegistryValue(@"General\OtherCardsType"));
                Assert.Equal(0, Ui.RegistryValue(@"Sounds\Trill"));
                Assert.Equal(1, Ui.RegistryValue(@"Sounds\YourTurn"));
                Assert.Equal(0, Ui.RegistryValue(@"General\Emoticons"));
                Assert.Equal("14", Ui.RegistryValue(@"General\FontDimension"));
                Assert.Equal(ColorTranslator.ToHtml(Color.FromArgb(colorDialog.Color.ToArgb())), Ui.RegistryValue(@"General\FontColor"));
                Assert.NotEqual("#000000", Ui.RegistryValue(@"General\FontColor"));
                Assert.Equal("Abilita le emoticons", Item(window, "EmoticonStripButton").Text);
            });
            Ui.Run(ui =>
            {
                ui.Expect<DialogSocio>(null);
                ui.ExpectMessageBox("Scheda socio non compilata");
                ui.Start(false);
                Assert.Equal(OtherCardsType.Francesi, LorraNorConfiguration.OtherCardsType);
                Assert.Equal(Enum.GetValues(typeof(CardDimension)).Length - 1, (int)LorraNorConfiguration.DefaultCardDimension);
                Assert.Equal(Enum.GetValues(typeof(OwnSideColorEnum)).Length - 1, (int)LorraNorConfiguration.OwnSideColor);
                Assert.False(LorraNorConfiguration.TrillSoundEnabled);
                Assert.False(LorraNorConfiguration.EmoticonsEnabled);
                Assert.Equal(14f, LorraNorConfiguration.FontDimension);
            });
        }

        [Fact]
        public void ToolbarAndStatusBarAreHiddenAndShown()
        {
            Ui.Run(ui =>
            {
                LorraNorMainWnd window = ui.Start(true);
                ToolStripMenuItem toolbar = (ToolStripMenuItem)Item(window, "barreDegliStrumentiToolStripMenuItem");
                ToolStripMenuItem statusbar = (ToolStripMenuItem)Item(window, "barraDiStatoToolStripMenuItem");
                Assert.True(toolbar.Checked);
                toolbar.PerformClick();
                statusbar.PerformClick();
                Assert.False(Ui.Field<ToolStrip>(window, "toolStripMain").Visible);
                Assert.False(Ui.Field<StatusStrip>(window, "statusStrip").Visible);
                Assert.False(toolbar.Checked || statusbar.Checked);
                toolbar.PerformClick();
                statusbar.PerformClick();
                Assert.True(Ui.Field<ToolStrip>(window, "toolStripMain").Visible);
                Assert.True(Ui.Field<StatusStrip>(window, "statusStrip").Visible);
                Assert.True(toolbar.Checked && statusbar.Checked);
            });
        }

        [Fact]
        public void EmoticonsAndPrivateMessagesButtonsToggleTheirSettings()
        {
            Ui.Run(ui =>
            {
                LorraNorMainWnd window = ui.Start(true);
                ToolStripItem emoticons = Item(window, "EmoticonStripButton");
                ToolStripItem privateMessages = Item(window, "tsbEnablePrivateMessages");
                Image emoticonsOn = emoticons.Image;
                Assert.Equal("Disabilita i messaggi privati", privateMessages.Text);

                emoticons.PerformClick();
                privateMessages.PerformClick();
                Assert.Equal(0, Ui.RegistryValue(@"General\Emoticons"));
                Assert.Equal(0, Ui.RegistryValue(@"General\UserPrivateChat"));
                Assert.Equal("Abilita le emoticons", emoticons.Text);
                Assert.Equal("Abilita i messaggi privati", privateMessages.Text);
                Assert.NotSame(emoticonsOn, emoticons.Image);

                emoticons.PerformClick();
                privateMessages.PerformClick();
                Assert.True(LorraNorConfiguration.EmoticonsEnabled && LorraNorConfiguration.UserPrivateMessage);
                Assert.Equal("Disabilita le emoticons", emoticons.Text);
                Assert.Equal("Disabilita i messaggi privati", privateMessages.Text);
            });
        }

        [Fact]
        public void RulesAndAboutDialogsOpen()
        {
            Ui.Run(ui =>
            {
                LorraNorMainWnd window = ui.Start(true);
                bool onlyShow = false;
                ui.Expect(form => form is LicenseDialog, form =>
                {
                    onlyShow = !Find<Button>(form, "cmdNonAccetto").Visible && Find<Button>(form, "cmdAccetto").Text == "OK";
                    Ui.Press(form, "cmdAccetto");
                });
                Item(window, "leRegoleDiBurraToolStripMenuItem").PerformClick();
                Assert.True(onlyShow);

                string version = null;
                ui.Expect(form => form is AboutDialog, form =>
                {
                    version = Find<Label>(form, "lblVersion").Text;
                    Ui.Press(form, "btnOK");
                });
                Item(window, "informazioniSuLorraNorToolStripMenuItem").PerformClick();
                Assert.Equal("Versione 1.0.0", version);
            });
        }

        [Fact]
        public void WebSitePagesOpenUnderTheCurrentBaseUrl()
        {
            Ui.Run(ui =>
            {
                LorraNorMainWnd window = ui.Start(true);
                string[,] pages = {
                    { "homePageDiLorraNorToolStripMenuItem", "/Default.aspx" },
                    { "iMieiMessaggiToolStripMenuItem", "/User/Messaggi.aspx" },
                    { "communityToolStripMenuItem", "/Community/Default.aspx" },
                    { "forumToolStripMenuItem", "/Forum/Default.aspx" },
                    { "trovaAmiciToolStripMenuItem", "/Community/CercaAmici.aspx" },
                    { "classificheToolStripMenuItem", "/Classifiche/Default.aspx" },
                    { "toolStripGoToMyProfile", "/User/Profilo.aspx?u=" },
                    { "lorraNorTodayToolStripMenuItem", "/Today/Default.aspx" },
                    { "sommarioToolStripMenuItem", "/Help/Sommario.aspx" },
                    { "regoleDelGiocoToolStripMenuItem", "/Help/Regole.aspx" },
                    { "supportoTecnicoToolStripMenuItem", "/Help/Supporto.aspx" },
                    { "commentiESuggerimentiToolStripMenuItem", "/Help/Suggerimenti.aspx" } };
                for (int i = 0; i < pages.GetLength(0); i++)
                {
                    Assert.Equal("http://www.cardgames.example" + pages[i, 1], Ui.PageOpenedBy(Item(window, pages[i, 0]).PerformClick));
                    Assert.True(window.Visible);
                }
            });
        }

        [Fact]
        public void RemoteAssistanceDownloadFailureIsReported()
        {
            // tv.exe cannot be written beside the program (a folder stands there): the download
            // fails before it reaches the network
            string program = Path.Combine(Application.StartupPath, "tv.exe");
            Directory.CreateDirectory(program);
            try
            {
                Ui.Run(ui =>
                {
                    LorraNorMainWnd window = ui.Start(true);
                    bool forced = false;
                    // a FrmStatus still open after 15 s never saw its download end
                    System.Windows.Forms.Timer limit = new System.Windows.Forms.Timer { Interval = 15000 };
                    limit.Tick += delegate { limit.Stop(); forced = true; Application.OpenForms["FrmStatus"]?.Close(); };
                    limit.Start();
                    ui.ExpectMessageBox("Richiedi assistenza");
                    Item(window, "richiediAssistenzaToolStripMenuItem").PerformClick();
                    limit.Stop();
                    Assert.False(forced);
                    Assert.Equal(new[] { "Richiedi assistenza" }, ui.Seen.Skip(3).ToArray());
                });
            }
            finally
            {
                Directory.Delete(program);
            }
        }

        [Fact]
        public void TrayIconOpensAndExits()
        {
            Ui.Run(ui =>
            {
                LorraNorMainWnd window = ui.Start(true);
                window.WindowState = FormWindowState.Minimized;
                window.Hide();
                Item(window, "apriLorraNorToolStripMenuItem").PerformClick();
                Assert.True(window.Visible);
                Assert.Equal(FormWindowState.Normal, window.WindowState);

                NotifyIcon tray = Ui.Field<NotifyIcon>(window, "notifyIconMain");
                Assert.True(tray.Visible);
                // Exit ends the program's message loop.
                window.BeginInvoke(new MethodInvoker(() => Item(window, "esciDaLorraNorToolStripMenuItem").PerformClick()));
                Application.Run(window);
                Assert.False(tray.Visible);
                Assert.True(window.IsDisposed);
            });
        }
    }
}
