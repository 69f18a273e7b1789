/*
 * The client's main window: it lays out the menus, the toolbar, the user and room lists, the chats
 * and a profile panel, and it runs the session from login to logout. Load reads the settings and
 * may log in at once. OnMenuFileConnect and Connect open the end point and log in through
 * rootChannel, then FillLists fills the lists and JoinChannel joins the general room. The fields
 * endPoint, rootChannel, ownerPlayer and currentChannel are shared by most handlers, many of which
 * check them for null while logged out; Disconnect, CloseEndPoint and ClearAll reset them all.
 * Seat, observe and create commands pass through PlayAt, Observe or OnMenuActionsCreateMatch to
 * JoinTable and OpenTable, and site pages open in the browser through OpenWebPage.
 */
#region Using directives

using System;
using System.Drawing;
using System.IO;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Collections;
using System.Diagnostics;
using log4net;
using Ixlarix.CommunicationLayer;
using Ixlarix.CommunicationLayer.Client;
using Ixlarix.CommunicationLayer.Networking;
using Ixlarix.GameManagement;
using Ixlarix.GameManagement.Client;
using Ixlarix.GameManagement.Types;
using Ixlarix.LorraNor.ClientApplication.Controls;
using Ixlarix.LorraNor.ClientApplication.Extenders;

#endregion

namespace Ixlarix.LorraNor.ClientApplication
{
	public partial class LorraNorMainWnd : System.Windows.Forms.Form
	{
		#region Windows Form Designer generated code

		/// <summary>
		/// Builds every control, nests it and wires its Click event to a handler below. The menu
		/// bar, the toolbar and the two context menus reuse the same handlers;
		/// OnMenuActionsCreateMatch, for example, serves the Azioni menu, the tables' context menu
		/// and the toolbar. Each item gets an EnableType through autoEnableManager and a hint for
		/// mainStatusLabel through statusMessage1. Layout is suspended at the start and resumed at
		/// the end, so the whole tree is laid out only once.
		/// </summary>
		private void InitializeComponent() 
		{
			this.components = new System.ComponentModel.Container();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(LorraNorMainWnd));
            this.menuStripMain = new System.Windows.Forms.MenuStrip();
            this.mnuFile = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuFileConnect = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuFileDisconnect = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem4 = new System.Windows.Forms.ToolStripSeparator();
            this.statoPersonaleToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.inLineaToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.occupatoToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.tornoSubitoToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.nonAlComputerToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.alTelefonoToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.aPranzoToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem1 = new System.Windows.Forms.ToolStripSeparator();
            this.vaiAToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.homePageDiLorraNorToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.iMieiMessaggiToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem17 = new System.Windows.Forms.ToolStripSeparator();
            this.communityToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.forumToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.trovaAmiciToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.classificheToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem6 = new System.Windows.Forms.ToolStripSeparator();
            this.mnuFileExit = new System.Windows.Forms.ToolStripMenuItem();
            this.visualizzaToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.barreDegliStrumentiToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.barraDiStatoToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem8 = new System.Windows.Forms.ToolStripSeparator();
            this.classificaToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.schedaPersonaleToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem9 = new System.Windows.Forms.ToolStripSeparator();
            this.utentiPreferitiToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.listaNeraToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem5 = new System.Windows.Forms.ToolStripSeparator();
            this.partiteSospeseToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem20 = new System.Windows.Forms.ToolStripSeparator();
            this.lorraNorTodayToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.contattiToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.inviaUnMessaggioIstantaneoToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem7 = new System.Windows.Forms.ToolStripSeparator();
            this.aggiungiAiPreferitiToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.rimuoviDaiPreferitiToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem13 = new System.Windows.Forms.ToolStripSeparator();
            this.aggiungiAListaNeraToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.rimuoviDallaListaNeraToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem12 = new System.Windows.Forms.ToolStripSeparator();
            this.visualizzaIlProfiloUtenteToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.azioniToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.creaUnaPartitaDueGiocatoriToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem14 = new System.Windows.Forms.ToolStripSeparator();
            this.giocaComeNordToolStripMenuItem1 = new System.Windows.Forms.ToolStripMenuItem();
            this.giocaComeEstToolStripMenuItem1 = new System.Windows.Forms.ToolStripMenuItem();
            this.giocaComeSudToolStripMenuItem1 = new System.Windows.Forms.ToolStripMenuItem();
            this.giocaComeOvestToolStripMenuItem1 = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem15 = new System.Windows.Forms.ToolStripSeparator();
            this.osservaLaPartitaToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem16 = new System.Windows.Forms.ToolStripSeparator();
            this.visualizzToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.visualizzaIlLogDellePartiteToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.tsmLineaTorneo = new System.Windows.Forms.ToolStripSeparator();
            this.gestisciTorneoToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.strumentiToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.opzioniToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem2 = new System.Windows.Forms.ToolStripMenuItem();
            this.sommarioToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.regoleDelGiocoToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.supportoTecnicoToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.commentiESuggerimentiToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.verificaDisponibilitàAggiornamentiToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem22 = new System.Windows.Forms.ToolStripSeparator();
            this.richiediAssistenzaToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem3 = new System.Windows.Forms.ToolStripSeparator();
            this.informazioniSuLorraNorToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem21 = new System.Windows.Forms.ToolStripSeparator();
            this.leRegoleDiBurraToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.statusStrip = new System.Windows.Forms.StatusStrip();
            this.mainStatusLabel = new System.Windows.Forms.ToolStripStatusLabel();
            this.usersOnlineStatusLabel = new System.Windows.Forms.ToolStripStatusLabel();
            this.ctxMenuTables = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.creaTavoloToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem10 = new System.Windows.Forms.ToolStripSeparator();
            this.giocaComeNordToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.giocaComeEstToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.giocaComeSudToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.giocaComeOvestToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem11 = new System.Windows.Forms.ToolStripSeparator();
            this.osservaToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.colorDialog1 = new System.Windows.Forms.ColorDialog();
            this.fontDialog1 = new System.Windows.Forms.FontDialog();
            this.accediToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.disconnettiToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.inviaUnMessaggioIstantaneoToolStripMenuItem1 = new System.Windows.Forms.ToolStripMenuItem();
            this.statoPersonaleToolStripMenuItem1 = new System.Windows.Forms.ToolStripMenuItem();
            this.inLineaToolStripMenuItem1 = new System.Windows.Forms.ToolStripMenuItem();
            this.occupatoToolStripMenuItem1 = new System.Windows.Forms.ToolStripMenuItem();
            this.tornoSubitoToolStripMenuItem1 = new System.Windows.Forms.ToolStripMenuItem();
            this.nonAlComputerToolStripMenuItem1 = new System.Windows.Forms.ToolStripMenuItem();
            this.alTelefonoToolStripMenuItem1 = new System.Windows.Forms.ToolStripMenuItem();
            this.aPranzoToolStripMenuItem1 = new System.Windows.Forms.ToolStripMenuItem();
            this.homePageDiLorraNorToolStripMenuItem1 = new System.Windows.Forms.ToolStripMenuItem();
            this.iMieiMessaggiToolStripMenuItem1 = new System.Windows.Forms.ToolStripMenuItem();
            this.apriLorraNorToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.esciDaLorraNorToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.notifyIconMain = new System.Windows.Forms.NotifyIcon(this.components);
            this.ctxMenuNotifyIcon = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.toolStripMenuItem18 = new System.Windows.Forms.ToolStripSeparator();
            this.toolStripMenuItem19 = new System.Windows.Forms.ToolStripSeparator();
            this.statusMessage1 = new Ixlarix.LorraNor.ClientApplication.Extenders.StatusMessage();
            this.autoEnableManager = new Ixlarix.LorraNor.ClientApplication.Extenders.AutoEnable();
            this.tableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
            this.tabUsers = new System.Windows.Forms.TabControl();
            this.tabUsersOnline = new System.Windows.Forms.TabPage();
            this.usersOnlineList = new Ixlarix.LorraNor.ClientApplication.Controls.UsersListView();
            this.tabUsersInChannel = new System.Windows.Forms.TabPage();
            this.usersInChannelList = new Ixlarix.LorraNor.ClientApplication.Controls.UsersListView();
            this.tabFavoriteUsers = new System.Windows.Forms.TabPage();
            this.favouriteUsersList = new Ixlarix.LorraNor.ClientApplication.Controls.UsersListView();
            this.tabBlackListUsers = new System.Windows.Forms.TabPage();
            this.blackListedUsersList = new Ixlarix.LorraNor.ClientApplication.Controls.UsersListView();
            this.tabRooms = new System.Windows.Forms.TabPage();
            this.channelsList = new Ixlarix.LorraNor.ClientApplication.Controls.ChannelsListView();
            this.tabTorneoStats = new System.Windows.Forms.TabPage();
            this.torneoListView1 = new Ixlarix.LorraNor.ClientApplication.Controls.TorneoListView();
            this.tableLayoutPanel2 = new System.Windows.Forms.TableLayoutPanel();
            this.webRadio = new System.Windows.Forms.WebBrowser();
            this.pnlProfile = new System.Windows.Forms.Panel();
            this.btnPrivateMessage = new System.Windows.Forms.Button();
            this.btlFormTrill = new System.Windows.Forms.Button();
            this.btnFormProfile = new System.Windows.Forms.Button();
            this.lblPartiteGiocate = new System.Windows.Forms.Label();
            this.pbCorona = new System.Windows.Forms.PictureBox();
            this.lblLevelName = new System.Windows.Forms.Label();
            this.lblUsername = new System.Windows.Forms.Label();
            this.pbAvatar = new System.Windows.Forms.PictureBox();
            this.tabMainPanel = new System.Windows.Forms.TabControl();
            this.tabMainRoomChat = new System.Windows.Forms.TabPage();
            this.chatPanelMain = new Ixlarix.LorraNor.ClientApplication.Controls.ChatPanel();
            this.tabRoomTables = new System.Windows.Forms.TabPage();
            this.tablesListView = new Ixlarix.LorraNor.ClientApplication.Controls.TablesListView();
            this.tabRoomChat = new System.Windows.Forms.TabPage();
            this.chatPanelChannel = new Ixlarix.LorraNor.ClientApplication.Controls.ChatPanel();
            this.toolStripMain = new System.Windows.Forms.ToolStrip();
            this.toolStripConnect = new System.Windows.Forms.ToolStripButton();
            this.toolStripDisconnect = new System.Windows.Forms.ToolStripButton();
            this.toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            this.toolStripGoToHomePage = new System.Windows.Forms.ToolStripButton();
            this.toolStripGoToCommunity = new System.Windows.Forms.ToolStripButton();
            this.toolStripGoToFindFriends = new System.Windows.Forms.ToolStripButton();
            this.retrieveStoredMatchesToolStripButton = new System.Windows.Forms.ToolStripButton();
            this.TodaytoolStripButton = new System.Windows.Forms.ToolStripButton();
            this.toolStripSeparator2 = new System.Windows.Forms.ToolStripSeparator();
            this.toolStripGoToMyProfile = new System.Windows.Forms.ToolStripButton();
            this.toolStripGoToMyMessages = new System.Windows.Forms.ToolStripButton();
            this.toolStripRanking = new System.Windows.Forms.ToolStripButton();
            this.toolStripCreateMatch = new System.Windows.Forms.ToolStripButton();
            this.toolStripSeparator4 = new System.Windows.Forms.ToolStripSeparator();
            this.EmoticonStripButton = new System.Windows.Forms.ToolStripButton();
            this.tsbEnablePrivateMessages = new System.Windows.Forms.ToolStripButton();
            this.toolStripSeparator3 = new System.Windows.Forms.ToolStripSeparator();
            this.toolStripOptions = new System.Windows.Forms.ToolStripButton();
            this.helpToolStripButton = new System.Windows.Forms.ToolStripButton();
            this.LogtoolStripButton = new System.Windows.Forms.ToolStripButton();
            this.toolStripSeparator5 = new System.Windows.Forms.ToolStripSeparator();
            this.tsbShowSocio = new System.Windows.Forms.ToolStripButton();
            this.toolStripSeparator6 = new System.Windows.Forms.ToolStripSeparator();
            this.tsbTeleAssistenza = new System.Windows.Forms.ToolStripButton();
            this.toolStripSeparator7 = new System.Windows.Forms.ToolStripSeparator();
            this.tsbRinnovo = new System.Windows.Forms.ToolStripButton();
            this.splitContainer1 = new System.Windows.Forms.SplitContainer();
            this.webBanner = new System.Windows.Forms.WebBrowser();
            this.menuStripMain.SuspendLayout();
            this.statusStrip.SuspendLayout();
            this.ctxMenuTables.SuspendLayout();
            this.ctxMenuNotifyIcon.SuspendLayout();
            this.tableLayoutPanel1.SuspendLayout();
            this.tabUsers.SuspendLayout();
            this.tabUsersOnline.SuspendLayout();
            this.tabUsersInChannel.SuspendLayout();
            this.tabFavoriteUsers.SuspendLayout();
            this.tabBlackListUsers.SuspendLayout();
            this.tabRooms.SuspendLayout();
            this.tabTorneoStats.SuspendLayout();
            this.tableLayoutPanel2.SuspendLayout();
            this.pnlProfile.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pbCorona)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pbAvatar)).BeginInit();
            this.tabMainPanel.SuspendLayout();
            this.tabMainRoomChat.SuspendLayout();
            this.tabRoomTables.SuspendLayout();
            this.tabRoomChat.SuspendLayout();
            this.toolStripMain.SuspendLayout();
            this.splitContainer1.Panel1.SuspendLayout();
            this.splitContainer1.Panel2.SuspendLayout();
            this.splitContainer1.SuspendLayout();
            this.SuspendLayout();
            // 
            // menuStripMain
            // 
            this.autoEnableManager.SetAutoEnable(this.menuStripMain, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.menuStripMain.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.mnuFile,
            this.visualizzaToolStripMenuItem,
            this.contattiToolStripMenuItem,
            this.azioniToolStripMenuItem,
            this.strumentiToolStripMenuItem,
            this.toolStripMenuItem2});
            this.menuStripMain.Location = new System.Drawing.Point(0, 0);
            this.menuStripMain.Name = "menuStripMain";
            this.menuStripMain.Size = new System.Drawing.Size(892, 24);
            this.menuStripMain.TabIndex = 1;
            this.menuStripMain.Text = "menuStrip2";
            // 
            // mnuFile
            // 
            this.autoEnableManager.SetAutoEnable(this.mnuFile, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.mnuFile.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.mnuFileConnect,
            this.mnuFileDisconnect,
            this.toolStripMenuItem4,
            this.statoPersonaleToolStripMenuItem,
            this.toolStripMenuItem1,
            this.vaiAToolStripMenuItem,
            this.toolStripMenuItem6,
            this.mnuFileExit});
            this.mnuFile.Name = "mnuFile";
            this.mnuFile.Size = new System.Drawing.Size(37, 20);
            this.statusMessage1.SetStatusMessage(this.mnuFile, null);
            this.mnuFile.Text = "&File";
            // 
            // mnuFileConnect
            // 
            this.autoEnableManager.SetAutoEnable(this.mnuFileConnect, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.LogOnly);
            this.mnuFileConnect.Image = ((System.Drawing.Image)(resources.GetObject("mnuFileConnect.Image")));
            this.mnuFileConnect.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.mnuFileConnect.Name = "mnuFileConnect";
            this.mnuFileConnect.Size = new System.Drawing.Size(155, 22);
            this.statusMessage1.SetStatusMessage(this.mnuFileConnect, "Apre il pannello per effettuare la connessione al server.");
            this.mnuFileConnect.Text = "Accedi...";
            this.mnuFileConnect.Click += new System.EventHandler(OnMenuFileConnect);
            // 
            // mnuFileDisconnect
            // 
            this.autoEnableManager.SetAutoEnable(this.mnuFileDisconnect, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.Connected);
            this.mnuFileDisconnect.Image = ((System.Drawing.Image)(resources.GetObject("mnuFileDisconnect.Image")));
            this.mnuFileDisconnect.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.mnuFileDisconnect.Name = "mnuFileDisconnect";
            this.mnuFileDisconnect.Size = new System.Drawing.Size(155, 22);
            this.statusMessage1.SetStatusMessage(this.mnuFileDisconnect, "Disconnetti dal server di gioco.");
            this.mnuFileDisconnect.Text = "Disconnetti";
            this.mnuFileDisconnect.Click += new System.EventHandler(OnMenuFileDisconnect);
            // 
            // toolStripMenuItem4
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripMenuItem4, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripMenuItem4.Name = "toolStripMenuItem4";
            this.toolStripMenuItem4.Size = new System.Drawing.Size(152, 6);
            // 
            // statoPersonaleToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.statoPersonaleToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.Connected);
            this.statoPersonaleToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.inLineaToolStripMenuItem,
            this.occupatoToolStripMenuItem,
            this.tornoSubitoToolStripMenuItem,
            this.nonAlComputerToolStripMenuItem,
            this.alTelefonoToolStripMenuItem,
            this.aPranzoToolStripMenuItem});
            this.statoPersonaleToolStripMenuItem.Name = "statoPersonaleToolStripMenuItem";
            this.statoPersonaleToolStripMenuItem.Size = new System.Drawing.Size(155, 22);
            this.statusMessage1.SetStatusMessage(this.statoPersonaleToolStripMenuItem, "Cambia il tuo stato personale.");
            this.statoPersonaleToolStripMenuItem.Text = "Stato personale";
            // 
            // inLineaToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.inLineaToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.Connected);
            this.inLineaToolStripMenuItem.Name = "inLineaToolStripMenuItem";
            this.inLineaToolStripMenuItem.Size = new System.Drawing.Size(164, 22);
            this.statusMessage1.SetStatusMessage(this.inLineaToolStripMenuItem, "Cambia il tuo stato personale come In linea.");
            this.inLineaToolStripMenuItem.Text = "In &linea";
            this.inLineaToolStripMenuItem.Click += new System.EventHandler(this.OnMenuFilePersonalStatusOnline);
            // 
            // occupatoToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.occupatoToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.Connected);
            this.occupatoToolStripMenuItem.Name = "occupatoToolStripMenuItem";
            this.occupatoToolStripMenuItem.Size = new System.Drawing.Size(164, 22);
            this.statusMessage1.SetStatusMessage(this.occupatoToolStripMenuItem, "Cambia il tuo stato personale come Occupato.");
            this.occupatoToolStripMenuItem.Text = "&Occupato";
            this.occupatoToolStripMenuItem.Click += new System.EventHandler(this.OnMenuFilePersonalStatusBusy);
            // 
            // tornoSubitoToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.tornoSubitoToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.Connected);
            this.tornoSubitoToolStripMenuItem.Name = "tornoSubitoToolStripMenuItem";
            this.tornoSubitoToolStripMenuItem.Size = new System.Drawing.Size(164, 22);
            this.statusMessage1.SetStatusMessage(this.tornoSubitoToolStripMenuItem, "Cambia il tuo stato personale come Torno subito.");
            this.tornoSubitoToolStripMenuItem.Text = "&Torno subito";
            this.tornoSubitoToolStripMenuItem.Click += new System.EventHandler(this.OnMenuFilePersonalStatusBeRightBack);
            // 
            // nonAlComputerToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.nonAlComputerToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.Connected);
            this.nonAlComputerToolStripMenuItem.Name = "nonAlComputerToolStripMenuItem";
            this.nonAlComputerToolStripMenuItem.Size = new System.Drawing.Size(164, 22);
            this.statusMessage1.SetStatusMessage(this.nonAlComputerToolStripMenuItem, "Cambia il tuo stato personale come Non al computer.");
            this.nonAlComputerToolStripMenuItem.Text = "Non al &computer";
            this.nonAlComputerToolStripMenuItem.Click += new System.EventHandler(this.OnMenuFilePersonalStatusAway);
            // 
            // alTelefonoToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.alTelefonoToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.Connected);
            this.alTelefonoToolStripMenuItem.Name = "alTelefonoToolStripMenuItem";
            this.alTelefonoToolStripMenuItem.Size = new System.Drawing.Size(164, 22);
            this.statusMessage1.SetStatusMessage(this.alTelefonoToolStripMenuItem, "Cambia il tuo stato personale come Al telefono.");
            this.alTelefonoToolStripMenuItem.Text = "Al tele&fono";
            this.alTelefonoToolStripMenuItem.Click += new System.EventHandler(this.OnMenuFilePersonalStatusOnPhone);
            // 
            // aPranzoToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.aPranzoToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.Connected);
            this.aPranzoToolStripMenuItem.Name = "aPranzoToolStripMenuItem";
            this.aPranzoToolStripMenuItem.Size = new System.Drawing.Size(164, 22);
            this.statusMessage1.SetStatusMessage(this.aPranzoToolStripMenuItem, "Cambia il tuo stato personale come A pranzo.");
            this.aPranzoToolStripMenuItem.Text = "A pran&zo";
            this.aPranzoToolStripMenuItem.Click += new System.EventHandler(this.OnMenuFilePersonalStatusOnLunch);
            // 
            // toolStripMenuItem1
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripMenuItem1, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripMenuItem1.Name = "toolStripMenuItem1";
            this.toolStripMenuItem1.Size = new System.Drawing.Size(152, 6);
            // 
            // vaiAToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.vaiAToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.vaiAToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.homePageDiLorraNorToolStripMenuItem,
            this.iMieiMessaggiToolStripMenuItem,
            this.toolStripMenuItem17,
            this.communityToolStripMenuItem,
            this.forumToolStripMenuItem,
            this.trovaAmiciToolStripMenuItem,
            this.classificheToolStripMenuItem});
            this.vaiAToolStripMenuItem.Name = "vaiAToolStripMenuItem";
            this.vaiAToolStripMenuItem.Size = new System.Drawing.Size(155, 22);
            this.statusMessage1.SetStatusMessage(this.vaiAToolStripMenuItem, null);
            this.vaiAToolStripMenuItem.Text = "Vai a";
            // 
            // homePageDiLorraNorToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.homePageDiLorraNorToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.homePageDiLorraNorToolStripMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("homePageDiLorraNorToolStripMenuItem.Image")));
            this.homePageDiLorraNorToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.homePageDiLorraNorToolStripMenuItem.Name = "homePageDiLorraNorToolStripMenuItem";
            this.homePageDiLorraNorToolStripMenuItem.Size = new System.Drawing.Size(217, 22);
            this.statusMessage1.SetStatusMessage(this.homePageDiLorraNorToolStripMenuItem, "Accedi alla home page di LorraNor.");
            this.homePageDiLorraNorToolStripMenuItem.Text = "Home page di LorraNor";
            this.homePageDiLorraNorToolStripMenuItem.Click += new System.EventHandler(this.OnMenuFileGoToHomePage);
            // 
            // iMieiMessaggiToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.iMieiMessaggiToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.iMieiMessaggiToolStripMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("iMieiMessaggiToolStripMenuItem.Image")));
            this.iMieiMessaggiToolStripMenuItem.Name = "iMieiMessaggiToolStripMenuItem";
            this.iMieiMessaggiToolStripMenuItem.Size = new System.Drawing.Size(217, 22);
            this.statusMessage1.SetStatusMessage(this.iMieiMessaggiToolStripMenuItem, "Accedi alla tua casella di messaggi privati online.");
            this.iMieiMessaggiToolStripMenuItem.Text = "I miei messaggi";
            this.iMieiMessaggiToolStripMenuItem.Click += new System.EventHandler(this.OnMenuFileGoToMyMessages);
            // 
            // toolStripMenuItem17
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripMenuItem17, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripMenuItem17.Name = "toolStripMenuItem17";
            this.toolStripMenuItem17.Size = new System.Drawing.Size(214, 6);
            // 
            // communityToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.communityToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.communityToolStripMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("communityToolStripMenuItem.Image")));
            this.communityToolStripMenuItem.Name = "communityToolStripMenuItem";
            this.communityToolStripMenuItem.Size = new System.Drawing.Size(217, 22);
            this.statusMessage1.SetStatusMessage(this.communityToolStripMenuItem, "Vai alla pagina della Community.");
            this.communityToolStripMenuItem.Text = "Community";
            this.communityToolStripMenuItem.Click += new System.EventHandler(this.OnMenuFileGoToCommunity);
            // 
            // forumToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.forumToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.forumToolStripMenuItem.Name = "forumToolStripMenuItem";
            this.forumToolStripMenuItem.Size = new System.Drawing.Size(217, 22);
            this.statusMessage1.SetStatusMessage(this.forumToolStripMenuItem, null);
            this.forumToolStripMenuItem.Text = "Forum";
            this.forumToolStripMenuItem.Click += new System.EventHandler(this.OnMenuFileGoToForum);
            // 
            // trovaAmiciToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.trovaAmiciToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.trovaAmiciToolStripMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("trovaAmiciToolStripMenuItem.Image")));
            this.trovaAmiciToolStripMenuItem.Name = "trovaAmiciToolStripMenuItem";
            this.trovaAmiciToolStripMenuItem.Size = new System.Drawing.Size(217, 22);
            this.statusMessage1.SetStatusMessage(this.trovaAmiciToolStripMenuItem, null);
            this.trovaAmiciToolStripMenuItem.Text = "Cerca amici";
            this.trovaAmiciToolStripMenuItem.Click += new System.EventHandler(this.OnMenuFileGoToFindFriends);
            // 
            // classificheToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.classificheToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.classificheToolStripMenuItem.Image = global::Ixlarix.LorraNor.ClientApplication.Properties.Resources.Classifica;
            this.classificheToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.classificheToolStripMenuItem.Name = "classificheToolStripMenuItem";
            this.classificheToolStripMenuItem.Size = new System.Drawing.Size(217, 22);
            this.statusMessage1.SetStatusMessage(this.classificheToolStripMenuItem, null);
            this.classificheToolStripMenuItem.Text = "Classifiche";
            this.classificheToolStripMenuItem.Click += new System.EventHandler(this.OnMenuFileGoToRanking);
            // 
            // toolStripMenuItem6
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripMenuItem6, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripMenuItem6.Name = "toolStripMenuItem6";
            this.toolStripMenuItem6.Size = new System.Drawing.Size(152, 6);
            // 
            // mnuFileExit
            // 
            this.autoEnableManager.SetAutoEnable(this.mnuFileExit, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.mnuFileExit.Name = "mnuFileExit";
            this.mnuFileExit.Size = new System.Drawing.Size(155, 22);
            this.statusMessage1.SetStatusMessage(this.mnuFileExit, "Disconnetti dal server ed esci da LorraNor.");
            this.mnuFileExit.Text = "&Esci";
            this.mnuFileExit.Click += new System.EventHandler(OnMenuFileExit);
            // 
            // visualizzaToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.visualizzaToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.visualizzaToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.barreDegliStrumentiToolStripMenuItem,
            this.barraDiStatoToolStripMenuItem,
            this.toolStripMenuItem8,
            this.classificaToolStripMenuItem,
            this.schedaPersonaleToolStripMenuItem,
            this.toolStripMenuItem9,
            this.utentiPreferitiToolStripMenuItem,
            this.listaNeraToolStripMenuItem,
            this.toolStripMenuItem5,
            this.partiteSospeseToolStripMenuItem,
            this.toolStripMenuItem20,
            this.lorraNorTodayToolStripMenuItem});
            this.visualizzaToolStripMenuItem.Name = "visualizzaToolStripMenuItem";
            this.visualizzaToolStripMenuItem.Size = new System.Drawing.Size(69, 20);
            this.statusMessage1.SetStatusMessage(this.visualizzaToolStripMenuItem, null);
            this.visualizzaToolStripMenuItem.Text = "&Visualizza";
            // 
            // barreDegliStrumentiToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.barreDegliStrumentiToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.barreDegliStrumentiToolStripMenuItem.Name = "barreDegliStrumentiToolStripMenuItem";
            this.barreDegliStrumentiToolStripMenuItem.Size = new System.Drawing.Size(184, 22);
            this.statusMessage1.SetStatusMessage(this.barreDegliStrumentiToolStripMenuItem, null);
            this.barreDegliStrumentiToolStripMenuItem.Text = "Barre degli strumenti";
            this.barreDegliStrumentiToolStripMenuItem.Click += new System.EventHandler(this.OnMenuViewToolbar);
            // 
            // barraDiStatoToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.barraDiStatoToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.barraDiStatoToolStripMenuItem.Name = "barraDiStatoToolStripMenuItem";
            this.barraDiStatoToolStripMenuItem.Size = new System.Drawing.Size(184, 22);
            this.statusMessage1.SetStatusMessage(this.barraDiStatoToolStripMenuItem, null);
            this.barraDiStatoToolStripMenuItem.Text = "Barra di stato";
            this.barraDiStatoToolStripMenuItem.Click += new System.EventHandler(this.OnMenuViewStatusbar);
            // 
            // toolStripMenuItem8
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripMenuItem8, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripMenuItem8.Name = "toolStripMenuItem8";
            this.toolStripMenuItem8.Size = new System.Drawing.Size(181, 6);
            // 
            // classificaToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.classificaToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.Connected);
            this.classificaToolStripMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("classificaToolStripMenuItem.Image")));
            this.classificaToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.classificaToolStripMenuItem.Name = "classificaToolStripMenuItem";
            this.classificaToolStripMenuItem.Size = new System.Drawing.Size(184, 22);
            this.statusMessage1.SetStatusMessage(this.classificaToolStripMenuItem, null);
            this.classificaToolStripMenuItem.Text = "Classifica";
            this.classificaToolStripMenuItem.Click += new System.EventHandler(this.OnMenuViewRanking);
            // 
            // schedaPersonaleToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.schedaPersonaleToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.Connected);
            this.schedaPersonaleToolStripMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("schedaPersonaleToolStripMenuItem.Image")));
            this.schedaPersonaleToolStripMenuItem.Name = "schedaPersonaleToolStripMenuItem";
            this.schedaPersonaleToolStripMenuItem.Size = new System.Drawing.Size(184, 22);
            this.statusMessage1.SetStatusMessage(this.schedaPersonaleToolStripMenuItem, null);
            this.schedaPersonaleToolStripMenuItem.Text = "Il mio profilo";
            this.schedaPersonaleToolStripMenuItem.Click += new System.EventHandler(this.OnMenuViewMyProfile);
            // 
            // toolStripMenuItem9
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripMenuItem9, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripMenuItem9.Name = "toolStripMenuItem9";
            this.toolStripMenuItem9.Size = new System.Drawing.Size(181, 6);
            // 
            // utentiPreferitiToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.utentiPreferitiToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.Connected);
            this.utentiPreferitiToolStripMenuItem.Name = "utentiPreferitiToolStripMenuItem";
            this.utentiPreferitiToolStripMenuItem.Size = new System.Drawing.Size(184, 22);
            this.statusMessage1.SetStatusMessage(this.utentiPreferitiToolStripMenuItem, null);
            this.utentiPreferitiToolStripMenuItem.Text = "Utenti preferiti";
            this.utentiPreferitiToolStripMenuItem.Click += new System.EventHandler(this.OnMenuViewFavorites);
            // 
            // listaNeraToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.listaNeraToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.Connected);
            this.listaNeraToolStripMenuItem.Name = "listaNeraToolStripMenuItem";
            this.listaNeraToolStripMenuItem.Size = new System.Drawing.Size(184, 22);
            this.statusMessage1.SetStatusMessage(this.listaNeraToolStripMenuItem, null);
            this.listaNeraToolStripMenuItem.Text = "Lista nera";
            this.listaNeraToolStripMenuItem.Click += new System.EventHandler(this.OnMenuViewBlackList);
            // 
            // toolStripMenuItem5
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripMenuItem5, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripMenuItem5.Name = "toolStripMenuItem5";
            this.toolStripMenuItem5.Size = new System.Drawing.Size(181, 6);
            // 
            // partiteSospeseToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.partiteSospeseToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.GeneralChannelOnly);
            this.partiteSospeseToolStripMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("partiteSospeseToolStripMenuItem.Image")));
            this.partiteSospeseToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.partiteSospeseToolStripMenuItem.Name = "partiteSospeseToolStripMenuItem";
            this.partiteSospeseToolStripMenuItem.Size = new System.Drawing.Size(184, 22);
            this.statusMessage1.SetStatusMessage(this.partiteSospeseToolStripMenuItem, null);
            this.partiteSospeseToolStripMenuItem.Text = "Partite sospese";
            this.partiteSospeseToolStripMenuItem.Click += new System.EventHandler(this.OnRetrieveStoredMatches);
            // 
            // toolStripMenuItem20
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripMenuItem20, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripMenuItem20.Name = "toolStripMenuItem20";
            this.toolStripMenuItem20.Size = new System.Drawing.Size(181, 6);
            // 
            // lorraNorTodayToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.lorraNorTodayToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.lorraNorTodayToolStripMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("lorraNorTodayToolStripMenuItem.Image")));
            this.lorraNorTodayToolStripMenuItem.Name = "lorraNorTodayToolStripMenuItem";
            this.lorraNorTodayToolStripMenuItem.Size = new System.Drawing.Size(184, 22);
            this.statusMessage1.SetStatusMessage(this.lorraNorTodayToolStripMenuItem, null);
            this.lorraNorTodayToolStripMenuItem.Text = "LorraNor Today";
            this.lorraNorTodayToolStripMenuItem.Click += new System.EventHandler(this.lorraNorTodayToolStripMenuItem_Click);
            // 
            // contattiToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.contattiToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.contattiToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.inviaUnMessaggioIstantaneoToolStripMenuItem,
            this.toolStripMenuItem7,
            this.aggiungiAiPreferitiToolStripMenuItem,
            this.rimuoviDaiPreferitiToolStripMenuItem,
            this.toolStripMenuItem13,
            this.aggiungiAListaNeraToolStripMenuItem,
            this.rimuoviDallaListaNeraToolStripMenuItem,
            this.toolStripMenuItem12,
            this.visualizzaIlProfiloUtenteToolStripMenuItem});
            this.contattiToolStripMenuItem.Name = "contattiToolStripMenuItem";
            this.contattiToolStripMenuItem.Size = new System.Drawing.Size(62, 20);
            this.statusMessage1.SetStatusMessage(this.contattiToolStripMenuItem, null);
            this.contattiToolStripMenuItem.Text = "&Contatti";
            // 
            // inviaUnMessaggioIstantaneoToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.inviaUnMessaggioIstantaneoToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.Connected);
            this.inviaUnMessaggioIstantaneoToolStripMenuItem.Name = "inviaUnMessaggioIstantaneoToolStripMenuItem";
            this.inviaUnMessaggioIstantaneoToolStripMenuItem.Size = new System.Drawing.Size(243, 22);
            this.statusMessage1.SetStatusMessage(this.inviaUnMessaggioIstantaneoToolStripMenuItem, null);
            this.inviaUnMessaggioIstantaneoToolStripMenuItem.Text = "Invia un messaggio istantaneo...";
            this.inviaUnMessaggioIstantaneoToolStripMenuItem.Click += new System.EventHandler(this.OnMenuContactsSendInstantMessage);
            // 
            // toolStripMenuItem7
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripMenuItem7, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripMenuItem7.Name = "toolStripMenuItem7";
            this.toolStripMenuItem7.Size = new System.Drawing.Size(240, 6);
            // 
            // aggiungiAiPreferitiToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.aggiungiAiPreferitiToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.Connected);
            this.aggiungiAiPreferitiToolStripMenuItem.Name = "aggiungiAiPreferitiToolStripMenuItem";
            this.aggiungiAiPreferitiToolStripMenuItem.Size = new System.Drawing.Size(243, 22);
            this.statusMessage1.SetStatusMessage(this.aggiungiAiPreferitiToolStripMenuItem, null);
            this.aggiungiAiPreferitiToolStripMenuItem.Text = "Aggiungi ai preferiti...";
            this.aggiungiAiPreferitiToolStripMenuItem.Click += new System.EventHandler(this.OnMenuContactsAddToFavorites);
            // 
            // rimuoviDaiPreferitiToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.rimuoviDaiPreferitiToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.Connected);
            this.rimuoviDaiPreferitiToolStripMenuItem.Name = "rimuoviDaiPreferitiToolStripMenuItem";
            this.rimuoviDaiPreferitiToolStripMenuItem.Size = new System.Drawing.Size(243, 22);
            this.statusMessage1.SetStatusMessage(this.rimuoviDaiPreferitiToolStripMenuItem, null);
            this.rimuoviDaiPreferitiToolStripMenuItem.Text = "Rimuovi dai preferiti...";
            this.rimuoviDaiPreferitiToolStripMenuItem.Click += new System.EventHandler(this.OnMenuContactsRemoveFromFavorites);
            // 
            // toolStripMenuItem13
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripMenuItem13, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripMenuItem13.Name = "toolStripMenuItem13";
            this.toolStripMenuItem13.Size = new System.Drawing.Size(240, 6);
            // 
            // aggiungiAListaNeraToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.aggiungiAListaNeraToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.Connected);
            this.aggiungiAListaNeraToolStripMenuItem.Name = "aggiungiAListaNeraToolStripMenuItem";
            this.aggiungiAListaNeraToolStripMenuItem.Size = new System.Drawing.Size(243, 22);
            this.statusMessage1.SetStatusMessage(this.aggiungiAListaNeraToolStripMenuItem, null);
            this.aggiungiAListaNeraToolStripMenuItem.Text = "Aggiungi a lista nera...";
            this.aggiungiAListaNeraToolStripMenuItem.Click += new System.EventHandler(this.OnMenuContactsAddToBlackList);
            // 
            // rimuoviDallaListaNeraToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.rimuoviDallaListaNeraToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.Connected);
            this.rimuoviDallaListaNeraToolStripMenuItem.Name = "rimuoviDallaListaNeraToolStripMenuItem";
            this.rimuoviDallaListaNeraToolStripMenuItem.Size = new System.Drawing.Size(243, 22);
            this.statusMessage1.SetStatusMessage(this.rimuoviDallaListaNeraToolStripMenuItem, null);
            this.rimuoviDallaListaNeraToolStripMenuItem.Text = "Rimuovi dalla lista nera...";
            this.rimuoviDallaListaNeraToolStripMenuItem.Click += new System.EventHandler(this.OnMenuContactsRemoveFromBlackList);
            // 
            // toolStripMenuItem12
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripMenuItem12, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripMenuItem12.Name = "toolStripMenuItem12";
            this.toolStripMenuItem12.Size = new System.Drawing.Size(240, 6);
            // 
            // visualizzaIlProfiloUtenteToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.visualizzaIlProfiloUtenteToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.Connected);
            this.visualizzaIlProfiloUtenteToolStripMenuItem.Name = "visualizzaIlProfiloUtenteToolStripMenuItem";
            this.visualizzaIlProfiloUtenteToolStripMenuItem.Size = new System.Drawing.Size(243, 22);
            this.statusMessage1.SetStatusMessage(this.visualizzaIlProfiloUtenteToolStripMenuItem, null);
            this.visualizzaIlProfiloUtenteToolStripMenuItem.Text = "Visualizza profilo...";
            this.visualizzaIlProfiloUtenteToolStripMenuItem.Click += new System.EventHandler(this.OnMenuContactsViewProfile);
            // 
            // azioniToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.azioniToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.azioniToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.creaUnaPartitaDueGiocatoriToolStripMenuItem,
            this.toolStripMenuItem14,
            this.giocaComeNordToolStripMenuItem1,
            this.giocaComeEstToolStripMenuItem1,
            this.giocaComeSudToolStripMenuItem1,
            this.giocaComeOvestToolStripMenuItem1,
            this.toolStripMenuItem15,
            this.osservaLaPartitaToolStripMenuItem,
            this.toolStripMenuItem16,
            this.visualizzToolStripMenuItem,
            this.visualizzaIlLogDellePartiteToolStripMenuItem,
            this.tsmLineaTorneo,
            this.gestisciTorneoToolStripMenuItem});
            this.azioniToolStripMenuItem.Name = "azioniToolStripMenuItem";
            this.azioniToolStripMenuItem.Size = new System.Drawing.Size(52, 20);
            this.statusMessage1.SetStatusMessage(this.azioniToolStripMenuItem, null);
            this.azioniToolStripMenuItem.Text = "&Azioni";
            // 
            // creaUnaPartitaDueGiocatoriToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.creaUnaPartitaDueGiocatoriToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.GeneralChannelOnly);
            this.creaUnaPartitaDueGiocatoriToolStripMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("creaUnaPartitaDueGiocatoriToolStripMenuItem.Image")));
            this.creaUnaPartitaDueGiocatoriToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.creaUnaPartitaDueGiocatoriToolStripMenuItem.Name = "creaUnaPartitaDueGiocatoriToolStripMenuItem";
            this.creaUnaPartitaDueGiocatoriToolStripMenuItem.Size = new System.Drawing.Size(223, 22);
            this.statusMessage1.SetStatusMessage(this.creaUnaPartitaDueGiocatoriToolStripMenuItem, null);
            this.creaUnaPartitaDueGiocatoriToolStripMenuItem.Text = "Crea una partita";
            this.creaUnaPartitaDueGiocatoriToolStripMenuItem.Click += new System.EventHandler(this.OnMenuActionsCreateMatch);
            // 
            // toolStripMenuItem14
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripMenuItem14, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripMenuItem14.Name = "toolStripMenuItem14";
            this.toolStripMenuItem14.Size = new System.Drawing.Size(220, 6);
            // 
            // giocaComeNordToolStripMenuItem1
            // 
            this.autoEnableManager.SetAutoEnable(this.giocaComeNordToolStripMenuItem1, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.GeneralChannelOnly);
            this.giocaComeNordToolStripMenuItem1.Name = "giocaComeNordToolStripMenuItem1";
            this.giocaComeNordToolStripMenuItem1.Size = new System.Drawing.Size(223, 22);
            this.statusMessage1.SetStatusMessage(this.giocaComeNordToolStripMenuItem1, null);
            this.giocaComeNordToolStripMenuItem1.Text = "Gioca come Nord";
            this.giocaComeNordToolStripMenuItem1.Click += new System.EventHandler(this.OnMenuActionsPlayNorth);
            // 
            // giocaComeEstToolStripMenuItem1
            // 
            this.autoEnableManager.SetAutoEnable(this.giocaComeEstToolStripMenuItem1, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.GeneralChannelOnly);
            this.giocaComeEstToolStripMenuItem1.Name = "giocaComeEstToolStripMenuItem1";
            this.giocaComeEstToolStripMenuItem1.Size = new System.Drawing.Size(223, 22);
            this.statusMessage1.SetStatusMessage(this.giocaComeEstToolStripMenuItem1, null);
            this.giocaComeEstToolStripMenuItem1.Text = "Gioca come Est";
            this.giocaComeEstToolStripMenuItem1.Click += new System.EventHandler(this.OnMenuActionsPlayEast);
            // 
            // giocaComeSudToolStripMenuItem1
            // 
            this.autoEnableManager.SetAutoEnable(this.giocaComeSudToolStripMenuItem1, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.GeneralChannelOnly);
            this.giocaComeSudToolStripMenuItem1.Name = "giocaComeSudToolStripMenuItem1";
            this.giocaComeSudToolStripMenuItem1.Size = new System.Drawing.Size(223, 22);
            this.statusMessage1.SetStatusMessage(this.giocaComeSudToolStripMenuItem1, null);
            this.giocaComeSudToolStripMenuItem1.Text = "Gioca come Sud";
            this.giocaComeSudToolStripMenuItem1.Click += new System.EventHandler(this.OnMenuActionsPlaySouth);
            // 
            // giocaComeOvestToolStripMenuItem1
            // 
            this.autoEnableManager.SetAutoEnable(this.giocaComeOvestToolStripMenuItem1, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.GeneralChannelOnly);
            this.giocaComeOvestToolStripMenuItem1.Name = "giocaComeOvestToolStripMenuItem1";
            this.giocaComeOvestToolStripMenuItem1.Size = new System.Drawing.Size(223, 22);
            this.statusMessage1.SetStatusMessage(this.giocaComeOvestToolStripMenuItem1, null);
            this.giocaComeOvestToolStripMenuItem1.Text = "Gioca come Ovest";
            this.giocaComeOvestToolStripMenuItem1.Click += new System.EventHandler(this.OnMenuActionsPlayWest);
            // 
            // toolStripMenuItem15
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripMenuItem15, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripMenuItem15.Name = "toolStripMenuItem15";
            this.toolStripMenuItem15.Size = new System.Drawing.Size(220, 6);
            // 
            // osservaLaPartitaToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.osservaLaPartitaToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.GeneralChannelOnly);
            this.osservaLaPartitaToolStripMenuItem.Name = "osservaLaPartitaToolStripMenuItem";
            this.osservaLaPartitaToolStripMenuItem.Size = new System.Drawing.Size(223, 22);
            this.statusMessage1.SetStatusMessage(this.osservaLaPartitaToolStripMenuItem, null);
            this.osservaLaPartitaToolStripMenuItem.Text = "Osserva la partita";
            this.osservaLaPartitaToolStripMenuItem.Click += new System.EventHandler(this.OnMenuActionsObserveMatch);
            // 
            // toolStripMenuItem16
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripMenuItem16, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripMenuItem16.Name = "toolStripMenuItem16";
            this.toolStripMenuItem16.Size = new System.Drawing.Size(220, 6);
            // 
            // visualizzToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.visualizzToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.visualizzToolStripMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("visualizzToolStripMenuItem.Image")));
            this.visualizzToolStripMenuItem.Name = "visualizzToolStripMenuItem";
            this.visualizzToolStripMenuItem.Size = new System.Drawing.Size(223, 22);
            this.statusMessage1.SetStatusMessage(this.visualizzToolStripMenuItem, null);
            this.visualizzToolStripMenuItem.Text = "Visualizza una partita salvata";
            this.visualizzToolStripMenuItem.Click += new System.EventHandler(this.visualizzToolStripMenuItem_Click);
            // 
            // visualizzaIlLogDellePartiteToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.visualizzaIlLogDellePartiteToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.visualizzaIlLogDellePartiteToolStripMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("visualizzaIlLogDellePartiteToolStripMenuItem.Image")));
            this.visualizzaIlLogDellePartiteToolStripMenuItem.Name = "visualizzaIlLogDellePartiteToolStripMenuItem";
            this.visualizzaIlLogDellePartiteToolStripMenuItem.Size = new System.Drawing.Size(223, 22);
            this.statusMessage1.SetStatusMessage(this.visualizzaIlLogDellePartiteToolStripMenuItem, null);
            this.visualizzaIlLogDellePartiteToolStripMenuItem.Text = "Visualizza il log delle partite";
            this.visualizzaIlLogDellePartiteToolStripMenuItem.Click += new System.EventHandler(this.visualizzaIlLogDellePartiteToolStripMenuItem_Click);
            // 
            // tsmLineaTorneo
            // 
            this.autoEnableManager.SetAutoEnable(this.tsmLineaTorneo, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.tsmLineaTorneo.Name = "tsmLineaTorneo";
            this.tsmLineaTorneo.Size = new System.Drawing.Size(220, 6);
            this.tsmLineaTorneo.Visible = false;
            // 
            // gestisciTorneoToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.gestisciTorneoToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.gestisciTorneoToolStripMenuItem.Name = "gestisciTorneoToolStripMenuItem";
            this.gestisciTorneoToolStripMenuItem.Size = new System.Drawing.Size(223, 22);
            this.statusMessage1.SetStatusMessage(this.gestisciTorneoToolStripMenuItem, null);
            this.gestisciTorneoToolStripMenuItem.Text = "Gestisci torneo";
            this.gestisciTorneoToolStripMenuItem.Visible = false;
            this.gestisciTorneoToolStripMenuItem.Click += new System.EventHandler(this.gestisciTorneoToolStripMenuItem_Click);
            // 
            // strumentiToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.strumentiToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.strumentiToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.opzioniToolStripMenuItem});
            this.strumentiToolStripMenuItem.Name = "strumentiToolStripMenuItem";
            this.strumentiToolStripMenuItem.Size = new System.Drawing.Size(71, 20);
            this.statusMessage1.SetStatusMessage(this.strumentiToolStripMenuItem, null);
            this.strumentiToolStripMenuItem.Text = "&Strumenti";
            // 
            // opzioniToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.opzioniToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.opzioniToolStripMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("opzioniToolStripMenuItem.Image")));
            this.opzioniToolStripMenuItem.Name = "opzioniToolStripMenuItem";
            this.opzioniToolStripMenuItem.Size = new System.Drawing.Size(124, 22);
            this.statusMessage1.SetStatusMessage(this.opzioniToolStripMenuItem, null);
            this.opzioniToolStripMenuItem.Text = "&Opzioni...";
            this.opzioniToolStripMenuItem.Click += new System.EventHandler(this.OnMenuToolsOptions);
            // 
            // toolStripMenuItem2
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripMenuItem2, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripMenuItem2.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.sommarioToolStripMenuItem,
            this.regoleDelGiocoToolStripMenuItem,
            this.supportoTecnicoToolStripMenuItem,
            this.commentiESuggerimentiToolStripMenuItem,
            this.verificaDisponibilitàAggiornamentiToolStripMenuItem,
            this.toolStripMenuItem22,
            this.richiediAssistenzaToolStripMenuItem,
            this.toolStripMenuItem3,
            this.informazioniSuLorraNorToolStripMenuItem,
            this.toolStripMenuItem21,
            this.leRegoleDiBurraToolStripMenuItem});
            this.toolStripMenuItem2.Name = "toolStripMenuItem2";
            this.toolStripMenuItem2.Size = new System.Drawing.Size(24, 20);
            this.statusMessage1.SetStatusMessage(this.toolStripMenuItem2, null);
            this.toolStripMenuItem2.Text = "&?";
            // 
            // sommarioToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.sommarioToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.sommarioToolStripMenuItem.Name = "sommarioToolStripMenuItem";
            this.sommarioToolStripMenuItem.Size = new System.Drawing.Size(271, 22);
            this.statusMessage1.SetStatusMessage(this.sommarioToolStripMenuItem, null);
            this.sommarioToolStripMenuItem.Text = "Sommario";
            this.sommarioToolStripMenuItem.Click += new System.EventHandler(this.OnMenuHelpSummary);
            // 
            // regoleDelGiocoToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.regoleDelGiocoToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.regoleDelGiocoToolStripMenuItem.Name = "regoleDelGiocoToolStripMenuItem";
            this.regoleDelGiocoToolStripMenuItem.Size = new System.Drawing.Size(271, 22);
            this.statusMessage1.SetStatusMessage(this.regoleDelGiocoToolStripMenuItem, null);
            this.regoleDelGiocoToolStripMenuItem.Text = "Regole del gioco";
            this.regoleDelGiocoToolStripMenuItem.Click += new System.EventHandler(this.OnMenuHelpRulesOfGame);
            // 
            // supportoTecnicoToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.supportoTecnicoToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.supportoTecnicoToolStripMenuItem.Name = "supportoTecnicoToolStripMenuItem";
            this.supportoTecnicoToolStripMenuItem.Size = new System.Drawing.Size(271, 22);
            this.statusMessage1.SetStatusMessage(this.supportoTecnicoToolStripMenuItem, null);
            this.supportoTecnicoToolStripMenuItem.Text = "Supporto tecnico";
            this.supportoTecnicoToolStripMenuItem.Click += new System.EventHandler(this.OnMenuHelpTechnicalSupport);
            // 
            // commentiESuggerimentiToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.commentiESuggerimentiToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.commentiESuggerimentiToolStripMenuItem.Name = "commentiESuggerimentiToolStripMenuItem";
            this.commentiESuggerimentiToolStripMenuItem.Size = new System.Drawing.Size(271, 22);
            this.statusMessage1.SetStatusMessage(this.commentiESuggerimentiToolStripMenuItem, null);
            this.commentiESuggerimentiToolStripMenuItem.Text = "Commenti e suggerimenti";
            this.commentiESuggerimentiToolStripMenuItem.Click += new System.EventHandler(this.OnMenuHelpSuggestions);
            // 
            // verificaDisponibilitàAggiornamentiToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.verificaDisponibilitàAggiornamentiToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.verificaDisponibilitàAggiornamentiToolStripMenuItem.Name = "verificaDisponibilitàAggiornamentiToolStripMenuItem";
            this.verificaDisponibilitàAggiornamentiToolStripMenuItem.Size = new System.Drawing.Size(271, 22);
            this.statusMessage1.SetStatusMessage(this.verificaDisponibilitàAggiornamentiToolStripMenuItem, null);
            this.verificaDisponibilitàAggiornamentiToolStripMenuItem.Text = "Verifica disponibilità aggiornamenti...";
            this.verificaDisponibilitàAggiornamentiToolStripMenuItem.Click += new System.EventHandler(this.OnMenuHelpCheckForUpdates);
            // 
            // toolStripMenuItem22
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripMenuItem22, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripMenuItem22.Name = "toolStripMenuItem22";
            this.toolStripMenuItem22.Size = new System.Drawing.Size(268, 6);
            // 
            // richiediAssistenzaToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.richiediAssistenzaToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.richiediAssistenzaToolStripMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("richiediAssistenzaToolStripMenuItem.Image")));
            this.richiediAssistenzaToolStripMenuItem.Name = "richiediAssistenzaToolStripMenuItem";
            this.richiediAssistenzaToolStripMenuItem.Size = new System.Drawing.Size(271, 22);
            this.statusMessage1.SetStatusMessage(this.richiediAssistenzaToolStripMenuItem, null);
            this.richiediAssistenzaToolStripMenuItem.Text = "Richiedi assistenza";
            this.richiediAssistenzaToolStripMenuItem.Click += new System.EventHandler(this.richiediAssistenzaToolStripMenuItem_Click);
            // 
            // toolStripMenuItem3
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripMenuItem3, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripMenuItem3.Name = "toolStripMenuItem3";
            this.toolStripMenuItem3.Size = new System.Drawing.Size(268, 6);
            // 
            // informazioniSuLorraNorToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.informazioniSuLorraNorToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.informazioniSuLorraNorToolStripMenuItem.Name = "informazioniSuLorraNorToolStripMenuItem";
            this.informazioniSuLorraNorToolStripMenuItem.Size = new System.Drawing.Size(271, 22);
            this.statusMessage1.SetStatusMessage(this.informazioniSuLorraNorToolStripMenuItem, null);
            this.informazioniSuLorraNorToolStripMenuItem.Text = "Informazioni su LorraNor";
            this.informazioniSuLorraNorToolStripMenuItem.Click += new System.EventHandler(this.OnMenuHelpAbout);
            // 
            // toolStripMenuItem21
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripMenuItem21, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripMenuItem21.Name = "toolStripMenuItem21";
            this.toolStripMenuItem21.Size = new System.Drawing.Size(268, 6);
            // 
            // leRegoleDiBurraToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.leRegoleDiBurraToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.leRegoleDiBurraToolStripMenuItem.Name = "leRegoleDiBurraToolStripMenuItem";
            this.leRegoleDiBurraToolStripMenuItem.Size = new System.Drawing.Size(271, 22);
            this.statusMessage1.SetStatusMessage(this.leRegoleDiBurraToolStripMenuItem, null);
            this.leRegoleDiBurraToolStripMenuItem.Text = "Le regole di LorraNor";
            this.leRegoleDiBurraToolStripMenuItem.Click += new System.EventHandler(this.leRegoleDiBurraToolStripMenuItem_Click);
            // 
            // statusStrip
            // 
            this.autoEnableManager.SetAutoEnable(this.statusStrip, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.statusStrip.GripStyle = System.Windows.Forms.ToolStripGripStyle.Visible;
            this.statusStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.mainStatusLabel,
            this.usersOnlineStatusLabel});
            this.statusStrip.Location = new System.Drawing.Point(0, 611);
            this.statusStrip.Name = "statusStrip";
            this.statusStrip.Size = new System.Drawing.Size(892, 22);
            this.statusStrip.TabIndex = 3;
            this.statusStrip.Text = "statusStrip1";
            // 
            // mainStatusLabel
            // 
            this.autoEnableManager.SetAutoEnable(this.mainStatusLabel, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.mainStatusLabel.Name = "mainStatusLabel";
            this.mainStatusLabel.Size = new System.Drawing.Size(76, 17);
            this.mainStatusLabel.Text = "Disconnesso.";
            // 
            // usersOnlineStatusLabel
            // 
            this.autoEnableManager.SetAutoEnable(this.usersOnlineStatusLabel, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.usersOnlineStatusLabel.Name = "usersOnlineStatusLabel";
            this.usersOnlineStatusLabel.Size = new System.Drawing.Size(801, 17);
            this.usersOnlineStatusLabel.Spring = true;
            this.usersOnlineStatusLabel.Text = "Utenti online: -";
            this.usersOnlineStatusLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // ctxMenuTables
            // 
            this.autoEnableManager.SetAutoEnable(this.ctxMenuTables, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.ctxMenuTables.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.creaTavoloToolStripMenuItem,
            this.toolStripMenuItem10,
            this.giocaComeNordToolStripMenuItem,
            this.giocaComeEstToolStripMenuItem,
            this.giocaComeSudToolStripMenuItem,
            this.giocaComeOvestToolStripMenuItem,
            this.toolStripMenuItem11,
            this.osservaToolStripMenuItem});
            this.ctxMenuTables.Name = "ctxMenuTables";
            this.ctxMenuTables.Size = new System.Drawing.Size(171, 148);
            // 
            // creaTavoloToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.creaTavoloToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.GeneralChannelOnly);
            this.creaTavoloToolStripMenuItem.Name = "creaTavoloToolStripMenuItem";
            this.creaTavoloToolStripMenuItem.Size = new System.Drawing.Size(170, 22);
            this.statusMessage1.SetStatusMessage(this.creaTavoloToolStripMenuItem, null);
            this.creaTavoloToolStripMenuItem.Text = "Crea una partita";
            this.creaTavoloToolStripMenuItem.Click += new System.EventHandler(this.OnMenuActionsCreateMatch);
            // 
            // toolStripMenuItem10
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripMenuItem10, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripMenuItem10.Name = "toolStripMenuItem10";
            this.toolStripMenuItem10.Size = new System.Drawing.Size(167, 6);
            // 
            // giocaComeNordToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.giocaComeNordToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.GeneralChannelOnly);
            this.giocaComeNordToolStripMenuItem.Name = "giocaComeNordToolStripMenuItem";
            this.giocaComeNordToolStripMenuItem.Size = new System.Drawing.Size(170, 22);
            this.statusMessage1.SetStatusMessage(this.giocaComeNordToolStripMenuItem, null);
            this.giocaComeNordToolStripMenuItem.Text = "Gioca come Nord";
            this.giocaComeNordToolStripMenuItem.Click += new System.EventHandler(this.OnMenuActionsPlayNorth);
            // 
            // giocaComeEstToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.giocaComeEstToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.GeneralChannelOnly);
            this.giocaComeEstToolStripMenuItem.Name = "giocaComeEstToolStripMenuItem";
            this.giocaComeEstToolStripMenuItem.Size = new System.Drawing.Size(170, 22);
            this.statusMessage1.SetStatusMessage(this.giocaComeEstToolStripMenuItem, null);
            this.giocaComeEstToolStripMenuItem.Text = "Gioca come Est";
            this.giocaComeEstToolStripMenuItem.Click += new System.EventHandler(this.OnMenuActionsPlayEast);
            // 
            // giocaComeSudToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.giocaComeSudToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.GeneralChannelOnly);
            this.giocaComeSudToolStripMenuItem.Name = "giocaComeSudToolStripMenuItem";
            this.giocaComeSudToolStripMenuItem.Size = new System.Drawing.Size(170, 22);
            this.statusMessage1.SetStatusMessage(this.giocaComeSudToolStripMenuItem, null);
            this.giocaComeSudToolStripMenuItem.Text = "Gioca come Sud";
            this.giocaComeSudToolStripMenuItem.Click += new System.EventHandler(this.OnMenuActionsPlaySouth);
            // 
            // giocaComeOvestToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.giocaComeOvestToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.GeneralChannelOnly);
            this.giocaComeOvestToolStripMenuItem.Name = "giocaComeOvestToolStripMenuItem";
            this.giocaComeOvestToolStripMenuItem.Size = new System.Drawing.Size(170, 22);
            this.statusMessage1.SetStatusMessage(this.giocaComeOvestToolStripMenuItem, null);
            this.giocaComeOvestToolStripMenuItem.Text = "Gioca come Ovest";
            this.giocaComeOvestToolStripMenuItem.Click += new System.EventHandler(this.OnMenuActionsPlayWest);
            // 
            // toolStripMenuItem11
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripMenuItem11, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripMenuItem11.Name = "toolStripMenuItem11";
            this.toolStripMenuItem11.Size = new System.Drawing.Size(167, 6);
            // 
            // osservaToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.osservaToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.GeneralChannelOnly);
            this.osservaToolStripMenuItem.Name = "osservaToolStripMenuItem";
            this.osservaToolStripMenuItem.Size = new System.Drawing.Size(170, 22);
            this.statusMessage1.SetStatusMessage(this.osservaToolStripMenuItem, null);
            this.osservaToolStripMenuItem.Text = "Osserva";
            this.osservaToolStripMenuItem.Click += new System.EventHandler(this.OnMenuActionsObserveMatch);
            // 
            // colorDialog1
            // 
            this.autoEnableManager.SetAutoEnable(this.colorDialog1, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            // 
            // fontDialog1
            // 
            this.autoEnableManager.SetAutoEnable(this.fontDialog1, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            // 
            // accediToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.accediToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.LogOnly);
            this.accediToolStripMenuItem.Name = "accediToolStripMenuItem";
            this.accediToolStripMenuItem.Size = new System.Drawing.Size(225, 22);
            this.statusMessage1.SetStatusMessage(this.accediToolStripMenuItem, null);
            this.accediToolStripMenuItem.Text = "Accedi...";
            this.accediToolStripMenuItem.Click += new System.EventHandler(this.OnMenuFileConnect);
            // 
            // disconnettiToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.disconnettiToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.Connected);
            this.disconnettiToolStripMenuItem.Name = "disconnettiToolStripMenuItem";
            this.disconnettiToolStripMenuItem.Size = new System.Drawing.Size(225, 22);
            this.statusMessage1.SetStatusMessage(this.disconnettiToolStripMenuItem, null);
            this.disconnettiToolStripMenuItem.Text = "Disconnetti";
            this.disconnettiToolStripMenuItem.Click += new System.EventHandler(this.OnMenuFileDisconnect);
            // 
            // inviaUnMessaggioIstantaneoToolStripMenuItem1
            // 
            this.autoEnableManager.SetAutoEnable(this.inviaUnMessaggioIstantaneoToolStripMenuItem1, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.Connected);
            this.inviaUnMessaggioIstantaneoToolStripMenuItem1.Name = "inviaUnMessaggioIstantaneoToolStripMenuItem1";
            this.inviaUnMessaggioIstantaneoToolStripMenuItem1.Size = new System.Drawing.Size(225, 22);
            this.statusMessage1.SetStatusMessage(this.inviaUnMessaggioIstantaneoToolStripMenuItem1, null);
            this.inviaUnMessaggioIstantaneoToolStripMenuItem1.Text = "Invia un messaggio privato...";
            // 
            // statoPersonaleToolStripMenuItem1
            // 
            this.autoEnableManager.SetAutoEnable(this.statoPersonaleToolStripMenuItem1, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.Connected);
            this.statoPersonaleToolStripMenuItem1.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.inLineaToolStripMenuItem1,
            this.occupatoToolStripMenuItem1,
            this.tornoSubitoToolStripMenuItem1,
            this.nonAlComputerToolStripMenuItem1,
            this.alTelefonoToolStripMenuItem1,
            this.aPranzoToolStripMenuItem1});
            this.statoPersonaleToolStripMenuItem1.Name = "statoPersonaleToolStripMenuItem1";
            this.statoPersonaleToolStripMenuItem1.Size = new System.Drawing.Size(225, 22);
            this.statusMessage1.SetStatusMessage(this.statoPersonaleToolStripMenuItem1, null);
            this.statoPersonaleToolStripMenuItem1.Text = "Stato personale";
            // 
            // inLineaToolStripMenuItem1
            // 
            this.autoEnableManager.SetAutoEnable(this.inLineaToolStripMenuItem1, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.Connected);
            this.inLineaToolStripMenuItem1.Name = "inLineaToolStripMenuItem1";
            this.inLineaToolStripMenuItem1.Size = new System.Drawing.Size(164, 22);
            this.statusMessage1.SetStatusMessage(this.inLineaToolStripMenuItem1, null);
            this.inLineaToolStripMenuItem1.Text = "In linea";
            this.inLineaToolStripMenuItem1.Click += new System.EventHandler(this.OnMenuFilePersonalStatusOnline);
            // 
            // occupatoToolStripMenuItem1
            // 
            this.autoEnableManager.SetAutoEnable(this.occupatoToolStripMenuItem1, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.Connected);
            this.occupatoToolStripMenuItem1.Name = "occupatoToolStripMenuItem1";
            this.occupatoToolStripMenuItem1.Size = new System.Drawing.Size(164, 22);
            this.statusMessage1.SetStatusMessage(this.occupatoToolStripMenuItem1, null);
            this.occupatoToolStripMenuItem1.Text = "Occupato";
            this.occupatoToolStripMenuItem1.Click += new System.EventHandler(this.OnMenuFilePersonalStatusBusy);
            // 
            // tornoSubitoToolStripMenuItem1
            // 
            this.autoEnableManager.SetAutoEnable(this.tornoSubitoToolStripMenuItem1, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.Connected);
            this.tornoSubitoToolStripMenuItem1.Name = "tornoSubitoToolStripMenuItem1";
            this.tornoSubitoToolStripMenuItem1.Size = new System.Drawing.Size(164, 22);
            this.statusMessage1.SetStatusMessage(this.tornoSubitoToolStripMenuItem1, null);
            this.tornoSubitoToolStripMenuItem1.Text = "Torno subito";
            this.tornoSubitoToolStripMenuItem1.Click += new System.EventHandler(this.OnMenuFilePersonalStatusBeRightBack);
            // 
            // nonAlComputerToolStripMenuItem1
            // 
            this.autoEnableManager.SetAutoEnable(this.nonAlComputerToolStripMenuItem1, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.Connected);
            this.nonAlComputerToolStripMenuItem1.Name = "nonAlComputerToolStripMenuItem1";
            this.nonAlComputerToolStripMenuItem1.Size = new System.Drawing.Size(164, 22);
            this.statusMessage1.SetStatusMessage(this.nonAlComputerToolStripMenuItem1, null);
            this.nonAlComputerToolStripMenuItem1.Text = "Non al computer";
            this.nonAlComputerToolStripMenuItem1.Click += new System.EventHandler(this.OnMenuFilePersonalStatusAway);
            // 
            // alTelefonoToolStripMenuItem1
            // 
            this.autoEnableManager.SetAutoEnable(this.alTelefonoToolStripMenuItem1, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.Connected);
            this.alTelefonoToolStripMenuItem1.Name = "alTelefonoToolStripMenuItem1";
            this.alTelefonoToolStripMenuItem1.Size = new System.Drawing.Size(164, 22);
            this.statusMessage1.SetStatusMessage(this.alTelefonoToolStripMenuItem1, null);
            this.alTelefonoToolStripMenuItem1.Text = "Al telefono";
            this.alTelefonoToolStripMenuItem1.Click += new System.EventHandler(this.OnMenuFilePersonalStatusOnPhone);
            // 
            // aPranzoToolStripMenuItem1
            // 
            this.autoEnableManager.SetAutoEnable(this.aPranzoToolStripMenuItem1, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.Connected);
            this.aPranzoToolStripMenuItem1.Name = "aPranzoToolStripMenuItem1";
            this.aPranzoToolStripMenuItem1.Size = new System.Drawing.Size(164, 22);
            this.statusMessage1.SetStatusMessage(this.aPranzoToolStripMenuItem1, null);
            this.aPranzoToolStripMenuItem1.Text = "A pranzo";
            this.aPranzoToolStripMenuItem1.Click += new System.EventHandler(this.OnMenuFilePersonalStatusOnLunch);
            // 
            // homePageDiLorraNorToolStripMenuItem1
            // 
            this.autoEnableManager.SetAutoEnable(this.homePageDiLorraNorToolStripMenuItem1, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.homePageDiLorraNorToolStripMenuItem1.Name = "homePageDiLorraNorToolStripMenuItem1";
            this.homePageDiLorraNorToolStripMenuItem1.Size = new System.Drawing.Size(225, 22);
            this.statusMessage1.SetStatusMessage(this.homePageDiLorraNorToolStripMenuItem1, null);
            this.homePageDiLorraNorToolStripMenuItem1.Text = "&Home page di LorraNor";
            this.homePageDiLorraNorToolStripMenuItem1.Click += new System.EventHandler(this.OnMenuFileGoToHomePage);
            // 
            // iMieiMessaggiToolStripMenuItem1
            // 
            this.autoEnableManager.SetAutoEnable(this.iMieiMessaggiToolStripMenuItem1, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.iMieiMessaggiToolStripMenuItem1.Name = "iMieiMessaggiToolStripMenuItem1";
            this.iMieiMessaggiToolStripMenuItem1.Size = new System.Drawing.Size(225, 22);
            this.statusMessage1.SetStatusMessage(this.iMieiMessaggiToolStripMenuItem1, null);
            this.iMieiMessaggiToolStripMenuItem1.Text = "I miei messaggi";
            this.iMieiMessaggiToolStripMenuItem1.Click += new System.EventHandler(this.OnMenuFileGoToMyMessages);
            // 
            // apriLorraNorToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.apriLorraNorToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.apriLorraNorToolStripMenuItem.Name = "apriLorraNorToolStripMenuItem";
            this.apriLorraNorToolStripMenuItem.Size = new System.Drawing.Size(225, 22);
            this.statusMessage1.SetStatusMessage(this.apriLorraNorToolStripMenuItem, null);
            this.apriLorraNorToolStripMenuItem.Text = "Apri LorraNor";
            this.apriLorraNorToolStripMenuItem.Click += new System.EventHandler(this.apriLorraNorToolStripMenuItem_Click);
            // 
            // esciDaLorraNorToolStripMenuItem
            // 
            this.autoEnableManager.SetAutoEnable(this.esciDaLorraNorToolStripMenuItem, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.esciDaLorraNorToolStripMenuItem.Name = "esciDaLorraNorToolStripMenuItem";
            this.esciDaLorraNorToolStripMenuItem.Size = new System.Drawing.Size(225, 22);
            this.statusMessage1.SetStatusMessage(this.esciDaLorraNorToolStripMenuItem, null);
            this.esciDaLorraNorToolStripMenuItem.Text = "Esci da LorraNor";
            this.esciDaLorraNorToolStripMenuItem.Click += new System.EventHandler(this.OnMenuFileExit);
            // 
            // notifyIconMain
            // 
            this.autoEnableManager.SetAutoEnable(this.notifyIconMain, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.notifyIconMain.BalloonTipTitle = "LorraNor";
            this.notifyIconMain.ContextMenuStrip = this.ctxMenuNotifyIcon;
            this.notifyIconMain.Icon = ((System.Drawing.Icon)(resources.GetObject("notifyIconMain.Icon")));
            this.notifyIconMain.Visible = true;
            // 
            // ctxMenuNotifyIcon
            // 
            this.autoEnableManager.SetAutoEnable(this.ctxMenuNotifyIcon, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.ctxMenuNotifyIcon.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.homePageDiLorraNorToolStripMenuItem1,
            this.iMieiMessaggiToolStripMenuItem1,
            this.toolStripMenuItem18,
            this.inviaUnMessaggioIstantaneoToolStripMenuItem1,
            this.statoPersonaleToolStripMenuItem1,
            this.accediToolStripMenuItem,
            this.disconnettiToolStripMenuItem,
            this.toolStripMenuItem19,
            this.apriLorraNorToolStripMenuItem,
            this.esciDaLorraNorToolStripMenuItem});
            this.ctxMenuNotifyIcon.Name = "ctxMenuNotifyIcon";
            this.ctxMenuNotifyIcon.Size = new System.Drawing.Size(226, 192);
            // 
            // toolStripMenuItem18
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripMenuItem18, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripMenuItem18.Name = "toolStripMenuItem18";
            this.toolStripMenuItem18.Size = new System.Drawing.Size(222, 6);
            // 
            // toolStripMenuItem19
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripMenuItem19, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripMenuItem19.Name = "toolStripMenuItem19";
            this.toolStripMenuItem19.Size = new System.Drawing.Size(222, 6);
            // 
            // statusMessage1
            // 
            this.autoEnableManager.SetAutoEnable(this.statusMessage1, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.statusMessage1.StatusBar = this.mainStatusLabel;
            // 
            // autoEnableManager
            // 
            this.autoEnableManager.SetAutoEnable(this.autoEnableManager, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            // 
            // tableLayoutPanel1
            // 
            this.autoEnableManager.SetAutoEnable(this.tableLayoutPanel1, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.tableLayoutPanel1.AutoSize = true;
            this.tableLayoutPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.tableLayoutPanel1.ColumnCount = 1;
            this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanel1.Controls.Add(this.tabUsers, 0, 1);
            this.tableLayoutPanel1.Controls.Add(this.tableLayoutPanel2, 0, 0);
            this.tableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanel1.Location = new System.Drawing.Point(3, 3);
            this.tableLayoutPanel1.Margin = new System.Windows.Forms.Padding(0);
            this.tableLayoutPanel1.MinimumSize = new System.Drawing.Size(300, 0);
            this.tableLayoutPanel1.Name = "tableLayoutPanel1";
            this.tableLayoutPanel1.RowCount = 2;
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 250F));
            this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanel1.Size = new System.Drawing.Size(302, 526);
            this.tableLayoutPanel1.TabIndex = 0;
            // 
            // tabUsers
            // 
            this.autoEnableManager.SetAutoEnable(this.tabUsers, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.tabUsers.Controls.Add(this.tabUsersOnline);
            this.tabUsers.Controls.Add(this.tabUsersInChannel);
            this.tabUsers.Controls.Add(this.tabFavoriteUsers);
            this.tabUsers.Controls.Add(this.tabBlackListUsers);
            this.tabUsers.Controls.Add(this.tabRooms);
            this.tabUsers.Controls.Add(this.tabTorneoStats);
            this.tabUsers.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tabUsers.Location = new System.Drawing.Point(0, 255);
            this.tabUsers.Margin = new System.Windows.Forms.Padding(0, 5, 0, 0);
            this.tabUsers.Name = "tabUsers";
            this.tabUsers.SelectedIndex = 0;
            this.tabUsers.Size = new System.Drawing.Size(302, 271);
            this.tabUsers.TabIndex = 0;
            // 
            // tabUsersOnline
            // 
            this.autoEnableManager.SetAutoEnable(this.tabUsersOnline, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.tabUsersOnline.Controls.Add(this.usersOnlineList);
            this.tabUsersOnline.Location = new System.Drawing.Point(4, 22);
            this.tabUsersOnline.Name = "tabUsersOnline";
            this.tabUsersOnline.Padding = new System.Windows.Forms.Padding(3);
            this.tabUsersOnline.Size = new System.Drawing.Size(294, 245);
            this.tabUsersOnline.TabIndex = 0;
            this.tabUsersOnline.Text = "Online";
            this.tabUsersOnline.UseVisualStyleBackColor = true;
            // 
            // usersOnlineList
            // 
            this.usersOnlineList.AddToBlackListEnabled = true;
            this.usersOnlineList.AddToFavouritesEnabled = true;
            this.autoEnableManager.SetAutoEnable(this.usersOnlineList, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.usersOnlineList.BackColor = System.Drawing.Color.Transparent;
            this.usersOnlineList.Dock = System.Windows.Forms.DockStyle.Fill;
            this.usersOnlineList.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.usersOnlineList.JoinUserTableEnabled = true;
            this.usersOnlineList.Location = new System.Drawing.Point(3, 3);
            this.usersOnlineList.Margin = new System.Windows.Forms.Padding(0);
            this.usersOnlineList.Name = "usersOnlineList";
            this.usersOnlineList.RemoveFromBlackListEnabled = true;
            this.usersOnlineList.RemoveFromFavouritesEnabled = true;
            this.usersOnlineList.SendPrivateMessageEnabled = true;
            this.usersOnlineList.SendTrillEnabled = true;
            this.usersOnlineList.ShowProfileEnabled = true;
            this.usersOnlineList.Size = new System.Drawing.Size(288, 239);
            this.usersOnlineList.TabIndex = 0;
            // 
            // tabUsersInChannel
            // 
            this.autoEnableManager.SetAutoEnable(this.tabUsersInChannel, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.tabUsersInChannel.Controls.Add(this.usersInChannelList);
            this.tabUsersInChannel.Location = new System.Drawing.Point(4, 22);
            this.tabUsersInChannel.Name = "tabUsersInChannel";
            this.tabUsersInChannel.Padding = new System.Windows.Forms.Padding(3);
            this.tabUsersInChannel.Size = new System.Drawing.Size(294, 245);
            this.tabUsersInChannel.TabIndex = 3;
            this.tabUsersInChannel.Text = "Nella stanza";
            this.tabUsersInChannel.UseVisualStyleBackColor = true;
            // 
            // usersInChannelList
            // 
            this.usersInChannelList.AddToBlackListEnabled = true;
            this.usersInChannelList.AddToFavouritesEnabled = true;
            this.autoEnableManager.SetAutoEnable(this.usersInChannelList, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.usersInChannelList.BackColor = System.Drawing.Color.BurlyWood;
            this.usersInChannelList.Dock = System.Windows.Forms.DockStyle.Fill;
            this.usersInChannelList.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.usersInChannelList.JoinUserTableEnabled = true;
            this.usersInChannelList.Location = new System.Drawing.Point(3, 3);
            this.usersInChannelList.Margin = new System.Windows.Forms.Padding(0);
            this.usersInChannelList.Name = "usersInChannelList";
            this.usersInChannelList.RemoveFromBlackListEnabled = true;
            this.usersInChannelList.RemoveFromFavouritesEnabled = true;
            this.usersInChannelList.SendPrivateMessageEnabled = true;
            this.usersInChannelList.SendTrillEnabled = true;
            this.usersInChannelList.ShowProfileEnabled = true;
            this.usersInChannelList.Size = new System.Drawing.Size(288, 239);
            this.usersInChannelList.TabIndex = 1;
            // 
            // tabFavoriteUsers
            // 
            this.autoEnableManager.SetAutoEnable(this.tabFavoriteUsers, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.tabFavoriteUsers.Controls.Add(this.favouriteUsersList);
            this.tabFavoriteUsers.Location = new System.Drawing.Point(4, 22);
            this.tabFavoriteUsers.Name = "tabFavoriteUsers";
            this.tabFavoriteUsers.Padding = new System.Windows.Forms.Padding(3);
            this.tabFavoriteUsers.Size = new System.Drawing.Size(294, 245);
            this.tabFavoriteUsers.TabIndex = 1;
            this.tabFavoriteUsers.Text = "Preferiti";
            this.tabFavoriteUsers.UseVisualStyleBackColor = true;
            // 
            // favouriteUsersList
            // 
            this.favouriteUsersList.AddToBlackListEnabled = true;
            this.favouriteUsersList.AddToFavouritesEnabled = true;
            this.autoEnableManager.SetAutoEnable(this.favouriteUsersList, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.favouriteUsersList.BackColor = System.Drawing.Color.BurlyWood;
            this.favouriteUsersList.Dock = System.Windows.Forms.DockStyle.Fill;
            this.favouriteUsersList.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.favouriteUsersList.JoinUserTableEnabled = true;
            this.favouriteUsersList.Location = new System.Drawing.Point(3, 3);
            this.favouriteUsersList.Margin = new System.Windows.Forms.Padding(0);
            this.favouriteUsersList.Name = "favouriteUsersList";
            this.favouriteUsersList.RemoveFromBlackListEnabled = true;
            this.favouriteUsersList.RemoveFromFavouritesEnabled = true;
            this.favouriteUsersList.SendPrivateMessageEnabled = true;
            this.favouriteUsersList.SendTrillEnabled = true;
            this.favouriteUsersList.ShowProfileEnabled = true;
            this.favouriteUsersList.Size = new System.Drawing.Size(288, 239);
            this.favouriteUsersList.TabIndex = 2;
            // 
            // tabBlackListUsers
            // 
            this.autoEnableManager.SetAutoEnable(this.tabBlackListUsers, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.tabBlackListUsers.Controls.Add(this.blackListedUsersList);
            this.tabBlackListUsers.Location = new System.Drawing.Point(4, 22);
            this.tabBlackListUsers.Name = "tabBlackListUsers";
            this.tabBlackListUsers.Padding = new System.Windows.Forms.Padding(3);
            this.tabBlackListUsers.Size = new System.Drawing.Size(294, 245);
            this.tabBlackListUsers.TabIndex = 2;
            this.tabBlackListUsers.Text = "Lista nera";
            this.tabBlackListUsers.UseVisualStyleBackColor = true;
            // 
            // blackListedUsersList
            // 
            this.blackListedUsersList.AddToBlackListEnabled = true;
            this.blackListedUsersList.AddToFavouritesEnabled = true;
            this.autoEnableManager.SetAutoEnable(this.blackListedUsersList, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.blackListedUsersList.BackColor = System.Drawing.Color.BurlyWood;
            this.blackListedUsersList.Dock = System.Windows.Forms.DockStyle.Fill;
            this.blackListedUsersList.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.blackListedUsersList.JoinUserTableEnabled = true;
            this.blackListedUsersList.Location = new System.Drawing.Point(3, 3);
            this.blackListedUsersList.Margin = new System.Windows.Forms.Padding(0);
            this.blackListedUsersList.Name = "blackListedUsersList";
            this.blackListedUsersList.RemoveFromBlackListEnabled = true;
            this.blackListedUsersList.RemoveFromFavouritesEnabled = true;
            this.blackListedUsersList.SendPrivateMessageEnabled = true;
            this.blackListedUsersList.SendTrillEnabled = true;
            this.blackListedUsersList.ShowProfileEnabled = true;
            this.blackListedUsersList.Size = new System.Drawing.Size(288, 239);
            this.blackListedUsersList.TabIndex = 2;
            // 
            // tabRooms
            // 
            this.autoEnableManager.SetAutoEnable(this.tabRooms, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.tabRooms.Controls.Add(this.channelsList);
            this.tabRooms.Location = new System.Drawing.Point(4, 22);
            this.tabRooms.Name = "tabRooms";
            this.tabRooms.Size = new System.Drawing.Size(294, 245);
            this.tabRooms.TabIndex = 5;
            this.tabRooms.Text = "Stanze";
            this.tabRooms.UseVisualStyleBackColor = true;
            // 
            // channelsList
            // 
            this.autoEnableManager.SetAutoEnable(this.channelsList, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.channelsList.BackColor = System.Drawing.Color.Transparent;
            this.channelsList.Dock = System.Windows.Forms.DockStyle.Fill;
            this.channelsList.Font = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.channelsList.Location = new System.Drawing.Point(0, 0);
            this.channelsList.Margin = new System.Windows.Forms.Padding(0);
            this.channelsList.Name = "channelsList";
            this.channelsList.Size = new System.Drawing.Size(294, 245);
            this.channelsList.TabIndex = 3;
            // 
            // tabTorneoStats
            // 
            this.autoEnableManager.SetAutoEnable(this.tabTorneoStats, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.tabTorneoStats.Controls.Add(this.torneoListView1);
            this.tabTorneoStats.Location = new System.Drawing.Point(4, 22);
            this.tabTorneoStats.Name = "tabTorneoStats";
            this.tabTorneoStats.Padding = new System.Windows.Forms.Padding(3);
            this.tabTorneoStats.Size = new System.Drawing.Size(294, 245);
            this.tabTorneoStats.TabIndex = 4;
            this.tabTorneoStats.Text = "Classifica";
            this.tabTorneoStats.UseVisualStyleBackColor = true;
            // 
            // torneoListView1
            // 
            this.autoEnableManager.SetAutoEnable(this.torneoListView1, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.torneoListView1.BackColor = System.Drawing.Color.White;
            this.torneoListView1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.torneoListView1.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.torneoListView1.Location = new System.Drawing.Point(3, 3);
            this.torneoListView1.Margin = new System.Windows.Forms.Padding(0);
            this.torneoListView1.Name = "torneoListView1";
            this.torneoListView1.Size = new System.Drawing.Size(288, 239);
            this.torneoListView1.TabIndex = 0;
            // 
            // tableLayoutPanel2
            // 
            this.autoEnableManager.SetAutoEnable(this.tableLayoutPanel2, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.tableLayoutPanel2.ColumnCount = 1;
            this.tableLayoutPanel2.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanel2.Controls.Add(this.webRadio, 0, 1);
            this.tableLayoutPanel2.Controls.Add(this.pnlProfile, 0, 0);
            this.tableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanel2.Location = new System.Drawing.Point(3, 3);
            this.tableLayoutPanel2.Name = "tableLayoutPanel2";
            this.tableLayoutPanel2.RowCount = 2;
            this.tableLayoutPanel2.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanel2.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 141F));
            this.tableLayoutPanel2.Size = new System.Drawing.Size(296, 244);
            this.tableLayoutPanel2.TabIndex = 1;
            // 
            // webRadio
            // 
            this.autoEnableManager.SetAutoEnable(this.webRadio, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.webRadio.Dock = System.Windows.Forms.DockStyle.Fill;
            this.webRadio.Location = new System.Drawing.Point(3, 106);
            this.webRadio.MinimumSize = new System.Drawing.Size(20, 20);
            this.webRadio.Name = "webRadio";
            this.webRadio.ScriptErrorsSuppressed = true;
            this.webRadio.ScrollBarsEnabled = false;
            this.webRadio.Size = new System.Drawing.Size(290, 135);
            this.webRadio.TabIndex = 5;
            this.webRadio.Url = new System.Uri("", System.UriKind.Relative);
            this.webRadio.Visible = false;
            // 
            // pnlProfile
            // 
            this.autoEnableManager.SetAutoEnable(this.pnlProfile, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.pnlProfile.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(51)))), ((int)(((byte)(51)))), ((int)(((byte)(51)))));
            this.pnlProfile.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.pnlProfile.Controls.Add(this.btnPrivateMessage);
            this.pnlProfile.Controls.Add(this.btlFormTrill);
            this.pnlProfile.Controls.Add(this.btnFormProfile);
            this.pnlProfile.Controls.Add(this.lblPartiteGiocate);
            this.pnlProfile.Controls.Add(this.pbCorona);
            this.pnlProfile.Controls.Add(this.lblLevelName);
            this.pnlProfile.Controls.Add(this.lblUsername);
            this.pnlProfile.Controls.Add(this.pbAvatar);
            this.pnlProfile.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pnlProfile.Location = new System.Drawing.Point(3, 3);
            this.pnlProfile.Name = "pnlProfile";
            this.pnlProfile.Size = new System.Drawing.Size(290, 97);
            this.pnlProfile.TabIndex = 6;
            this.pnlProfile.Visible = false;
            // 
            // btnPrivateMessage
            // 
            this.autoEnableManager.SetAutoEnable(this.btnPrivateMessage, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.btnPrivateMessage.BackColor = System.Drawing.Color.Transparent;
            this.btnPrivateMessage.FlatAppearance.BorderSize = 0;
            this.btnPrivateMessage.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnPrivateMessage.Image = ((System.Drawing.Image)(resources.GetObject("btnPrivateMessage.Image")));
            this.btnPrivateMessage.Location = new System.Drawing.Point(70, 67);
            this.btnPrivateMessage.Name = "btnPrivateMessage";
            this.btnPrivateMessage.Size = new System.Drawing.Size(24, 24);
            this.btnPrivateMessage.TabIndex = 7;
            this.btnPrivateMessage.UseVisualStyleBackColor = false;
            this.btnPrivateMessage.Click += new System.EventHandler(this.btnPrivateMessage_Click);
            // 
            // btlFormTrill
            // 
            this.autoEnableManager.SetAutoEnable(this.btlFormTrill, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.btlFormTrill.BackColor = System.Drawing.Color.Transparent;
            this.btlFormTrill.FlatAppearance.BorderSize = 0;
            this.btlFormTrill.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btlFormTrill.Image = ((System.Drawing.Image)(resources.GetObject("btlFormTrill.Image")));
            this.btlFormTrill.Location = new System.Drawing.Point(40, 67);
            this.btlFormTrill.Name = "btlFormTrill";
            this.btlFormTrill.Size = new System.Drawing.Size(24, 24);
            this.btlFormTrill.TabIndex = 6;
            this.btlFormTrill.UseVisualStyleBackColor = false;
            this.btlFormTrill.Click += new System.EventHandler(this.btlFormTrill_Click);
            // 
            // btnFormProfile
            // 
            this.autoEnableManager.SetAutoEnable(this.btnFormProfile, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.btnFormProfile.BackColor = System.Drawing.Color.Transparent;
            this.btnFormProfile.FlatAppearance.BorderSize = 0;
            this.btnFormProfile.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnFormProfile.Image = ((System.Drawing.Image)(resources.GetObject("btnFormProfile.Image")));
            this.btnFormProfile.Location = new System.Drawing.Point(10, 67);
            this.btnFormProfile.Name = "btnFormProfile";
            this.btnFormProfile.Size = new System.Drawing.Size(24, 24);
            this.btnFormProfile.TabIndex = 5;
            this.btnFormProfile.UseVisualStyleBackColor = false;
            this.btnFormProfile.Click += new System.EventHandler(this.btnFormProfile_Click);
            // 
            // lblPartiteGiocate
            // 
            this.autoEnableManager.SetAutoEnable(this.lblPartiteGiocate, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.lblPartiteGiocate.Font = new System.Drawing.Font("Arial", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblPartiteGiocate.ForeColor = System.Drawing.Color.Yellow;
            this.lblPartiteGiocate.Location = new System.Drawing.Point(131, 73);
            this.lblPartiteGiocate.Name = "lblPartiteGiocate";
            this.lblPartiteGiocate.Size = new System.Drawing.Size(149, 14);
            this.lblPartiteGiocate.TabIndex = 4;
            this.lblPartiteGiocate.Text = "Partite giocate :";
            // 
            // pbCorona
            // 
            this.autoEnableManager.SetAutoEnable(this.pbCorona, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.pbCorona.BackColor = System.Drawing.Color.White;
            this.pbCorona.Location = new System.Drawing.Point(89, 8);
            this.pbCorona.Name = "pbCorona";
            this.pbCorona.Size = new System.Drawing.Size(40, 40);
            this.pbCorona.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
            this.pbCorona.TabIndex = 3;
            this.pbCorona.TabStop = false;
            // 
            // lblLevelName
            // 
            this.autoEnableManager.SetAutoEnable(this.lblLevelName, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.lblLevelName.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblLevelName.ForeColor = System.Drawing.Color.Yellow;
            this.lblLevelName.Location = new System.Drawing.Point(134, 8);
            this.lblLevelName.Name = "lblLevelName";
            this.lblLevelName.Size = new System.Drawing.Size(200, 18);
            this.lblLevelName.TabIndex = 2;
            // 
            // lblUsername
            // 
            this.autoEnableManager.SetAutoEnable(this.lblUsername, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.lblUsername.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblUsername.ForeColor = System.Drawing.Color.Yellow;
            this.lblUsername.Location = new System.Drawing.Point(134, 28);
            this.lblUsername.Name = "lblUsername";
            this.lblUsername.Size = new System.Drawing.Size(200, 18);
            this.lblUsername.TabIndex = 1;
            this.lblUsername.Tag = "";
            // 
            // pbAvatar
            // 
            this.autoEnableManager.SetAutoEnable(this.pbAvatar, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.pbAvatar.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(51)))), ((int)(((byte)(51)))), ((int)(((byte)(51)))));
            this.pbAvatar.Location = new System.Drawing.Point(10, 8);
            this.pbAvatar.Name = "pbAvatar";
            this.pbAvatar.Size = new System.Drawing.Size(70, 53);
            this.pbAvatar.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.pbAvatar.TabIndex = 0;
            this.pbAvatar.TabStop = false;
            // 
            // tabMainPanel
            // 
            this.tabMainPanel.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.autoEnableManager.SetAutoEnable(this.tabMainPanel, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.tabMainPanel.Controls.Add(this.tabMainRoomChat);
            this.tabMainPanel.Controls.Add(this.tabRoomTables);
            this.tabMainPanel.Controls.Add(this.tabRoomChat);
            this.tabMainPanel.Location = new System.Drawing.Point(3, 96);
            this.tabMainPanel.Name = "tabMainPanel";
            this.tabMainPanel.SelectedIndex = 0;
            this.tabMainPanel.Size = new System.Drawing.Size(574, 433);
            this.tabMainPanel.TabIndex = 3;
            // 
            // tabMainRoomChat
            // 
            this.autoEnableManager.SetAutoEnable(this.tabMainRoomChat, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.tabMainRoomChat.BackColor = System.Drawing.Color.Transparent;
            this.tabMainRoomChat.Controls.Add(this.chatPanelMain);
            this.tabMainRoomChat.Location = new System.Drawing.Point(4, 22);
            this.tabMainRoomChat.Name = "tabMainRoomChat";
            this.tabMainRoomChat.Size = new System.Drawing.Size(566, 407);
            this.tabMainRoomChat.TabIndex = 0;
            this.tabMainRoomChat.Text = "Chat principale";
            this.tabMainRoomChat.UseVisualStyleBackColor = true;
            // 
            // chatPanelMain
            // 
            this.chatPanelMain.AntiFloodEnabled = false;
            this.chatPanelMain.AntiFloodTiming = ((long)(1000));
            this.autoEnableManager.SetAutoEnable(this.chatPanelMain, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.chatPanelMain.BackColor = System.Drawing.Color.Transparent;
            this.chatPanelMain.Dock = System.Windows.Forms.DockStyle.Fill;
            this.chatPanelMain.Location = new System.Drawing.Point(0, 0);
            this.chatPanelMain.Margin = new System.Windows.Forms.Padding(0);
            this.chatPanelMain.Name = "chatPanelMain";
            this.chatPanelMain.Size = new System.Drawing.Size(566, 407);
            this.chatPanelMain.TabIndex = 0;
            // 
            // tabRoomTables
            // 
            this.autoEnableManager.SetAutoEnable(this.tabRoomTables, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.tabRoomTables.Controls.Add(this.tablesListView);
            this.tabRoomTables.Location = new System.Drawing.Point(4, 22);
            this.tabRoomTables.Name = "tabRoomTables";
            this.tabRoomTables.Size = new System.Drawing.Size(566, 407);
            this.tabRoomTables.TabIndex = 1;
            this.tabRoomTables.Text = "Partite";
            this.tabRoomTables.UseVisualStyleBackColor = true;
            // 
            // tablesListView
            // 
            this.autoEnableManager.SetAutoEnable(this.tablesListView, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.tablesListView.ContextMenuStrip = this.ctxMenuTables;
            this.tablesListView.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tablesListView.Location = new System.Drawing.Point(0, 0);
            this.tablesListView.Margin = new System.Windows.Forms.Padding(0);
            this.tablesListView.Name = "tablesListView";
            this.tablesListView.Size = new System.Drawing.Size(566, 407);
            this.tablesListView.TabIndex = 2;
            // 
            // tabRoomChat
            // 
            this.autoEnableManager.SetAutoEnable(this.tabRoomChat, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.tabRoomChat.Controls.Add(this.chatPanelChannel);
            this.tabRoomChat.Location = new System.Drawing.Point(4, 22);
            this.tabRoomChat.Name = "tabRoomChat";
            this.tabRoomChat.Size = new System.Drawing.Size(566, 407);
            this.tabRoomChat.TabIndex = 2;
            this.tabRoomChat.Text = "Chat";
            this.tabRoomChat.UseVisualStyleBackColor = true;
            // 
            // chatPanelChannel
            // 
            this.chatPanelChannel.AntiFloodEnabled = false;
            this.chatPanelChannel.AntiFloodTiming = ((long)(1000));
            this.autoEnableManager.SetAutoEnable(this.chatPanelChannel, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.chatPanelChannel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.chatPanelChannel.Location = new System.Drawing.Point(0, 0);
            this.chatPanelChannel.Name = "chatPanelChannel";
            this.chatPanelChannel.Size = new System.Drawing.Size(566, 407);
            this.chatPanelChannel.TabIndex = 0;
            // 
            // toolStripMain
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripMain, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripMain.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.toolStripConnect,
            this.toolStripDisconnect,
            this.toolStripSeparator1,
            this.toolStripGoToHomePage,
            this.toolStripGoToCommunity,
            this.toolStripGoToFindFriends,
            this.retrieveStoredMatchesToolStripButton,
            this.TodaytoolStripButton,
            this.toolStripSeparator2,
            this.toolStripGoToMyProfile,
            this.toolStripGoToMyMessages,
            this.toolStripRanking,
            this.toolStripCreateMatch,
            this.toolStripSeparator4,
            this.EmoticonStripButton,
            this.tsbEnablePrivateMessages,
            this.toolStripSeparator3,
            this.toolStripOptions,
            this.helpToolStripButton,
            this.LogtoolStripButton,
            this.toolStripSeparator5,
            this.tsbShowSocio,
            this.toolStripSeparator6,
            this.tsbTeleAssistenza,
            this.toolStripSeparator7,
            this.tsbRinnovo});
            this.toolStripMain.Location = new System.Drawing.Point(0, 24);
            this.toolStripMain.Name = "toolStripMain";
            this.toolStripMain.Size = new System.Drawing.Size(892, 55);
            this.toolStripMain.TabIndex = 2;
            this.toolStripMain.Text = "toolStrip1";
            // 
            // toolStripConnect
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripConnect, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.LogOnly);
            this.toolStripConnect.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripConnect.Image = ((System.Drawing.Image)(resources.GetObject("toolStripConnect.Image")));
            this.toolStripConnect.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None;
            this.toolStripConnect.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripConnect.Name = "toolStripConnect";
            this.toolStripConnect.Size = new System.Drawing.Size(36, 52);
            this.toolStripConnect.Text = "Accedi";
            this.toolStripConnect.Click += new System.EventHandler(this.OnMenuFileConnect);
            // 
            // toolStripDisconnect
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripDisconnect, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.Connected);
            this.toolStripDisconnect.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripDisconnect.Image = ((System.Drawing.Image)(resources.GetObject("toolStripDisconnect.Image")));
            this.toolStripDisconnect.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None;
            this.toolStripDisconnect.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripDisconnect.Name = "toolStripDisconnect";
            this.toolStripDisconnect.Size = new System.Drawing.Size(36, 52);
            this.toolStripDisconnect.Text = "Disconnetti";
            this.toolStripDisconnect.Click += new System.EventHandler(this.OnMenuFileDisconnect);
            // 
            // toolStripSeparator1
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripSeparator1, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripSeparator1.Name = "toolStripSeparator1";
            this.toolStripSeparator1.Size = new System.Drawing.Size(6, 55);
            // 
            // toolStripGoToHomePage
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripGoToHomePage, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripGoToHomePage.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripGoToHomePage.Image = ((System.Drawing.Image)(resources.GetObject("toolStripGoToHomePage.Image")));
            this.toolStripGoToHomePage.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None;
            this.toolStripGoToHomePage.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripGoToHomePage.Name = "toolStripGoToHomePage";
            this.toolStripGoToHomePage.Size = new System.Drawing.Size(36, 52);
            this.toolStripGoToHomePage.Text = "Home page";
            this.toolStripGoToHomePage.Click += new System.EventHandler(this.OnMenuFileGoToHomePage);
            // 
            // toolStripGoToCommunity
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripGoToCommunity, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripGoToCommunity.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripGoToCommunity.Image = ((System.Drawing.Image)(resources.GetObject("toolStripGoToCommunity.Image")));
            this.toolStripGoToCommunity.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None;
            this.toolStripGoToCommunity.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripGoToCommunity.Name = "toolStripGoToCommunity";
            this.toolStripGoToCommunity.Size = new System.Drawing.Size(36, 52);
            this.toolStripGoToCommunity.Text = "Community";
            this.toolStripGoToCommunity.Click += new System.EventHandler(this.OnMenuFileGoToCommunity);
            // 
            // toolStripGoToFindFriends
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripGoToFindFriends, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripGoToFindFriends.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripGoToFindFriends.Image = ((System.Drawing.Image)(resources.GetObject("toolStripGoToFindFriends.Image")));
            this.toolStripGoToFindFriends.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None;
            this.toolStripGoToFindFriends.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripGoToFindFriends.Name = "toolStripGoToFindFriends";
            this.toolStripGoToFindFriends.Size = new System.Drawing.Size(36, 52);
            this.toolStripGoToFindFriends.Text = "Cerca amici";
            this.toolStripGoToFindFriends.Click += new System.EventHandler(this.OnMenuFileGoToFindFriends);
            // 
            // retrieveStoredMatchesToolStripButton
            // 
            this.autoEnableManager.SetAutoEnable(this.retrieveStoredMatchesToolStripButton, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.GeneralChannelOnly);
            this.retrieveStoredMatchesToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.retrieveStoredMatchesToolStripButton.Image = ((System.Drawing.Image)(resources.GetObject("retrieveStoredMatchesToolStripButton.Image")));
            this.retrieveStoredMatchesToolStripButton.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None;
            this.retrieveStoredMatchesToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.retrieveStoredMatchesToolStripButton.Name = "retrieveStoredMatchesToolStripButton";
            this.retrieveStoredMatchesToolStripButton.Size = new System.Drawing.Size(36, 52);
            this.retrieveStoredMatchesToolStripButton.Text = "Visualizza le partite sospese";
            this.retrieveStoredMatchesToolStripButton.Click += new System.EventHandler(this.OnRetrieveStoredMatches);
            // 
            // TodaytoolStripButton
            // 
            this.autoEnableManager.SetAutoEnable(this.TodaytoolStripButton, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.TodaytoolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.TodaytoolStripButton.Image = ((System.Drawing.Image)(resources.GetObject("TodaytoolStripButton.Image")));
            this.TodaytoolStripButton.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None;
            this.TodaytoolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.TodaytoolStripButton.Name = "TodaytoolStripButton";
            this.TodaytoolStripButton.Size = new System.Drawing.Size(36, 52);
            this.TodaytoolStripButton.Text = "LorraNor Today";
            this.TodaytoolStripButton.ToolTipText = "Apri LorraNor Today";
            this.TodaytoolStripButton.Click += new System.EventHandler(this.TodaytoolStripButton_Click);
            // 
            // toolStripSeparator2
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripSeparator2, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripSeparator2.Name = "toolStripSeparator2";
            this.toolStripSeparator2.Size = new System.Drawing.Size(6, 55);
            // 
            // toolStripGoToMyProfile
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripGoToMyProfile, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripGoToMyProfile.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripGoToMyProfile.Image = ((System.Drawing.Image)(resources.GetObject("toolStripGoToMyProfile.Image")));
            this.toolStripGoToMyProfile.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None;
            this.toolStripGoToMyProfile.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripGoToMyProfile.Name = "toolStripGoToMyProfile";
            this.toolStripGoToMyProfile.Size = new System.Drawing.Size(36, 52);
            this.toolStripGoToMyProfile.Text = "Il mio profilo";
            this.toolStripGoToMyProfile.Click += new System.EventHandler(this.OnMenuViewMyProfile);
            // 
            // toolStripGoToMyMessages
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripGoToMyMessages, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripGoToMyMessages.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripGoToMyMessages.Image = ((System.Drawing.Image)(resources.GetObject("toolStripGoToMyMessages.Image")));
            this.toolStripGoToMyMessages.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None;
            this.toolStripGoToMyMessages.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripGoToMyMessages.Name = "toolStripGoToMyMessages";
            this.toolStripGoToMyMessages.Size = new System.Drawing.Size(36, 52);
            this.toolStripGoToMyMessages.Text = "I miei messaggi";
            this.toolStripGoToMyMessages.Click += new System.EventHandler(this.OnMenuFileGoToMyMessages);
            // 
            // toolStripRanking
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripRanking, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripRanking.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripRanking.Image = ((System.Drawing.Image)(resources.GetObject("toolStripRanking.Image")));
            this.toolStripRanking.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None;
            this.toolStripRanking.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripRanking.Name = "toolStripRanking";
            this.toolStripRanking.Size = new System.Drawing.Size(36, 52);
            this.toolStripRanking.Text = "Classifica";
            this.toolStripRanking.Click += new System.EventHandler(this.OnMenuViewRanking);
            // 
            // toolStripCreateMatch
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripCreateMatch, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.GeneralChannelOnly);
            this.toolStripCreateMatch.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripCreateMatch.Image = ((System.Drawing.Image)(resources.GetObject("toolStripCreateMatch.Image")));
            this.toolStripCreateMatch.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None;
            this.toolStripCreateMatch.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripCreateMatch.Name = "toolStripCreateMatch";
            this.toolStripCreateMatch.Size = new System.Drawing.Size(36, 52);
            this.toolStripCreateMatch.Text = "Crea una partita";
            this.toolStripCreateMatch.Click += new System.EventHandler(this.OnMenuActionsCreateMatch);
            // 
            // toolStripSeparator4
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripSeparator4, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripSeparator4.Name = "toolStripSeparator4";
            this.toolStripSeparator4.Size = new System.Drawing.Size(6, 55);
            // 
            // EmoticonStripButton
            // 
            this.autoEnableManager.SetAutoEnable(this.EmoticonStripButton, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.EmoticonStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.EmoticonStripButton.Image = ((System.Drawing.Image)(resources.GetObject("EmoticonStripButton.Image")));
            this.EmoticonStripButton.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None;
            this.EmoticonStripButton.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.EmoticonStripButton.Name = "EmoticonStripButton";
            this.EmoticonStripButton.Size = new System.Drawing.Size(36, 52);
            this.EmoticonStripButton.Text = "toolStripButton1";
            this.EmoticonStripButton.Click += new System.EventHandler(this.EmoticonStripButton_Click);
            // 
            // tsbEnablePrivateMessages
            // 
            this.autoEnableManager.SetAutoEnable(this.tsbEnablePrivateMessages, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.tsbEnablePrivateMessages.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.tsbEnablePrivateMessages.Image = global::Ixlarix.LorraNor.ClientApplication.Properties.Resources.ChatEnable;
            this.tsbEnablePrivateMessages.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None;
            this.tsbEnablePrivateMessages.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.tsbEnablePrivateMessages.Name = "tsbEnablePrivateMessages";
            this.tsbEnablePrivateMessages.Size = new System.Drawing.Size(36, 52);
            this.tsbEnablePrivateMessages.Text = "Disabilita i messaggi privati";
            this.tsbEnablePrivateMessages.Click += new System.EventHandler(this.tsbEnablePrivateMessages_Click);
            // 
            // toolStripSeparator3
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripSeparator3, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripSeparator3.Name = "toolStripSeparator3";
            this.toolStripSeparator3.Size = new System.Drawing.Size(6, 55);
            // 
            // toolStripOptions
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripOptions, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripOptions.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripOptions.Image = ((System.Drawing.Image)(resources.GetObject("toolStripOptions.Image")));
            this.toolStripOptions.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None;
            this.toolStripOptions.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripOptions.Name = "toolStripOptions";
            this.toolStripOptions.Size = new System.Drawing.Size(36, 52);
            this.toolStripOptions.Text = "Opzioni";
            this.toolStripOptions.Click += new System.EventHandler(this.OnMenuToolsOptions);
            // 
            // helpToolStripButton
            // 
            this.autoEnableManager.SetAutoEnable(this.helpToolStripButton, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.helpToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.helpToolStripButton.Image = ((System.Drawing.Image)(resources.GetObject("helpToolStripButton.Image")));
            this.helpToolStripButton.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None;
            this.helpToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.helpToolStripButton.Name = "helpToolStripButton";
            this.helpToolStripButton.Size = new System.Drawing.Size(36, 52);
            this.helpToolStripButton.Text = "Regole del gioco";
            this.helpToolStripButton.Visible = false;
            this.helpToolStripButton.Click += new System.EventHandler(this.OnMenuHelpRulesOfGame);
            // 
            // LogtoolStripButton
            // 
            this.autoEnableManager.SetAutoEnable(this.LogtoolStripButton, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.LogtoolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.LogtoolStripButton.Image = ((System.Drawing.Image)(resources.GetObject("LogtoolStripButton.Image")));
            this.LogtoolStripButton.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None;
            this.LogtoolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.LogtoolStripButton.Name = "LogtoolStripButton";
            this.LogtoolStripButton.Size = new System.Drawing.Size(36, 52);
            this.LogtoolStripButton.Text = "Storico partite";
            this.LogtoolStripButton.Click += new System.EventHandler(this.LogtoolStripButton_Click);
            // 
            // toolStripSeparator5
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripSeparator5, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripSeparator5.Name = "toolStripSeparator5";
            this.toolStripSeparator5.Size = new System.Drawing.Size(6, 55);
            // 
            // tsbShowSocio
            // 
            this.autoEnableManager.SetAutoEnable(this.tsbShowSocio, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.tsbShowSocio.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.tsbShowSocio.Image = ((System.Drawing.Image)(resources.GetObject("tsbShowSocio.Image")));
            this.tsbShowSocio.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None;
            this.tsbShowSocio.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.tsbShowSocio.Name = "tsbShowSocio";
            this.tsbShowSocio.Size = new System.Drawing.Size(52, 52);
            this.tsbShowSocio.Text = "Mostra dati socio";
            this.tsbShowSocio.Click += new System.EventHandler(this.tsbShowSocio_Click);
            // 
            // toolStripSeparator6
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripSeparator6, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripSeparator6.Name = "toolStripSeparator6";
            this.toolStripSeparator6.Size = new System.Drawing.Size(6, 55);
            // 
            // tsbTeleAssistenza
            // 
            this.autoEnableManager.SetAutoEnable(this.tsbTeleAssistenza, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.tsbTeleAssistenza.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.tsbTeleAssistenza.Image = ((System.Drawing.Image)(resources.GetObject("tsbTeleAssistenza.Image")));
            this.tsbTeleAssistenza.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None;
            this.tsbTeleAssistenza.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.tsbTeleAssistenza.Name = "tsbTeleAssistenza";
            this.tsbTeleAssistenza.Size = new System.Drawing.Size(48, 52);
            this.tsbTeleAssistenza.Text = "Richiedi assistenza remota";
            this.tsbTeleAssistenza.Click += new System.EventHandler(this.tsbTeleAssistenza_Click);
            // 
            // toolStripSeparator7
            // 
            this.autoEnableManager.SetAutoEnable(this.toolStripSeparator7, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.toolStripSeparator7.Name = "toolStripSeparator7";
            this.toolStripSeparator7.Size = new System.Drawing.Size(6, 55);
            // 
            // tsbRinnovo
            // 
            this.autoEnableManager.SetAutoEnable(this.tsbRinnovo, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.tsbRinnovo.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text;
            this.tsbRinnovo.Font = new System.Drawing.Font("Segoe UI", 14.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.tsbRinnovo.ForeColor = System.Drawing.Color.Navy;
            this.tsbRinnovo.Image = ((System.Drawing.Image)(resources.GetObject("tsbRinnovo.Image")));
            this.tsbRinnovo.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.tsbRinnovo.Name = "tsbRinnovo";
            this.tsbRinnovo.Size = new System.Drawing.Size(147, 52);
            this.tsbRinnovo.Text = "Rinnova ora !!!";
            this.tsbRinnovo.Click += new System.EventHandler(this.tsbRinnovo_Click);
            // 
            // splitContainer1
            // 
            this.autoEnableManager.SetAutoEnable(this.splitContainer1, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.splitContainer1.BackColor = System.Drawing.Color.Green;
            this.splitContainer1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.splitContainer1.Location = new System.Drawing.Point(0, 79);
            this.splitContainer1.Name = "splitContainer1";
            // 
            // splitContainer1.Panel1
            // 
            this.autoEnableManager.SetAutoEnable(this.splitContainer1.Panel1, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.splitContainer1.Panel1.BackColor = System.Drawing.Color.Transparent;
            this.splitContainer1.Panel1.Controls.Add(this.webBanner);
            this.splitContainer1.Panel1.Controls.Add(this.tabMainPanel);
            this.splitContainer1.Panel1.Padding = new System.Windows.Forms.Padding(3);
            // 
            // splitContainer1.Panel2
            // 
            this.autoEnableManager.SetAutoEnable(this.splitContainer1.Panel2, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.splitContainer1.Panel2.BackColor = System.Drawing.Color.Transparent;
            this.splitContainer1.Panel2.Controls.Add(this.tableLayoutPanel1);
            this.splitContainer1.Panel2.Padding = new System.Windows.Forms.Padding(3);
            this.splitContainer1.Size = new System.Drawing.Size(892, 532);
            this.splitContainer1.SplitterDistance = 580;
            this.splitContainer1.TabIndex = 4;
            // 
            // webBanner
            // 
            this.webBanner.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.autoEnableManager.SetAutoEnable(this.webBanner, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.webBanner.IsWebBrowserContextMenuEnabled = false;
            this.webBanner.Location = new System.Drawing.Point(3, 3);
            this.webBanner.MinimumSize = new System.Drawing.Size(20, 20);
            this.webBanner.Name = "webBanner";
            this.webBanner.ScriptErrorsSuppressed = true;
            this.webBanner.ScrollBarsEnabled = false;
            this.webBanner.Size = new System.Drawing.Size(574, 90);
            this.webBanner.TabIndex = 4;
            this.webBanner.Url = new System.Uri("Http://www.portal.example/spot/index.htm", System.UriKind.Absolute);
            // 
            // LorraNorMainWnd
            // 
            this.autoEnableManager.SetAutoEnable(this, Ixlarix.LorraNor.ClientApplication.Extenders.EnableType.NotRequired);
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.SystemColors.Control;
            this.ClientSize = new System.Drawing.Size(892, 633);
            this.Controls.Add(this.splitContainer1);
            this.Controls.Add(this.statusStrip);
            this.Controls.Add(this.toolStripMain);
            this.Controls.Add(this.menuStripMain);
            this.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "LorraNorMainWnd";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "LorraNor";
            this.Load += new System.EventHandler(this.LorraNorMainWnd_Load);
            this.menuStripMain.ResumeLayout(false);
            this.menuStripMain.PerformLayout();
            this.statusStrip.ResumeLayout(false);
            this.statusStrip.PerformLayout();
            this.ctxMenuTables.ResumeLayout(false);
            this.ctxMenuNotifyIcon.ResumeLayout(false);
            this.tableLayoutPanel1.ResumeLayout(false);
            this.tabUsers.ResumeLayout(false);
            this.tabUsersOnline.ResumeLayout(false);
            this.tabUsersInChannel.ResumeLayout(false);
            this.tabFavoriteUsers.ResumeLayout(false);
            this.tabBlackListUsers.ResumeLayout(false);
            this.tabRooms.ResumeLayout(false);
            this.tabTorneoStats.ResumeLayout(false);
            this.tableLayoutPanel2.ResumeLayout(false);
            this.pnlProfile.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.pbCorona)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pbAvatar)).EndInit();
            this.tabMainPanel.ResumeLayout(false);
            this.tabMainRoomChat.ResumeLayout(false);
            this.tabRoomTables.ResumeLayout(false);
            this.tabRoomChat.ResumeLayout(false);
            this.toolStripMain.ResumeLayout(false);
            this.toolStripMain.PerformLayout();
            this.splitContainer1.Panel1.ResumeLayout(false);
            this.splitContainer1.Panel2.ResumeLayout(false);
            this.splitContainer1.Panel2.PerformLayout();
            this.splitContainer1.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();

		}


		#endregion

		#region Fields

		/// <summary>
		/// Holds the components made with a container, namely the two context menus and the tray
		/// icon, so Dispose can release them together.
		/// </summary>
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.MenuStrip menuStripMain;
		private System.Windows.Forms.ToolStripMenuItem mnuFile;
		private System.Windows.Forms.ToolStripMenuItem mnuFileConnect;
		private System.Windows.Forms.ToolStripMenuItem mnuFileDisconnect;
		private System.Windows.Forms.ToolStripSeparator toolStripMenuItem4;
		private System.Windows.Forms.ToolStripMenuItem statoPersonaleToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem inLineaToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem occupatoToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem tornoSubitoToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem nonAlComputerToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem alTelefonoToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem aPranzoToolStripMenuItem;
		private System.Windows.Forms.ToolStripSeparator toolStripMenuItem1;
		private System.Windows.Forms.ToolStripMenuItem vaiAToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem homePageDiLorraNorToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem iMieiMessaggiToolStripMenuItem;
		private System.Windows.Forms.ToolStripSeparator toolStripMenuItem17;
		private System.Windows.Forms.ToolStripMenuItem communityToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem forumToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem trovaAmiciToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem classificheToolStripMenuItem;
		private System.Windows.Forms.ToolStripSeparator toolStripMenuItem6;
		private System.Windows.Forms.ToolStripMenuItem mnuFileExit;
		private System.Windows.Forms.ToolStripMenuItem visualizzaToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem barreDegliStrumentiToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem barraDiStatoToolStripMenuItem;
		private System.Windows.Forms.ToolStripSeparator toolStripMenuItem8;
		private System.Windows.Forms.ToolStripMenuItem classificaToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem schedaPersonaleToolStripMenuItem;
		private System.Windows.Forms.ToolStripSeparator toolStripMenuItem9;
		private System.Windows.Forms.ToolStripMenuItem utentiPreferitiToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem listaNeraToolStripMenuItem;
		private System.Windows.Forms.ToolStripSeparator toolStripMenuItem5;
		private System.Windows.Forms.ToolStripMenuItem partiteSospeseToolStripMenuItem;
		private System.Windows.Forms.ToolStripSeparator toolStripMenuItem20;
		private System.Windows.Forms.ToolStripMenuItem lorraNorTodayToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem contattiToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem inviaUnMessaggioIstantaneoToolStripMenuItem;
		private System.Windows.Forms.ToolStripSeparator toolStripMenuItem7;
		private System.Windows.Forms.ToolStripMenuItem aggiungiAiPreferitiToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem rimuoviDaiPreferitiToolStripMenuItem;
		private System.Windows.Forms.ToolStripSeparator toolStripMenuItem13;
		private System.Windows.Forms.ToolStripMenuItem aggiungiAListaNeraToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem rimuoviDallaListaNeraToolStripMenuItem;
		private System.Windows.Forms.ToolStripSeparator toolStripMenuItem12;
		private System.Windows.Forms.ToolStripMenuItem visualizzaIlProfiloUtenteToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem azioniToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem creaUnaPartitaDueGiocatoriToolStripMenuItem;
		private System.Windows.Forms.ToolStripSeparator toolStripMenuItem14;
		private System.Windows.Forms.ToolStripMenuItem giocaComeNordToolStripMenuItem1;
		private System.Windows.Forms.ToolStripMenuItem giocaComeEstToolStripMenuItem1;
		private System.Windows.Forms.ToolStripMenuItem giocaComeSudToolStripMenuItem1;
		private System.Windows.Forms.ToolStripMenuItem giocaComeOvestToolStripMenuItem1;
		private System.Windows.Forms.ToolStripSeparator toolStripMenuItem15;
		private System.Windows.Forms.ToolStripMenuItem osservaLaPartitaToolStripMenuItem;
		private System.Windows.Forms.ToolStripSeparator toolStripMenuItem16;
		private System.Windows.Forms.ToolStripMenuItem visualizzToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem visualizzaIlLogDellePartiteToolStripMenuItem;
		private System.Windows.Forms.ToolStripSeparator tsmLineaTorneo;
		/// <summary>
		/// Hidden, together with its separator, until FillLists shows both for an administrator.
		/// </summary>
		private System.Windows.Forms.ToolStripMenuItem gestisciTorneoToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem strumentiToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem opzioniToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem toolStripMenuItem2;
		private System.Windows.Forms.ToolStripMenuItem sommarioToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem regoleDelGiocoToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem supportoTecnicoToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem commentiESuggerimentiToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem verificaDisponibilitàAggiornamentiToolStripMenuItem;
		private System.Windows.Forms.ToolStripSeparator toolStripMenuItem22;
		private System.Windows.Forms.ToolStripMenuItem richiediAssistenzaToolStripMenuItem;
		private System.Windows.Forms.ToolStripSeparator toolStripMenuItem3;
		private System.Windows.Forms.ToolStripMenuItem informazioniSuLorraNorToolStripMenuItem;
		private System.Windows.Forms.ToolStripSeparator toolStripMenuItem21;
		private System.Windows.Forms.ToolStripMenuItem leRegoleDiBurraToolStripMenuItem;
		private System.Windows.Forms.StatusStrip statusStrip;
		private System.Windows.Forms.ToolStripStatusLabel mainStatusLabel;
		private System.Windows.Forms.ToolStripStatusLabel usersOnlineStatusLabel;
		/// <summary>
		/// Context menu of tablesListView; its seat and observe items act on
		/// tablesListView.SelectedTable.
		/// </summary>
		private System.Windows.Forms.ContextMenuStrip ctxMenuTables;
		private System.Windows.Forms.ToolStripMenuItem creaTavoloToolStripMenuItem;
		private System.Windows.Forms.ToolStripSeparator toolStripMenuItem10;
		private System.Windows.Forms.ToolStripMenuItem giocaComeNordToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem giocaComeEstToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem giocaComeSudToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem giocaComeOvestToolStripMenuItem;
		private System.Windows.Forms.ToolStripSeparator toolStripMenuItem11;
		private System.Windows.Forms.ToolStripMenuItem osservaToolStripMenuItem;
		private System.Windows.Forms.ColorDialog colorDialog1;
		private System.Windows.Forms.FontDialog fontDialog1;
		private System.Windows.Forms.ToolStripMenuItem accediToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem disconnettiToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem inviaUnMessaggioIstantaneoToolStripMenuItem1;
		private System.Windows.Forms.ToolStripMenuItem statoPersonaleToolStripMenuItem1;
		private System.Windows.Forms.ToolStripMenuItem inLineaToolStripMenuItem1;
		private System.Windows.Forms.ToolStripMenuItem occupatoToolStripMenuItem1;
		private System.Windows.Forms.ToolStripMenuItem tornoSubitoToolStripMenuItem1;
		private System.Windows.Forms.ToolStripMenuItem nonAlComputerToolStripMenuItem1;
		private System.Windows.Forms.ToolStripMenuItem alTelefonoToolStripMenuItem1;
		private System.Windows.Forms.ToolStripMenuItem aPranzoToolStripMenuItem1;
		private System.Windows.Forms.ToolStripMenuItem homePageDiLorraNorToolStripMenuItem1;
		private System.Windows.Forms.ToolStripMenuItem iMieiMessaggiToolStripMenuItem1;
		private System.Windows.Forms.ToolStripMenuItem apriLorraNorToolStripMenuItem;
		private System.Windows.Forms.ToolStripMenuItem esciDaLorraNorToolStripMenuItem;
		/// <summary>
		/// Visible from the start. ExitProgram hides it before the program ends, and a double click
		/// on it restores the window.
		/// </summary>
		private System.Windows.Forms.NotifyIcon notifyIconMain;
		private System.Windows.Forms.ContextMenuStrip ctxMenuNotifyIcon;
		private System.Windows.Forms.ToolStripSeparator toolStripMenuItem18;
		private System.Windows.Forms.ToolStripSeparator toolStripMenuItem19;
		/// <summary>
		/// Shows in mainStatusLabel the hint that was set for each menu item.
		/// </summary>
		private Ixlarix.LorraNor.ClientApplication.Extenders.StatusMessage statusMessage1;
		/// <summary>
		/// Holds each control's EnableType. UpdateMenuStatus is called with LogOnly after Load and
		/// after a logout, and with GeneralChannelOnly whenever a room is joined.
		/// </summary>
		private Ixlarix.LorraNor.ClientApplication.Extenders.AutoEnable autoEnableManager;
		private System.Windows.Forms.TableLayoutPanel tableLayoutPanel1;
		private System.Windows.Forms.TabControl tabUsers;
		private System.Windows.Forms.TabPage tabUsersOnline;
		private Ixlarix.LorraNor.ClientApplication.Controls.UsersListView usersOnlineList;
		private System.Windows.Forms.TabPage tabUsersInChannel;
		private Ixlarix.LorraNor.ClientApplication.Controls.UsersListView usersInChannelList;
		private System.Windows.Forms.TabPage tabFavoriteUsers;
		private Ixlarix.LorraNor.ClientApplication.Controls.UsersListView favouriteUsersList;
		private System.Windows.Forms.TabPage tabBlackListUsers;
		private Ixlarix.LorraNor.ClientApplication.Controls.UsersListView blackListedUsersList;
		private System.Windows.Forms.TabPage tabRooms;
		private Ixlarix.LorraNor.ClientApplication.Controls.ChannelsListView channelsList;
		private System.Windows.Forms.TabPage tabTorneoStats;
		private Ixlarix.LorraNor.ClientApplication.Controls.TorneoListView torneoListView1;
		private System.Windows.Forms.TableLayoutPanel tableLayoutPanel2;
		private System.Windows.Forms.WebBrowser webRadio;
		/// <summary>
		/// Hidden until ShowProfile fills it for a user; ClearAll hides it again.
		/// </summary>
		private System.Windows.Forms.Panel pnlProfile;
		private System.Windows.Forms.Button btnPrivateMessage;
		private System.Windows.Forms.Button btlFormTrill;
		private System.Windows.Forms.Button btnFormProfile;
		private System.Windows.Forms.Label lblPartiteGiocate;
		private System.Windows.Forms.PictureBox pbCorona;
		private System.Windows.Forms.Label lblLevelName;
		private System.Windows.Forms.Label lblUsername;
		private System.Windows.Forms.PictureBox pbAvatar;
		private System.Windows.Forms.TabControl tabMainPanel;
		private System.Windows.Forms.TabPage tabMainRoomChat;
		private Ixlarix.LorraNor.ClientApplication.Controls.ChatPanel chatPanelMain;
		private System.Windows.Forms.TabPage tabRoomTables;
		/// <summary>
		/// Lists the tables of the current room; ListTables clears and refills it on every room
		/// join.
		/// </summary>
		private Ixlarix.LorraNor.ClientApplication.Controls.TablesListView tablesListView;
		private System.Windows.Forms.TabPage tabRoomChat;
		private Ixlarix.LorraNor.ClientApplication.Controls.ChatPanel chatPanelChannel;
		private System.Windows.Forms.ToolStrip toolStripMain;
		private System.Windows.Forms.ToolStripButton toolStripConnect;
		private System.Windows.Forms.ToolStripButton toolStripDisconnect;
		private System.Windows.Forms.ToolStripSeparator toolStripSeparator1;
		private System.Windows.Forms.ToolStripButton toolStripGoToHomePage;
		private System.Windows.Forms.ToolStripButton toolStripGoToCommunity;
		private System.Windows.Forms.ToolStripButton toolStripGoToFindFriends;
		private System.Windows.Forms.ToolStripButton retrieveStoredMatchesToolStripButton;
		private System.Windows.Forms.ToolStripButton TodaytoolStripButton;
		private System.Windows.Forms.ToolStripSeparator toolStripSeparator2;
		private System.Windows.Forms.ToolStripButton toolStripGoToMyProfile;
		private System.Windows.Forms.ToolStripButton toolStripGoToMyMessages;
		private System.Windows.Forms.ToolStripButton toolStripRanking;
		private System.Windows.Forms.ToolStripButton toolStripCreateMatch;
		private System.Windows.Forms.ToolStripSeparator toolStripSeparator4;
		private System.Windows.Forms.ToolStripButton EmoticonStripButton;
		private System.Windows.Forms.ToolStripButton tsbEnablePrivateMessages;
		private System.Windows.Forms.ToolStripSeparator toolStripSeparator3;
		private System.Windows.Forms.ToolStripButton toolStripOptions;
		private System.Windows.Forms.ToolStripButton helpToolStripButton;
		private System.Windows.Forms.ToolStripButton LogtoolStripButton;
		private System.Windows.Forms.ToolStripSeparator toolStripSeparator5;
		private System.Windows.Forms.ToolStripButton tsbShowSocio;
		private System.Windows.Forms.ToolStripSeparator toolStripSeparator6;
		private System.Windows.Forms.ToolStripButton tsbTeleAssistenza;
		private System.Windows.Forms.ToolStripSeparator toolStripSeparator7;
		private System.Windows.Forms.ToolStripButton tsbRinnovo;
		private System.Windows.Forms.SplitContainer splitContainer1;
		private System.Windows.Forms.WebBrowser webBanner;
		/// <summary>
		/// One logger for the type; Connect and Disconnect log the exceptions they catch here.
		/// </summary>
		private static readonly ILog logger = LogManager.GetLogger(typeof(LorraNorMainWnd));

		/// <summary>
		/// The end point of the connection to the game server, made at each login.
		/// </summary>
		private ClientEndPoint endPoint;

		/// <summary>
		/// The logged player and the room the window shows (the general room first).
		/// </summary>
		private ClientPlayer ownerPlayer;
		/// <summary>
		/// The room whose name sorts first by ordinal comparison. It is joined after login, and
		/// OnUserLeavingChannel falls back to it.
		/// </summary>
		private ClientMatchChannel generalChannel;
		/// <summary>
		/// The room in use. JoinChannel subscribes its events and LeaveChannel removes them, and
		/// every table command acts on it.
		/// </summary>
		private ClientMatchChannel currentChannel;

		/// <summary>
		/// The user shown in the profile panel.
		/// </summary>
		private Guid profileUserId = Guid.Empty;

		/// <summary>
		/// The suspended matches of the user, as the server last listed them.
		/// </summary>
		private ArrayList storedMatches = new ArrayList();

		/// <summary>
		/// The client match of the table whose window is open (a ClientMatch, TressetteClientMatch
		/// or ScoponeClientMatch), null with none.
		/// </summary>
		private object tableMatch;

		#endregion

		#region .Ctor & Disposer

		/// <summary>
		/// Wires the events of the custom controls, which InitializeComponent leaves alone. The
		/// four user lists all raise the same handlers, so each handler reads the user from the
		/// event arguments, not from a particular list.
		/// </summary>
		public LorraNorMainWnd()
		{
			InitializeComponent();

			foreach (UsersListView usersList in new UsersListView[] { usersOnlineList, usersInChannelList, favouriteUsersList, blackListedUsersList })
			{
				usersList.SendPrivateMessageClick += new UsersListEventHandler(OnUsersListSendPrivateMessage);
				usersList.SendTrillClick += new UsersListEventHandler(OnUsersListSendTrill);
				usersList.AddToFavouritesClick += new UsersListEventHandler(OnUsersListAddToFavourites);
				usersList.RemoveFromFavouritesClick += new UsersListEventHandler(OnUsersListRemoveFromFavourites);
				usersList.AddToBlackListClick += new UsersListEventHandler(OnUsersListAddToBlackList);
				usersList.RemoveFromBlackListClick += new UsersListEventHandler(OnUsersListRemoveFromBlackList);
				usersList.ShowProfileClick += new UsersListEventHandler(OnUsersListShowProfile);
				usersList.ShowStatisticClick += new UsersListEventHandler(OnUsersListShowStatistic);
				usersList.JoinUserTableClick += new UsersListEventHandler(OnUsersListJoinUserTable);
				// A click on a row shows that user's profile, the same as the profile command.
				usersList.CellClick += new UsersListEventHandler(OnUsersListShowProfile);
				usersList.SendUserMessageClick += new UsersListEventHandler(OnUsersListSendUserMessage);
			}

			// The rooms list asks to enter or leave a room; the handlers look the room up in
			// rootChannel by its key.
			channelsList.UserJoiningChannel += new ChannelsListEventHandler(OnUserJoiningChannel);
			channelsList.UserLeavingChannel += new ChannelsListEventHandler(OnUserLeavingChannel);

			tablesListView.NorthClicked += new TablesListEventHandler(OnTablesListNorthClicked);
			tablesListView.EastClicked += new TablesListEventHandler(OnTablesListEastClicked);
			tablesListView.SouthClicked += new TablesListEventHandler(OnTablesListSouthClicked);
			tablesListView.WestClicked += new TablesListEventHandler(OnTablesListWestClicked);
			tablesListView.ObserveClicked += new TablesListEventHandler(OnTablesListObserveClicked);
			// Each seat click therefore raises two handlers in turn: PlayAt for a live table, then
			// OnStoredTableClicked, which skips rows whose TableKey is -1.
			tablesListView.NorthClicked += new TablesListEventHandler(OnStoredTableClicked);
			tablesListView.EastClicked += new TablesListEventHandler(OnStoredTableClicked);
			tablesListView.SouthClicked += new TablesListEventHandler(OnStoredTableClicked);
			tablesListView.WestClicked += new TablesListEventHandler(OnStoredTableClicked);

			// The main chat sends through the root container and the room chat through the current
			// room. Both panels save through one handler, which reads the panel from sender.
			chatPanelMain.MessageSent += new ChatPanelEventHandler(OnMainChatMessageSent);
			chatPanelMain.SavingConversation += new EventHandler(OnSaveConversation);
			chatPanelChannel.MessageSent += new ChatPanelEventHandler(OnChannelChatMessageSent);
			chatPanelChannel.SavingConversation += new EventHandler(OnSaveConversation);

			notifyIconMain.DoubleClick += new EventHandler(apriLorraNorToolStripMenuItem_Click);
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			// The components are released only on an explicit dispose; the base call then disposes
			// the form and its controls.
			if (disposing)
			{
				if (components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose(disposing);
		}

		#endregion

		#region Start

		/// <summary>
		/// Runs in a fixed order. The settings are read before anything uses them, then the license
		/// and member dialogs may end the program, then the menus are set for the logged-out state.
		/// Last, a login starts at once if the previous session ended logged in.
		/// </summary>
		private void LorraNorMainWnd_Load(object sender, EventArgs e)
		{
			LorraNorConfiguration.ReadConfiguration();

			ChatPanel.ChatFontName = LorraNorConfiguration.FontName;
			ChatPanel.ChatFontColor = LorraNorConfiguration.FontColor;
			ChatPanel.ChatFontSize = LorraNorConfiguration.FontDimension;
			ChatPanel.BackgroundImageEnabled = LorraNorConfiguration.BackgroundImage;

			// Refusing the license ends the program. Acceptance is recorded in the settings, so
			// the dialog appears only while it is false.
			if (!LorraNorConfiguration.LicenseAccepted)
			{
				LicenseDialog licenseDialog = new LicenseDialog();
				if (licenseDialog.ShowDialog(this) != DialogResult.OK)
				{
					ExitProgram();
					return;
				}
				LorraNorConfiguration.LicenseAccepted = true;
			}

			// Only Abort from the member dialog ends the program; any other result carries on.
			if (!LorraNorConfiguration.SocioCompiled)
			{
				using (DialogSocio socioDialog = new DialogSocio(LorraNorConfiguration.Username, LorraNorConfiguration.Password))
				{
					if (socioDialog.ShowDialog(this) == DialogResult.Abort)
					{
						ExitProgram();
						return;
					}
				}
			}

			barreDegliStrumentiToolStripMenuItem.Checked = toolStripMain.Visible;
			barraDiStatoToolStripMenuItem.Checked = statusStrip.Visible;
			ShowEmoticonsState();
			ShowPrivateMessagesState();
			// The renewal button starts hidden; ClearAll hides it again after a logout.
			tsbRinnovo.Visible = false;

			// Same logged-out menu state that ClearAll sets after a logout.
			UpdateMenuStatus(EnableType.LogOnly);
			UpdateTitleBar();

			// Only the Disconnect command clears Connected, and Exit leaves it as it is. A program
			// closed while logged in therefore opens the login dialog again at the next start.
			if (LorraNorConfiguration.Connected)
			{
				OnMenuFileConnect(this, EventArgs.Empty);
			}
		}

		/// <summary>
		/// Ends the program: the tray icon goes and the window closes, which ends Application.Run.
		/// </summary>
		private void ExitProgram()
		{
			// Hidden before Exit, so the tray stops showing it.
			notifyIconMain.Visible = false;
			Application.Exit();
		}

		#endregion

		#region Menu File

		/// <summary>
		/// Cancelling the login dialog changes nothing. On OK the name and password are written to
		/// the settings before the attempt, so they are kept even when the login fails.
		/// </summary>
		private void OnMenuFileConnect(object sender, EventArgs e)
		{
			LoginDialog loginDialog = new LoginDialog();
			if (loginDialog.ShowDialog(this) != DialogResult.OK)
			{
				return;
			}

			LorraNorConfiguration.Username = loginDialog.Username;
			LorraNorConfiguration.Password = loginDialog.Password;
			Connect(loginDialog.Username, loginDialog.Password);
		}

		/// <summary>
		/// Connects to the game server of the settings and logs the user in.
		/// </summary>
		private void Connect(string username, string password)
		{
			// Works in two stages: the end point connects and finishes the handshake, then the
			// root container logs the user in. A failure at either stage closes the end point and
			// leaves the window logged out. An exception anywhere is logged and reported the same
			// way, and the finally block always restores the cursor.
			try
			{
				mainStatusLabel.Text = "Connessione in corso...";
				Cursor = Cursors.WaitCursor;

				endPoint = new ClientEndPoint(App.Default.ServerAddress, App.Default.ServerPort, App.Default.KeepAliveServerPort, App.Default.KeepAlivePeriod);
				endPoint.ClientVersion = App.Default.ClientVersion;
				// The Connected event arrives on another thread, and this event lets the UI thread
				// wait for it. Error also sets it but stores no args, so handshakeArgs stays null
				// and the attempt counts as failed.
				System.Threading.ManualResetEvent handshake = new System.Threading.ManualResetEvent(false);
				CntConnectedEvtArgs handshakeArgs = null;
				// The handlers are attached before Initialize and Connect, so an early reply
				// cannot be lost.
				endPoint.Connected += delegate(object s, CntConnectedEvtArgs args) { handshakeArgs = args; handshake.Set(); };
				endPoint.Error += delegate(object s, ErrorEvtArgs args) { handshake.Set(); };
				endPoint.Disconnected += new CntDisconnectedEvtHandler(OnEndPointDisconnected);
				endPoint.Initialize();
				// The dispatcher is started on the new end point before Connect; CloseEndPoint
				// destroys it again.
				MessageDispatcher.Initialize(endPoint, App.Default.DispatchThreads);
				endPoint.Connect();

				// Fails on a timeout and also on an Error. For example, if the server refuses
				// within ConnectTimeout, WaitOne returns true but handshakeArgs is null.
				if (!handshake.WaitOne(App.Default.ConnectTimeout) || handshakeArgs == null)
				{
					CloseEndPoint();
					mainStatusLabel.Text = "Disconnesso.";
					MessageBox.Show(this, "Impossibile connettersi al server di gioco.", "LorraNor", MessageBoxButtons.OK, MessageBoxIcon.Warning);
					return;
				}
				// The handshake result is handled first. Only OK and UpdateRecommended go on;
				// every other response closes the connection.
				HandleEndPointConnected(handshakeArgs);
				if (handshakeArgs.Response != ValidatorResponse.OK && handshakeArgs.Response != ValidatorResponse.UpdateRecommended)
				{
					CloseEndPoint();
					mainStatusLabel.Text = "Disconnesso.";
					return;
				}

				// As with the end point, the container's handlers are attached before Initialize.
				rootChannel = new ClientMatchChannelContainer();
				rootChannel.PlayerConnected += new PlayerEventHandler(OnPlayerConnected);
				rootChannel.PlayerDisconnected += new PlayerEventHandler(OnPlayerDisconnected);
				rootChannel.PlayerDataUpdated += new PlayerEventHandler(OnPlayerDataUpdated);
				rootChannel.ChatMessageReceived += new ChatMessageHandler(OnMainChatMessageReceived);
				rootChannel.Initialize();

				CommProtocolStatusCodes status;
				UserRole role;
				// The machine serial is appended to the password, and both travel in the password
				// argument.
				rootChannel.Connect(endPoint.ID, username, password + MachineSerial(), out status, out role);
				// Role and status are handled before the check, so a refused login still reaches
				// HandleCheckRights.
				HandleCheckRights(role, status);
				// 408: logged in, with access to the free rooms only
				if (status != CommProtocolStatusCodes.OK && status != CommProtocolStatusCodes.FreeRoomAccess)
				{
					// On refusal the container is destroyed before the end point is closed.
					rootChannel.Destroy();
					rootChannel = null;
					CloseEndPoint();
					return;
				}

				// Set only after a full login, so a failed attempt never turns on the automatic
				// login at the next start.
				LorraNorConfiguration.Connected = true;
				FillLists(username);
			}
			catch (Exception exc)
			{
				logger.Error("Connect", exc);
				mainStatusLabel.Text = "Disconnesso.";
				MessageBox.Show(this, "Impossibile connettersi al server di gioco.", "LorraNor", MessageBoxButtons.OK, MessageBoxIcon.Warning);
			}
			finally
			{
				Cursor = Cursors.Default;
			}
		}

		/// <summary>
		/// The serial of this machine, by which the server keeps a free user's trial, sent after the
		/// password as the server reads it: &lt;HDSerial&gt;disk**|**cpu&lt;\HDSerial&gt;. WMI, through
		/// which CalmeTec.Devices.Serial reads the disk's and the CPU's serials, is not implemented
		/// under Mono: the first network card's address (or the machine's name) stands for the disk's serial.
		/// </summary>
		private static string MachineSerial()
		{
			// Returns at the first card that is not loopback and has a non-empty physical address;
			// PhysicalAddress prints its bytes as hex digits with no separators.
			foreach (System.Net.NetworkInformation.NetworkInterface card in System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces())
			{
				if (card.NetworkInterfaceType != System.Net.NetworkInformation.NetworkInterfaceType.Loopback && card.GetPhysicalAddress().GetAddressBytes().Length > 0)
				{
					return "<HDSerial>" + card.GetPhysicalAddress() + "<\\HDSerial>";
				}
			}
			// a machine with no network card: its name
			return "<HDSerial>" + Environment.MachineName + "<\\HDSerial>";
		}

		/// <summary>
		/// After the login: the users online, the rooms, the general room joined with its users
		/// and tables, the favourites, the black list and the sponsors.
		/// </summary>
		private void FillLists(string username)
		{
			// Each online player goes into the online list, and usersOnline keeps their ids once
			// each, with no duplicates.
			foreach (IPlayer player in rootChannel.GetPlayers())
			{
				AddPlayerTo(usersOnlineList, (ClientPlayer)player);
				if (!usersOnline.Contains(player.PlayerId))
				{
					usersOnline.Add(player.PlayerId);
				}
			}
			// The user's own player is found by the end point's id, so the login must have listed
			// it. Its trill and private-message events are subscribed here, once per login.
			ownerPlayer = (ClientPlayer)rootChannel.GetPlayerById(endPoint.ID);
			ownerPlayer.TrillMessageReceived += new ChatMessageHandler(OnTrillMessageReceived);
			ownerPlayer.UserPrivateMessageReceived += new ChatMessageHandler(OnUserPrivateMessageReceived);
			// The tournament item and its separator show only for an administrator.
			tsmLineaTorneo.Visible = gestisciTorneoToolStripMenuItem.Visible = ownerPlayer.IsAdmin;

			// the counts of the rooms come when the general room is joined (JoinChannel)
			foreach (IMatchChannel channel in rootChannel.GetMatchChannels())
			{
				ClientMatchChannel clientChannel = (ClientMatchChannel)channel;
				channelsList.AddChannel(clientChannel.MatchChannelId, clientChannel.MatchChannelName);
				// The rooms come in no order: the first by name is the general one.
				if (generalChannel == null || string.CompareOrdinal(clientChannel.MatchChannelName, generalChannel.MatchChannelName) < 0)
				{
					generalChannel = clientChannel;
				}
			}
			// With no rooms nothing is joined, and the tables list stays empty.
			if (generalChannel != null)
			{
				JoinChannel(generalChannel);
			}

			// Favourites and the black list come as names; AddListedUser leaves out names not
			// found among the players.
			foreach (object id in rootChannel.GetPlayerFriendsList(endPoint.ID))
			{
				AddListedUser(favouriteUsersList, id);
			}
			foreach (object id in rootChannel.GetPlayerBlackList(endPoint.ID))
			{
				AddListedUser(blackListedUsersList, id);
			}
			foreach (Sponsor sponsor in rootChannel.GetSponsorsList(endPoint.ID))
			{
				MainChatAppendSponsor(sponsor.ImagePath, sponsor.Descrizione, sponsor.WebsiteLink);
			}
			UpdateStatusBar();
			UpdateTitleBar();
			// Runs last, after the room's tables are listed, because the offer needs the lost
			// table in tablesListView.
			OfferLeavedMatch();
		}

		private void AddListedUser(UsersListView usersList, object username)
		{
			// the server lists the users by their names
			ClientPlayer player = (ClientPlayer)rootChannel.GetPlayerByUsername(Convert.ToString(username));
			// A name the container does not know is skipped, so these lists hold only users known
			// at login.
			if (player != null)
			{
				AddPlayerTo(usersList, player);
			}
		}

		/// <summary>
		/// Adds a player to a users list with the profile the server sent.
		/// </summary>
		private void AddPlayerTo(UsersListView usersList, ClientPlayer player)
		{
			// A player without a client profile goes in with id and name only. Otherwise score,
			// games, fidelity, province and level are added, and the status is always Online.
			ClientPlayerProfile profile = player.Profile as ClientPlayerProfile;
			if (profile == null)
			{
				usersList.AddPlayer(player.PlayerId, player.Username);
				return;
			}
			usersList.AddPlayer(player.PlayerId, player.Username, profile.ProviderUserKey, profile.Score, profile.MatchPlayedCount,
				profile.FidelityIndex, SexOf(profile), profile.Province, UserStatus.Online, LevelNameOf(profile), (int)player.Role);
		}

		private static UserSex SexOf(ClientPlayerProfile profile)
		{
			// Only Female and Male map across; any other gender becomes Undefined.
			return profile.Gender == Gender.Female ? UserSex.Female : (profile.Gender == Gender.Male ? UserSex.Male : UserSex.Undefined);
		}

		private static string LevelNameOf(ClientPlayerProfile profile)
		{
			// No level gives an empty name. Otherwise the name follows the gender, and any gender
			// other than Female gets the male name.
			if (profile.PlayerLevel == null)
			{
				return string.Empty;
			}
			return profile.Gender == Gender.Female ? profile.PlayerLevel.FemaleName : profile.PlayerLevel.MaleName;
		}

		private void JoinChannel(ClientMatchChannel channel)
		{
			// The current room is left first, so its events stop reaching this window before the
			// new room's are subscribed.
			if (currentChannel != null)
			{
				LeaveChannel(currentChannel);
			}
			currentChannel = channel;
			// The handlers go on before Initialize and the join, so no event of the new room is
			// missed.
			channel.PlayerJoinedChannel += new PlayerEventHandler(OnPlayerJoinedChannel);
			channel.PlayerLeavedChannel += new PlayerEventHandler(OnPlayerLeavedChannel);
			channel.MatchCreated += new MatchEventHandler(OnMatchCreated);
			channel.MatchDestroyed += new MatchEventHandler(OnMatchDestroyed);
			channel.MatchStatusUpdated += new MatchEventHandler(OnMatchStatusUpdated);
			channel.ChatMessageReceived += new ChatMessageHandler(OnChannelChatMessageReceived);
			channel.TorneoAddToMatch += new ClientMatchChannel.TorneoAddToMatchEventHandler(OnTorneoAddToMatch);
			channel.UpdateTorneoStats += new ClientMatchChannel.UpdateTorneoStatsEventHandler(OnUpdateTorneoStats);
			channel.Initialize();
			channel.JoinMatchChannel(endPoint.ID, ownerPlayer.Username);

			// The room's users, tables and chat are rebuilt from nothing; the main chat is kept.
			usersInChannelList.Clear();
			foreach (IPlayer player in channel.GetPlayers())
			{
				AddPlayerTo(usersInChannelList, (ClientPlayer)player);
			}
			ListTables(channel);
			chatPanelChannel.Clear();
			channelsList.SetCurrentChannel(channel.MatchChannelId);
			UpdateChannelCounts();
			UpdateTabTitle(channel.MatchChannelName);
			UpdateMenuStatus(EnableType.GeneralChannelOnly);
			UpdateTitleBar();
			UpdateStatusBar();
		}

		/// <summary>
		/// Asks the server for the players and the tables of every room and shows them in the rooms list.
		/// </summary>
		private void UpdateChannelCounts()
		{
			// the rooms as the login listed them: GetMatchChannels would make them anew, and the
			// joined room would no longer get its replies
			MatchChannelCollection channels = rootChannel.MatchChannels;
			// Sends one query for all the rooms, then reads the counts back from each room object.
			List<Guid> channelIds = new List<Guid>();
			foreach (IMatchChannel channel in channels)
			{
				channelIds.Add(channel.MatchChannelId);
			}
			rootChannel.QueryMatchChannelInfo(channelIds);
			foreach (IMatchChannel channel in channels)
			{
				ClientMatchChannel clientChannel = (ClientMatchChannel)channel;
				channelsList.UpdateChannel(clientChannel.MatchChannelId, clientChannel.QueriedPlayersCount, clientChannel.QueriedMatchCount);
			}
		}

		private void LeaveChannel(ClientMatchChannel channel)
		{
			// The server is told first. Each handler is then removed through a new delegate, which
			// equals the one added in JoinChannel because method and target match.
			channel.LeaveMatchChannel(endPoint.ID);
			channel.PlayerJoinedChannel -= new PlayerEventHandler(OnPlayerJoinedChannel);
			channel.PlayerLeavedChannel -= new PlayerEventHandler(OnPlayerLeavedChannel);
			channel.MatchCreated -= new MatchEventHandler(OnMatchCreated);
			channel.MatchDestroyed -= new MatchEventHandler(OnMatchDestroyed);
			channel.MatchStatusUpdated -= new MatchEventHandler(OnMatchStatusUpdated);
			channel.ChatMessageReceived -= new ChatMessageHandler(OnChannelChatMessageReceived);
			channel.TorneoAddToMatch -= new ClientMatchChannel.TorneoAddToMatchEventHandler(OnTorneoAddToMatch);
			channel.UpdateTorneoStats -= new ClientMatchChannel.UpdateTorneoStatsEventHandler(OnUpdateTorneoStats);
		}

		private void OnMenuFileDisconnect(object sender, EventArgs e)
		{
			// Cleared so the next start does not log in by itself.
			LorraNorConfiguration.Connected = false;
			Disconnect();
		}

		/// <summary>
		/// Logs out, closes the connection and clears the lists and chats.
		/// </summary>
		private void Disconnect()
		{
			// Server errors during logout are logged and ignored, so the local state is always
			// cleared and the end point always closed.
			try
			{
				if (rootChannel != null && endPoint != null)
				{
					// The room is left before the logout, as JoinChannel does when changing rooms.
					if (currentChannel != null)
					{
						LeaveChannel(currentChannel);
					}
					rootChannel.Disconnect(endPoint.ID);
					rootChannel.Destroy();
				}
			}
			catch (Exception exc)
			{
				logger.Error("Disconnect", exc);
			}
			rootChannel = null;
			CloseEndPoint();
			ClearAll();
		}

		private void CloseEndPoint()
		{
			// Does nothing once closed, so every failure path can call it safely again.
			if (endPoint == null)
			{
				return;
			}
			ClientEndPoint closing = endPoint;
			// The field is cleared and the Disconnected handler removed before the socket closes,
			// so this close is not handled as a lost connection.
			endPoint = null;
			closing.Disconnected -= new CntDisconnectedEvtHandler(OnEndPointDisconnected);
			if (closing.IsConnected)
			{
				closing.Disconnect();
			}
			// The dispatcher is destroyed before the end point it serves is disposed.
			MessageDispatcher.Destroy();
			closing.Dispose();
		}

		private void ClearAll()
		{
			// Returns the window to its state after Load: no player, no rooms, empty lists and
			// chats, no profile and logged-out menus.
			ownerPlayer = null;
			generalChannel = null;
			currentChannel = null;
			profileUserId = Guid.Empty;
			usersOnline.Clear();
			usersOnlineList.Clear();
			usersInChannelList.Clear();
			favouriteUsersList.Clear();
			blackListedUsersList.Clear();
			channelsList.Clear();
			tablesListView.Clear();
			chatPanelMain.Clear();
			chatPanelChannel.Clear();
			pnlProfile.Visible = false;
			tsbRinnovo.Visible = false;
			mainStatusLabel.Text = "Disconnesso.";
			usersOnlineStatusLabel.Text = "Utenti online: -";
			UpdateMenuStatus(EnableType.LogOnly);
			UpdateTabTitle(string.Empty);
			UpdateTitleBar();
		}

		private void OnMenuFileExit(object sender, EventArgs e)
		{
			// Logs out only when logged in; the Connected setting is left as it is.
			if (rootChannel != null)
			{
				Disconnect();
			}
			ExitProgram();
		}

		private void ChangePersonalStatus(PlayerPersonalStatus status)
		{
			// The status goes to the player object only while logged in.
			if (ownerPlayer != null)
			{
				ownerPlayer.ChangeStatus(status);
			}
			// the players of the table the user is at see it
			if (tableMatch != null)
			{
				((dynamic)tableMatch).ChangeStatus(endPoint.ID, status);
			}
		}

		/// <summary>
		/// Each status item, in the File menu and in the tray menu alike, calls one of these six
		/// handlers.
		/// </summary>
		private void OnMenuFilePersonalStatusOnline(object sender, EventArgs e)
		{
			ChangePersonalStatus(PlayerPersonalStatus.Online);
		}

		private void OnMenuFilePersonalStatusBusy(object sender, EventArgs e)
		{
			ChangePersonalStatus(PlayerPersonalStatus.Busy);
		}

		private void OnMenuFilePersonalStatusBeRightBack(object sender, EventArgs e)
		{
			ChangePersonalStatus(PlayerPersonalStatus.BeRightBack);
		}

		private void OnMenuFilePersonalStatusAway(object sender, EventArgs e)
		{
			ChangePersonalStatus(PlayerPersonalStatus.Away);
		}

		private void OnMenuFilePersonalStatusOnPhone(object sender, EventArgs e)
		{
			ChangePersonalStatus(PlayerPersonalStatus.OnThePhone);
		}

		private void OnMenuFilePersonalStatusOnLunch(object sender, EventArgs e)
		{
			ChangePersonalStatus(PlayerPersonalStatus.OutToLunch);
		}

		#endregion

		#region Web site pages

		/// <summary>
		/// Opens a page of the web site under CurrentBaseURL in the browser. On Unix, Mono does not
		/// hand a URL to the desktop's opener, so the URL goes to xdg-open.
		/// </summary>
		private void OpenWebPage(string page)
		{
			// Joins CurrentBaseURL and a path starting with a slash, such as
			// "/Forum/Default.aspx".
			string url = CurrentBaseURL + page;
			if (Environment.OSVersion.Platform == PlatformID.Unix)
				Process.Start("xdg-open", url);
			else
				Process.Start(url);
		}

		private string CurrentUsername
		{
			// The logged player's name, or the name saved in the settings while logged out, so the
			// site pages open for the last user.
			get { return ownerPlayer != null ? ownerPlayer.Username : LorraNorConfiguration.Username; }
		}

		private void OnMenuFileGoToHomePage(object sender, EventArgs e)
		{
			OpenWebPage("/Default.aspx");
		}

		private void OnMenuFileGoToMyMessages(object sender, EventArgs e)
		{
			OpenWebPage("/User/Messaggi.aspx");
		}

		private void OnMenuFileGoToCommunity(object sender, EventArgs e)
		{
			OpenWebPage("/Community/Default.aspx");
		}

		private void OnMenuFileGoToForum(object sender, EventArgs e)
		{
			OpenWebPage("/Forum/Default.aspx");
		}

		private void OnMenuFileGoToFindFriends(object sender, EventArgs e)
		{
			OpenWebPage("/Community/CercaAmici.aspx");
		}

		private void OnMenuFileGoToRanking(object sender, EventArgs e)
		{
			OpenWebPage("/Classifiche/Default.aspx");
		}

		private void OnMenuViewRanking(object sender, EventArgs e)
		{
			// Switches to the ranking tab and also opens the ranking page.
			tabUsers.SelectedTab = tabTorneoStats;
			OpenWebPage("/Classifiche/Default.aspx");
		}

		private void OnMenuViewMyProfile(object sender, EventArgs e)
		{
			// The name is escaped so it stays one query value, even with spaces or "&": "a b"
			// becomes "a%20b".
			OpenWebPage("/User/Profilo.aspx?u=" + Uri.EscapeDataString(CurrentUsername));
		}

		private void lorraNorTodayToolStripMenuItem_Click(object sender, EventArgs e)
		{
			OpenWebPage("/Today/Default.aspx");
		}

		private void TodaytoolStripButton_Click(object sender, EventArgs e)
		{
			// The toolbar button and the menu item share one action.
			lorraNorTodayToolStripMenuItem_Click(sender, e);
		}

		private void OnMenuHelpSummary(object sender, EventArgs e)
		{
			OpenWebPage("/Help/Sommario.aspx");
		}

		private void OnMenuHelpRulesOfGame(object sender, EventArgs e)
		{
			OpenWebPage("/Help/Regole.aspx");
		}

		private void OnMenuHelpTechnicalSupport(object sender, EventArgs e)
		{
			OpenWebPage("/Help/Supporto.aspx");
		}

		private void OnMenuHelpSuggestions(object sender, EventArgs e)
		{
			OpenWebPage("/Help/Suggerimenti.aspx");
		}

		private void OnMenuHelpCheckForUpdates(object sender, EventArgs e)
		{
			// The page gets the client's version as the value v.
			OpenWebPage("/Help/Aggiornamenti.aspx?v=" + Uri.EscapeDataString(App.Default.ClientVersion));
		}

		private void visualizzaIlLogDellePartiteToolStripMenuItem_Click(object sender, EventArgs e)
		{
			OpenWebPage("/User/StoricoPartite.aspx?u=" + Uri.EscapeDataString(CurrentUsername));
		}

		private void LogtoolStripButton_Click(object sender, EventArgs e)
		{
			visualizzaIlLogDellePartiteToolStripMenuItem_Click(sender, e);
		}

		private void visualizzToolStripMenuItem_Click(object sender, EventArgs e)
		{
			OpenWebPage("/User/PartiteSalvate.aspx?u=" + Uri.EscapeDataString(CurrentUsername));
		}

		private void tsbRinnovo_Click(object sender, EventArgs e)
		{
			OpenWebPage("/User/Rinnovo.aspx?u=" + Uri.EscapeDataString(CurrentUsername));
		}

		#endregion

		#region Menu View

		private void OnMenuViewToolbar(object sender, EventArgs e)
		{
			// Flips the toolbar's visibility and mirrors it in the check mark; Load set the mark
			// from the visibility at start.
			toolStripMain.Visible = !toolStripMain.Visible;
			barreDegliStrumentiToolStripMenuItem.Checked = toolStripMain.Visible;
		}

		private void OnMenuViewStatusbar(object sender, EventArgs e)
		{
			statusStrip.Visible = !statusStrip.Visible;
			barraDiStatoToolStripMenuItem.Checked = statusStrip.Visible;
		}

		private void OnMenuViewFavorites(object sender, EventArgs e)
		{
			tabUsers.SelectedTab = tabFavoriteUsers;
		}

		private void OnMenuViewBlackList(object sender, EventArgs e)
		{
			tabUsers.SelectedTab = tabBlackListUsers;
		}

		private void OnRetrieveStoredMatches(object sender, EventArgs e)
		{
			// Needs a room. The reply replaces the previous list, and MatchAbandonedLoaded runs
			// before the empty check, so an empty or null reply still reaches it.
			if (currentChannel == null)
			{
				return;
			}
			storedMatches = currentChannel.QueryPlayerStoredMatches(endPoint.ID);
			MatchAbandonedLoaded();
			// An empty or null reply shows a message instead.
			if (storedMatches == null || storedMatches.Count == 0)
			{
				MessageBox.Show(this, "Non ci sono partite sospese.", "LorraNor", MessageBoxButtons.OK, MessageBoxIcon.Information);
			}
		}

		private void EmoticonStripButton_Click(object sender, EventArgs e)
		{
			// The setting is flipped first, then the button is redrawn from it; its text names the
			// action the next click will take.
			LorraNorConfiguration.EmoticonsEnabled = !LorraNorConfiguration.EmoticonsEnabled;
			ShowEmoticonsState();
		}

		private void ShowEmoticonsState()
		{
			if (LorraNorConfiguration.EmoticonsEnabled)
			{
				EmoticonStripButton.Image = Properties.Resources.EmoticonEnable;
				EmoticonStripButton.Text = "Disabilita le emoticons";
			}
			else
			{
				EmoticonStripButton.Image = Properties.Resources.EmoticonDisable;
				EmoticonStripButton.Text = "Abilita le emoticons";
			}
		}

		private void tsbEnablePrivateMessages_Click(object sender, EventArgs e)
		{
			// Same pattern as the emoticons: flip the setting, then redraw the button from it.
			LorraNorConfiguration.UserPrivateMessage = !LorraNorConfiguration.UserPrivateMessage;
			ShowPrivateMessagesState();
		}

		private void ShowPrivateMessagesState()
		{
			if (LorraNorConfiguration.UserPrivateMessage)
			{
				tsbEnablePrivateMessages.Image = Properties.Resources.ChatEnable;
				tsbEnablePrivateMessages.Text = "Disabilita i messaggi privati";
			}
			else
			{
				tsbEnablePrivateMessages.Image = Properties.Resources.ChatDisable;
				tsbEnablePrivateMessages.Text = "Abilita i messaggi privati";
			}
		}

		#endregion

		#region Menu Contacts

		private Guid SelectedUserId
		{
			get
			{
				// Uses the list on the selected tab; on the rooms or ranking tab it falls back to
				// the online list.
				UsersListView usersList = usersOnlineList;
				if (tabUsers.SelectedTab == tabUsersInChannel) usersList = usersInChannelList;
				else if (tabUsers.SelectedTab == tabFavoriteUsers) usersList = favouriteUsersList;
				else if (tabUsers.SelectedTab == tabBlackListUsers) usersList = blackListedUsersList;
				return usersList.SelectedUserId;
			}
		}

		private void OpenMessenger(Guid userId)
		{
			// No window opens without a login, for an empty id, for the user themself, or for a
			// user chatPlayers already records. The id is recorded before the window shows.
			if (ownerPlayer == null || userId == Guid.Empty || userId == ownerPlayer.PlayerId || chatPlayers.Contains(userId))
			{
				return;
			}
			MessengerDialog messenger = new MessengerDialog(userId, ownerPlayer);
			chatPlayers.Add(userId);
			messenger.Show();
		}

		private void SendTrill(Guid userId)
		{
			// Sends nothing when logged out or when the user is not among the players.
			ClientPlayer player = rootChannel == null ? null : (ClientPlayer)rootChannel.GetPlayerById(userId);
			if (player != null)
			{
				player.SendTrillMessage(ownerPlayer.Username + " ti ha inviato un trillo!");
				MainChatAppendSystemMessage("Hai inviato un trillo a " + player.Username + ".", true);
			}
		}

		private string UsernameOf(Guid userId)
		{
			// An unknown id or a logged-out window gives string.Empty.
			IPlayer player = rootChannel == null ? null : rootChannel.GetPlayerById(userId);
			return player == null ? string.Empty : player.Username;
		}

		private void OnMenuContactsSendInstantMessage(object sender, EventArgs e)
		{
			OpenMessenger(SelectedUserId);
		}

		private void OnMenuContactsAddToFavorites(object sender, EventArgs e)
		{
			// Favourites and the black list change on the web site, not through the connection;
			// FillLists reads them only at login.
			OpenWebPage("/Community/Preferiti.aspx?add=" + Uri.EscapeDataString(UsernameOf(SelectedUserId)));
		}

		private void OnMenuContactsRemoveFromFavorites(object sender, EventArgs e)
		{
			OpenWebPage("/Community/Preferiti.aspx?remove=" + Uri.EscapeDataString(UsernameOf(SelectedUserId)));
		}

		private void OnMenuContactsAddToBlackList(object sender, EventArgs e)
		{
			OpenWebPage("/Community/ListaNera.aspx?add=" + Uri.EscapeDataString(UsernameOf(SelectedUserId)));
		}

		private void OnMenuContactsRemoveFromBlackList(object sender, EventArgs e)
		{
			OpenWebPage("/Community/ListaNera.aspx?remove=" + Uri.EscapeDataString(UsernameOf(SelectedUserId)));
		}

		private void OnMenuContactsViewProfile(object sender, EventArgs e)
		{
			ShowProfile(SelectedUserId);
		}

		/// <summary>
		/// Shows a user's profile in the profile panel.
		/// </summary>
		private void ShowProfile(Guid userId)
		{
			// Nothing changes when logged out, for an empty id, or when the server has no profile.
			// profileUserId is set only on success, so the panel's buttons act on the user shown.
			if (rootChannel == null || userId == Guid.Empty)
			{
				return;
			}
			ClientPlayerProfile profile = rootChannel.GetPlayerProfile(userId);
			if (profile == null)
			{
				return;
			}
			profileUserId = userId;
			lblUsername.Text = profile.Username;
			lblLevelName.Text = LevelNameOf(profile);
			lblPartiteGiocate.Text = "Partite giocate: " + profile.MatchPlayedCount;
			// The avatar depends on gender only: the female image for Female, the male image for
			// any other gender.
			pbAvatar.Image = profile.Gender == Gender.Female ? Properties.Resources.FemaleAvatar : Properties.Resources.MaleAvatar;
			pnlProfile.Visible = true;
		}

		private void OnUsersListSendPrivateMessage(object sender, UsersListEventArgs e)
		{
			OpenMessenger(e.UserId);
		}

		private void OnUsersListSendTrill(object sender, UsersListEventArgs e)
		{
			SendTrill(e.UserId);
		}

		private void OnUsersListAddToFavourites(object sender, UsersListEventArgs e)
		{
			OpenWebPage("/Community/Preferiti.aspx?add=" + Uri.EscapeDataString(UsernameOf(e.UserId)));
		}

		private void OnUsersListRemoveFromFavourites(object sender, UsersListEventArgs e)
		{
			OpenWebPage("/Community/Preferiti.aspx?remove=" + Uri.EscapeDataString(UsernameOf(e.UserId)));
		}

		private void OnUsersListAddToBlackList(object sender, UsersListEventArgs e)
		{
			OpenWebPage("/Community/ListaNera.aspx?add=" + Uri.EscapeDataString(UsernameOf(e.UserId)));
		}

		private void OnUsersListRemoveFromBlackList(object sender, UsersListEventArgs e)
		{
			OpenWebPage("/Community/ListaNera.aspx?remove=" + Uri.EscapeDataString(UsernameOf(e.UserId)));
		}

		private void OnUsersListShowProfile(object sender, UsersListEventArgs e)
		{
			ShowProfile(e.UserId);
		}

		private void OnUsersListShowStatistic(object sender, UsersListEventArgs e)
		{
			// A new modeless dialog each time, owned by this window.
			StatisticsDialog statisticsDialog = new StatisticsDialog();
			statisticsDialog.Username = UsernameOf(e.UserId);
			statisticsDialog.Show(this);
		}

		private void OnUsersListJoinUserTable(object sender, UsersListEventArgs e)
		{
			// Switches to the tables tab only when the user sits at a table of this room.
			if (tablesListView.FindUserInTables(UsernameOf(e.UserId)) != Guid.Empty)
			{
				tabMainPanel.SelectedTab = tabRoomTables;
			}
		}

		private void OnUsersListSendUserMessage(object sender, UsersListEventArgs e)
		{
			OpenWebPage("/User/Messaggi.aspx?to=" + Uri.EscapeDataString(UsernameOf(e.UserId)));
		}

		private void btnPrivateMessage_Click(object sender, EventArgs e)
		{
			OpenMessenger(profileUserId);
		}

		private void btlFormTrill_Click(object sender, EventArgs e)
		{
			SendTrill(profileUserId);
		}

		private void btnFormProfile_Click(object sender, EventArgs e)
		{
			OpenWebPage("/User/Profilo.aspx?u=" + Uri.EscapeDataString(UsernameOf(profileUserId)));
		}

		#endregion

		#region Rooms, tables and chats

		private void OnUserJoiningChannel(object sender, ChannelsListEventArgs e)
		{
			// Ignored when logged out, or when the room is already the current one.
			if (rootChannel == null)
			{
				return;
			}
			ClientMatchChannel channel = (ClientMatchChannel)rootChannel.GetMatchChannelById(e.ChannelKey);
			if (channel != null && channel != currentChannel)
			{
				JoinChannel(channel);
			}
		}

		private void OnUserLeavingChannel(object sender, ChannelsListEventArgs e)
		{
			// The general room cannot be left. Leaving the current other room goes back to the
			// general one.
			if (currentChannel != null && currentChannel != generalChannel && currentChannel.MatchChannelId == e.ChannelKey)
			{
				JoinChannel(generalChannel);
			}
		}

		private void OnMainChatMessageSent(object sender, ChatPanelEventArgs e)
		{
			if (rootChannel != null)
			{
				rootChannel.SendChatMessage(e.MessageBody);
			}
		}

		private void OnChannelChatMessageSent(object sender, ChatPanelEventArgs e)
		{
			if (currentChannel != null)
			{
				currentChannel.SendChatMessage(e.MessageBody);
			}
		}

		private void OnSaveConversation(object sender, EventArgs e)
		{
			// Both chat panels raise this event, so the panel comes from sender.
			ChatPanel chatPanel = (ChatPanel)sender;
			SaveFileDialog dialog = new SaveFileDialog();
			// Offers HTML only; the panel itself writes the chosen file.
			dialog.DefaultExt = ".html";
			dialog.Filter = "pagina web (*.html)|*.html";
			dialog.FilterIndex = 0;
			if (dialog.ShowDialog(this) == DialogResult.OK)
			{
				chatPanel.SaveConversation(dialog.FileName);
			}
		}

		/// <summary>
		/// The game of a room: the code lists and destroys Tressette and Scopone tables by the
		/// room's name, so those are played in the rooms "Tressette" and "Scopone" and Burraco in
		/// the others.
		/// </summary>
		private static GameIdType GameOf(ClientMatchChannel channel)
		{
			// Compared in lower case, so "TRESSETTE" gives Tressette. A room named "Scopone 2" is
			// not "scopone" and plays Burraco.
			string name = channel.MatchChannelName.ToLower();
			if (name == "tressette")
			{
				return GameIdType.Tressette;
			}
			return name == "scopone" ? GameIdType.Scopone : GameIdType.Burraco;
		}

		/// <summary>
		/// The client match of a table: a ClientMatch, TressetteClientMatch or ScoponeClientMatch,
		/// whose commands and seats have the same names.
		/// </summary>
		private static object MatchOf(ClientMatchChannel channel, Guid matchId, GameIdType game)
		{
			// Each game uses its own lookup, so a table of another game is not found and gives
			// null.
			if (game == GameIdType.Tressette)
			{
				return channel.GetTressetteMatchById(matchId);
			}
			if (game == GameIdType.Scopone)
			{
				return channel.GetScoponeMatchById(matchId);
			}
			return channel.GetMatchById(matchId);
		}

		/// <summary>
		/// The tables of a room with their seats: the matches of the room's game, then their
		/// details and seats as the server gives them.
		/// </summary>
		private void ListTables(ClientMatchChannel channel)
		{
			// Only the matches of the room's game are listed.
			GameIdType game = GameOf(channel);
			IEnumerable matches = game == GameIdType.Tressette ? (IEnumerable)channel.GetTressetteMatches()
				: game == GameIdType.Scopone ? (IEnumerable)channel.GetScoponeMatches() : channel.GetMatches();
			List<Guid> matchIds = new List<Guid>();
			// The first pass collects ids for a single QueryMatchInfo, so the second pass reads
			// details and seats after the reply. A room with no tables sends no query.
			foreach (dynamic match in matches)
			{
				matchIds.Add(match.MatchId);
			}
			if (matchIds.Count > 0)
			{
				channel.QueryMatchInfo(matchIds);
			}
			// The list is cleared only after the query, then filled again.
			tablesListView.Clear();
			foreach (dynamic match in matches)
			{
				Guid matchId = match.MatchId;
				tablesListView.AddTable(matchId, match.MatchName, (int)match.MatchType, (int)match.MatchSetType, match.AllowObservers, string.Empty, match.TimeMoreTenCards);
				// Seats go in the order Nord, Est, Sud, Ovest, at BUTTON_NORTH + i: a player at
				// Sud (i = 2) goes to BUTTON_NORTH + 2. Empty seats stay blank.
				ClientPlayer[] seats = { match.NordPlayer, match.EstPlayer, match.SudPlayer, match.OvestPlayer };
				for (int i = 0; i < seats.Length; i++)
				{
					if (seats[i] != null)
					{
						tablesListView.SetTablePosition(matchId, TablesListView.BUTTON_NORTH + i, seats[i].Username);
					}
				}
			}
		}

		/// <summary>
		/// "Crea una partita": the create dialog of the room's game (CreateMatch for Burraco,
		/// TressetteCreateMatch for Tressette and Scopone), the table made, and the creator seated
		/// where the dialog says. 002 carries no table password, so the dialog's stays here.
		/// </summary>
		private void OnMenuActionsCreateMatch(object sender, EventArgs e)
		{
			// Needs a room; without one nothing happens.
			if (currentChannel == null)
			{
				return;
			}
			GameIdType game = GameOf(currentChannel);
			// the two dialogs give the same four values, with no type in common
			dynamic createMatch = game == GameIdType.Burraco ? (Form)new CreateMatch() : new TressetteCreateMatch();
			if (createMatch.ShowDialog(this) != DialogResult.OK)
			{
				return;
			}
			Guid matchId = currentChannel.CreateMatch(ownerPlayer.Username, (MatchType)createMatch.NumberOfPlayers, (MatchSetType)createMatch.MatchSetType,
				(bool)createMatch.AllowObservers, game);
			// An empty id means no table was made, so the user is not seated.
			if (matchId != Guid.Empty)
			{
				JoinTable(matchId, game, (OnTablePosition)createMatch.Position);
			}
		}

		/// <summary>
		/// Joins a table of the room with the client match of its game, takes the seat (with None,
		/// observes the match; in a match under way, with the seat's hand) and opens the table.
		/// </summary>
		private void JoinTable(Guid matchId, GameIdType game, OnTablePosition position)
		{
			dynamic match = MatchOf(currentChannel, matchId, game);
			// A table no longer in the room gives null, and nothing happens.
			if (match == null)
			{
				return;
			}
			// a user refused a seat (or observing) is in the match already: a second join is refused
			if (!match.IsPlayerInMatch(endPoint.ID))
			{
				match.JoinMatch(endPoint.ID, ownerPlayer.Username);
			}
			// None means observing instead of sitting.
			if (position == OnTablePosition.None)
			{
				match.ObserveMatch(endPoint.ID);
			}
			else
			{
				MatchSetPositionResult result;
				match.SetPlayerPosition(endPoint.ID, position, out result);
				// Any result other than Libero stops here with a message and opens no window.
				// Occupato gets the seat-taken text, any other result the cannot-sit text.
				if (result != MatchSetPositionResult.Libero)
				{
					MessageBox.Show(this, result == MatchSetPositionResult.Occupato ? "Il posto scelto è già occupato." : "Non puoi sederti a questo tavolo.",
						"LorraNor", MessageBoxButtons.OK, MessageBoxIcon.Information);
					return;
				}
				// a seat freed in a match under way comes with the hand the server kept for it
				match.UpdateMatch();
				// Only a match already under way makes the user a substitute; a table that has not
				// started just seats them.
				if (match.HasStarted())
				{
					match.SetAsSubstitute(position);
				}
			}
			OpenTable(matchId, game);
		}

		/// <summary>
		/// Opens the table window of a match of any game.
		/// </summary>
		private void OpenTable(Guid matchId, GameIdType game)
		{
			// Burraco has its own window; Tressette and Scopone share one, which is told the game.
			Form table;
			if (game == GameIdType.Burraco)
			{
				table = new BurracoTableWindow(this, currentChannel, matchId, ownerPlayer, endPoint);
			}
			else
			{
				table = new TressetteTableWindow(this, currentChannel, matchId, game, ownerPlayer, endPoint);
			}
			// tableMatch tracks the last table opened, for ChangePersonalStatus; closing that
			// window clears it.
			tableMatch = MatchOf(currentChannel, matchId, game);
			table.FormClosed += delegate { tableMatch = null; };
			table.Show();
		}

		private void PlayAt(Guid tableId, int position)
		{
			// The list is checked first, so a seat shown as taken is refused without a call to the
			// server.
			if (currentChannel == null || tableId == Guid.Empty)
			{
				return;
			}
			if (!tablesListView.IsPositionAvailable(tableId, position))
			{
				MessageBox.Show(this, "Il posto scelto è già occupato.", "LorraNor", MessageBoxButtons.OK, MessageBoxIcon.Information);
				return;
			}
			// The button number becomes a seat by offset: BUTTON_NORTH gives Nord, BUTTON_NORTH +
			// 1 the next value of OnTablePosition, and so on.
			JoinTable(tableId, GameOf(currentChannel), (OnTablePosition)((int)OnTablePosition.Nord + position - TablesListView.BUTTON_NORTH));
		}

		private void OnMenuActionsPlayNorth(object sender, EventArgs e)
		{
			PlayAt(tablesListView.SelectedTable, TablesListView.BUTTON_NORTH);
		}

		private void OnMenuActionsPlayEast(object sender, EventArgs e)
		{
			PlayAt(tablesListView.SelectedTable, TablesListView.BUTTON_EAST);
		}

		private void OnMenuActionsPlaySouth(object sender, EventArgs e)
		{
			PlayAt(tablesListView.SelectedTable, TablesListView.BUTTON_SOUTH);
		}

		private void OnMenuActionsPlayWest(object sender, EventArgs e)
		{
			PlayAt(tablesListView.SelectedTable, TablesListView.BUTTON_WEST);
		}

		private void Observe(Guid tableId)
		{
			// A table that allows no observers is ignored without a message.
			if (currentChannel == null || tableId == Guid.Empty || !tablesListView.IsObserverAllowed(tableId))
			{
				return;
			}
			JoinTable(tableId, GameOf(currentChannel), OnTablePosition.None);
		}

		private void OnMenuActionsObserveMatch(object sender, EventArgs e)
		{
			Observe(tablesListView.SelectedTable);
		}

		private void OnTablesListNorthClicked(object sender, TablesListEventArgs e)
		{
			PlayAt(e.TableId, TablesListView.BUTTON_NORTH);
		}

		private void OnTablesListEastClicked(object sender, TablesListEventArgs e)
		{
			PlayAt(e.TableId, TablesListView.BUTTON_EAST);
		}

		private void OnTablesListSouthClicked(object sender, TablesListEventArgs e)
		{
			PlayAt(e.TableId, TablesListView.BUTTON_SOUTH);
		}

		private void OnTablesListWestClicked(object sender, TablesListEventArgs e)
		{
			PlayAt(e.TableId, TablesListView.BUTTON_WEST);
		}

		private void OnTablesListObserveClicked(object sender, TablesListEventArgs e)
		{
			Observe(e.TableId);
		}

		private void gestisciTorneoToolStripMenuItem_Click(object sender, EventArgs e)
		{
			// the administrator asks the status of a tournament, and the server starts its round
			// when every player is in the room "Torneo"
			int torneoID;
			// Returns when logged out, or when the input box is cancelled or holds no number.
			if (rootChannel == null || !int.TryParse(Microsoft.VisualBasic.Interaction.InputBox("Numero del torneo:", "Gestisci torneo", "", -1, -1), out torneoID))
			{
				return;
			}
			int turnoID;
			string metadata;
			string message;
			// The server's code picks the message. Code 2 shows the round number and the time text
			// the server sends, and any code outside 0 to 5 is read as an unknown tournament.
			switch (rootChannel.ChannelContainer.GetStatusTorneoAndStart(ownerPlayer.Username, true, torneoID, out turnoID, out metadata))
			{
				case 0:
					message = "Il torneo è ancora aperto alle iscrizioni.";
					break;
				case 1:
					message = "Il turno è iniziato.";
					break;
				case 2:
					message = "Il turno " + turnoID + " è in corso (secondi trascorsi - durata: " + metadata + ").";
					break;
				case 3:
					message = "Non ci sono turni da iniziare.";
					break;
				case 4:
					// For code 4 the server names the missing players. No returns without a
					// message; Yes removes them and lists who was removed.
					if (MessageBox.Show(this, "Il turno non può iniziare perchè mancano " + metadata + ".\nEliminarli dal torneo?", "Gestisci torneo", MessageBoxButtons.YesNo, MessageBoxIcon.Question) != DialogResult.Yes)
					{
						return;
					}
					rootChannel.ChannelContainer.TorneoEliminaAssenti(ownerPlayer.Username, torneoID, false, out metadata);
					message = "Utenti eliminati: " + metadata;
					break;
				case 5:
					message = "Il torneo non è in svolgimento.";
					break;
				default:
					message = "Il torneo non esiste.";
					break;
			}
			MessageBox.Show(this, message, "Gestisci torneo", MessageBoxButtons.OK, MessageBoxIcon.Information);
		}

		#endregion

		#region Tools and help

		private void OnMenuToolsOptions(object sender, EventArgs e)
		{
			// The dialog writes the settings. On OK the chat font and the emoticon button are read
			// back from them, and on Cancel nothing changes.
			OptionsDialog optionsDialog = new OptionsDialog(fontDialog1, colorDialog1);
			if (optionsDialog.ShowDialog(this) == DialogResult.OK)
			{
				ChatPanel.ChatFontName = LorraNorConfiguration.FontName;
				ChatPanel.ChatFontColor = LorraNorConfiguration.FontColor;
				ChatPanel.ChatFontSize = LorraNorConfiguration.FontDimension;
				ShowEmoticonsState();
			}
		}

		private void OnMenuHelpAbout(object sender, EventArgs e)
		{
			new AboutDialog().ShowDialog(this);
		}

		private void leRegoleDiBurraToolStripMenuItem_Click(object sender, EventArgs e)
		{
			// The same license dialog as at start-up, opened with OnlyShow set.
			LicenseDialog licenseDialog = new LicenseDialog();
			licenseDialog.OnlyShow = true;
			licenseDialog.ShowDialog(this);
		}

		/// <summary>
		/// Downloads the remote-assistance program beside the exe and starts it.
		/// </summary>
		private void richiediAssistenzaToolStripMenuItem_Click(object sender, EventArgs e)
		{
			// The path is fixed beside the executable and uses a backslash separator.
			string program = Application.StartupPath + "\\tv.exe";
			// The status dialog is modal, so the file is checked only after it closes.
			new FrmStatus().ShowDialog(this);
			FileInfo downloaded = new FileInfo(program);
			// A missing or empty file counts as a failed download, and the program is not started.
			if (downloaded.Exists && downloaded.Length > 0)
			{
				Process.Start(program);
			}
			else
			{
				MessageBox.Show(this, "Impossibile scaricare il programma di assistenza remota.", "Richiedi assistenza", MessageBoxButtons.OK, MessageBoxIcon.Warning);
			}
		}

		private void tsbTeleAssistenza_Click(object sender, EventArgs e)
		{
			richiediAssistenzaToolStripMenuItem_Click(sender, e);
		}

		private void tsbShowSocio_Click(object sender, EventArgs e)
		{
			using (DialogSocio socioDialog = new DialogSocio(LorraNorConfiguration.Username, LorraNorConfiguration.Password))
			{
				// fromButton marks the dialog as opened from the toolbar, unlike the start-up
				// check in Load.
				socioDialog.fromButton = true;
				socioDialog.ShowDialog(this);
			}
		}

		private void apriLorraNorToolStripMenuItem_Click(object sender, EventArgs e)
		{
			// Shows the window, restores it if minimized and brings it to the front; the tray menu
			// and the icon's double click both use this.
			Show();
			if (WindowState == FormWindowState.Minimized)
			{
				WindowState = FormWindowState.Normal;
			}
			Activate();
		}

		#endregion

		#region Stored and abandoned matches

		/// <summary>
		/// The player's own seat clicked on a stored row of the tables list ("Partite sospese"):
		/// the suspended match is created again in the room, where its players take their seats; the
		/// user's own is taken with the hand held there.
		/// </summary>
		private void OnStoredTableClicked(object sender, TablesListEventArgs e)
		{
			// Skips rows whose TableKey is -1; any other key is looked up among the stored matches
			// from the last OnRetrieveStoredMatches.
			if (e.TableKey == -1 || currentChannel == null)
			{
				return;
			}
			foreach (MatchDetails details in storedMatches)
			{
				if (details.ID == e.TableKey)
				{
					// The match is made again from the stored name, type, set type and ID, and the
					// user takes the seat recorded for them. The first match found ends the
					// search.
					Guid matchId = currentChannel.ResumeStoredMatch(details.Name, details.Type, details.SetType, details.ID);
					TakeLeavedSeat(currentChannel.RetrieveMatchByID(matchId), details.PlayerPosition);
					return;
				}
			}
		}

		/// <summary>
		/// At the login: the match the user lost with its connection, if its table is still in the
		/// room, is offered; the report of what happened meanwhile comes to the main chat.
		/// </summary>
		private void OfferLeavedMatch()
		{
			// Subscribed before the query, so the report on the interrupted match reaches the main
			// chat.
			ownerPlayer.LocalStatsReceived += new ClientPlayer.LocalStatsEventHandler(OnLocalStatsReceived);
			int position;
			Guid matchId = rootChannel.ChannelContainer.GetLeavedMatch(ownerPlayer.Username, out position);
			// No offer when there is no lost match or no room, or when the table is not listed in
			// the current room.
			if (matchId == Guid.Empty || currentChannel == null || tablesListView.GetIndexOf(matchId) == -1)
			{
				return;
			}
			if (MessageBox.Show(this, "La connessione si è interrotta durante una partita che è ancora in corso: vuoi riprendere il tuo posto?",
				"Partita interrotta", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
			{
				TakeLeavedSeat(currentChannel.RetrieveMatchByID(matchId), (OnTablePosition)position);
			}
		}

		/// <summary>
		/// The seat left in a match taken again, with the hand the player held there; the table
		/// window then shows the match.
		/// </summary>
		private MatchSetPositionResult TakeLeavedSeat(ClientMatch match, OnTablePosition position)
		{
			// A missing match returns Occupato, so callers see a failure.
			MatchSetPositionResult result = MatchSetPositionResult.Occupato;
			if (match == null)
			{
				return result;
			}
			match.JoinMatch(endPoint.ID, ownerPlayer.Username);
			match.SetPlayerPosition(endPoint.ID, position, out result);
			// Only a free seat is taken as substitute and opens the window; the result is returned
			// either way.
			if (result == MatchSetPositionResult.Libero)
			{
				match.SetAsSubstitute(position);
				OpenTable(match.MatchId, GameIdType.Burraco);
			}
			return result;
		}

		private void OnLocalStatsReceived(object sender, string e)
		{
			// The report text is trimmed before display.
			MainChatAppendSystemMessage("Resoconto della partita interrotta: " + e.Trim(), false);
		}

		/// <summary>
		/// A poll of the table (a suspension, an abandon, a player who left): the table window of
		/// the game calls it on the match's PollRequested, and the answer chosen goes to the server.
		/// </summary>
		public void AnswerPoll(ClientMatch match, PollEventArgs e)
		{
			// The three overloads differ only in the match type; each passes its
			// SendResponseToPoll as the send action.
			AnswerPoll(e, match.SendResponseToPoll);
		}

		public void AnswerPoll(TressetteClientMatch match, PollEventArgs e)
		{
			AnswerPoll(e, match.SendResponseToPoll);
		}

		public void AnswerPoll(ScoponeClientMatch match, PollEventArgs e)
		{
			AnswerPoll(e, match.SendResponseToPoll);
		}

		/// <summary>
		/// The question with one button per answer the server allows; closing it answers nothing,
		/// and the server counts the answers missing as its default.
		/// </summary>
		private void AnswerPoll(PollEventArgs e, Action<int> send)
		{
			// May be called from a table window off the UI thread. The call is then posted to this
			// window's thread and returns at once, so the caller does not wait for the answer.
			if (InvokeRequired)
			{
				BeginInvoke(new MethodInvoker(delegate { AnswerPoll(e, send); }));
				return;
			}
			using (Form poll = new Form())
			{
				poll.Text = "Sondaggio";
				poll.FormBorderStyle = FormBorderStyle.FixedDialog;
				poll.StartPosition = FormStartPosition.CenterParent;
				poll.AutoSize = true;
				FlowLayoutPanel panel = new FlowLayoutPanel();
				panel.FlowDirection = FlowDirection.TopDown;
				panel.AutoSize = true;
				// The question wraps at 400 pixels wide.
				panel.Controls.Add(new Label { Text = e.Question, AutoSize = true, MaximumSize = new Size(400, 0) });
				int answer = -1;
				foreach (KeyValuePair<int, string> response in e.AllowedResponses)
				{
					// Each click stores its own code in answer before the button's DialogResult
					// closes the dialog.
					int code = response.Key;
					Button button = new Button { Name = "btnPoll" + code, Text = response.Value, AutoSize = true, DialogResult = DialogResult.OK };
					button.Click += delegate { answer = code; };
					panel.Controls.Add(button);
				}
				poll.Controls.Add(panel);
				// Closing the window gives Cancel and answer stays -1, so nothing is sent. With
				// answers {0: "Yes", 1: "No"}, a click on No sends 1.
				if (poll.ShowDialog(this) == DialogResult.OK && answer != -1)
				{
					send(answer);
				}
			}
		}

		/// <summary>
		/// What the table decided (PollCompleted of the match), in the room's chat.
		/// </summary>
		public void ShowPollResult(PollEventArgs e)
		{
			// A result with no message shows nothing.
			if (!string.IsNullOrEmpty(e.ResponseMessage))
			{
				ChannelChatAppendSystemMessage(e.ResponseMessage, false);
			}
		}

		#endregion
	}
}
