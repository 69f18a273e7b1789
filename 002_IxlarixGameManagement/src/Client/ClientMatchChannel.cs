/*
 * Keeps a client-side model of one game channel's matches and players in step with a
 * ClientChannel, and passes server traffic on as events. The constructor subscribes to the
 * channel's session, user and message events. Session creation and removal are parsed into
 * MatchEventArgs and handled by the overridden OnMatchCreated and OnMatchDestroyed, which add or
 * remove match objects in the inherited matches, tressetteMatches and scoponeMatches collections
 * before calling the base versions. Join and leave events maintain the inherited players list.
 * Query methods send a command message, read the reply correlated with it and parse its body with
 * regular expressions, while event messages are dispatched by code to OnMatchStatusUpdated,
 * UpdateTorneoStats or TorneoAddToMatch.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;
using System.Text.RegularExpressions;

using log4net;

using Ixlarix.CommunicationLayer;
using Ixlarix.CommunicationLayer.Client;

using Ixlarix.GameManagement.Types;

using Ixlarix.GameManagement.Scopone.Types;

using Ixlarix.GameManagement.Tressette.Types;


using System.Web;
using pelvibex;

namespace Ixlarix.GameManagement.Client
{
    public class ClientMatchChannel : BaseMatchChannel
    {
        /// <summary>
        /// Underlying communication channel. Its id and name become this match channel's id and
        /// name, its events drive the model, and Destroy destroys it.
        /// </summary>
        protected ClientChannel channel;

        // INSTRUMENTATION
        private ILog logger;

        /// <summary>
        /// Reset to 0 in the constructor and otherwise changed only through QueriedMatchCount, so
        /// its value is whatever callers store.
        /// </summary>
        private Int32 queriedMatchCount = 0;
        /// <summary>
        /// Reset to 0 in the constructor and otherwise changed only through QueriedPlayersCount.
        /// </summary>
        private Int32 queriedPlayersCount = 0;

        // Torneo Event
        public delegate void UpdateTorneoStatsEventHandler(object sender, string statsModelData);
        /// <summary>
        /// Raised from ProcessEventMessage with the decompressed body of an UpdateTorneoStats event
        /// message.
        /// </summary>
        public event UpdateTorneoStatsEventHandler UpdateTorneoStats;

        // Torneo Event
        public delegate void TorneoAddToMatchEventHandler(object sender, LeavedMatchEventArgs e);
        /// <summary>
        /// Raised from ProcessEventMessage with the match Guid and seat parsed from a
        /// TorneoAddToMatch event message.
        /// </summary>
        public event TorneoAddToMatchEventHandler TorneoAddToMatch;

        /// <summary>
        /// The constructor stores a ClientMatchChannelContainer in the base field, so this cast
        /// succeeds for instances built here.
        /// </summary>
        public ClientMatchChannelContainer ParentContainer
        {
            get {
                return (ClientMatchChannelContainer)parentMatchChannelContainer;
            }
        }

        public Int32 QueriedMatchCount
        {
            get {
                return queriedMatchCount;
            }
            set{
                queriedMatchCount = value;
            }
        }

        public Int32 QueriedPlayersCount
        {
            get {
                return queriedPlayersCount;
            }
            set {
                queriedPlayersCount = value;
            }
        }

        /// <summary>
        /// The handlers are attached before the logger is created, and the channel is kept for the
        /// whole lifetime of this object.
        /// </summary>
        public ClientMatchChannel(ClientChannel channel, ClientMatchChannelContainer parentContainer)
        {
            this.channel = channel;

            // The channel name is later compared lower-cased against "tressette" and "scopone" to
            // pick a match collection, so a channel named "Tressette" takes the Tressette paths.
            matchChannelId = channel.ChannelId;
            matchChannelName = channel.ChannelName;

            parentMatchChannelContainer = parentContainer;

            queriedPlayersCount = 0;
            queriedMatchCount = 0;

            // HOOK UP CHANNEL EVENTS...

            // Command Messages
            channel.CommandMessageReceived += new MessageEventHandler(channel_CommandMessageReceived);
            channel.DocumentMessageReceived += new MessageEventHandler(channel_DocumentMessageReceived);
            channel.EventMessageReceived += new MessageEventHandler(channel_EventMessageReceived);
            channel.ErrorMessageReceived += new MessageEventHandler(channel_ErrorMessageReceived);

            channel.UserJoinedChannel += new UserEventHandler(channel_UserJoinedChannel);
            channel.UserLeavedChannel += new UserEventHandler(channel_UserLeavedChannel);

            channel.SessionCreated += new SessionEventHandler(channel_SessionCreated);
            channel.SessionDestroyed += new SessionEventHandler(channel_SessionDestroyed);

            // Instrumentation
            logger = LogManager.GetLogger(GetType());
        }

        //
        // Event handlers...
        //

        protected void channel_UserJoinedChannel(object sender, UserEventArgs e)
        {
            // Routed through the overridden OnPlayerJoinedChannel, which records the user id
            // before the base handling runs.
            PlayerEventArgs playerEventArgs = new PlayerEventArgs(e.UserId, e.Username);
            OnPlayerJoinedChannel(playerEventArgs);
        }

        protected void channel_UserLeavedChannel(object sender, UserEventArgs e)
        {
            // Routed through the overridden OnPlayerLeavedChannel, which drops the user id before
            // the base handling runs.
            PlayerEventArgs playerEventArgs = new PlayerEventArgs(e.UserId, e.Username);
            OnPlayerLeavedChannel(playerEventArgs);
        }

        // Procesing messages recived from the server.
        protected void channel_SessionCreated(object sender, SessionEventArgs e)
        {
            // Read info...
            MatchType pMatchType = MatchType.NotSpecified;
            MatchSetType pMatchSetType = MatchSetType.NotSpecified;
            bool pAllowObservers = true;
            int pNumberOfSets = -1;
            int pTorneoID = 0;
            int pSfidaID = 0;
            int pDurataTurno = 120;
            int pTimeLessFourCards = 120;
            int pTimeLessTenCards = 120;
            int pTimeMoreTenCards = 120;
            int pTorneoTipologia = 0;
            GameIdType pGameId = GameIdType.Burraco;

            // Init...
            GameProtocolMessageInterpreter.ParseMatchMetadata(e.SessionMetadata,
                                                                out pMatchType, out pMatchSetType, out pAllowObservers,
                                                                    out pNumberOfSets, out pTorneoID, out pSfidaID, out pDurataTurno,
                                                                        out pTimeLessFourCards, out pTimeLessTenCards, out pTimeMoreTenCards,
                                                                            out pTorneoTipologia, out pGameId);

            // Arguments...
            MatchEventArgs matchEventArgs = new MatchEventArgs(e.SessionId, e.SessionName, pMatchType, pMatchSetType, pAllowObservers, pNumberOfSets);

            // Probably neede by the player...
            matchEventArgs.TorneoID = pTorneoID;
            // Values that the MatchEventArgs constructor doesn't take are copied onto its
            // properties, so OnMatchCreated can pass them on to the new match object.
            matchEventArgs.SfidaID = pSfidaID;
            matchEventArgs.DurataTurno = pDurataTurno;
            matchEventArgs.TimeLessFourCards = pTimeLessFourCards;
            matchEventArgs.TimeLessTenCards = pTimeLessTenCards;
            matchEventArgs.TimeMoreTenCards = pTimeMoreTenCards;
            matchEventArgs.TorneoTipologia = pTorneoTipologia;
            matchEventArgs.GameId = pGameId;

            // Calls the override below, which builds the match object from these arguments.
            OnMatchCreated(matchEventArgs);
        }

        protected void channel_SessionDestroyed(object sender, SessionEventArgs e)
        {
            MatchEventArgs matchEventArgs = new MatchEventArgs(e.SessionId, e.SessionName);
            OnMatchDestroyed(matchEventArgs);
        }

        //
        // Methods to maintain the Model...
        //

        protected override void OnMatchCreated(MatchEventArgs e)
        {
            // The session id doubles as the match id, so the session that raised SessionCreated is
            // fetched from the channel and cast to ClientSession for the match wrapper.
            ClientSession matchSessionChannel = (ClientSession)channel.GetSessionById(e.MatchId);

            // Creation is routed by the game id parsed from the session metadata: Tressette goes
            // to tressetteMatches, Scopone to scoponeMatches, and any other id, such as Burraco,
            // to the general matches collection.
            if (e.GameId == GameIdType.Tressette)
            {
                // Searching for the index we must insert the new Match:
                TressetteClientMatch tressetteClientMatch = new TressetteClientMatch(matchSessionChannel, this);
                tressetteClientMatch.Initialize();

                tressetteClientMatch.MatchType = e.MatchType;
                tressetteClientMatch.SetMatchSetType(e.MatchSetType);

                tressetteClientMatch.TorneoID = e.TorneoID;
                tressetteClientMatch.SfidaID = e.SfidaID;
                tressetteClientMatch.DurataTurno = e.DurataTurno;
                tressetteClientMatch.TimeLessFourCards = e.TimeLessFourCards;
                tressetteClientMatch.TimeLessTenCards = e.TimeLessTenCards;
                tressetteClientMatch.TimeMoreTenCards = e.TimeMoreTenCards;

                tressetteMatches.AddMatch(tressetteClientMatch);
            }
            else if (e.GameId == GameIdType.Scopone)
            {
                // Searching for the index we must insert the new Match:
                ScoponeClientMatch scoponeClientMatch = new ScoponeClientMatch(matchSessionChannel, this);
                scoponeClientMatch.Initialize();

                scoponeClientMatch.MatchType = e.MatchType;
                scoponeClientMatch.SetMatchSetType(e.MatchSetType);

                scoponeClientMatch.TorneoID = e.TorneoID;
                scoponeClientMatch.SfidaID = e.SfidaID;
                scoponeClientMatch.DurataTurno = e.DurataTurno;
                scoponeClientMatch.TimeLessFourCards = e.TimeLessFourCards;
                scoponeClientMatch.TimeLessTenCards = e.TimeLessTenCards;
                scoponeClientMatch.TimeMoreTenCards = e.TimeMoreTenCards;

                scoponeMatches.AddMatch(scoponeClientMatch);
            }
            else
            {
                // Searching for the index we must insert the new Match:
                ClientMatch clientMatch = new ClientMatch(matchSessionChannel, this);
                clientMatch.Initialize();

                clientMatch.MatchType = e.MatchType;
                clientMatch.SetMatchSetType(e.MatchSetType);

                clientMatch.TorneoID = e.TorneoID;
                clientMatch.SfidaID = e.SfidaID;
                clientMatch.DurataTurno = e.DurataTurno;
                clientMatch.TimeLessFourCards = e.TimeLessFourCards;
                clientMatch.TimeLessTenCards = e.TimeLessTenCards;
                clientMatch.TimeMoreTenCards = e.TimeMoreTenCards;

                matches.AddMatch(clientMatch);
            }

            // The base handling runs only after the match is in its collection, so anything it
            // triggers can already look the match up by id.
            base.OnMatchCreated(e);
        }

        protected override void OnMatchDestroyed(MatchEventArgs e)
        {
            // Removal is routed by the channel name, while creation is routed by the game id in
            // the session metadata; a match missing from the channel's game collection is looked
            // up in the general list.
            if (matchChannelName.ToLower() == "tressette" && tressetteMatches.GetMatchById(e.MatchId) != null)
            {
                // Looked up a second time here; the condition above already showed the id is
                // present.
                TressetteIMatch tressetteClientMatch = tressetteMatches.GetMatchById(e.MatchId);

                // The match is fetched before it is removed so it can still be destroyed.
                tressetteMatches.RemoveMatch(e.MatchId);

                tressetteClientMatch.Destroy();
            }
            else if (matchChannelName.ToLower() == "scopone" && scoponeMatches.GetMatchById(e.MatchId) != null)
            {
                ScoponeIMatch scoponeClientMatch = scoponeMatches.GetMatchById(e.MatchId);

                // Removing the Match
                scoponeMatches.RemoveMatch(e.MatchId);

                scoponeClientMatch.Destroy();
            }
            else
            {
                // May be null when no collection holds the id; RemoveMatch is still called, and
                // Destroy is skipped.
                IMatch clientMatch = matches.GetMatchById(e.MatchId);

                // Removing the Match
                matches.RemoveMatch(e.MatchId);

                if (clientMatch != null)
                    clientMatch.Destroy();
            }

            // Runs for every removal, whether or not a local match object was found.
            base.OnMatchDestroyed(e);
        }

        /// <summary>
        /// Keeps players free of duplicate ids when a join is reported more than once.
        /// </summary>
        protected override void OnPlayerJoinedChannel(PlayerEventArgs e)
        {
            if (!players.Contains(e.UserId))
            {
                players.Add(e.UserId);
            }

            base.OnPlayerJoinedChannel(e);
        }

        /// <summary>
        /// Only an id that is present is removed; an unknown id just passes through to the base
        /// handling.
        /// </summary>
        protected override void OnPlayerLeavedChannel(PlayerEventArgs e)
        {
            if (players.Contains(e.UserId))
            {
                players.Remove(e.UserId);
            }

            base.OnPlayerLeavedChannel(e);
        }

        //
        // Methods to maintain the game stuff...
        //

        public override void Initialize()
        {
        }

        /// <summary>
        /// Clears the player ids and destroys the channel; the match collections keep their
        /// contents.
        /// </summary>
        public override void Destroy()
        {
            players.Clear();

            channel.Destroy();
        }

        #region Match Administration...

        /// <summary>
        /// Returns the id of the new session. No match object is added here; the model gains one in
        /// OnMatchCreated when the channel reports the created session.
        /// </summary>
        public override Guid CreateMatch(string matchName, MatchType matchType, MatchSetType matchSetType, bool allowObservers, GameIdType gameId)
        {
            return channel.CreateSession(matchName, messageFactory.FormatMatchMetadata(matchType, matchSetType, allowObservers, -1, 0, 0, 0, 0, 0, 0, 0, gameId));
        }

        public override Guid CreateMatch(string matchName, MatchType matchType, MatchSetType matchSetType, bool allowObservers,
                            int turnoID, int sfidaID, int durataTurno, int timeLessFourCards, int timeLessTenCards, int timeMoreTenCards, int torneoTipologia)
        {
            // The metadata always carries GameIdType.Burraco, so once it is parsed back the
            // session is filed in the general matches collection.
            return channel.CreateSession(matchName, messageFactory.FormatMatchMetadata(matchType, matchSetType, allowObservers, -1, 0, 0, 0, 0, 0, 0, 0, GameIdType.Burraco));
        }

        public Guid ResumeStoredMatch(string matchName, MatchType matchType, MatchSetType matchSetType, int matchID)
        {
            // The stored match id goes in the metadata slot where the other overloads pass -1, and
            // observers are always allowed.
            return channel.CreateSession(matchName, messageFactory.FormatMatchMetadata(matchType, matchSetType, true, matchID, 0, 0, 0, 0, 0, 0, 0, GameIdType.Burraco));
        }

        public override void DestroyMatch(Guid matchId)
        {
            // Only the general collection is touched here; Tressette and Scopone matches are
            // removed by OnMatchDestroyed.
            matches.RemoveMatch(matchId);

            channel.DestroySession(matchId);
        }

        public override IMatch GetMatchById(Guid matchId)
        {
            return matches.GetMatchById(matchId);
        }

        public override TressetteIMatch GetTressetteMatchById(Guid matchId)
        {
            return tressetteMatches.GetMatchById(matchId);
        }

        public override ScoponeIMatch GetScoponeMatchById(Guid matchId)
        {
            return scoponeMatches.GetMatchById(matchId);
        }

        public override Guid GetMatchId(string matchName)
        {
            // Searches only the general matches collection, not the Tressette or Scopone ones.
            return matches.GetMatchId(matchName);
        }

        public override Ixlarix.GameManagement.Types.MatchCollection GetMatches()
        {
            // Clearing first means sessions that have gone from the server drop out of the model.
            matches.ClearMatches();

            // First get the Sessions objects in the server...
            SessionCollection sessions = channel.GetSessions();

            ClientMatch tmpMatch;
            foreach (ISession matchSessionChannel in sessions)
            {
                // Every server session is wrapped as a plain ClientMatch, whatever its game; the
                // wrappers replace any objects built earlier by OnMatchCreated.
                tmpMatch = new ClientMatch((ClientSession)matchSessionChannel, this);
                tmpMatch.Initialize();

                matches.AddMatch(tmpMatch);
            }

            // Returns the field itself, so later adds and removals show up in the collection the
            // caller holds.
            return matches;
        }

        public TressetteMatchCollection GetTressetteMatches()
        {
            // Same rebuild as GetMatches, but each session is wrapped as a TressetteClientMatch,
            // whatever game it belongs to.
            tressetteMatches.ClearMatches();

            // First get the Sessions objects in the server...
            SessionCollection sessions = channel.GetSessions();

            TressetteClientMatch tmpMatch;
            foreach (ISession matchSessionChannel in sessions)
            {
                tmpMatch = new TressetteClientMatch((ClientSession)matchSessionChannel, this);
                tmpMatch.Initialize();

                tressetteMatches.AddMatch(tmpMatch);
            }

            return tressetteMatches;
        }

        public ScoponeMatchCollection GetScoponeMatches()
        {
            // Same rebuild as GetMatches, but each session is wrapped as a ScoponeClientMatch.
            scoponeMatches.ClearMatches();

            // First get the Sessions objects in the server...
            SessionCollection sessions = channel.GetSessions();

            ScoponeClientMatch tmpMatch;
            foreach (ISession matchSessionChannel in sessions)
            {
                tmpMatch = new ScoponeClientMatch((ClientSession)matchSessionChannel, this);
                tmpMatch.Initialize();

                scoponeMatches.AddMatch(tmpMatch);
            }

            return scoponeMatches;
        }

        #endregion

        #region Player Administration...

        public ClientMatch RetrieveMatchByID(Guid RequestedGuid)
        {
            // First get the Sessions objects in the server...
            ISession SessionX = channel.GetSessionById(RequestedGuid);

            // Stays null when the channel knows no session with this id.
            ClientMatch clientMatch = null;

            if (SessionX != null)
            {
                // A fresh wrapper is built on every call, so when the id is already in matches the
                // object returned is not the one stored there.
                clientMatch = new ClientMatch((ClientSession)SessionX, this);
                clientMatch.Initialize();

                if (!matches.ContainsMatch(clientMatch.MatchId))
                {
                    matches.AddMatch(clientMatch);
                }
            }

            return clientMatch;
        }

        public override IPlayer GetPlayerById(Guid playerId)
        {
            // Players are resolved through PlayersDirectory, not through this channel's players
            // list.
            return PlayersDirectory.GetPlayerById(playerId);
        }

        public override Guid GetPlayerId(string username)
        {
            return PlayersDirectory.GetPlayerId(username);
        }

        public override PlayersCollection GetPlayers()
        {
            // Rebuilt from the server's current user list, skipping repeated ids, and then turned
            // into player objects by PlayersDirectory.
            players.Clear();

            // First get the Users objects in the server...
            UserCollection users = channel.GetUsers();

            foreach (IUser clientUser in users)
            {
                if (!players.Contains(clientUser.UserId))
                {
                    players.Add(clientUser.UserId);
                }
            }

            return PlayersDirectory.GetPlayers(players);
        }

        public override void JoinMatchChannel(Guid playerId, string username)
        {
            channel.JoinChannel(playerId, username);
        }

        public override void LeaveMatchChannel(Guid playerId)
        {
            channel.LeaveChannel(playerId);
        }

        public override Boolean IsPlayerInMatchChannel(Guid playerId)
        {
            throw (new Exception("The method or operation is not implemented."));
        }

        #endregion

        //
        // Game server methods
        //

        // For superusers...
        public override void SendChatMessage(string message)
        {
            // Create Message for world Chat Message...
            Message chatMessage = new Message(MessageTypes.Document, (int)DocumentMessageCode.ChatMessage);
            // The body is the raw text; other clients receive it through ProcessDocumentMessage as
            // a ChatMessage document.
            chatMessage.Body = message;

            channel.SendMessage(chatMessage);
        }

        #region Event Processing...

        /// <summary>
        /// Queries match information for the specified list of match ids.
        /// </summary>
        /// <param name="matchIds">The match ids to be queried.</param>
        public void QueryMatchInfo(List<Guid> matchIds)
        {
            // Builds a QueryMatchInfo command addressed to this channel's container and waits for
            // the correlated reply.
            Message message = new Message(MessageTypes.Command, (int)CommandMessageCode.QueryMatchInfo);
            message.ContainerId = channel.UniqueId;

            StringBuilder sb = new StringBuilder();
            foreach (Guid matchId in matchIds)
            {
                // The "N" format writes the Guid as 32 hex digits with no hyphens; with two ids
                // the body is two <mid> elements back to back. An empty list sends an empty body.
                sb.AppendFormat("<mid>{0}</mid>", matchId.ToString("N"));
            }

            message.Body = sb.ToString();

            channel.SendMessage(message);

            // The reply is paired with the request by the request's MessageId.
            IMessage replyMessage = channel.ReceiveMessageByCorrelationId(message.MessageId);

            // Matches each <mn> element only when all fourteen attributes appear in exactly this
            // order; an element laid out differently is skipped. The users group takes zero or
            // more self-closing <us .../> tags.
            Regex regexMatchDetails = new Regex("<mn id=\"(?<matchId>[^\"]+)\" ty=\"(?<type>[^\"]+)\" st=\"(?<setType>[^\"]+)\" ss=\"(?<status>[^\"]+)\" ns=\"(?<numberOfSets>[^\"]+)\" cs=\"(?<currentSet>[^\"]+)\" np=\"(?<numberOfPlayers>[^\"]+)\" no=\"(?<numberOfObservers>[^\"]+)\" ao=\"(?<allowObservers>[^\"]+)\" ti=\"(?<torneoID>[^\"]+)\" a=\"(?<durataTurno>[^\"]+)\" b=\"(?<timeLessFourCards>[^\"]+)\" c=\"(?<timeLessTenCards>[^\"]+)\" d=\"(?<timeMoreTenCards>[^\"]+)\">(?<users>(<us[^/]+ />)*)</mn>",
                                                    RegexOptions.IgnoreCase | RegexOptions.Compiled);

            System.Text.RegularExpressions.MatchCollection mc = regexMatchDetails.Matches(replyMessage.Body);

            foreach (Match tdMatch in mc)
            {
                Guid matchId = Guid.Empty;
                SortedList<Guid, OnTablePosition> playerList = new SortedList<Guid, OnTablePosition>();
                MatchType matchType = MatchType.NotSpecified;
                MatchSetType matchSetType = MatchSetType.NotSpecified;
                MatchStatus status = MatchStatus.Created;
                Int32 currentSet = -1;
                Int32 numberOfSets = -1;
                Int32 numberOfObservers = 0;
                Int32 durataTurno = 0;
                Int32 timeLessFourCards = 0;
                Int32 timeLessTenCards = 0;
                Int32 timeMoreTenCards = 0;
                Boolean allowObservers = true;
                Int32 torneoID = 0;
                Int32 sfidaID = 0;

                // The whole matched element is parsed again by ParseMatchDetails; the named groups
                // above serve only to locate elements.
                Boolean success = GameProtocolMessageInterpreter.ParseMatchDetails(tdMatch.Value,
                                                                            out matchId,
                                                                            out matchType,
                                                                            out matchSetType,
                                                                            out status,
                                                                            out allowObservers,
                                                                            out currentSet,
                                                                            out numberOfSets,
                                                                            out numberOfObservers,
                                                                            out durataTurno,
                                                                            out playerList,
                                                                            out torneoID,
                                                                            out sfidaID,
                                                                            out timeLessFourCards,
                                                                            out timeLessTenCards,
                                                                            out timeMoreTenCards);

                // An element that fails to parse is skipped and the rest are still processed.
                if (success)
                {
                    // Routed by channel name, as in OnMatchDestroyed; an id with no local match
                    // object is ignored, since only existing objects are updated.
                    if (matchChannelName.ToLower() == "tressette")
                    {
                        // Only TressetteClientMatch objects are added to tressetteMatches in this
                        // class, so the cast holds for those entries.
                        TressetteClientMatch tressetteClientMatch = (TressetteClientMatch)GetTressetteMatchById(matchId);
                        if (tressetteClientMatch != null)
                        {

                            tressetteClientMatch.UpdateMatch(matchType,
                                                    matchSetType,
                                                    status,
                                                    allowObservers,
                                                    currentSet,
                                                    numberOfSets,
                                                    numberOfObservers,
                                                    durataTurno,
                                                    playerList,
                                                    torneoID,
                                                    sfidaID,
                                                    timeLessFourCards,
                                                    timeLessTenCards,
                                                    timeMoreTenCards);
                        }
                    }
                    else if (matchChannelName.ToLower() == "scopone")
                    {
                        ScoponeClientMatch scoponeClientMatch = (ScoponeClientMatch)GetScoponeMatchById(matchId);
                        if (scoponeClientMatch != null)
                        {

                            scoponeClientMatch.UpdateMatch(matchType,
                                                    matchSetType,
                                                    status,
                                                    allowObservers,
                                                    currentSet,
                                                    numberOfSets,
                                                    numberOfObservers,
                                                    durataTurno,
                                                    playerList,
                                                    torneoID,
                                                    sfidaID,
                                                    timeLessFourCards,
                                                    timeLessTenCards,
                                                    timeMoreTenCards);
                        }
                    }
                    else
                    {
                        ClientMatch clientMatch = (ClientMatch)GetMatchById(matchId);
                        if (clientMatch != null)
                        {

                            clientMatch.UpdateMatch(matchType,
                                                    matchSetType,
                                                    status,
                                                    allowObservers,
                                                    currentSet,
                                                    numberOfSets,
                                                    numberOfObservers,
                                                    durataTurno,
                                                    playerList,
                                                    torneoID,
                                                    sfidaID,
                                                    timeLessFourCards,
                                                    timeLessTenCards,
                                                    timeMoreTenCards);
                        }
                    }
                }
            }
        }

        public ArrayList QueryPlayerStoredMatches(Guid playerId)
        {
            ArrayList matchList = new ArrayList();

            // The command message is built by messageFactory and sent the same way as in
            // QueryMatchInfo.
            IMessage commandMessage = messageFactory.CreateCommandMessageQueryPlayerStoredMatches(playerId);
            channel.SendMessage(commandMessage);

            IMessage replyMessage = channel.ReceiveMessageByCorrelationId(commandMessage.MessageId);

            // Each hit of MatchDetails.RegularExpression in the reply is deserialized into its own
            // MatchDetails object; with no hits the list is empty.
            System.Text.RegularExpressions.MatchCollection mc = MatchDetails.RegularExpression.Matches(replyMessage.Body);
            MatchDetails tdMatch;

            foreach (Match match in mc)
            {
                tdMatch = new MatchDetails();
                tdMatch.Deserialize(match.Value);

                matchList.Add(tdMatch);
            }

            // Holds MatchDetails objects in reply order.
            return matchList;
        }

        #endregion

        #region Message received delegates...

        // Internal Callbacks to process received messages...

        protected void channel_CommandMessageReceived(object sender, MessageEventArgs e)
        {
            IMessage commandMessage = e.Message;
            ProcessCommandMessage(commandMessage);
        }

        protected void channel_DocumentMessageReceived(object sender, MessageEventArgs e)
        {
            IMessage documentMessage = e.Message;
            ProcessDocumentMessage(documentMessage);
        }

        protected void channel_EventMessageReceived(object sender, MessageEventArgs e)
        {
            IMessage eventMessage = e.Message;
            ProcessEventMessage(eventMessage);
        }

        protected void channel_ErrorMessageReceived(object sender, MessageEventArgs e)
        {
            IMessage errorMesssage = e.Message;
        }

        #endregion

        #region Message Processing methods

        // For match channels(Connect to Match channel)
        protected override void ProcessEventMessage(IMessage eventMessage)
        {
            MatchEventArgs matchEventArgs = null;

            Guid matchId = Guid.Empty;
            Guid playerId = Guid.Empty;
            Int32 playerPositionAsInt = 0;

            // Codes other than the three handled below fall through to default and are ignored.
            Int32 eventCode = eventMessage.Code;
            switch (eventCode)
            {
                case (int)EventMessageCode.PlayerPositionSet:
                    Boolean isPlaying1 = false;

                    GameProtocolMessageInterpreter.ParseEventMessagePlayerPositionSet(eventMessage,
                                                                                        out playerId,
                                                                                        out playerPositionAsInt,
                                                                                        out matchId,
                                                                                        out isPlaying1);

                    // Any integer casts to the enum, so a value outside its named members is
                    // passed on unchanged.
                    OnTablePosition position = (OnTablePosition)playerPositionAsInt;
                    // A player unknown to the directory is logged and reported with an empty name.
                    IPlayer clientPlayer = GetPlayerById(playerId);

                    if (clientPlayer == null)
                        logger.InfoFormat("{0} {1} {2}", playerId, position, isPlaying1);

                    // With an unknown player the event still fires, carrying an empty username.
                    matchEventArgs = new MatchEventArgs(matchId, position, playerId, clientPlayer != null ? clientPlayer.Username : String.Empty, isPlaying1);

                    OnMatchStatusUpdated(matchEventArgs);
                    break;
                case (int)EventMessageCode.UpdateTorneoStats:

                    // The body is decompressed to text before it is handed to UpdateTorneoStats
                    // listeners.
                    String _text = pelvibex.ZipLib.GetDecompressedString(eventMessage.Body);

                    OnUpdateTorneoStats(_text);
                    break;
                case (int)EventMessageCode.TorneoAddToMatch:

                    // IgnoreCase lets <matchguid> pair with the closing </matchGuid>. The greedy
                    // .+ captures up to the last closing tag on the same line.
                    Regex regExp1 = new Regex("<matchguid>(?<MatchGuid>.+)</matchGuid>",
                                    RegexOptions.IgnoreCase | RegexOptions.Compiled);

                    Regex regExp2 = new Regex("<position>(?<Position>.+)</position>",
                                    RegexOptions.IgnoreCase | RegexOptions.Compiled);

                    Guid _MatchGuid = Guid.Empty;

                    Match m1 = regExp1.Match(eventMessage.Body);
                    if (m1.Success)
                    {
                        // Throws FormatException if the captured text is not a valid Guid; a
                        // missing tag leaves Guid.Empty.
                        _MatchGuid = new Guid(m1.Groups["MatchGuid"].Value);
                    }

                    String _Position = "";

                    m1 = regExp2.Match(eventMessage.Body);
                    if (m1.Success)
                    {
                        _Position = m1.Groups["Position"].Value;
                    }

                    // Maps the seat number to a table side, for example "3" gives Sud. Any other
                    // text, including a missing tag, gives None.
                    switch (_Position)
                    {
                        case "1":
                            // This reuses the position local declared in the PlayerPositionSet
                            // section; switch sections share one scope, and every branch assigns
                            // it before use.
                            position = OnTablePosition.Nord;
                            break;
                        case "2":
                            position = OnTablePosition.Est;
                            break;
                        case "3":
                            position = OnTablePosition.Sud;
                            break;
                        case "4":
                            position = OnTablePosition.Ovest;
                            break;
                        default:
                            position = OnTablePosition.None;
                            break;
                    }

                    LeavedMatchEventArgs pea = new LeavedMatchEventArgs();
                    pea.MatchGuid = _MatchGuid;
                    // The seat is sent as the enum's integer value.
                    pea.Position = (int)position;

                    OnTorneoAddToMatch(pea);

                    break;
                default:
                    break;
            }
        }

        protected override void ProcessCommandMessage(IMessage commandMessage)
        {
            Int32 commandCode = commandMessage.Code;

            return;
        }

        protected override void ProcessDocumentMessage(IMessage documentMessage)
        {
            Int32 documentCode = documentMessage.Code;

            switch (documentCode)
            {
                case (int)DocumentMessageCode.ChatMessage:
                    {
                        // Notify chat message...
                        IPlayer messageSender = GetPlayerById(documentMessage.SenderId);

                        // A sender unknown to PlayersDirectory is reported with an empty name.
                        ChatMessageEventArgs chatMessageEventArgs = new ChatMessageEventArgs(documentMessage.SenderId, messageSender != null ? messageSender.Username : String.Empty, documentMessage.Body);
                        OnChatMessageReceived(chatMessageEventArgs);
                    }
                    break;
                default:
                    break;
            }

            return;
        }

        #endregion

        // UPDATE Torneo STATS
        protected void OnUpdateTorneoStats(String statsModelData)
        {
            // Listeners are called only when at least one handler is attached; with none, nothing
            // is raised.
            if (UpdateTorneoStats != null)
            {
                UpdateTorneoStats(this, statsModelData);
            }
        }

        // TORNEO ADD TO MATCH
        protected void OnTorneoAddToMatch(LeavedMatchEventArgs pea)
        {
            // Listeners are called only when at least one handler is attached.
            if (TorneoAddToMatch != null)
            {
                TorneoAddToMatch(this, pea);
            }
        }

    }
}
