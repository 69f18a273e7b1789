/*
 * Connects the game server's user and channel layer to match channels and players, and answers
 * client queries and tournament checks. The constructor builds one ServerChannelContainer and
 * subscribes these handlers to it, so all work here is driven by the container's events. Creating
 * or destroying a channel adds or removes a ServerMatchChannel wrapper in matchChannels. Logins
 * pass through UserConnecting, then UserConnected, then UserDisconnected, and these keep the
 * shared PlayersDirectory up to date. Command and document messages are answered through the same
 * container. The two tournament handlers check participants against the channel named "Torneo" and
 * either start a turn or report the absent users.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Text;
using System.Web.Profile;
using System.Web.Security;
using VelveMex.Debug;
using Ixlarix.CommunicationLayer;
using Ixlarix.CommunicationLayer.Server;
using DataGateway;
using Ixlarix.GameManagement.Gateways;
using Ixlarix.GameManagement.Types;
using System.Collections;
using System.Configuration;
using System.Xml;
using System.Diagnostics;
using System.IO;
using FenbeBex;
using log4net;

namespace Ixlarix.GameManagement.Server
{
	/// <summary>
	/// Raccoglie i metodi e le proprietï¿½ necessarie per la gestione del contenitore dei channel.
	/// </summary>
	public class ServerMatchChannelContainer : BaseMatchChannelContainer
    {
        #region properties

        /// <summary>
        /// Created in the constructor. Used for the warnings in channelContainer_LeavedMatch and
        /// for the errors logged by ProcessCommandMessage.
        /// </summary>
        private ILog logger = null;
 		/// <summary>
 		/// Serves friends lists, black lists and sponsors for users who are not TresettePlayer.
 		/// </summary>
 		private PlayerDataGateway playerDataGateway;
		/// <summary>
		/// Serves friends lists and black lists for TresettePlayer users, keyed by PlayerID instead
		/// of username.
		/// </summary>
		private TresettePlayerDataGateway tresettePlayerDataGateway;
		/// <summary>
		/// Loaded on the first GetSponsorsList command and then reused for every later request, so
		/// the list is read from the database once per container.
		/// </summary>
		private List<Sponsor> sponsorsList;
		/// <summary>
		/// Every event handler in this class is attached to this instance in the constructor.
		/// </summary>
		protected ServerChannelContainer channelContainer;
		/// <summary>
		/// Il contenitore dei channel.
		/// </summary>
		public ServerChannelContainer ChannelContainer
		{
			get
			{
				return this.channelContainer;
			}
			// The setter only replaces the reference. It subscribes no handlers, so an instance
			// assigned here gets none of this class's event wiring from the setter.
			set
			{
				this.channelContainer = value;
			}
		}

		#endregion

		#region event handlers

		#region ChannelContainer event handlers

		/// <summary>
		/// Gestisce l'evento scatenato alla creazione del channel.
		/// </summary>
		/// <param name="sender">L'oggetto che ha scatenato l'evento.</param>
		/// <param name="e">I dati dell'evento.</param>
		protected void channelContainer_ChannelCreated(object sender, ChannelEventArgs e)
		{
			// Wraps the raw channel that has just been created in a ServerMatchChannel bound to
			// this container. It registers the wrapper before raising MatchChannelCreated, so
			// subscribers can already find it by id.
			IChannel ichannel = (IChannel)this.channelContainer.GetChannelById(e.ChannelId);
			ServerMatchChannel matchChannel = new ServerMatchChannel((ServerChannel)ichannel, this);
			this.matchChannels.AddMatchChannel((IMatchChannel)matchChannel);

			MatchChannelEventArgs args = new MatchChannelEventArgs((IMatchChannel)matchChannel);
			this.OnMatchChannelCreated(args);
		}

		/// <summary>
		/// Gestisce l'evento scatenato alla distruzione del channel.
		/// </summary>
		/// <param name="sender">L'oggetto che ha scatenato l'evento.</param>
		/// <param name="e">I dati dell'evento.</param>
		protected void channelContainer_ChannelDestroyed(object sender, ChannelEventArgs e)
		{
			// The wrapper is removed from matchChannels and announced first, and destroyed last,
			// so MatchChannelDestroyed subscribers still receive an object that is not yet
			// destroyed.
			IMatchChannel ichannel = (IMatchChannel)this.matchChannels.GetMatchChannelById(e.ChannelId);
			this.matchChannels.RemoveMatchChannel(ichannel);

			MatchChannelEventArgs args = new MatchChannelEventArgs((IMatchChannel)ichannel);
			this.OnMatchChannelDestroyed(args);

			ichannel.Destroy();
		}


		/// <summary>
		/// Gestisce l'evento scatenato alla connessione dell'utente.
		/// </summary>
		/// <param name="sender">L'oggetto che ha scatenato l'evento.</param>
		/// <param name="e">I dati dell'evento.</param>
		protected void channelContainer_UserConnected(object sender, UserEventArgs e)
		{
			// The role comes from the event args, which channelContainer_UserConnecting filled in
			// when it admitted the user.
			IUser user = (IUser)this.channelContainer.GetUserById(e.UserId);
			ServerPlayer player = new ServerPlayer((ServerUser)user, e.Role);

			// Only TresettePlayer users get a hardware serial. It is read from the password field,
			// which channelContainer_UserConnecting replaced with the serial it extracted.
			if (player.Role == UserRole.TresettePlayer)
			{
				string dummy = "";
				player.HdSerial = PlayerDataGateway.RetriveSerialFromPassword(e.Password, out dummy);
			}

			// The player goes into the shared directory before PlayerConnected fires, so handlers
			// of that event can look the player up by id.
			PlayersDirectory.AddPlayer(player);

			PlayerEventArgs args = new PlayerEventArgs((IPlayer)player);
			this.OnPlayerConnected(args);
		}

		protected void GetStartEndOur(out string StartHour, out string EndHour)
		{
            // Reads Version.config from the folder that holds this assembly and returns the value
            // attribute of the first TrialStartTime and TrialEndTime elements. If the file is
            // missing, or a tag or attribute is absent, this throws instead of returning defaults.
            FileStream fileStream = new FileStream(Path.GetDirectoryName(this.GetType().Assembly.Location) + "\\Version.config", FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
            ConfigXmlDocument doc = new ConfigXmlDocument();
            doc.Load(fileStream);
			XmlNode startnode = doc.GetElementsByTagName("TrialStartTime")[0];
			XmlNode Endnode = doc.GetElementsByTagName("TrialEndTime")[0];

            StartHour = startnode.Attributes["value"].Value;
            EndHour = Endnode.Attributes["value"].Value;

            doc = null;
            fileStream.Close();
		}
		/// <summary>
		/// Same as GetStartEndOur but reads the FreeStartTime and FreeEndTime elements, which set
		/// the window in which free users are admitted.
		/// </summary>
		protected void GetStartEndOurFree(out string StartHour, out string EndHour)
		{
            FileStream fileStream = new FileStream(Path.GetDirectoryName(this.GetType().Assembly.Location) + "\\Version.config", FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
            ConfigXmlDocument doc = new ConfigXmlDocument();
            doc.Load(fileStream);
			XmlNode startnode = doc.GetElementsByTagName("FreeStartTime")[0];
			XmlNode Endnode = doc.GetElementsByTagName("FreeEndTime")[0];

            StartHour = startnode.Attributes["value"].Value;
            EndHour = Endnode.Attributes["value"].Value;

            doc = null;
            fileStream.Close();
		}

		/// <summary>
		/// Gestisce l'evento scatenato alla connessione dell'utente.
		/// </summary>
		/// <param name="sender">L'oggetto che ha scatenato l'evento.</param>
		/// <param name="e">I dati dell'evento.</param>
		protected void channelContainer_UserConnecting(object sender, UserEventArgs e)
		{
			// Decides whether a connecting user is admitted, and in which role. A user who passes
			// membership validation becomes a BurracoPlayer. Otherwise the user is tried as a
			// TresettePlayer through DataGateway.User.Login and the time-window rules below. On
			// return, e.Cancel is the inverse of the decision, e.Reason may carry a status code,
			// and e.Password holds the serial.
			bool connected = false;
			bool cancel = false;
			LoginUserStatus loginStatus = LoginUserStatus.InvalidCredentials;
            DataGateway.User u = new DataGateway.User();
			DataGateway.UserProfile up = new DataGateway.UserProfile();

			string serial = "";
			// The password field carries more than the password: the extracted serial is returned
			// through the out parameter, and the method's return value is passed to ConnectTrial
			// later.
			string userSerialPassword = PlayerDataGateway.RetriveSerialFromPassword(e.Password, out serial);

			e.Role = UserRole.BurracoPlayer;
			// Membership validation uses the extracted serial as the password. If it fails,
			// loginStatus keeps the failure reason, which is mapped to e.Reason at the end of the
			// method when no other path admits the user.
			this.Connect(e.UserId, e.Username, serial, out loginStatus);
			if (loginStatus == LoginUserStatus.Success)
				connected = true;
			else
			{
				// A UserId of 0 means no match, so connected stays false and the membership status
				// decides the reason.
				u = DataGateway.User.Login(e.Username, serial);
				if (u.UserId != 0)
				{
					e.Role = UserRole.TresettePlayer;

					connected = true;
					up = UserProfile.GetProfileByUserId(u.UserId);
					{
						string free1_hour = "";
						string free2_hour = "";
						// The window is read from Version.config on every free login attempt.
						this.GetStartEndOurFree(out free1_hour, out free2_hour);
						bool validated = false;
						// The trial status overwrites loginStatus. From here on, the Expired and
						// Banned mapping at the end of the method reflects the trial check, not
						// the membership check.
						loginStatus = this.ConnectTrial(u.Email, userSerialPassword, e.Username, out validated);
						DateTime now = System.DateTime.Now;

						// Only the hour is compared, with both ends inclusive. Example: with a
						// free window of 14 to 16, logins at 14:00 through 16:59 fall inside, and
						// 17:05 does not. Inside the window only a banned trial gets OK, which the
						// assignment below turns into a refusal.
						if (now.Hour >= Convert.ToDateTime(free1_hour).Hour && now.Hour <= Convert.ToDateTime(free2_hour).Hour)
						{
							if (loginStatus != LoginUserStatus.Banned)
								e.Reason = CommProtocolStatusCodes.ServiceTemporarilyUnavailable;
							else
								e.Reason = CommProtocolStatusCodes.OK;
						}
						else
						{
							//default
							string start_hour = "0.00";
							string end_hour = "23.00";

							// The out call always overwrites these defaults, so they never reach
							// the comparison.
							this.GetStartEndOur(out start_hour, out end_hour);
							// Outside the free window, a user is admitted only when the trial
							// window is open, the trial was validated and its status is Success.
							// Outside both windows the reason is ServerNotAvailable, so the user
							// is refused.
							if (now.Hour >= Convert.ToDateTime(start_hour).Hour && now.Hour <= Convert.ToDateTime(end_hour).Hour)
							{
								if ((validated) && (loginStatus == LoginUserStatus.Success))
									e.Reason = CommProtocolStatusCodes.ServiceTemporarilyUnavailable;
								else
									e.Reason = CommProtocolStatusCodes.OK;
							}
							else
								e.Reason = CommProtocolStatusCodes.ServerNotAvailable;
						}
						// a free user gets in only where a window gives him the free rooms: an expired or banned trial is refused
						connected = e.Reason == CommProtocolStatusCodes.ServiceTemporarilyUnavailable;

					}

				}

			}

			// Profile metadata is attached only to admitted users. The event handler passes it on
			// in UserMetadata.
			if (connected && !cancel)
			{
				// Non-free users also get their admin and hidden-observer flags, looked up by
				// username.
				if (e.Role != UserRole.TresettePlayer)
				{
					e.IsAdmin = PlayerDataGateway.GetUserIsAdmin(e.Username);
					e.IsHiddenObserver = PlayerDataGateway.GetUserIsHiddenObserver(e.Username);
					
					//L'handler dell'evento aggiungerï¿½ metadata al campo UserMetadata
					ServerPlayerProfile profile = (ServerPlayerProfile)ServerPlayer.GetProfile(e.UserId, e.Username);
					if (profile != null)
					{
						e.UserMetadata = this.messageFactory.FormatUserProfile(e.UserId, profile, PlayerMatchStatus.NotSet);
					}

				}
				else
				{
					// Free users get a profile built from the DataGateway.User record found by
					// Login, not from the membership profile.
					ServerPlayerProfile profile = (ServerPlayerProfile)ServerPlayer.GetFreeProfile(e.UserId, u);
					if (profile != null)
						e.UserMetadata = this.messageFactory.FormatUserProfile(e.UserId, profile, PlayerMatchStatus.NotSet);
				}
			}
			else if (!connected && !cancel)
			{
				// Only Expired and Banned overwrite the reason. Example: a banned trial user
				// inside the free window first gets OK, is refused, and then receives
				// ConnectionAccessBanned here. Any other failure keeps whatever reason was already
				// set.
				if (loginStatus == LoginUserStatus.Expired)
					e.Reason = CommProtocolStatusCodes.ConnectionAccessForbidden;
				else if (loginStatus == LoginUserStatus.Banned)
					e.Reason = CommProtocolStatusCodes.ConnectionAccessBanned;
			}
			// Replacing the password with the bare serial is what lets
			// channelContainer_UserConnected read HdSerial from e.Password.
			e.Password = serial;
			e.Cancel = !connected;
		}

		/// <summary>
		/// Gestisce l'evento scatenato alla disconnessione dell'utente.
		/// </summary>
		/// <param name="sender">L'oggetto che ha scatenato l'evento.</param>
		/// <param name="e">I dati dell'evento.</param>
		protected void channelContainer_UserDisconnected(object sender, UserEventArgs e)
		{
			// The player object is removed first, so the PlayerDisconnected args carry only the id
			// and username.
			PlayersDirectory.RemovePlayer(e.UserId);
			PlayerEventArgs args = new PlayerEventArgs(e.UserId, e.Username);
			this.OnPlayerDisconnected(args);
		}

		protected void channelContainer_LeavedMatch(object sender, LeavedMatchEventArgs e)
		{
			MatchDataGateway gateway = new MatchDataGateway();
			int position = 0;
			Guid matchChannelId = Guid.Empty;

			// The gateway returns the guid of the abandoned match, and also gives the seat
			// position and the channel id through out parameters. The channel id stays Guid.Empty
			// when no match is found, and the block below is then skipped.
			e.MatchGuid = gateway.GetLeavedMatch(e.Username, out position, out matchChannelId);
			e.Position = position;

			// Both the channel and the match must still be loaded in memory. If either lookup
			// returns null, nothing is marked.
			if (matchChannelId != Guid.Empty)
			{
				ServerMatchChannel mchannel = (ServerMatchChannel)GetMatchChannelById(matchChannelId);
				if (mchannel != null)
				{
					ServerMatch match = (ServerMatch)mchannel.GetMatchById(e.MatchGuid);
					if (match != null)
					{
						bool playerFounded = false;
						// The username is compared without regard to case, and only against the
						// player at the recorded seat. A user with the same name at another seat
						// does not count.
						string uname = e.Username.ToLower();
						switch ((OnTablePosition)e.Position)
						{
							case OnTablePosition.Nord:
								if (match.NordPlayer != null)
									if (match.NordPlayer.Username.ToLower() == uname)
										playerFounded = true;
								break;
							case OnTablePosition.Est:
								if (match.EstPlayer != null)
									if (match.EstPlayer.Username.ToLower() == uname)
										playerFounded = true;
								break;
							case OnTablePosition.Sud:
								if (match.SudPlayer != null)
									if (match.SudPlayer.Username.ToLower() == uname)
										playerFounded = true;
								break;
							case OnTablePosition.Ovest:
								if (match.OvestPlayer != null)
									if (match.OvestPlayer.Username.ToLower() == uname)
										playerFounded = true;
								break;
							default:
								break;
						}

						if (playerFounded)
						{
							this.logger.Warn("PLAYER EXIST IN LOST MATCH : " + e.Username);
							if (match.abandonedPlayers.ContainsKey(e.Username.ToLower())) this.logger.Warn("PLAYER EXIST ABANONEDPLAYERS ON LEAVEDMATCH : " + e.Username);
							// The leavedUsers slot for the seat is set only once. A repeated leave
							// event for the same seat is only logged.
							if (!match.leavedUsers[e.Position])
							{
								this.logger.Warn("PLAYER SET LEAVEDUSERS ON LEAVEDMATCH : " + e.Username);
								match.leavedUsers[e.Position] = true;
							}
							else
								this.logger.Warn("PLAYER EXIST IN LEAVEDUSERS ON LEAVEDMATCH : " + e.Username);
						}
						else
						{
							this.logger.Warn("PLAYER NOT EXIST IN LEAVEDMATCH : " + e.Username);
						}
					}
				}

			}

			// Any exception from the directory lookup, the stats read or the send is logged and
			// swallowed, so the handler never throws back into the channel container.
			try
			{
				Guid pGuid = PlayersDirectory.GetPlayerId(e.Username);
				ServerPlayer leavedPlayer = (ServerPlayer)PlayersDirectory.GetPlayerById(pGuid);

				// A report is sent only when the stored stats text is non-blank. Server monitors
				// never receive it.
				string InterruptedMatchMessage = LocalStats.RetrieveLocalStatsFromDB(e.Username);
				if (InterruptedMatchMessage.Trim() != string.Empty)
				{
					if (leavedPlayer.Role != UserRole.ServerMonitor)
					{
				
						Message message = new Message(MessageTypes.Document, GameProtocol.String.SendMatchInterruptedReport);
						message.DestinationId = pGuid;
						message.Body = InterruptedMatchMessage;
						leavedPlayer.SendMessage(message);
					}

				}
			}
			catch (Exception ex)
			{
				this.logger.Error(ex);
			}

		}

		#endregion

		#region ChannelContainer Message event handlers

		/// <summary>
		/// Gestisce i messaggi di tipo Command.
		/// </summary>
		/// <param name="sender">L'oggetto che ha scatenato l'evento.</param>
		/// <param name="e">I dati dell'evento.</param>
		protected void channelContainer_CommandMessageReceived(object sender, MessageEventArgs e)
		{
			IMessage message = e.Message;

			ProcessCommandMessage(message);
		}

		/// <summary>
		/// Gestisce i messaggi di tipo Document.
		/// </summary>
		/// <param name="sender">L'oggetto che ha scatenato l'evento.</param>
		/// <param name="e">I dati dell'evento.</param>
		protected void channelContainer_DocumentMessageReceived(object sender, MessageEventArgs e)
		{
			IMessage message = e.Message;

			ProcessDocumentMessage(message);
		}

		/// <summary>
		/// Gestisce i messaggi di tipo Event.
		/// </summary>
		/// <param name="sender">L'oggetto che ha scatenato l'evento.</param>
		/// <param name="e">I dati dell'evento.</param>
		protected void channelContainer_EventMessageReceived(object sender, MessageEventArgs e)
		{
			IMessage message = e.Message;

			ProcessEventMessage(message);
		}

		/// <summary>
		/// Gestisce i messaggi di tipo Error.
		/// </summary>
		/// <param name="sender">L'oggetto che ha scatenato l'evento.</param>
		/// <param name="e">I dati dell'evento.</param>
		protected void channelContainer_ErrorMessageReceived(object sender, MessageEventArgs e)
		{
			IMessage message = e.Message;

		}

		#endregion

		#region Message processing methods

		/// <summary>
		/// Processa i messaggi di tipo Event.
		/// </summary>
		/// <param name="eventMessage">Il messaggio di tipo Event da processare.</param>
		protected void ProcessEventMessage(IMessage eventMessage)
		{
			int msgCode = eventMessage.Code;
		}

		/// <summary>
		/// Processa i messaggi di tipo Command.
		/// </summary>
		/// <param name="commandMessage">Il messaggio di tipo Command da processare.</param>
		protected void ProcessCommandMessage(IMessage commandMessage)
		{
			try
			{
				Guid playerId = Guid.Empty;
				string playerStatus = string.Empty;
				IMessage responseMessage = null;

				StringBuilder messageBuilder = null;

				// Each answer is a Document whose CorrelationId is the request's MessageId and
				// whose destination is the sender. This lets the client match the answer to its
				// request. Unknown codes are ignored, and no answer is sent for them.
				int msgCode = commandMessage.Code;
				switch (msgCode)
				{
					// Channel ids that are not loaded are skipped, so an empty or fully unknown
					// list produces an empty body.
					case GameProtocol.String.QueryMatchChannelInfo:
						{
							List<Guid> matchChannelIds = null;
							GameProtocolMessageInterpreter.ParseCommandMessageQueryMatchChannelInfo(commandMessage, out matchChannelIds);

							responseMessage = new Message(MessageTypes.Document, GameProtocol.String.QueryMatchChannelInfo);
							responseMessage.ContainerId = this.channelContainer.UniqueId;
							responseMessage.CorrelationId = commandMessage.MessageId;
							responseMessage.DestinationId = commandMessage.SenderId;

							messageBuilder = new StringBuilder();
							foreach (Guid matchChannelId in matchChannelIds)
							{
								ServerMatchChannel matchChannel = (ServerMatchChannel)this.GetMatchChannelById(matchChannelId);
								if (matchChannel != null)
								{
									// One element per channel. The "N" format writes the guid as
									// 32 hex digits with no hyphens. The mc and pc attributes
									// carry the channel's match count and player count.
									messageBuilder.AppendFormat("<cid id=\"{0}\" mc=\"{1}\" pc=\"{2}\" />",
										matchChannel.MatchChannelId.ToString("N"),
										matchChannel.MatchChannelMatchCount,
										matchChannel.MatchChannelPlayerCount);
								}
							}
							responseMessage.Body = messageBuilder.ToString();

							this.channelContainer.SendMessage(responseMessage);
						}
						break;
					case GameProtocol.String.QueryPlayerProfiles:
						{
							List<Guid> playerIds = null;
							GameProtocolMessageInterpreter.ParseCommandMessageQueryPlayerProfiles(commandMessage, out playerIds);

							responseMessage = new Message(MessageTypes.Document, GameProtocol.String.QueryPlayerProfiles);
							responseMessage.ContainerId = this.channelContainer.UniqueId;
							responseMessage.CorrelationId = commandMessage.MessageId;
							responseMessage.DestinationId = commandMessage.SenderId;

							messageBuilder = new StringBuilder();
							// Players who are not connected are skipped. A connected player
							// without a profile is described with an empty ServerPlayerProfile and
							// the status ReadyToPlay.
							foreach (Guid playerId2 in playerIds)
							{
								ServerPlayer player = (ServerPlayer)this.GetPlayerById(playerId2);
								if (player != null)
								{
									ServerPlayerProfile profile = (ServerPlayerProfile)player.Profile;
									if (profile != null)
									{
										messageBuilder.AppendFormat(
											this.messageFactory.FormatUserProfile(playerId2, profile, player.PlayerMatchStatus));
									}
									else
									{
										profile = new ServerPlayerProfile();
										messageBuilder.AppendFormat(
											this.messageFactory.FormatUserProfile(playerId2, profile, PlayerMatchStatus.ReadyToPlay));
									}
								}
							}
							responseMessage.Body = messageBuilder.ToString();

							this.channelContainer.SendMessage(responseMessage);
						}
						break;
					case GameProtocol.String.ReadPlayerProfile:
						{
							GameProtocolMessageInterpreter.ParseCommandMessageReadProfile(commandMessage, out playerId);

							// When the player is not in the directory, no answer is sent, so the
							// client gets no response to its request.
							if (PlayersDirectory.ContainsPlayer(playerId))
							{
								ServerPlayer player = (ServerPlayer)this.GetPlayerById(playerId);
								ServerPlayerProfile profile = (ServerPlayerProfile)player.Profile;
								responseMessage = this.messageFactory.CreateResponseMessageReadProfile(commandMessage, playerId, profile, player.PlayerMatchStatus);

								this.channelContainer.SendMessage(responseMessage);
							}
						}
						break;
					case GameProtocol.String.GetPlayerFriendsList:
						{
							//Solo se il destinatario ï¿½ il player chiedente
							GameProtocolMessageInterpreter.ParseCommandMessageGetPlayerFriendsList(commandMessage, out playerId);
							// A request for another player's list is silently dropped. For server
							// monitors the list stays empty. Every other role is served by the
							// gateway that matches it.
							if (playerId == commandMessage.SenderId)
							{
								ServerPlayer player = (ServerPlayer)this.GetPlayerById(playerId);
								ArrayList friendsList = new ArrayList();
                                
								if (player.Role == UserRole.TresettePlayer)
								{
									friendsList = this.tresettePlayerDataGateway.GetUserFriendsList(player.PlayerID);
								}
								else if (player.Role != UserRole.ServerMonitor)
								{
									friendsList = this.playerDataGateway.GetUserFriendsList(player.Username);
                                }
								responseMessage = this.messageFactory.CreateResponseMessageGetPlayerFriendsList(commandMessage, friendsList);

								this.channelContainer.SendMessage(responseMessage);
							}
						}
						break;
					case GameProtocol.String.GetPlayerBlackList:
						{
							GameProtocolMessageInterpreter.ParseCommandMessageGetPlayerBlackList(commandMessage, out playerId);
							// Same rules as the friends list: only the requester's own list is
							// served, and it is chosen by role.
							if (playerId == commandMessage.SenderId)
							{
								ServerPlayer player = (ServerPlayer)this.GetPlayerById(playerId);
								ArrayList blackList = new ArrayList();

								if (player.Role == UserRole.TresettePlayer)
								{
									blackList = this.tresettePlayerDataGateway.GetUserBlackList(player.PlayerID);
								}
								else if (player.Role != UserRole.ServerMonitor)
								{
									blackList = this.playerDataGateway.GetUserBlackList(player.Username);
                                }
								responseMessage = this.messageFactory.CreateResponseMessageGetPlayerBlackList(commandMessage, blackList);

								this.channelContainer.SendMessage(responseMessage);
							}
						}
						break;

					case GameProtocol.String.GetSponsorsList:
						{
							// This is the only place the cached sponsors list is filled. Later
							// changes in the database are not seen while this container lives.
							if (this.sponsorsList == null)
								this.sponsorsList = this.playerDataGateway.GetSponsorsList();
							responseMessage = this.messageFactory.CreateResponseMessageGetSponsorsList(commandMessage, this.sponsorsList);
							this.channelContainer.SendMessage(responseMessage);
						}
						break;

					default:
						break;
				}
			}
			catch (Exception ex)
			{
				// The frame at index 0 is where the exception was thrown. Its file line and column
				// are 0 when no debug symbols are available.
				StackTrace st = new StackTrace(ex, true);
                this.logger.Warn("------------> ERRORE PROCESS COMMAND :" + ex.Message);
				this.logger.Warn(st.GetFrame(0).GetMethod().Name);
                this.logger.Warn("Line: " + st.GetFrame(0).GetFileLineNumber());
                this.logger.Warn("Column: " + st.GetFrame(0).GetFileColumnNumber());
			}
		}

		/// <summary>
		/// Processa i messaggi di tipo Document.
		/// </summary>
		/// <param name="documentMessage">Il messaggio di tipo Document da processare.</param>
		protected void ProcessDocumentMessage(IMessage documentMessage)
		{
			Guid playerId = Guid.Empty;
			string playerStatus = string.Empty;

			int msgCode = documentMessage.Code;
			switch (msgCode)
			{
				// A chat message from a sender who is not in the player directory is dropped. A
				// message from a known sender is relayed unchanged to everyone, and then
				// ChatMessageReceived is raised with the sender's id and name.
				case GameProtocol.String.ChatMessage:
					{
						IPlayer player = GetPlayerById(documentMessage.SenderId);
						if (player != null)
						{
							this.channelContainer.SendMessageToAll(documentMessage);

							ChatMessageEventArgs ce = new ChatMessageEventArgs(player.PlayerId, player.Username, documentMessage.Body);
							OnChatMessageReceived(ce);
						}
					}
					break;
				default:
					break;
			}
		}
		#endregion

		#endregion

		#region .ctor
		/// <summary>
		/// Costruttore predefinito.
		/// </summary>
		public ServerMatchChannelContainer()
			: base()
		{
			// The container has to exist before the subscriptions below. The base constructor has
			// already run, so matchChannels is assumed to be set up by then.
			this.channelContainer = new ServerChannelContainer();
			this.logger = LogManager.GetLogger(this.GetType());

			// Every container event this class reacts to is wired here, and only here.
			this.channelContainer.ChannelCreated += new ChannelEventHandler(channelContainer_ChannelCreated);
			this.channelContainer.ChannelDestroyed += new ChannelEventHandler(channelContainer_ChannelDestroyed);

			this.channelContainer.UserConnecting += new UserEventHandler(channelContainer_UserConnecting);
			this.channelContainer.UserConnected += new UserEventHandler(channelContainer_UserConnected);
			this.channelContainer.UserDisconnected += new UserEventHandler(channelContainer_UserDisconnected);

			this.channelContainer.DocumentMessageReceived += new MessageEventHandler(channelContainer_DocumentMessageReceived);
			this.channelContainer.CommandMessageReceived += new MessageEventHandler(channelContainer_CommandMessageReceived);
			this.channelContainer.EventMessageReceived += new MessageEventHandler(channelContainer_EventMessageReceived);
			this.channelContainer.ErrorMessageReceived += new MessageEventHandler(channelContainer_ErrorMessageReceived);

			this.channelContainer.LeavedMatch += new LeavedMatchEventHandler(channelContainer_LeavedMatch);
            this.channelContainer.GetTorneoStatus += new TorneoStatusEventHandler(channelContainer_GetTorneoStatusAndStart);
            this.channelContainer.TorneoEliminaAssentiHandler += new TorneoStatusEventHandler(channelContainer_TorneoEliminaAssenti); 
			this.playerDataGateway = new PlayerDataGateway();
			this.tresettePlayerDataGateway = new TresettePlayerDataGateway();
		}
		#endregion

		#region implemented methods


		#region MatchChannelContainer implemented methodss

		/// <summary>
		/// Inizializza il contenitore.
		/// </summary>
		public override void Initialize()
		{
			// Starts the underlying container. The handlers are already attached by the
			// constructor at this point.
			this.channelContainer.Initialize();
		}

		/// <summary>
		/// Distrugge il contenitore.
		/// </summary>
		public override void Destroy()
		{
			// The local registries are emptied before the container is destroyed.
			PlayersDirectory.ClearPlayers();
			this.matchChannels.ClearMatchChannels();

			this.channelContainer.Destroy();
		}


		/// <summary>
		/// Crea o recupera i channel di match di default gestiti dal contenitore.
		/// </summary>
		public override void CreateDefaultChannels()
		{
			// Creates the five named default channels. Each call returns the new id, and the
			// matching entry in matchChannels is added by channelContainer_ChannelCreated.
			this.CreateMatchChannel("Azzurra");
			this.CreateMatchChannel("Rossa");
			this.CreateMatchChannel("Gialla");
			this.CreateMatchChannel("Rosa");
			this.CreateMatchChannel("Verde");
		}



		/// <summary>
		/// Connette un player.
		/// </summary>
		/// <param name="playerId">Il Guid del player da connettere.</param>
		public override void Connect(Guid playerId)
		{
			LoginUserStatus status = this.ValidateUser("", "");
			if (status == LoginUserStatus.Success)
				this.channelContainer.Connect(playerId);
		}

		/// <summary>
		/// Connette un player.
		/// </summary>
		/// <param name="playerId">Il Guid del player da connettere.</param>
		/// <param name="username">Lo username del player da connettere.</param>
		public override void Connect(Guid playerId, string username)
		{
			LoginUserStatus status = this.ValidateUser(username, "");
			if (status == LoginUserStatus.Success)
				this.channelContainer.Connect(playerId, username);
		}

		/// <summary>
		/// Connette un player.
		/// </summary>
		/// <param name="playerId">Il Guid del player da connettere.</param>
		/// <param name="username">Lo username del player da connettere.</param>
		/// <param name="password">La password del player da connettere.</param>
		/// <param name="isValidated">Valore che indica se l'utenza ï¿½ valida e confermata.</param>
		public override void Connect(Guid playerId, string username, string password, out bool isValidated)
		{
			// Only validates the credentials and reports the result. Unlike the other overloads,
			// it does not connect through the channel container.
			LoginUserStatus status = this.ValidateUser(username, password);
			if (status == LoginUserStatus.Success)
				isValidated = true;
			else
				isValidated = false;
		}


		public void Connect(Guid playerId, string username, string password, out LoginUserStatus loginStatus)
		{
			// Validates the credentials and returns the full status without connecting.
			// channelContainer_UserConnecting uses this overload and passes the serial as the
			// password.
			loginStatus = this.ValidateUser(username, password);
		}


		public LoginUserStatus ConnectTrial(string email, string serial, string username, out bool isValidated)
		{
			// Trial responses other than OK, Banned, PermanentBanned and Expired leave the status
			// at UnknownError. Both ban kinds map to Banned.
			LoginUserStatus _status = LoginUserStatus.UnknownError;
			string userid = "";
			PlayerDataGateway.TrialConnectResponse _tcr = PlayerDataGateway.ValidateTrial(serial, email, username, out userid);

			if (_tcr == PlayerDataGateway.TrialConnectResponse.OK)
			{
				_status = LoginUserStatus.Success;
			}
			else if (_tcr == PlayerDataGateway.TrialConnectResponse.Banned ||
				_tcr == PlayerDataGateway.TrialConnectResponse.PermanentBanned)
			{
				_status = LoginUserStatus.Banned;
			}
			else if (_tcr == PlayerDataGateway.TrialConnectResponse.Expired)
			{
				_status = LoginUserStatus.Expired;
			}

			// isValidated is true only when the status is Success.
			if (_status == LoginUserStatus.Success)
			{
				isValidated = true;
				return _status;
			}
			else
				isValidated = false;

			return _status;

		}




		/// <summary>
		/// Disconnette un player.
		/// </summary>
		/// <param name="playerId">Il Guid del player da disconnettere.</param>
		public override void Disconnect(Guid playerId)
		{
			this.channelContainer.Disconnect(playerId);
		}


		/// <summary>
		/// Restituisce un valore che indica se il player ï¿½ connesso o meno.
		/// </summary>
		/// <param name="playerId">Il Guid del player da verificare.</param>
		/// <returns>Un valore che indica se il player ï¿½ connesso o meno.</returns>
		public override bool IsPlayerConnected(Guid playerId)
		{
			// Connection state means presence in the shared player directory, not a check with the
			// channel container.
			return PlayersDirectory.ContainsPlayer(playerId);
		}

		/// <summary>
		/// Crea un channel a partire dal nome.
		/// </summary>
		/// <param name="channelName">Il nome da assegnare al channel.</param>
		/// <returns>Il Guid del channel creato.</returns>
		public override Guid CreateMatchChannel(string channelName)
		{
			// The id comes straight from the channel container. The match channel wrapper is
			// registered separately, when ChannelCreated is handled.
			Guid matchChannelId = this.channelContainer.CreateChannel(channelName);
			return matchChannelId;
		}

		/// <summary>
		/// Distrugge un channel con il Guid specificato.
		/// </summary>
		/// <param name="channelId">Il Guid del channel da distruggere.</param>
		public override void DestroyMatchChannel(Guid channelId)
		{
			this.channelContainer.DestroyChannel(channelId);
		}


		/// <summary>
		/// Restituisce la collection dei channel gestiti dal contenitore.
		/// </summary>
		/// <returns>La collection dei player gestiti dal contenitore.</returns>
		public override MatchChannelCollection GetMatchChannels()
		{
			// Returns the live collection itself, so callers see later additions and removals.
			return this.matchChannels;
		}

		/// <summary>
		/// Restituisce un match channel con il Guid specificato.
		/// </summary>
		/// <param name="channelId">Il Guid del player da restituire.</param>
		/// <returns>Il match channel con il Guid specificato.</returns>
		public override IMatchChannel GetMatchChannelById(Guid channelId)
		{
			// Looks only at the wrappers registered by the ChannelCreated handler.
			IMatchChannel matchChannel = this.matchChannels.GetMatchChannelById(channelId);
			return matchChannel;
		}

		/// <summary>
		/// Restituisce il Guid del channel cone il nome specificato.
		/// </summary>
		/// <param name="username">Il nome del channel da verificare.</param>
		/// <returns>Il Guid del channel con il nome specificato.</returns>
		public override Guid GetMatchChannelId(string matchChannelName)
		{
			return this.matchChannels.GetMatchChannelId(matchChannelName);
		}

		#endregion

		#region PlayersDirectory implemented methods

		/// <summary>
		/// Restituisce la collection dei player gestiti dal contenitore.
		/// </summary>
		/// <returns>La collection dei player gestiti dal contenitore.</returns>
		public override PlayersCollection GetPlayers()
		{
			// Players live in the shared PlayersDirectory, not in a collection owned by this
			// container.
			return PlayersDirectory.GetPlayers();
		}

		/// <summary>
		/// Restituisce un player con il Guid specificato.
		/// </summary>
		/// <param name="playerId">Il Guid del player da restituire.</param>
		/// <returns>Il player con il Guid specificato.</returns>
		public override IPlayer GetPlayerById(Guid playerId)
		{
			IPlayer player = PlayersDirectory.GetPlayerById(playerId);
			return player;
		}

		/// <summary>
		/// Restituisce il Guid del player cone lo username specificato.
		/// </summary>
		/// <param name="username">Lo username del player da verificare.</param>
		/// <returns>Il Guid del player con lo username specificato.</returns>
		public override Guid GetPlayerId(string username)
		{
			return PlayersDirectory.GetPlayerId(username);
		}

		/// <summary>
		/// Restituisce un player con il nome utente specificato.
		/// </summary>
		/// <param name="username">Il nome utente del player da restituire.</param>
		/// <returns>Il player con il nome utente specificato.</returns>
		public override IPlayer GetPlayerByUsername(string username)
		{
			IPlayer player = null;
			// A two-step lookup: username to id, then id to player.
			Guid playerId = PlayersDirectory.GetPlayerId(username);
			player = PlayersDirectory.GetPlayerById(playerId);
			return player;
		}

		#endregion

		/// <summary>
		/// Invia un messaggio di chat a tutti i player.
		/// </summary>
		/// <param name="message">Il testo del messaggio.</param>
		public override void SendChatMessage(string message)
		{
			// Builds a Document with the ChatMessage code and no destination, and broadcasts it to
			// every connected user.
			Message chatMessage = new Message(MessageTypes.Document, GameProtocol.String.ChatMessage);
			chatMessage.Body = message;
			this.channelContainer.SendMessageToAll(chatMessage);
		}

		/// <summary>
		/// Invia un messaggio a tutti i player.
		/// </summary>
		/// <param name="message">Il messaggio da inviare.</param>
		public void SendMessageToAll(IMessage message)
		{
			this.channelContainer.SendMessageToAll(message);
		}

		/// <summary>
		/// Invia un messaggio al Player con Guid specificato.
		/// </summary>
		/// <param name="message">Il messaggio da inviare.</param>
		public void SendMessage(IMessage message)
		{
			this.channelContainer.SendMessage(message);
		}

		#endregion

		#region private methods
		private LoginUserStatus ValidateUser(string username, string password)
		{
			// A user counts as valid only with both a username and a password. If either is empty,
			// the result is InvalidCredentials without calling Membership.
			LoginUserStatus status = LoginUserStatus.InvalidCredentials;

			bool membershipValidated = false;
			if (username.Length > 0 && password.Length > 0)
			{
				//Nel caso del server con serial il vero userid ï¿½ in realtï¿½ uid$username
				//per risolvere questo problema metterï¿½ la membership della app.config
				//con cancelOnValidateFailed=false
				membershipValidated = Membership.ValidateUser(username, password);
			}

			if (membershipValidated)
			{
				// The profile's account status decides the result: Approved gives Success, and any
				// other status gives ProfileNotApproved.
				ServerPlayerProfile profile = (ServerPlayerProfile)ServerPlayerProfile.Create(username);
				status = profile.UserAccountStatus == UserAccountStatus.Approved ?
					LoginUserStatus.Success : LoginUserStatus.ProfileNotApproved;

				// Expired overrides the approval check, so an expired account reports Expired and
				// not ProfileNotApproved.
				if (profile.UserAccountStatus == UserAccountStatus.Expired)
					status = LoginUserStatus.Expired;
			}
			else
			{
				status = LoginUserStatus.InvalidCredentials;
			}

			return status;
		}
        #endregion

        #region Torneo
        protected void channelContainer_GetTorneoStatusAndStart(object sender, TorneoStatusEventArgs e)
        {
            // Reports the tournament state through e.Stato: -1 not found, 0 open, 5 any other
            // non-running state, 3 no turn or last turn concluded, 2 turn in progress, and 4 turn
            // blocked by missing players. When it starts a turn, Stato keeps the value 1 set for a
            // running tournament.
            int TorneoID = e.TorneoID;
            Torneo objTorneo = Torneo.GetItem(TorneoID);
            // An id of 0 or less means no tournament was found.
            if (objTorneo.TorneoID <= 0)
            {
                e.Stato = -1;
                e.TurnoID = 0;
                return;
            }
            else if(objTorneo.Stato == FenbeBex.Types.TorneoStato.Svolgimento)
            {
                // Only a running tournament goes on to the turn checks below. Every other branch
                // returns at once.
                e.TurnoID = 0;
                e.Stato = 1;
            }
            else if(objTorneo.Stato == FenbeBex.Types.TorneoStato.Aperto)
            {
                e.TurnoID = 0;
                e.Stato = 0;
                return;
            }
            else{
                e.Stato = 5;
                e.TurnoID = 0;
                return;
            }
            // The turns are ordered by TurnoID descending, so col[0] is always the newest turn.
            Collection<Turno> col = Turno.GetItems("TorneoID=" + e.TorneoID, "TurnoID Desc");
            if (col.Count == 0)
            {
                e.Stato = 3;
                return;
            }
            else if (col[0].TurnoConcluso == Turno.TurnoStato.Concluso)
            {
                e.Stato = 3;
                return;
            }
            else
            {
                // The tournament channel is found by the fixed name "Torneo".
                ServerMatchChannel TorneoMatch = ((ServerMatchChannel)matchChannels.GetMatchChannelById(matchChannels.GetMatchChannelId("Torneo")));
                // For a turn in progress, Metadata is the channel's elapsed turn time, a hyphen,
                // and the tournament's turn duration, for example "120-900".
                if (col[0].TurnoConcluso == Turno.TurnoStato.InCorso)
                {
                    e.Stato = 2;
                    e.TurnoID = col[0].TurnoID;
                    e.Metadata = TorneoMatch.turnoElapsedTime.ToString() + "-" + objTorneo.DurataTurno.ToString();
                    return;
                }
                else
                {

                    PlayersCollection PList = TorneoMatch.GetPlayers();
                    PlayersCollection NotPresentlist = new PlayersCollection();   
                    Collection<Partecipante> partecipantiCollection = Partecipante.GetItemsWithUsername("TorneoID=" + e.TorneoID, "TorneoID");
                    string notpresent = "";
                    bool presenceswitch = false;
                    // A participant missing from the tournament channel is listed as absent. If
                    // that participant is connected elsewhere, they get a trill message.
                    for (int i = 0; i < partecipantiCollection.Count; i++)
                    {
                        if (!PList.ContainsPlayer(partecipantiCollection[i].Username))
                        {
                            notpresent = notpresent + partecipantiCollection[i].Username + ",";
                            presenceswitch = true;
                            if (PlayersDirectory.ContainsPlayer(partecipantiCollection[i].Username))
                            {
                                ServerPlayer pt = (ServerPlayer)PlayersDirectory.GetPlayerById(PlayersDirectory.GetPlayerId(partecipantiCollection[i].Username));
                                pt.SendTrillMessage("HAI RICEVUTO UN TRILLO !!! IL TORNEO STA PER INIZIARE !!!");
                            }
                        }
                        else
                        {
                            ServerPlayer p = (ServerPlayer)PList.GetPlayerByUsername(partecipantiCollection[i].Username);
                            // Participants who are in the channel are collected here, so they can
                            // then be checked for seats in running matches.
                            NotPresentlist.AddPlayer(PList.GetPlayerByUsername(partecipantiCollection[i].Username));
                        }
                    }
                    // A present participant who is still seated in any match of the channel is
                    // also listed, so the turn waits for them as well. Example: with participants
                    // A, B and C, where A is not in the channel, B is seated in a match and C is
                    // free, the list becomes "A,B,".
                    if (NotPresentlist.Count > 0)
                    {
                        foreach (ServerPlayer psr in NotPresentlist.GetPlayers())
                        {
                            foreach (ServerMatch sm in TorneoMatch.GetMatches())
                            {
                                if (sm.IsPlayerInMatch(psr.PlayerId))
                                {
                                    notpresent = notpresent + psr.Username + ",";
                                    presenceswitch = true;
                                }
                            }
                        }
                    }
                    if (presenceswitch == true)
                    {
                        // The trailing comma is cut off before the chat text and the metadata are
                        // built. Continuing the example, Metadata becomes "A,B" with Stato 4.
                        string notPresentString = "Il turno non può iniziare perchè mancano " + notpresent.Substring(0, notpresent.Length - 1);
                        TorneoMatch.SendChatMessage(notPresentString);
                        e.Stato = 4;
                        e.TurnoID = col[0].TurnoID;
                        if (notpresent.Length > 0) e.Metadata = notpresent.Substring(0, notpresent.Length - 1);
                        else e.Metadata = notpresent;
                        return;
                    }
                    else
                    {
                        
                        // Starts the turn in the channel first, then stores InCorso on the newest
                        // turn, so the next status query returns 2.
                        TorneoMatch.StartTurno(e.TorneoID,  col[0].TurnoID);
                        col[0].TurnoConcluso = Turno.TurnoStato.InCorso;
                        col[0].Update(); 
                        return;
                    }
                }
            }
        }

        protected void channelContainer_TorneoEliminaAssenti(object sender, TorneoStatusEventArgs e)
        {
            int TorneoID = e.TorneoID;
            Torneo objTorneo = Torneo.GetItem(TorneoID);
            // When Start is false, this removes the absent participants. When it is true, the
            // absent participants are only notified. The tournament state checks run only when
            // Start is false.
            bool start = false;
            start = e.Start;

            if (!start)
            {
                // Same state codes as channelContainer_GetTorneoStatusAndStart. Only a running
                // tournament continues to the presence check.
                if (objTorneo.TorneoID <= 0)
                {
                    e.Stato = -1;
                    e.TurnoID = 0;
                    return;
                }
                else if (objTorneo.Stato == FenbeBex.Types.TorneoStato.Svolgimento)
                {
                    e.TurnoID = 0;
                    e.Stato = 1;
                }
                else if (objTorneo.Stato == FenbeBex.Types.TorneoStato.Aperto)
                {
                    e.TurnoID = 0;
                    e.Stato = 0;
                    return;
                }
                else
                {
                    e.Stato = 5;
                    e.TurnoID = 0;
                    return;
                }
            }

            ServerMatchChannel TorneoMatch = ((ServerMatchChannel)matchChannels.GetMatchChannelById(matchChannels.GetMatchChannelId("Torneo")));
            PlayersCollection PList = TorneoMatch.GetPlayers();
            PlayersCollection NotPresentlist = new PlayersCollection();
            Collection<Partecipante> partecipantiCollection = Partecipante.GetItemsWithUsername("TorneoID=" + e.TorneoID, "TorneoID");
            string notpresent = "";
            bool presenceswitch = false;
            // Absence here means only that the participant is not in the tournament channel. Being
            // seated in a match is not checked.
            for (int i = 0; i < partecipantiCollection.Count; i++)
            {
                if (!PList.ContainsPlayer(partecipantiCollection[i].Username))
                {
                    notpresent = notpresent + partecipantiCollection[i].Username + ",";
                    presenceswitch = true;
                    // Removal deletes the participant record by its PartecipanteID. With Start
                    // true, connected absent participants are only sent a trill.
                    if (!start)
                    {
                        Partecipante.Delete(partecipantiCollection[i].PartecipanteID);
                    }
                    else
                    {
                        if (PlayersDirectory.ContainsPlayer(partecipantiCollection[i].Username))
                        {
                            ServerPlayer pt = (ServerPlayer)PlayersDirectory.GetPlayerById(PlayersDirectory.GetPlayerId(partecipantiCollection[i].Username));
                            pt.SendTrillMessage("HAI RICEVUTO UN TRILLO !!! IL TORNEO STA PER INIZIARE !!!");
                        }
                    }
                }
                else
                {
                    ServerPlayer p = (ServerPlayer)PList.GetPlayerByUsername(partecipantiCollection[i].Username);
                    NotPresentlist.AddPlayer(PList.GetPlayerByUsername(partecipantiCollection[i].Username));
                }
            }
            // Stato is 4 whenever the presence check runs, whether or not anyone is absent.
            e.Stato = 4;
            
            if (presenceswitch == true)
            {
                // The trailing comma is dropped. Example: "A,B," becomes "A,B". The chat
                // announcement goes out only when participants were actually removed.
                string Message = "Utenti eliminati : " + notpresent.Substring(0, notpresent.Length - 1);
                if (!start) TorneoMatch.SendChatMessage(Message);
                if (notpresent.Length > 0) e.Metadata = notpresent.Substring(0, notpresent.Length - 1);
                else e.Metadata = notpresent;
                //cancella turno corrente e resetto lo stato del torneo per visualizzare data e ora
                Collection<Turno> colT = Turno.GetItems("TorneoID=" + TorneoID, "turnoid desc");

                // When removing, the newest turn is deleted, and the lookup is guarded so a
                // tournament with no turns is left alone.
                if (!start && colT.Count > 0)
                {
                    Turno.Delete(colT[0].TurnoID, TorneoID);
                }
                // The tournament is loaded again and set back to Aperto, so the next status query
                // reports 0.
                if (!start)
                {
                    Torneo objT = Torneo.GetItem(TorneoID);
                    objT.Stato = FenbeBex.Types.TorneoStato.Aperto;
                    objT.Update();
                }
                return;
            }
            else
            {

                // With no absent participants, Metadata carries a fixed notice and nothing is
                // deleted.
                e.Metadata = "Non ci sono utenti assenti .";
                
                return;
            }

        }
        
        private Guid GetPlayerGuid(string username, ServerMatchChannel TorneoMatch)
        {
            Guid pGuid;
            pGuid = TorneoMatch.GetPlayerId(username);
            return pGuid;
        }

        private void MatchCalls(Guid matchGuid, Guid playerGuid, OnTablePosition position)
        {
            //Invio messaggio
            Message msg = new Message(MessageTypes.Command, GameProtocol.String.CallToPartnersInd);
            msg.DestinationId = playerGuid;
            StringBuilder messageBuilder = new StringBuilder();
            messageBuilder.AppendFormat("<matchguid>{0}</matchguid>", matchGuid);
            messageBuilder.AppendFormat("<position>{0}</position>", (int)position);
            msg.Body = messageBuilder.ToString();
            this.channelContainer.SendMessage(msg);
        }
        #endregion
    }
}
