/*
 * Handles the game server's network events for the main window and keeps its lists, chats, status
 * bar and title in step with them. Each On handler receives an event from the communication layer,
 * often on a non-UI thread, and forwards it to a Handle or Append method. That method first
 * re-invokes itself on the UI thread through the matching callback delegate, then updates the
 * controls. The handlers share the logged-in lobby in rootChannel, the online-user ids in
 * usersOnline and the open messenger ids in chatPlayers, which the status bar and the
 * private-message handler read.
 */
namespace Ixlarix.LorraNor.ClientApplication 
{
	using System.Windows.Forms;
	using System.Security;
	using System.Net.Sockets;
	using log4net;
	using Ixlarix.CommunicationLayer;
	using Ixlarix.CommunicationLayer.Networking;
	using Ixlarix.LorraNor.ClientApplication.Extenders;
	using Ixlarix.GameManagement;
	using log4net.Appender;
	using log4net.Core;
	using log4net.Layout;
	using log4net.Repository.Hierarchy;
    using System.Net.NetworkInformation;
    using System;
    using System.Collections.Generic;
    using Ixlarix.CommunicationLayer.Client;
    using Ixlarix.GameManagement.Client;
    using Ixlarix.GameManagement.Types;
    using Ixlarix.LorraNor.ClientApplication.Controls;

	public partial class LorraNorMainWnd : System.Windows.Forms.Form
    {

        #region static methods, properties, and fields

        private static bool isInMatch = false;

        /// <summary>
        /// Lock object taken by HandleCheckRights while it writes currentRole and currentResponse,
        /// so that the role and the login response are always stored together as one pair.
        /// </summary>
        private static object syncRoot = new object();

        /// <summary>
        /// Starts out equal to BASE_URL1; BASE_URL1 and BASE_URL2 are the two addresses it can be
        /// set to.
        /// </summary>
        public static string CurrentBaseURL = "http://www.cardgames.example";

        public static string BASE_URL1 = "http://www.cardgames.example";

        public static string BASE_URL2 = "http://www.othercardgames.example";

        /// <summary>
        /// The role the server granted at the last rights check; it stays User until
        /// HandleCheckRights stores the server's answer.
        /// </summary>
        private static UserRole currentRole = UserRole.User;

        /// <summary>
        /// The server's answer to the last rights check; it starts as OK and is overwritten by
        /// HandleCheckRights.
        /// </summary>
        private static CommProtocolStatusCodes currentResponse = CommProtocolStatusCodes.OK;

        #endregion
        #region Callback delegates

        /// <summary>
        /// Each delegate below has the same signature as the method of the same name without
        /// "Callback". This lets that method pass itself to Control.Invoke and run again on the UI
        /// thread.
        /// </summary>
        private delegate void ChannelChatAppendSystemMessageCallback(string message, bool isTrill);

        private delegate void ChannelChatAppendUserMessageCallback(string username, string message);

        private delegate void HandleAddToMatchCallback(LeavedMatchEventArgs e);

        private delegate void HandleCheckRightsCallback(UserRole role, CommProtocolStatusCodes response);

        private delegate void HandleEndPointConnectedCallback(CntConnectedEvtArgs e);

        private delegate void HandleEndPointDisconnectedCallback(CntDisconnectedEvtArgs e);

        private delegate void HandleMatchCreatedCallback(MatchEventArgs e);

        private delegate void HandleMatchDestroyedCallback(MatchEventArgs e);

        private delegate void HandleMatchStatusUpdatedCallback(MatchEventArgs e);

        private delegate void HandlePlayerConnectedCallback(PlayerEventArgs e);

        private delegate void HandlePlayerDataUpdatedCallback(PlayerEventArgs e);

        private delegate void HandlePlayerDisconnectedCallback(PlayerEventArgs e);

        private delegate void HandlePlayerJoinedChannelCallback(PlayerEventArgs e);

        private delegate void HandlePlayerLeavedChannelCallback(PlayerEventArgs e);

        private delegate void HandleTrillMessageReceivedCallback(ChatMessageEventArgs e);

        private delegate void HandleUserPrivateMessageReceivedCallback(ChatMessageEventArgs e);

        private delegate void MainChatAppendSponsorCallback(string filename, string description, string websiteLink);

        private delegate void MainChatAppendSystemMessageCallback(string message, bool isTrill);

        private delegate void MainChatAppendUserMessageCallback(string username, string message);

        private delegate void MatchAbandonedLoadedCallback();

        private delegate void UpdateMenuStatusCallback(EnableType type);

        private delegate void UpdateStatusBarCallback();

        private delegate void UpdateTabTitleCallback(string channelName);

        private delegate void UpdateTitleBarCallback();
#endregion

        #region Shared with the other windows

        /// <summary>
        /// The lobby of the game server while the user is logged in, null otherwise; the messenger
        /// windows read the players from it.
        /// </summary>
        public static ClientMatchChannelContainer rootChannel = null;

        /// <summary>
        /// The users with whom a messenger window is open.
        /// </summary>
        public static List<Guid> chatPlayers = new List<Guid>();

        /// <summary>
        /// The users online, as the server listed them at the login and announced them since.
        /// </summary>
        private List<Guid> usersOnline = new List<Guid>();

        #endregion

        #region Network events

        /// <summary>
        /// The On handlers hold no logic of their own. They pass the event arguments to the Handle
        /// method of the same event, which does the thread switch.
        /// </summary>
        private void OnEndPointDisconnected(object sender, CntDisconnectedEvtArgs e)
        {
            HandleEndPointDisconnected(e);
        }

        private void OnPlayerConnected(object sender, PlayerEventArgs e)
        {
            HandlePlayerConnected(e);
        }

        private void OnPlayerDisconnected(object sender, PlayerEventArgs e)
        {
            HandlePlayerDisconnected(e);
        }

        private void OnPlayerDataUpdated(object sender, PlayerEventArgs e)
        {
            HandlePlayerDataUpdated(e);
        }

        private void OnPlayerJoinedChannel(object sender, PlayerEventArgs e)
        {
            HandlePlayerJoinedChannel(e);
        }

        private void OnPlayerLeavedChannel(object sender, PlayerEventArgs e)
        {
            HandlePlayerLeavedChannel(e);
        }

        private void OnMatchCreated(object sender, MatchEventArgs e)
        {
            HandleMatchCreated(e);
        }

        private void OnMatchDestroyed(object sender, MatchEventArgs e)
        {
            HandleMatchDestroyed(e);
        }

        private void OnMatchStatusUpdated(object sender, MatchEventArgs e)
        {
            HandleMatchStatusUpdated(e);
        }

        /// <summary>
        /// A tournament call to a table arrives as a LeavedMatchEventArgs carrying the table's id
        /// and the assigned seat.
        /// </summary>
        private void OnTorneoAddToMatch(object sender, LeavedMatchEventArgs e)
        {
            HandleAddToMatch(e);
        }

        /// <summary>
        /// Passes the raw stats string straight to the tournament view, which parses and shows it.
        /// </summary>
        private void OnUpdateTorneoStats(object sender, string statsModelData)
        {
            torneoListView1.UpdateTorneoStats(statsModelData);
        }

        /// <summary>
        /// Main-room and channel chat lines need no handling beyond appending, so they go straight
        /// to the Append methods, which marshal to the UI thread themselves.
        /// </summary>
        private void OnMainChatMessageReceived(object sender, ChatMessageEventArgs e)
        {
            MainChatAppendUserMessage(e.Username, e.Message);
        }

        private void OnChannelChatMessageReceived(object sender, ChatMessageEventArgs e)
        {
            ChannelChatAppendUserMessage(e.Username, e.Message);
        }

        private void OnTrillMessageReceived(object sender, ChatMessageEventArgs e)
        {
            HandleTrillMessageReceived(e);
        }

        private void OnUserPrivateMessageReceived(object sender, ChatMessageEventArgs e)
        {
            HandleUserPrivateMessageReceived(e);
        }

        #endregion

        #region Callbacks

        /// <summary>
        /// Writes a server line into the channel chat panel; isTrill picks the trill style over the
        /// plain system style.
        /// </summary>
        private void ChannelChatAppendSystemMessage(string message, bool isTrill)
        {
            if (InvokeRequired)
            {
                // Control.Invoke blocks the calling thread until the UI thread has run the call.
                // The return that follows keeps the body from running a second time on the worker
                // thread. The other callbacks use the same pattern.
                Invoke(new ChannelChatAppendSystemMessageCallback(ChannelChatAppendSystemMessage), new object[] { message, isTrill });
                return;
            }
            if (isTrill)
                chatPanelChannel.AppendTrillMessage(message);
            else
                chatPanelChannel.AppendSystemMessage(message);
        }

        private void ChannelChatAppendUserMessage(string username, string message)
        {
            if (InvokeRequired)
            {
                Invoke(new ChannelChatAppendUserMessageCallback(ChannelChatAppendUserMessage), new object[] { username, message });
                return;
            }
            chatPanelChannel.AppendUserMessage(username, message);
        }

        /// <summary>
        /// Seats the local player at the tournament table the server assigned and opens that table
        /// when the seat was granted.
        /// </summary>
        private void HandleAddToMatch(LeavedMatchEventArgs e)
        {
            if (InvokeRequired)
            {
                Invoke(new HandleAddToMatchCallback(HandleAddToMatch), new object[] { e });
                return;
            }
            // the player is taken to the seat of the tournament's table that the server calls him to
            ClientMatch match = currentChannel == null ? null : currentChannel.RetrieveMatchByID(e.MatchGuid);
            // Nothing happens when no channel is current, when the table is not in the current
            // channel, or when the server sent the None position.
            if (match == null || e.Position == (int)OnTablePosition.None)
            {
                return;
            }
            MatchSetPositionResult result;
            // The player joins the match first and only then asks for the seat. SetPlayerPosition
            // reports through result whether the requested seat could be taken.
            match.JoinMatch(endPoint.ID, ownerPlayer.Username);
            match.SetPlayerPosition(endPoint.ID, (OnTablePosition)e.Position, out result);
            MainChatAppendSystemMessage("Sei stato assegnato al " + match.MatchName + " del torneo.", false);
            // The table window opens only when the seat was free (Libero). For any other result
            // the player is told of the assignment but no table opens.
            if (result == MatchSetPositionResult.Libero)
            {
                OpenTable(e.MatchGuid, GameIdType.Burraco);
            }
        }

        /// <summary>
        /// Applies the server's answer to the login and rights check. It records the role and
        /// status code, turns a refusal into a user message, and shows the renewal button when it
        /// applies.
        /// </summary>
        private void HandleCheckRights(UserRole role, CommProtocolStatusCodes response)
        {
            if (InvokeRequired)
            {
                Invoke(new HandleCheckRightsCallback(HandleCheckRights), new object[] { role, response });
                return;
            }
            lock (syncRoot)
            {
                currentRole = role;
                currentResponse = response;
            }
            string message = null;
            // OK leaves message null, and each known refusal code gets its own text. Any other
            // code falls to default, which shows the number: a response whose value is 42 reads
            // "Accesso non riuscito (codice 42)."
            switch (response)
            {
                case CommProtocolStatusCodes.OK:
                    break;
                case CommProtocolStatusCodes.InvalidCredentials:
                    message = "Nome utente o password non validi.";
                    break;
                case CommProtocolStatusCodes.UserAlreadyConnected:
                    message = "L'utente è già connesso al server di gioco.";
                    break;
                case CommProtocolStatusCodes.Banned:
                    message = "L'accesso è stato sospeso per questo utente.";
                    break;
                case CommProtocolStatusCodes.TrialExpired:
                    message = "Il periodo di prova è scaduto: rinnova l'iscrizione per continuare a giocare.";
                    break;
                case CommProtocolStatusCodes.OutTimeRange:
                    message = "Il server di gioco non è disponibile in questo orario.";
                    break;
                case CommProtocolStatusCodes.SubscriptionExpired:
                    message = "L'abbonamento è scaduto: rinnovalo per continuare a giocare.";
                    break;
                case CommProtocolStatusCodes.FreeRoomAccess:
                    message = "Con questo utente puoi accedere solo alla sala libera.";
                    break;
                default:
                    message = "Accesso non riuscito (codice " + (int)response + ").";
                    break;
            }
            // The renewal button shows when the trial or the subscription has expired, and also
            // when the login succeeded with the Trialer role.
            tsbRinnovo.Visible = response == CommProtocolStatusCodes.TrialExpired || response == CommProtocolStatusCodes.SubscriptionExpired
                || (response == CommProtocolStatusCodes.OK && role == UserRole.Trialer);
            // A non-null message means the login was refused. The status label is reset to
            // disconnected before the warning is shown modally.
            if (message != null)
            {
                mainStatusLabel.Text = "Disconnesso.";
                MessageBox.Show(this, message, "LorraNor", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        /// <summary>
        /// Reacts to the version check made when the connection opens. Only OK and
        /// UpdateRecommended mark the window as connected; UpdateMandatory and every other response
        /// only show a warning.
        /// </summary>
        private void HandleEndPointConnected(CntConnectedEvtArgs e)
        {
            if (InvokeRequired)
            {
                Invoke(new HandleEndPointConnectedCallback(HandleEndPointConnected), new object[] { e });
                return;
            }
            switch (e.Response)
            {
                case ValidatorResponse.OK:
                    mainStatusLabel.Text = "Connesso.";
                    break;
                case ValidatorResponse.UpdateRecommended:
                    mainStatusLabel.Text = "Connesso.";
                    MessageBox.Show(this, "È disponibile una nuova versione di LorraNor: si consiglia di aggiornarla.", "LorraNor", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    break;
                case ValidatorResponse.UpdateMandatory:
                    MessageBox.Show(this, "Questa versione di LorraNor non è più supportata: aggiornala per continuare a giocare.", "LorraNor", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    break;
                default:
                    MessageBox.Show(this, "Il server di gioco ha rifiutato la connessione.", "LorraNor", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    break;
            }
        }

        /// <summary>
        /// Tears down the client side after the server connection is lost: it destroys the lobby,
        /// closes the endpoint, clears the window and tells the user in the main chat.
        /// </summary>
        private void HandleEndPointDisconnected(CntDisconnectedEvtArgs e)
        {
            if (InvokeRequired)
            {
                Invoke(new HandleEndPointDisconnectedCallback(HandleEndPointDisconnected), new object[] { e });
                return;
            }
            // A failure while destroying the lobby is only logged, so the rest of the teardown
            // below still runs.
            try
            {
                if (rootChannel != null)
                {
                    rootChannel.Destroy();
                }
            }
            catch (Exception exc)
            {
                logger.Error("HandleEndPointDisconnected", exc);
            }
            // rootChannel is cleared even if Destroy threw. UpdateStatusBar and IsBlackListed
            // treat a null lobby as logged out.
            rootChannel = null;
            CloseEndPoint();
            ClearAll();
            MainChatAppendSystemMessage("La connessione con il server di gioco si è interrotta.", false);
        }

        private void HandleMatchCreated(MatchEventArgs e)
        {
            if (InvokeRequired)
            {
                Invoke(new HandleMatchCreatedCallback(HandleMatchCreated), new object[] { e });
                return;
            }
            // Adds the new table to the room's table list. An empty string is passed for the one
            // value the event does not carry.
            tablesListView.AddTable(e.MatchId, e.MatchName, (int)e.MatchType, (int)e.MatchSetType, e.AllowObservers, string.Empty, e.TimeMoreTenCards);
        }

        private void HandleMatchDestroyed(MatchEventArgs e)
        {
            if (InvokeRequired)
            {
                Invoke(new HandleMatchDestroyedCallback(HandleMatchDestroyed), new object[] { e });
                return;
            }
            tablesListView.RemoveTable(e.MatchId);
        }

        /// <summary>
        /// Shows a player sitting down at, or getting up from, a seat of a table in the list.
        /// </summary>
        private void HandleMatchStatusUpdated(MatchEventArgs e)
        {
            if (InvokeRequired)
            {
                Invoke(new HandleMatchStatusUpdatedCallback(HandleMatchStatusUpdated), new object[] { e });
                return;
            }
            // An update with no seat has no button to change, so it is ignored.
            if (e.Position == OnTablePosition.None)
            {
                return;
            }
            // Seat buttons are laid out in the same order as the OnTablePosition values, starting
            // from Nord. The button is BUTTON_NORTH plus the seat's distance from Nord: for Nord
            // it is BUTTON_NORTH itself, and for the position two after Nord it is BUTTON_NORTH +
            // 2.
            int button = TablesListView.BUTTON_NORTH + (int)e.Position - (int)OnTablePosition.Nord;
            if (e.IsLeaving)
                tablesListView.UnsetTablePosition(e.MatchId, button, e.Username);
            else
                tablesListView.SetTablePosition(e.MatchId, button, e.Username);
        }

        /// <summary>
        /// Adds a newly connected user to the online list and to the usersOnline count, then
        /// refreshes the status bar.
        /// </summary>
        private void HandlePlayerConnected(PlayerEventArgs e)
        {
            if (InvokeRequired)
            {
                Invoke(new HandlePlayerConnectedCallback(HandlePlayerConnected), new object[] { e });
                return;
            }
            // When the lobby already knows the player, the full ClientPlayer fills the row.
            // Otherwise the row is built from the id and username in the event alone.
            ClientPlayer player = rootChannel == null ? null : (ClientPlayer)rootChannel.GetPlayerById(e.UserId);
            if (player != null)
                AddPlayerTo(usersOnlineList, player);
            else
                usersOnlineList.AddPlayer(e.UserId, e.Username);
            // The Contains check keeps a user announced twice from being counted twice in the
            // online total.
            if (!usersOnline.Contains(e.UserId))
                usersOnline.Add(e.UserId);
            UpdateStatusBar();
        }

        /// <summary>
        /// Pushes a user's new score, match counts, playing state, level and role to every user
        /// list that may show that user.
        /// </summary>
        private void HandlePlayerDataUpdated(PlayerEventArgs e)
        {
            if (InvokeRequired)
            {
                Invoke(new HandlePlayerDataUpdatedCallback(HandlePlayerDataUpdated), new object[] { e });
                return;
            }
            // Both IsPlaying and IsPlayingInTurn show as playing, and IsObserving shows as
            // observing. Every other match status shows as plain online.
            UserStatus status = UserStatus.Online;
            if (e.MatchStatus == PlayerMatchStatus.IsPlaying || e.MatchStatus == PlayerMatchStatus.IsPlayingInTurn)
                status = UserStatus.IsPlaying;
            else if (e.MatchStatus == PlayerMatchStatus.IsObserving)
                status = UserStatus.IsObserving;
            // When the lobby, the player or a ClientPlayerProfile is missing, the level name falls
            // back to empty and the role to 0, but the row is still updated.
            IPlayer player = rootChannel == null ? null : rootChannel.GetPlayerById(e.UserId);
            ClientPlayerProfile profile = player == null ? null : player.Profile as ClientPlayerProfile;
            string levelName = profile == null ? string.Empty : LevelNameOf(profile);
            int role = player == null ? 0 : (int)((BasePlayer)player).Role;
            // The fidelity index is computed once from the played and abandoned match counts in
            // the event, and the same value goes to all four lists.
            float fidelityIndex = BasePlayerProfile.ComputeFidelityIndex(e.PlayedMatches, e.AbandonedMatches);
            // UpdatePlayer is called on all four lists, including favourites and the black list,
            // so that each one shows the same data for the user.
            foreach (UsersListView usersList in new UsersListView[] { usersOnlineList, usersInChannelList, favouriteUsersList, blackListedUsersList })
            {
                usersList.UpdatePlayer(e.UserId, e.Score, e.PlayedMatches, fidelityIndex, status, levelName, role);
            }
        }

        /// <summary>
        /// Removes a disconnected user from the online and channel lists and from the online count.
        /// The favourites and black-list rows are kept.
        /// </summary>
        private void HandlePlayerDisconnected(PlayerEventArgs e)
        {
            if (InvokeRequired)
            {
                Invoke(new HandlePlayerDisconnectedCallback(HandlePlayerDisconnected), new object[] { e });
                return;
            }
            usersOnlineList.RemovePlayer(e.UserId);
            usersInChannelList.RemovePlayer(e.UserId);
            usersOnline.Remove(e.UserId);
            UpdateStatusBar();
        }

        /// <summary>
        /// Adds a user entering the current channel to the channel list, in the same way
        /// HandlePlayerConnected fills the online list, but the online count is not touched.
        /// </summary>
        private void HandlePlayerJoinedChannel(PlayerEventArgs e)
        {
            if (InvokeRequired)
            {
                Invoke(new HandlePlayerJoinedChannelCallback(HandlePlayerJoinedChannel), new object[] { e });
                return;
            }
            ClientPlayer player = rootChannel == null ? null : (ClientPlayer)rootChannel.GetPlayerById(e.UserId);
            if (player != null)
                AddPlayerTo(usersInChannelList, player);
            else
                usersInChannelList.AddPlayer(e.UserId, e.Username);
        }

        private void HandlePlayerLeavedChannel(PlayerEventArgs e)
        {
            if (InvokeRequired)
            {
                Invoke(new HandlePlayerLeavedChannelCallback(HandlePlayerLeavedChannel), new object[] { e });
                return;
            }
            usersInChannelList.RemovePlayer(e.UserId);
        }

        /// <summary>
        /// Shows a trill in the main chat with the trill style. The ring sound plays only when
        /// trill sounds are enabled in the configuration.
        /// </summary>
        private void HandleTrillMessageReceived(ChatMessageEventArgs e)
        {
            if (InvokeRequired)
            {
                Invoke(new HandleTrillMessageReceivedCallback(HandleTrillMessageReceived), new object[] { e });
                return;
            }
            MainChatAppendSystemMessage(e.Message, true);
            if (LorraNorConfiguration.TrillSoundEnabled)
                SoundManager.PlaySound(SoundManager.RINGIN);
        }

        /// <summary>
        /// Receives a private message from another user and opens a messenger window for that user
        /// when none is open yet.
        /// </summary>
        private void HandleUserPrivateMessageReceived(ChatMessageEventArgs e)
        {
            if (InvokeRequired)
            {
                Invoke(new HandleUserPrivateMessageReceivedCallback(HandleUserPrivateMessageReceived), new object[] { e });
                return;
            }
            // Messages are dropped without any sound when private messages are turned off or the
            // sender is on the local player's black list.
            if (!LorraNorConfiguration.UserPrivateMessage || IsBlackListed(e.UserId))
            {
                return;
            }
            // chatPlayers holds one id for each open messenger. The id is added before Show, so a
            // second message cannot open a second window for the same user. When a window is
            // already open, this method only plays the sound.
            if (!chatPlayers.Contains(e.UserId))
            {
                MessengerDialog messenger = new MessengerDialog(e.UserId, ownerPlayer);
                chatPlayers.Add(e.UserId);
                messenger.Show();
                messenger.MessageReceived(e.Message);
            }
            // The message sound plays for every private message that passes the filter above,
            // whether a new window was opened or not.
            SoundManager.PlaySound(SoundManager.MESSAGE);
        }

        /// <summary>
        /// Appends a sponsor entry, with its image file name, text and site link, to the main chat
        /// on the UI thread.
        /// </summary>
        private void MainChatAppendSponsor(string filename, string description, string websiteLink)
        {
            if (InvokeRequired)
            {
                Invoke(new MainChatAppendSponsorCallback(MainChatAppendSponsor), new object[] { filename, description, websiteLink });
                return;
            }
            chatPanelMain.AppendSponsorMessage(filename, description, websiteLink);
        }

        /// <summary>
        /// Main-chat counterpart of ChannelChatAppendSystemMessage; isTrill again picks the trill
        /// style.
        /// </summary>
        private void MainChatAppendSystemMessage(string message, bool isTrill)
        {
            if (InvokeRequired)
            {
                Invoke(new MainChatAppendSystemMessageCallback(MainChatAppendSystemMessage), new object[] { message, isTrill });
                return;
            }
            if (isTrill)
                chatPanelMain.AppendTrillMessage(message);
            else
                chatPanelMain.AppendSystemMessage(message);
        }

        private void MainChatAppendUserMessage(string username, string message)
        {
            if (InvokeRequired)
            {
                Invoke(new MainChatAppendUserMessageCallback(MainChatAppendUserMessage), new object[] { username, message });
                return;
            }
            chatPanelMain.AppendUserMessage(username, message);
        }

        /// <summary>
        /// Fills the table list with the stored matches once they have been loaded, then brings the
        /// tables tab to the front.
        /// </summary>
        private void MatchAbandonedLoaded()
        {
            if (InvokeRequired)
            {
                Invoke(new MatchAbandonedLoadedCallback(MatchAbandonedLoaded));
                return;
            }
            // Each stored match gets a row, with the local player's seat turned into a button
            // index in the same way as in HandleMatchStatusUpdated.
            foreach (MatchDetails details in storedMatches)
            {
                tablesListView.AddStoredTable(details.ID, details.Name, (int)details.Type, (int)details.SetType, details.Date, details.PlayerNames,
                    TablesListView.BUTTON_NORTH + (int)details.PlayerPosition - (int)OnTablePosition.Nord);
            }
            tabMainPanel.SelectedTab = tabRoomTables;
        }

        /// <summary>
        /// Hands the enable state to autoEnableManager on the UI thread, so the controls it manages
        /// switch together.
        /// </summary>
        private void UpdateMenuStatus(EnableType type)
        {
            if (InvokeRequired)
            {
                Invoke(new UpdateMenuStatusCallback(UpdateMenuStatus), new object[] { type });
                return;
            }
            autoEnableManager.Enable(type);
        }

        /// <summary>
        /// Rebuilds both status-bar labels from the current state, not from the event that
        /// triggered the refresh.
        /// </summary>
        private void UpdateStatusBar()
        {
            if (InvokeRequired)
            {
                Invoke(new UpdateStatusBarCallback(UpdateStatusBar));
                return;
            }
            // Without a lobby or a local player the window counts as disconnected, and the online
            // count shows a dash.
            if (rootChannel == null || ownerPlayer == null)
            {
                mainStatusLabel.Text = "Disconnesso.";
                usersOnlineStatusLabel.Text = "Utenti online: -";
                return;
            }
            // Yields "Connesso come <name> nella stanza <room>." when a channel is current and
            // "Connesso come <name>." otherwise. The count is the size of usersOnline.
            mainStatusLabel.Text = "Connesso come " + ownerPlayer.Username + (currentChannel != null ? " nella stanza " + currentChannel.MatchChannelName : "") + ".";
            usersOnlineStatusLabel.Text = "Utenti online: " + usersOnline.Count;
        }

        private void UpdateTabTitle(string channelName)
        {
            if (InvokeRequired)
            {
                Invoke(new UpdateTabTitleCallback(UpdateTabTitle), new object[] { channelName });
                return;
            }
            // A null or empty channel name gives the plain "Chat" tab title; otherwise the channel
            // name is appended.
            tabRoomChat.Text = string.IsNullOrEmpty(channelName) ? "Chat" : "Chat " + channelName;
        }

        private void UpdateTitleBar()
        {
            if (InvokeRequired)
            {
                Invoke(new UpdateTitleBarCallback(UpdateTitleBar));
                return;
            }
            // Before login the title is just the product name. After login it adds the username
            // and, when a channel is current, the channel name.
            if (ownerPlayer == null)
                Text = "LorraNor";
            else
                Text = "LorraNor - " + ownerPlayer.Username + (currentChannel != null ? " - " + currentChannel.MatchChannelName : "");
        }

        #endregion

        /// <summary>
        /// Returns false whenever the user is not logged in. Otherwise it checks the local player's
        /// black list as the lobby holds it.
        /// </summary>
        private bool IsBlackListed(Guid userId)
        {
            return rootChannel != null && ownerPlayer != null && rootChannel.GetPlayerBlackList(ownerPlayer.PlayerId).Contains(userId);
        }

    }
}
