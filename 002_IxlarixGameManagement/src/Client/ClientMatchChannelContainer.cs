/*
 * Client-side match layer built on a communication-layer channel container. The constructor
 * subscribes to the container's user, channel and message events and translates them into this
 * class's player, match-channel, chat and data-updated events. While doing so it keeps the static
 * players directory and the match-channel cache in step. Connect, channel creation and
 * destruction, and chat are passed straight to the channel container. The query and social methods
 * send a command message, then block on ReceiveMessageByCorrelationId for the reply carrying the
 * request's message id, and parse that reply into counts, profiles or lists. Destroy clears both
 * caches before destroying the channel container.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;

using log4net;

using VelveMex.Debug;

namespace Ixlarix.GameManagement.Client
{
    public class ClientMatchChannelContainer : BaseMatchChannelContainer
    {
        #region Member Variables

        private ILog                                      logger;

        /// <summary>
        /// Created in the constructor, which attaches all of this class's handlers to it. Incoming
        /// traffic reaches this class only through those handlers.
        /// </summary>
        protected CommunicationLayer.Client.ClientChannelContainer channelContainer;

        public event PlayerEventHandler                   PlayerDataUpdated;

        #endregion Member Variables

        #region Public Properties

        public CommunicationLayer.Client.ClientChannelContainer  ChannelContainer
        {
            get { return channelContainer; }
            // Assigning another container here does not attach the constructor's handlers to it,
            // so that container's events are not translated by this class.
            set { channelContainer = value; }
        }

        public Ixlarix.GameManagement.Types.MatchChannelCollection MatchChannels   { get { return matchChannels; } }

        #endregion Public Properties

        #region Constructors + Initializer

        public    ClientMatchChannelContainer()
            : base()
        {
            channelContainer = new CommunicationLayer.Client.ClientChannelContainer();
            logger = LogManager.GetLogger(GetType());
            // The handlers are attached here, before Initialize calls channelContainer.Initialize,
            // so they are in place before the container is started.
            channelContainer.UserConnected += new CommunicationLayer.UserEventHandler(this.channelContainer_UserConnected);
            channelContainer.UserDisconnected += new CommunicationLayer.UserEventHandler(this.channelContainer_UserDisconnected);
            channelContainer.ChannelCreated += new CommunicationLayer.ChannelEventHandler(this.channelContainer_ChannelCreated);
            channelContainer.ChannelDestroyed += new CommunicationLayer.ChannelEventHandler(this.channelContainer_ChannelDestroyed);
            channelContainer.DocumentMessageReceived += new CommunicationLayer.MessageEventHandler(this.channelContainer_DocumentMessageReceived);
            channelContainer.CommandMessageReceived += new CommunicationLayer.MessageEventHandler(this.channelContainer_CommandMessageReceived);
            channelContainer.EventMessageReceived += new CommunicationLayer.MessageEventHandler(this.channelContainer_EventMessageReceived);
            channelContainer.ErrorMessageReceived += new CommunicationLayer.MessageEventHandler(this.channelContainer_ErrorMessageReceived);
        }

        #endregion Constructors + Initializer

        #region Event Handling

        /// <summary>
        /// Turns the channel event into match-channel args. Routing through the virtual
        /// OnMatchChannelCreated lets the override below build the cached wrapper before
        /// subscribers hear of it.
        /// </summary>
        protected void channelContainer_ChannelCreated(object sender, CommunicationLayer.ChannelEventArgs e)
        {
            MatchChannelEventArgs mcea = new MatchChannelEventArgs(e.ChannelId, e.ChannelName);
            OnMatchChannelCreated(mcea);
        }

        protected void channelContainer_ChannelDestroyed(object sender, CommunicationLayer.ChannelEventArgs e)
        {
            MatchChannelEventArgs mcea = new MatchChannelEventArgs(e.ChannelId, e.ChannelName);
            OnMatchChannelDestroyed(mcea);
        }

        protected void channelContainer_UserConnected(object sender, CommunicationLayer.UserEventArgs e)
        {
            // Profile data arrives in the user's metadata. When it parses, the args are filled
            // from it; otherwise subscribers get only the id, the name and the admin and observer
            // flags, with every other field at its default.
            PlayerEventArgs pea = new PlayerEventArgs(e.UserId, e.Username, e.IsAdmin, e.IsHiddenObserver);
            ClientPlayerProfile profile = null;
            bool profileFound = GameProtocolMessageInterpreter.ParseUserProfileData(e.UserMetadata, e.Username, out profile);
            if (profileFound)
            {
                pea.AvatarUrl       = profile.AvatarUrl;
                pea.Gender          = profile.Gender;
                pea.MatchStatus     = Ixlarix.GameManagement.Types.PlayerMatchStatus.NotSet;
                pea.Province        = profile.Province;
                pea.UserKey         = profile.ProviderUserKey;
                pea.Score           = profile.Score;
                pea.PlayedMatches   = profile.MatchPlayedCount;
                pea.AbandonedMatches= profile.AbandonCount;
                // Only Female selects the female level name; every other gender value gets the
                // male name.
                if (pea.Gender == Ixlarix.GameManagement.Types.Gender.Female)
                {
                    pea.LevelName   = profile.PlayerLevel.FemaleName;
                }
                else
                {
                    pea.LevelName   = profile.PlayerLevel.MaleName;
                }
            }
            // The overridden OnPlayerConnected builds the directory entry from these args, so
            // anything it should store must be set on the args before this call.
            OnPlayerConnected(pea);
        }

        protected void channelContainer_UserDisconnected(object sender, CommunicationLayer.UserEventArgs e)
        {
            // Only the id and name are needed, because the override removes the player by id.
            PlayerEventArgs pea = new PlayerEventArgs(e.UserId, e.Username);
            OnPlayerDisconnected(pea);
        }

        protected override void OnMatchChannelCreated(MatchChannelEventArgs e)
        {
            // The wrapper is built, initialised and added to the cache before base raises the
            // event, so a subscriber can already fetch it with GetMatchChannelById.
            CommunicationLayer.IChannel commChannel = channelContainer.GetChannelById(e.ChannelId);
            CommunicationLayer.Client.ClientChannel channel = (CommunicationLayer.Client.ClientChannel)commChannel;
            ClientMatchChannel matchChannel = new ClientMatchChannel(channel, this);
            matchChannel.Initialize();
            matchChannels.AddMatchChannel(matchChannel);
            base.OnMatchChannelCreated(e);
        }

        protected override void OnMatchChannelDestroyed(MatchChannelEventArgs e)
        {
            // The wrapper is fetched before it is removed so it can still be destroyed afterwards.
            // Subscribers are told last, when the channel is already gone from the cache.
            IMatchChannel matchChannel = matchChannels.GetMatchChannelById(e.ChannelId);
            matchChannels.RemoveMatchChannel(e.ChannelId);
            matchChannel.Destroy();
            base.OnMatchChannelDestroyed(e);
        }

        protected override void OnPlayerConnected(PlayerEventArgs e)
        {
            // A repeated connect for an id that is already in the directory is dropped entirely:
            // no player is built and no PlayerConnected event is raised.
            if (!Ixlarix.GameManagement.Types.PlayersDirectory.ContainsPlayer(e.UserId))
            {
                CommunicationLayer.IUser user = channelContainer.GetUserById(e.UserId);
                CommunicationLayer.Client.ClientUser userClient = (CommunicationLayer.Client.ClientUser)user;
                ClientPlayer player = new ClientPlayer(userClient);
                // PlayerID holds the provider user key, while the profile keeps both the channel
                // user id and that key.
                player.PlayerID = e.UserKey;
                player.Profile = new ClientPlayerProfile(e.UserId, e.Username, e.UserKey, e.Gender, e.Score, e.AvatarUrl);
                ((ClientPlayerProfile)player.Profile).MatchPlayedCount = e.PlayedMatches;
                ((ClientPlayerProfile)player.Profile).Province = e.Province;
                ((ClientPlayerProfile)player.Profile).AbandonCount = e.AbandonedMatches;
                // The admin and observer flags come from the channel user object, not from the
                // args. The args carry only the level name already chosen by gender, so the
                // following lines store it as both the male and the female name.
                player.IsAdmin = user.IsAdmin;
                player.IsHiddenObserver = user.IsHiddenObserver;
                ((ClientPlayerProfile)player.Profile).PlayerLevel = new Ixlarix.GameManagement.Types.Level();
                ((ClientPlayerProfile)player.Profile).PlayerLevel.MaleName = e.LevelName;
                ((ClientPlayerProfile)player.Profile).PlayerLevel.FemaleName = e.LevelName;
                // The player is in the directory before subscribers are notified, so handlers can
                // already look it up by id.
                Ixlarix.GameManagement.Types.PlayersDirectory.AddPlayer(player);

                base.OnPlayerConnected(e);
            }
        }

        protected override void OnPlayerDisconnected(PlayerEventArgs e)
        {
            // A disconnect for an id not in the directory raises no event, which also means a
            // second disconnect for the same player is silent.
            if (Ixlarix.GameManagement.Types.PlayersDirectory.ContainsPlayer(e.UserId))
            {
                Ixlarix.GameManagement.Types.PlayersDirectory.RemovePlayer(e.UserId);
                base.OnPlayerDisconnected(e);
            }
        }

        protected void channelContainer_CommandMessageReceived(object sender, CommunicationLayer.MessageEventArgs e)
        {
            CommunicationLayer.IMessage commandMessage = e.Message;
            ProcessCommandMessage(commandMessage);
        }

        protected void channelContainer_DocumentMessageReceived(object sender, CommunicationLayer.MessageEventArgs e)
        {
            CommunicationLayer.IMessage documentMessage = e.Message;
            ProcessDocumentMessage(documentMessage);
        }

        protected void channelContainer_EventMessageReceived(object sender, CommunicationLayer.MessageEventArgs e)
        {
            CommunicationLayer.IMessage eventMessage = e.Message;
            ProcessEventMessage(eventMessage);
        }

        protected void channelContainer_ErrorMessageReceived(object sender, CommunicationLayer.MessageEventArgs e)
        {
            CommunicationLayer.IMessage errorMessage = e.Message;
        }

        /// <summary>
        /// Handles server event messages. Only the player-data-updated code is acted on; every
        /// other code is ignored.
        /// </summary>
        protected void ProcessEventMessage(CommunicationLayer.IMessage eventMessage)
        {
            int eventCode = eventMessage.Code;
            Guid receiver = Guid.Empty;
            String description = string.Empty;
            int score = 0;
            int matchesPlayed = 0;
            int matchesAbandoned = 0;
            Ixlarix.GameManagement.Types.PlayerPersonalStatus status = Ixlarix.GameManagement.Types.PlayerPersonalStatus.NotSet;
            Ixlarix.GameManagement.Types.PlayerMatchStatus matchStatus = Ixlarix.GameManagement.Types.PlayerMatchStatus.NotSet;

            switch ((CommunicationLayer.EventDataUpdated)eventCode)
            {
                case CommunicationLayer.EventDataUpdated.PlayerDataUpdated:
                    // The parser fills only the receiver, the score and the two match counts. The
                    // personal and match statuses keep the NotSet values set above and are written
                    // to the player and the args as such.
                    GameProtocolMessageInterpreter.ParseEventMessagePlayerDataUpdated(eventMessage, out receiver, out score, out matchesPlayed, out matchesAbandoned);
                    ClientPlayer player = (ClientPlayer)GetPlayerById(receiver);
                    // Updates for players missing from the directory are ignored, so
                    // PlayerDataUpdated fires only for known players.
                    if (player != null)
                    {
                        ClientPlayerProfile profile = (ClientPlayerProfile)player.Profile;
                        // A player without a profile still gets its statuses set and the event
                        // raised; only the counters are skipped.
                        if (profile != null)
                        {
                            profile.MatchPlayedCount = matchesPlayed;
                            profile.AbandonCount = matchesAbandoned;
                            profile.Score = score;
                        }
                        player.PlayerMatchStatus = matchStatus;
                        player.PlayerStatus = status;
                        PlayerEventArgs pea = new PlayerEventArgs(receiver, player.Username, score, matchesPlayed, matchesAbandoned, player.IsAdmin, player.IsHiddenObserver);
                        pea.PersonalStatus = status;
                        pea.MatchStatus = matchStatus;
                        pea.IsAdmin = player.IsAdmin;
                        pea.IsHiddenObserver = player.IsHiddenObserver;
                        OnPlayerDataUpdated(pea);
                    }
                    break;
                default:
                    break;
            }
        }

        protected void ProcessCommandMessage(CommunicationLayer.IMessage commandMessage)
        {
            Guid receiver = Guid.Empty;
            int actionId = commandMessage.Code;
        }

        /// <summary>
        /// Handles incoming document messages. The chat action code is the only one handled.
        /// </summary>
        protected void ProcessDocumentMessage(CommunicationLayer.IMessage documentMessage)
        {
            Guid receiver = Guid.Empty;
            String username = string.Empty;
            int actionId = documentMessage.Code;
            IPlayer player;
            ChatMessageEventArgs cea;

            switch ((CommunicationLayer.CommProtocolActionCodes)actionId)
            {
                case CommunicationLayer.CommProtocolActionCodes.RequestSendChatMessage:
                    // Chat from a sender missing from the players directory is dropped without an
                    // event, so the directory must hold the sender for ChatMessageReceived to
                    // fire.
                    player = GetPlayerById(documentMessage.SenderId);
                    if (player != null)
                    {
                        cea = new ChatMessageEventArgs(player.PlayerId, player.Username, documentMessage.Body);
                        OnChatMessageReceived(cea);
                    }
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Raised by ProcessEventMessage after the player's stored profile and statuses have been
        /// updated.
        /// </summary>
        protected void OnPlayerDataUpdated(PlayerEventArgs pea)
        {
            if (PlayerDataUpdated != null)
            {
                PlayerDataUpdated(this, pea);
            }
        }

        #endregion Event Handling

        #region Matching Methods

        /// <summary>
        /// Only starts the channel container. The cache and the directory fill later, from the
        /// container's events or from GetMatchChannels and GetPlayers.
        /// </summary>
        public override void Initialize()
        {
            channelContainer.Initialize();
        }

        public override void Destroy()
        {
            // The players directory is static, so clearing it here empties it for every other user
            // of the directory too and drops PlayersOnline to zero.
            Ixlarix.GameManagement.Types.PlayersDirectory.ClearPlayers();
            matchChannels.ClearMatchChannels();
            channelContainer.Destroy();
        }

        public override void CreateDefaultChannels()
        {
            throw new Exception("The method or operation is not implemented.");
        }

        public override void Connect(Guid playerId)
        {
            channelContainer.Connect(playerId);
        }

        public override void Connect(Guid playerId, String username)
        {
            channelContainer.Connect(playerId, username);
        }

        /// <summary>
        /// isValidated is true only when the channel container reports Success; the role it returns
        /// is discarded.
        /// </summary>
        public override void Connect(Guid playerId, String username, String password, out bool isValidated)
        {
            CommunicationLayer.CommProtocolStatusCodes status = CommunicationLayer.CommProtocolStatusCodes.Success;
            CommunicationLayer.UserRole role = CommunicationLayer.UserRole.NotSpecified;
            channelContainer.Connect(playerId, username, password, out status, out role);
            isValidated = (status == CommunicationLayer.CommProtocolStatusCodes.Success);
        }

        /// <summary>
        /// Gives callers the raw status and role instead of a yes/no result.
        /// </summary>
        public void Connect(Guid playerId, String username, String password, out CommunicationLayer.CommProtocolStatusCodes status, out CommunicationLayer.UserRole role)
        {
            status = CommunicationLayer.CommProtocolStatusCodes.BadRequest;
            channelContainer.Connect(playerId, username, password, out status, out role);
        }

        public override void Disconnect(Guid playerId)
        {
            channelContainer.Disconnect(playerId);
        }

        /// <summary>
        /// Only asks the channel container for a new channel. This method adds nothing to the cache
        /// itself; the cache changes when a ChannelCreated event arrives.
        /// </summary>
        public override Guid CreateMatchChannel(String channelName)
        {
            return channelContainer.CreateChannel(channelName);
        }

        public override void DestroyMatchChannel(Guid channelId)
        {
            channelContainer.DestroyChannel(channelId);
        }

        public override IMatchChannel GetMatchChannelById(Guid channelId)
        {
            // Reads only the local cache and makes no server call.
            IMatchChannel mc = matchChannels.GetMatchChannelById(channelId);
            return mc;
        }

        public override Guid GetMatchChannelId(String matchChannelName)
        {
            return matchChannels.GetMatchChannelId(matchChannelName);
        }

        /// <summary>
        /// Rebuilds the cache from scratch: every cached wrapper is dropped, and a new one is
        /// created for each channel the container lists now. Unlike in OnMatchChannelCreated, these
        /// wrappers are created without calling Initialize.
        /// </summary>
        public override Ixlarix.GameManagement.Types.MatchChannelCollection GetMatchChannels()
        {
            matchChannels.ClearMatchChannels();
            CommunicationLayer.ChannelCollection channels = channelContainer.GetChannels();
            foreach (CommunicationLayer.IChannel ch in channels)
            {
                ClientMatchChannel mc = new ClientMatchChannel((CommunicationLayer.Client.ClientChannel)ch, this);
                matchChannels.AddMatchChannel(mc);
            }

            return matchChannels;
        }

        /// <summary>
        /// Lookups read the static players directory, so they also see players added by anything
        /// else that uses it.
        /// </summary>
        public override IPlayer GetPlayerById(Guid playerId)
        {
            IPlayer toReturn = Ixlarix.GameManagement.Types.PlayersDirectory.GetPlayerById(playerId);
            return toReturn;
        }

        public override Guid GetPlayerId(String username)
        {
            return Ixlarix.GameManagement.Types.PlayersDirectory.GetPlayerId(username);
        }

        /// <summary>
        /// Resolves the name to an id in the directory, then fetches the player by that id.
        /// </summary>
        public override IPlayer GetPlayerByUsername(String username)
        {
            IPlayer player = null;
            Guid playerId = Ixlarix.GameManagement.Types.PlayersDirectory.GetPlayerId(username);
            player = Ixlarix.GameManagement.Types.PlayersDirectory.GetPlayerById(playerId);
            return player;
        }

        public override bool IsPlayerConnected(Guid playerId)
        {
            return Ixlarix.GameManagement.Types.PlayersDirectory.ContainsPlayer(playerId);
        }

        public bool IsPlayerConnected(String username)
        {
            return Ixlarix.GameManagement.Types.PlayersDirectory.ContainsPlayer(username);
        }

        /// <summary>
        /// Clears the static directory and refills it from the container's user list. Players
        /// created here carry only what the ClientPlayer constructor takes from the user, not the
        /// profile data OnPlayerConnected adds, until QueryPlayerProfiles or GetPlayerProfile sets
        /// a profile.
        /// </summary>
        public override Ixlarix.GameManagement.Types.PlayersCollection GetPlayers()
        {
            Ixlarix.GameManagement.Types.PlayersDirectory.ClearPlayers();
            CommunicationLayer.UserCollection users = channelContainer.GetUsers();
            // The user list is live: a connect event adds to it meanwhile, under this lock.
            lock (users.SyncRoot)
            foreach (CommunicationLayer.IUser us in users)
            {
                ClientPlayer matchPlayer = new ClientPlayer((CommunicationLayer.Client.ClientUser)us);
                Ixlarix.GameManagement.Types.PlayersDirectory.AddPlayer(matchPlayer);
            }

            return Ixlarix.GameManagement.Types.PlayersDirectory.GetPlayers();
        }

        public override void SendChatMessage(String message)
        {
            // Sent as a Document message with the chat action code, the same pair that
            // ProcessDocumentMessage recognises on incoming messages.
            CommunicationLayer.Message chatMessage = new CommunicationLayer.Message(CommunicationLayer.MessageTypes.Document, (int)CommunicationLayer.CommProtocolActionCodes.RequestSendChatMessage);
            chatMessage.Body = message;
            channelContainer.SendMessage(chatMessage);
        }

        /// <summary>
        /// Asks the server for the match and player counts of each channel, blocks until the
        /// correlated reply arrives, and stores the counts on the cached channel wrappers.
        /// </summary>
        public void QueryMatchChannelInfo(List<Guid> channelIds)
        {
            CommunicationLayer.Message queryCommandMessage = new CommunicationLayer.Message(CommunicationLayer.MessageTypes.Command, (int)CommunicationLayer.CommProtocolActionCodes.RequestQueryMatchCount);
            queryCommandMessage.ContainerId = channelContainer.UniqueId;
            StringBuilder body = new StringBuilder();
            foreach (Guid channelId in channelIds)
            {
                // Format N writes each id as 32 hex digits without hyphens, so two ids give two
                // <cid> elements back to back. An empty list still sends a message, with an empty
                // body.
                body.AppendFormat("<cid>{0}</cid>", channelId.ToString("N"));
            }
            queryCommandMessage.Body = body.ToString();
            channelContainer.SendMessage(queryCommandMessage);

            Guid channelId2;
            int matchesCount, playersCount;
            ClientMatchChannel mc;
            {
                System.Text.RegularExpressions.Regex regEx = new System.Text.RegularExpressions.Regex("<cid id=\"(?<channelId>[^\"]+)\" mc=\"(?<matchesCount>[^\"]+)\" pc=\"(?<playersCount>[^\"]+)\" />", System.Text.RegularExpressions.RegexOptions.Compiled | System.Text.RegularExpressions.RegexOptions.IgnoreCase);
                {
                    // Blocks until the message correlated with this request's MessageId is
                    // returned.
                    CommunicationLayer.IMessage responseMessage = channelContainer.ReceiveMessageByCorrelationId(queryCommandMessage.MessageId);
                    {
                        // Each reply element must carry the id, mc and pc attributes in that
                        // order. For example, <cid id="..." mc="3" pc="7" /> sets
                        // QueriedMatchCount to 3 and QueriedPlayersCount to 7 on that channel.
                        System.Text.RegularExpressions.MatchCollection matches = regEx.Matches(responseMessage.Body);
                        foreach (System.Text.RegularExpressions.Match match in matches)
                        {
                            channelId2 = new Guid(match.Groups["channelId"].Value);
                            // Convert.ToInt32 throws FormatException on a non-numeric value, and
                            // new Guid throws on a malformed id, which stops processing of the
                            // remaining elements.
                            matchesCount = Convert.ToInt32(match.Groups["matchesCount"].Value);
                            playersCount = Convert.ToInt32(match.Groups["playersCount"].Value);

                            mc = (ClientMatchChannel)GetMatchChannelById(channelId2);
                            // Ids that are not in the local cache are skipped.
                            if (mc != null)
                            {
                                mc.QueriedMatchCount = matchesCount;
                                mc.QueriedPlayersCount = playersCount;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Same send-and-wait pattern as QueryMatchChannelInfo, but for player profiles, with each
        /// id sent as an &lt;id&gt; element in N format.
        /// </summary>
        public void QueryPlayerProfiles(List<Guid> playerIds)
        {
            CommunicationLayer.Message queryCommandMessage = new CommunicationLayer.Message(CommunicationLayer.MessageTypes.Command, (int)CommunicationLayer.CommProtocolActionCodes.RequestQueryPlayerProfiles);
            queryCommandMessage.ContainerId = channelContainer.UniqueId;
            StringBuilder body = new StringBuilder();
            foreach (Guid playerId in playerIds)
            {
                body.AppendFormat("<id>{0}</id>", playerId.ToString("N"));
            }
            queryCommandMessage.Body = body.ToString();
            channelContainer.SendMessage(queryCommandMessage);

            ClientPlayerProfile profile;
            bool parseResult;
            ClientPlayer player;
            {
                CommunicationLayer.IMessage responseMessage = channelContainer.ReceiveMessageByCorrelationId(queryCommandMessage.MessageId);
                {
                    // The attributes must appear in exactly this order. pr, au and level may be
                    // empty while the others need at least one character, and an element that does
                    // not fit is skipped silently.
                    System.Text.RegularExpressions.Regex regEx = new System.Text.RegularExpressions.Regex("<pf id=\"(?<userId>[^\"]+)\" pk=\"(?<providerUserKey>[^\"]+)\" sc=\"(?<score>[^\"]+)\" pm=\"(?<playedMatches>[^\"]+)\" am=\"(?<abandonedMatches>[^\"]+)\" ge=\"(?<gender>[^\"]+)\" pr=\"(?<province>[^\"]*)\" au=\"(?<avatarUrl>[^\"]*)\" level=\"(?<levelname>[^\"]*)\" />", System.Text.RegularExpressions.RegexOptions.Compiled | System.Text.RegularExpressions.RegexOptions.IgnoreCase);
                    {
                        System.Text.RegularExpressions.MatchCollection matches = regEx.Matches(responseMessage.Body);
                        foreach (System.Text.RegularExpressions.Match match in matches)
                        {
                            // The whole matched element text is parsed by the same routine used
                            // for user metadata on connect. The username is passed empty and is
                            // copied from the directory entry below.
                            parseResult = GameProtocolMessageInterpreter.ParseUserProfileData(match.Value, string.Empty, out profile);
                            if (parseResult)
                            {
                                if (profile != null)
                                {
                                    player = (ClientPlayer)GetPlayerById(profile.UserId);
                                    if (player != null)
                                    {
                                        // The parsed profile replaces the player's previous
                                        // profile entirely; profiles for players missing from the
                                        // directory are discarded.
                                        player.Profile = profile;
                                        player.Profile.Username = player.Username;
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        #endregion

        #region Social Methods

        /// <summary>
        /// Returns null without a server call when the player is not in the directory. Otherwise it
        /// blocks for the reply and stores the parsed profile and its provider key on the player.
        /// </summary>
        public ClientPlayerProfile GetPlayerProfile(Guid playerId)
        {
            ClientPlayerProfile toReturn = null;
            if (Ixlarix.GameManagement.Types.PlayersDirectory.ContainsPlayer(playerId))
            {
                ClientPlayer player = (ClientPlayer)GetPlayerById(playerId);
                CommunicationLayer.IMessage profileMessage = messageFactory.CreateCommandMessageGetProfile(playerId);
                profileMessage.ContainerId = channelContainer.UniqueId;
                channelContainer.SendMessage(profileMessage);
                CommunicationLayer.IMessage responseMessage = channelContainer.ReceiveMessageByCorrelationId(profileMessage.MessageId);
                GameProtocolMessageInterpreter.ParseResponseMessageGetProfile(responseMessage, player.Username, out toReturn);
                player.PlayerID = toReturn.ProviderUserKey;
                player.Profile = toReturn;
            }
            return toReturn;
        }

        /// <summary>
        /// Returns null for players missing from the directory; otherwise it returns the ArrayList
        /// the interpreter parses from the server reply.
        /// </summary>
        public ArrayList GetPlayerFriendsList(Guid playerId)
        {
            ArrayList toReturn = null;
            if (Ixlarix.GameManagement.Types.PlayersDirectory.ContainsPlayer(playerId))
            {
                ClientPlayer player = (ClientPlayer)GetPlayerById(playerId);
                CommunicationLayer.IMessage friendsAndBlacklistMessage = messageFactory.CreateCommandMessageGetPlayerFriendsList(playerId);
                friendsAndBlacklistMessage.ContainerId = channelContainer.UniqueId;
                channelContainer.SendMessage(friendsAndBlacklistMessage);
                CommunicationLayer.IMessage responseMessage = channelContainer.ReceiveMessageByCorrelationId(friendsAndBlacklistMessage.MessageId);
                GameProtocolMessageInterpreter.ParseResponseMessageGetPlayerFriendsList(responseMessage, out toReturn);
            }
            return toReturn;
        }

        /// <summary>
        /// Unlike the friends and black-list calls, this one does not check the players directory
        /// first and always waits for a server reply.
        /// </summary>
        public List<Ixlarix.GameManagement.Types.Sponsor> GetSponsorsList(Guid userId)
        {
            List<Ixlarix.GameManagement.Types.Sponsor> toReturn = null;
            CommunicationLayer.IMessage sponsorsMessage = messageFactory.CreateCommandMessageGetSponsorsList(userId);
            sponsorsMessage.ContainerId = channelContainer.UniqueId;
            channelContainer.SendMessage(sponsorsMessage);
            CommunicationLayer.IMessage responseMessage = channelContainer.ReceiveMessageByCorrelationId(sponsorsMessage.MessageId);
            GameProtocolMessageInterpreter.ParseResponseMessageGetSponsorsList(responseMessage, out toReturn);
            return toReturn;
        }

        /// <summary>
        /// Same pattern as GetPlayerFriendsList: null for unknown players, otherwise a blocking
        /// request and a parsed reply.
        /// </summary>
        public ArrayList GetPlayerBlackList(Guid playerId)
        {
            ArrayList toReturn = null;
            if (Ixlarix.GameManagement.Types.PlayersDirectory.ContainsPlayer(playerId))
            {
                ClientPlayer player = (ClientPlayer)GetPlayerById(playerId);
                CommunicationLayer.IMessage blacklistMessage = messageFactory.CreateCommandMessageGetPlayerBlackList(playerId);
                blacklistMessage.ContainerId = channelContainer.UniqueId;
                channelContainer.SendMessage(blacklistMessage);
                CommunicationLayer.IMessage responseMessage = channelContainer.ReceiveMessageByCorrelationId(blacklistMessage.MessageId);
                GameProtocolMessageInterpreter.ParseResponseMessageGetPlayerBlackList(responseMessage, out toReturn);
            }
            return toReturn;
        }

        #endregion Social Methods
    }
}
