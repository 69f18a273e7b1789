/*
 * Runs the server side of the channel container: it turns incoming command messages into user
 * connects and disconnects, channel creation and removal, lookups, and tournament or
 * abandoned-match queries. Messages come in through ProcessCommandMessage, are picked by numeric
 * code, parsed with CommProtocolMessageInterpreter and passed to private overloads that take the
 * source message. When that source message is non-null they send a response built by
 * messageFactory, and they then broadcast an event through SendMessageToAll. The public overloads
 * pass null, so they change state and broadcast but never answer a caller. State shared by all
 * these methods is the channels collection and UserDirectory, and event handlers write their
 * results into the event arguments, which the calling method reads after the event returns.
 */
#region

using System;

#endregion

namespace Ixlarix.CommunicationLayer.Server
{
    /// <summary>
    /// Overrides the channel-server operations of BaseChannelContainer and adds the user-connect
    /// and tournament handling that ProcessCommandMessage needs before it falls back to the base
    /// class.
    /// </summary>
    public class ServerChannelContainer : BaseChannelContainer
    {
        #region Events

        /// <summary>
        /// Raised by GetTorneoStatusAndStartEvent for command 70; a handler fills Stato, TurnoID
        /// and Metadata on the arguments, and GetTorneoStatusAndStart reads them back after the
        /// event returns.
        /// </summary>
        public event TorneoStatusEventHandler GetTorneoStatus;
        /// <summary>
        /// Raised by TorneoEliminaAssentiEvent for command 71 with the same argument type; Stato,
        /// TorneoID and Metadata are read back after the handlers run.
        /// </summary>
        public event TorneoStatusEventHandler TorneoEliminaAssentiHandler;
        /// <summary>
        /// Raised before a new user is registered; a handler can set Cancel, Reason, Role,
        /// Username, IsAdmin, IsHiddenObserver, Password and UserMetadata, and Connect builds the
        /// ServerUser and picks the reply status from those values.
        /// </summary>
        public event UserEventHandler UserConnecting;
        /// <summary>
        /// Raised inline in Connect, not through a virtual On method, when a login presents the
        /// stored password for a username that is already registered.
        /// </summary>
        public event UserEventHandler UserDisconnecting;
        /// <summary>
        /// Raised by LeavedMatchEvent; a handler sets MatchGuid and Position, which GetLeavedMatch
        /// returns to the caller.
        /// </summary>
        public event LeavedMatchEventHandler LeavedMatch;

        #endregion

        #region Constructor & Destructor

        public ServerChannelContainer()
        {
        }

        #endregion

        #region IChannelServer implementations

        /// <summary>
        /// Empty username and password are passed on, and with no source message Connect sends no
        /// direct reply, only the broadcast connected event and OnUserConnected on success.
        /// </summary>
        public override void Connect(Guid userId)
        {
            Connect(userId, string.Empty, string.Empty);
        }

        public override void Connect(Guid userId, string username)
        {
            Connect(userId, username, string.Empty);
        }

        public override void Connect(Guid userId, string username, string password)
        {
            this.Connect(userId, username, password, null);
        }

        /// <summary>
        /// The null source message means the user is still removed from channels, sessions and the
        /// directory and the disconnect is broadcast, but no response message is built.
        /// </summary>
        public override void Disconnect(Guid userId)
        {
            this.logger.WarnFormat("Disconnecting user {0}", userId);

            this.Disconnect(userId, null);
        }

        /// <summary>
        /// Without a source message the new channel is still announced to all users and
        /// OnChannelCreated is still raised; only the direct response is skipped.
        /// </summary>
        public override Guid CreateChannel(string channelName)
        {
            return this.CreateChannel(channelName, null);
        }

        public override void DestroyChannel(Guid channelId)
        {
            this.DestroyChannel(channelId, null);
        }

        /// <summary>
        /// Returns the container's own channels field, so callers work on the same collection that
        /// CreateChannel and DestroyChannel change.
        /// </summary>
        public override ChannelCollection GetChannels()
        {
            return this.channels;
        }

        public override IChannel GetChannelById(Guid channelId)
        {
            IChannel channel = this.channels.GetChannelById(channelId);
            return channel;
        }

        public override UserCollection GetUsers()
        {
            return this.UserDirectory.GetUsers();
        }

        public override IUser GetUserById(Guid userId)
        {
            IUser user = this.UserDirectory.GetUserById(userId);
            return user;
        }

        /// <summary>
        /// Checks by user id only; Connect also checks by username, so a name can be registered
        /// while this returns false for a different id.
        /// </summary>
        public override bool IsUserConnected(Guid userId)
        {
            bool found = this.UserDirectory.ContainsUser(userId);
            return found;
        }

        #endregion

        /// <summary>
        /// Makes one message per user, with DestinationId set to that user's id, so each user gets
        /// an addressed copy instead of one message sent to everyone. The lock on the users'
        /// SyncRoot is held for the whole loop, including every SendSystemMessage call, so other
        /// code locking the same root waits until all sends finish.
        /// </summary>
        public void SendMessageToAll(IMessage message)
        {
            UserCollection users = this.UserDirectory.GetUsers();
            lock (users.SyncRoot)
            {
                IMessage postMessage;
                foreach (IUser user in users)
                {
                    if (user.UserId != Guid.Empty)
                    {
                        // Warn: avoid to send the command to all connected users (ID = guid.empty)
                        postMessage = new Message(message.Type, message.Code);
                        // Type, Code and these five properties are the only values taken from the
                        // original message into each copy.
                        postMessage.CorrelationId = message.CorrelationId;
                        postMessage.SenderId = message.SenderId;
                        postMessage.DestinationId = user.UserId;
                        postMessage.ContainerId = message.ContainerId;
                        postMessage.Body = message.Body;

                        SendSystemMessage(postMessage);
                    }
                }
            }
        }

        #region Processing methods on system messages

        /// <summary>
        /// Routes a command by its numeric code: each case parses the message, calls the matching
        /// method, and for the query codes sends the factory-built response at once. Connect,
        /// disconnect, create-channel and destroy-channel send their own responses inside the
        /// private overloads, because they receive commandMessage as the source message. Codes not
        /// listed go to the base class.
        /// </summary>
        protected override void ProcessCommandMessage(IMessage message)
        {
            IMessage commandMessage = message;
            IMessage responseMessage = null;
            Guid channelId = Guid.Empty;
            string channelName = string.Empty;
            string password = string.Empty;
            int code = commandMessage.Code;
            Guid matchGuid = Guid.Empty;
            bool removeFromAllTables = false;
            bool removeAfterXMinuti = false;
            int position = 0;
            string metadata = "";
            IChannel channel;
            IUser user;
            bool found;
            int position2;
            bool start;
            int minutes;
            int turnoID;
            switch (code)
            {
                case 50:
                    // For code 50 the out values named channelId and channelName hold the user id
                    // and the username, which Connect then uses as such.
                    CommProtocolMessageInterpreter.ParseCommandMessageConnect(commandMessage, out channelId,
                                                                              out channelName, out password);
                    this.Connect(channelId, channelName, password, commandMessage);
                    break;
                case 51:
                    CommProtocolMessageInterpreter.ParseCommandMessageDisconnect(commandMessage, out channelId,
                                                                                 out channelName,
                                                                                 out removeFromAllTables, out removeAfterXMinuti);
                    // Only the parsed id reaches Disconnect; the other parsed values are not
                    // passed on from here.
                    this.Disconnect(channelId, commandMessage);
                    break;
                case 55:
                    CommProtocolMessageInterpreter.ParseCommandMessageCreateChannel(commandMessage, out channelName);
                    this.CreateChannel(channelName, commandMessage);
                    break;
                case 56:
                    CommProtocolMessageInterpreter.ParseCommandMessageDestroyChannel(commandMessage, out channelId);
                    this.DestroyChannel(channelId, commandMessage);
                    break;
                case 57:
                    // The parse call gives no values back; the response lists the container's
                    // whole channels collection.
                    CommProtocolMessageInterpreter.ParseCommandMessageGetChannels(commandMessage);
                    responseMessage = this.messageFactory.CreateResponseMessageGetChannels(commandMessage, this.channels);
                    this.SendSystemMessage(responseMessage);
                    break;
                case 58:
                    CommProtocolMessageInterpreter.ParseCommandMessageGetChannelById(commandMessage, out channelId);
                    channel = this.GetChannelById(channelId);
                    responseMessage = this.messageFactory.CreateResponseMessageGetChannelById(commandMessage, channel);
                    this.SendSystemMessage(responseMessage);
                    break;
                case 52:
                    CommProtocolMessageInterpreter.ParseCommandMessageGetUsers(commandMessage);
                    responseMessage = this.messageFactory.CreateResponseMessageGetUsers(commandMessage, this.Users);
                    this.SendSystemMessage(responseMessage);
                    break;
                case 53:
                    // The parsed id, kept in channelId, is used as a user id, and the GetUserById
                    // result goes to the factory as it is, whether or not a user was found.
                    CommProtocolMessageInterpreter.ParseCommandMessageGetUserById(commandMessage, out channelId);
                    user = this.GetUserById(channelId);
                    responseMessage = this.messageFactory.CreateResponseMessageGetUserById(commandMessage, user);
                    this.SendSystemMessage(responseMessage);
                    break;
                case 54:
                    CommProtocolMessageInterpreter.ParseCommandMessageIsUserOnline(commandMessage, out channelId);
                    found = this.IsUserConnected(channelId);
                    responseMessage = this.messageFactory.CreateResponseMessageIsUserOnline(commandMessage, found);
                    this.SendSystemMessage(responseMessage);
                    break;
                case 69:
                    CommProtocolMessageInterpreter.ParseCommandMessageLeavedMatch(commandMessage, out channelName);
                    position2 = 0;
                    // The parsed value in channelName is handed to GetLeavedMatch as the username,
                    // and the match guid and position come from whichever LeavedMatch handler ran.
                    matchGuid = this.GetLeavedMatch(channelName, out position2);
                    responseMessage = this.messageFactory.CreateResponseMessageLeavedMatch(commandMessage, matchGuid, position2);
                    this.SendSystemMessage(responseMessage);
                    break;
                case 70:
                    start = false;
                    turnoID = 0;
                    // The turnoID parsed here is passed as GetTorneoStatusAndStart's torneoID.
                    // That method's turnoID out value, taken from the handler's args.TurnoID,
                    // lands in position. The response therefore carries the handler's Stato as
                    // minutes, the parsed turnoID, args.TurnoID as position, and the metadata.
                    CommProtocolMessageInterpreter.ParseCommandMessageGetStatusTorneoAndStart(commandMessage, out channelName, out start, out turnoID);
                    minutes = this.GetTorneoStatusAndStart(channelName, start, turnoID, out position, out metadata);
                    responseMessage = this.messageFactory.CreateResponseMessageGetStatusTorneoAndStart(commandMessage, minutes, turnoID, position, metadata);
                    this.SendSystemMessage(responseMessage);
                    break;
                case 71:
                    // This parser gives its out values in the order name, turno id, start, which
                    // is not the order used for code 70.
                    CommProtocolMessageInterpreter.ParseCommandMessageTorneoEliminaAssenti(commandMessage, out channelName, out turnoID, out start);
                    minutes = this.TorneoEliminaAssenti(channelName, turnoID, start, out metadata);
                    responseMessage = this.messageFactory.CreateResponseMessageTorneoEliminaAssenti(commandMessage, minutes, turnoID, metadata);
                    this.SendSystemMessage(responseMessage);
                    break;
                default:
                    base.ProcessCommandMessage(commandMessage);
                    break;
            }
        }

        #endregion

        #region Protected events callers

        /// <summary>
        ///   Raises the <see cref = "UserConnecting" /> event.
        /// </summary>
        /// <param name = "e">An <see cref = "UserEventArgs" /> that contains the event data.</param>
        protected virtual void OnUserConnecting(UserEventArgs e)
        {
            // Handlers run synchronously and share e, so every change they make, for example
            // Cancel or Role, is visible to Connect as soon as this returns.
            if (null != UserConnecting)
            {
                UserConnecting(this, e);
            }
        }

        /// <summary>
        ///   Raises the <see cref = "LeavedMatch" /> event.
        /// </summary>
        /// <param name = "e">An <see cref = "LeavedMatchEventArgs" /> that contains the event data.</param>
        protected virtual void LeavedMatchEvent(LeavedMatchEventArgs e)
        {
            // With no subscriber, e keeps the values it had when created, and GetLeavedMatch
            // returns those.
            if (null != LeavedMatch)
            {
                LeavedMatch(this, e);
            }
        }

        #endregion

        #region Private methods

        /// <summary>
        /// Handles a login in three ways. A user whose id and username are both unknown is checked
        /// through UserConnecting and then registered or refused with a status code. A known
        /// username that presents its stored password raises UserDisconnecting and is then treated
        /// as a fresh login. Any other known id or username gets the reconnect check at the end,
        /// which answers 200 only when the username maps to the same user id and 401 otherwise.
        /// </summary>
        private void Connect(Guid userId, string username, string password, IMessage sourceMessage)
        {
            // A user counts as present if either the id or the username is already in the
            // directory.
            bool found = this.UserDirectory.ContainsUser(userId) || this.UserDirectory.ContainsUser(username);
            if (found)
            {
                Guid savedUseerID = Guid.Empty;
                // Only a match by username can reset found; a match by user id alone goes straight
                // to the reconnect branch.
                if (this.UserDirectory.ContainsUser(username))
                {
                    savedUseerID = this.UserDirectory.GetUserId(username);
                    ServerUser currentUser = (ServerUser)this.UserDirectory.GetUserById(savedUseerID);

                    String oldpwd = "";
                    if (password.Contains("<HDSerial>"))
                    {
                        // The password may carry an appended "<HDSerial>" section. Only the text
                        // before it is compared with the stored password; for "abc<HDSerial>XYZ",
                        // indexOfPass is 3 and oldpwd is "abc".
                        int indexOfPass = password.IndexOf("<HDSerial>", 0);
                        oldpwd = password.Substring(0, indexOfPass);
                    }
                    else
                        oldpwd = password;
                    // Only the two lengths are logged, never the password text.
                    logger.Warn("--------------------------> LENGHT:" + (oldpwd == null ? 0 : oldpwd.Length) + " " + password.Length);

                    // Exact, case-sensitive string equality with the password held by the
                    // registered ServerUser.
                    if (oldpwd == currentUser.Password)
                    {
                        logger.Warn("------------------------->DISCONNECT USER ALREADY CONNECTED");
                        // Clearing found sends a repeat login with the right password through the
                        // full new-user path below.
                        found = false;

                        UserEventArgs ue = new UserEventArgs(savedUseerID, username, "");
                        if (null != UserDisconnecting)
                        {
                            UserDisconnecting(this, ue);
                        }
                    }
                }
            }
            if (!found)
            {
                // The arguments get the raw password, including any "<HDSerial>" section, so
                // UserConnecting handlers see the full string.
                UserEventArgs ue = new UserEventArgs(userId, username, password);
                this.OnUserConnecting(ue);
                // Logs only whether the handler left a password set, not its value.
                logger.Warn("-----------------> PWD NEW : " + (string.IsNullOrEmpty(ue.Password) ? "<empty>" : "<set>"));

                //Questo if serve per loggarsi come trialer. Il posto in cui mettere il codice
                //per decidere realmente chi è trialer e chi non lo è, è nell'evento UserConnecting.
                if (username.Contains("***"))
                {
                    // This runs after the handlers, so a username containing "***" is always
                    // accepted with the Trialer role, whatever Cancel or Role a handler set.
                    ue.Cancel = false;
                    ue.Role = UserRole.Trialer;
                }

                if (!ue.Cancel)
                {
                    // Creates and registers the new user
                    ServerUser serverUser = new ServerUser(userId, ue.Username, ue.IsAdmin, ue.IsHiddenObserver, ue.Role, ue.Password);
                    // The user is built from the handler-adjusted values in ue, except the user
                    // id, which is always the caller's.
                    this.UserDirectory.AddUser(serverUser);

                    if (sourceMessage != null)
                    {
                        // Both branches send a Document-type reply: status 200 normally, 408 when
                        // the handler gave FreeRoomAccess as the reason, each with the role the
                        // user was registered with.
                        if (ue.Reason != CommProtocolStatusCodes.FreeRoomAccess)
                        {
                            IMessage responseMessageConnect = this.messageFactory.CreateResponseMessageConnect(sourceMessage,
                                                                                                               MessageTypes.Document,
                                                                                                               200, serverUser.Role);
                            this.SendSystemMessage(responseMessageConnect);
                            this.logger.WarnFormat("Response message connect ok sent to user {0} {1}", userId, username);
                        }
                        else
                        {
                            IMessage responseMessageConnect = this.messageFactory.CreateResponseMessageConnect(sourceMessage,
                                                                                                               MessageTypes.Document,
                                                                                                               408, serverUser.Role);
                            this.SendSystemMessage(responseMessageConnect);
                            this.logger.WarnFormat("Response message connect ok and FreeRoomAccess sent to user {0} {1}", userId, username);
                        }
                    }

                    IMessage eventMessageConnected = null;
                    // The metadata overload is used only when the handler supplied non-empty
                    // UserMetadata.
                    if (ue.UserMetadata.Length > 0)
                    {
                        eventMessageConnected =
                            this.messageFactory.CreateEventMessageUserConnected(serverUser.UserId, serverUser.Username,
                                                                                ue.UserMetadata, serverUser.IsAdmin,
                                                                                serverUser.IsHiddenObserver, serverUser.Role);
                    }
                    else
                    {
                        eventMessageConnected =
                            this.messageFactory.CreateEventMessageUserConnected(serverUser.UserId, serverUser.Username,
                                                                                serverUser.IsAdmin,
                                                                                serverUser.IsHiddenObserver, serverUser.Role);
                    }
                    // The user is already in the directory at this point, so the broadcast also
                    // reaches the newly connected user.
                    this.SendMessageToAll(eventMessageConnected);
                    UserEventArgs uea = new UserEventArgs(serverUser);
                    // OnUserConnected gets the password as passed to Connect, not a value a
                    // handler may have put in ue.Password.
                    uea.Password = password;
                    this.OnUserConnected(uea);
                }
                else
                {
                    #region Sub expired
                    // A refused login registers nothing and broadcasts nothing. With a source
                    // message it answers with an Error-type reply and role NotSet: 407 for
                    // SubscriptionExpired, 404 for Banned, 406 for OutTimeRange and 400 for any
                    // other reason.
                    if (ue.Reason == CommProtocolStatusCodes.SubscriptionExpired)
                    {
                        if (sourceMessage != null)
                        {
                            IMessage responseMessageConnectF = this.messageFactory.CreateResponseMessageConnect(
                                sourceMessage, MessageTypes.Error, 407, UserRole.NotSet);
                            this.SendSystemMessage(responseMessageConnectF);
                            this.logger.WarnFormat("Response subscription expired {0} {1}", userId, username);
                        }
                    }
                    #endregion
                    #region Banned
                    else if (ue.Reason == CommProtocolStatusCodes.Banned)
                    {
                        if (sourceMessage != null)
                        {
                            IMessage responseMessageConnectF = this.messageFactory.CreateResponseMessageConnect(
                                sourceMessage, MessageTypes.Error, 404, UserRole.NotSet);
                            this.SendSystemMessage(responseMessageConnectF);
                            this.logger.WarnFormat("Response user banned {0} {1}", userId, username);
                        }
                    }
                    #endregion
                    #region Out Time Range
                    else if (ue.Reason == CommProtocolStatusCodes.OutTimeRange)
                    {
                        if (sourceMessage != null)
                        {
                            IMessage responseMessageConnectF = this.messageFactory.CreateResponseMessageConnect(
                                sourceMessage, MessageTypes.Error, 406, UserRole.NotSet);
                            this.SendSystemMessage(responseMessageConnectF);
                            this.logger.WarnFormat("Response not valid time range {0} {1}", userId, username);
                        }
                    }
                    #endregion
                    else
                    {
                        if (sourceMessage != null)
                        {
                            IMessage responseMessageConnectF = this.messageFactory.CreateResponseMessageConnect(
                                sourceMessage, MessageTypes.Error, 400, UserRole.NotSet);
                            this.SendSystemMessage(responseMessageConnectF);
                            this.logger.WarnFormat("Response message invalid credentials sent to user {0} {1}", userId,
                                                   username);
                        }
                    }
                }
            }
            else
            {
                // Reached when found stayed true: the username lookup decides whether this is the
                // same user reconnecting.
                Guid fastUserId = this.UserDirectory.GetUserId(username);
                ServerUser serverUser = (ServerUser)this.UserDirectory.GetUserById(fastUserId);
                bool allowed = false;
                if (fastUserId == userId)
                {
                    allowed = true;
                }

                // A reconnect gets a 200 reply with the role already stored for the user; the
                // directory is left unchanged and no connected event is broadcast.
                if (allowed)
                {
                    if (sourceMessage != null)
                    {
                        IMessage responseMessageConnect = this.messageFactory.CreateResponseMessageConnect(sourceMessage,
                                                                                                           MessageTypes.Document,
                                                                                                           200, serverUser.Role);
                        this.SendSystemMessage(responseMessageConnect);
                        this.logger.WarnFormat("Response message reconnected sent to user {0} {1}", userId, username);
                    }
                }
                else
                {
                    if (sourceMessage != null)
                    {
                        IMessage responseMessageConnect = this.messageFactory.CreateResponseMessageConnect(sourceMessage,
                                                                                                           MessageTypes.Error,
                                                                                                           401,
                                                                                                           UserRole.NotSet);
                        this.SendSystemMessage(responseMessageConnect);
                        this.logger.WarnFormat("Response message already connected sent to user {0} {1}", userId, username);
                    }
                }
            }
        }

        /// <summary>
        /// An unknown user id does nothing at all, not even a reply. For a known user, the nested
        /// try/finally blocks make sure the directory removal, the broadcast and OnUserDisconnected
        /// still happen if leaving channels or sending the reply throws.
        /// </summary>
        private void Disconnect(Guid userId, IMessage sourceMessage)
        {
            if (this.UserDirectory.ContainsUser(userId))
            {
                IUser user = this.UserDirectory.GetUserById(userId);
                string username = user.Username;

                try
                {
                    // Every channel in the collection is cast to ServerChannel as it is
                    // enumerated.
                    foreach (ServerChannel channel in this.channels)
                    {
                        if (channel.IsUserInChannel(userId))
                        {
                            // a user whose line drops leaves the tables too, which then wait for it
                            foreach (ServerSession session in channel.GetSessions())
                            {
                                // LeaveSession is called on every session of a channel the user
                                // belongs to, not only on sessions found to contain the user.
                                session.LeaveSession(userId);
                            }
                            channel.LeaveChannel(userId);
                        }
                    }
                }
                catch (Exception exc)
                {
                    this.logger.Error("An error occurred while removing user from channels ", exc);
                }
                finally
                {
                    try
                    {
                        if (sourceMessage != null)
                        {
                            IMessage responseMessaggeDisconnect =
                                this.messageFactory.CreateResponseMessageDisconnect(sourceMessage,
                                                                                    MessageTypes.Document, 200);
                            this.SendSystemMessage(responseMessaggeDisconnect);
                        }
                    }
                    catch (Exception exc)
                    {
                        this.logger.Error("An error occurred while sending notify to user ", exc);
                    }
                    finally
                    {
                        // The reply is sent before the user is removed. The disconnected event is
                        // broadcast after removal, so the departing user is not among its
                        // receivers.
                        this.UserDirectory.RemoveUser(userId);
                        IMessage disconnectEvent = this.messageFactory.CreateEventMessageUserDisconnected(userId, username);
                        this.SendMessageToAll(disconnectEvent);
                        UserEventArgs ue = new UserEventArgs(userId, username, false, false);
                        this.OnUserDisconnected(ue);
                    }
                }
            }
        }

        #endregion

        /// <summary>
        /// Each call makes a fresh Guid, so two channels created with the same name stay separate.
        /// The channel is initialized before it is added, then the reply, the broadcast and
        /// OnChannelCreated follow in that order.
        /// </summary>
        private Guid CreateChannel(string channelName, IMessage sourceMessage)
        {
            // Create channel
            Guid channelId = Guid.NewGuid();
            ServerChannel channel = new ServerChannel(channelId, channelName);
            channel.Initialize();
            this.channels.AddChannel(channel);

            // SystemMessage RESPONSE: ChannelContainer --> Server
            if (sourceMessage != null)
            {
                IMessage responseMessage = this.messageFactory.CreateResponseMessageCreateChannel(sourceMessage, channelId);
                this.SendSystemMessage(responseMessage);
            }

            //Alert message to partecipants
            IMessage eventMessage = this.messageFactory.CreateEventMessageChannelCreated(channelId, channelName);
            this.SendMessageToAll(eventMessage);

            //Reise it
            ChannelEventArgs ce = new ChannelEventArgs(channelId, channelName);
            this.OnChannelCreated(ce);

            return channelId;
        }

        private void DestroyChannel(Guid channelId, IMessage sourceMessage)
        {
            // We need to track channel names
            IChannel channel = this.channels.GetChannelById(channelId);
            // The name is read before removal because the destroyed event and ChannelEventArgs
            // both need it after the channel has left the collection.
            string channelName = channel.ChannelName;

            this.channels.RemoveChannel(channelId);
            // The channel is taken out of the collection before Destroy is called on it.
            channel.Destroy();

            if (sourceMessage != null)
            {
                // SystemMessage RESPONSE: ChannelContainer --> Server
                IMessage responseMessage =
                    this.messageFactory.CreateResponseMessageDestroyChannel(sourceMessage, MessageTypes.Document, 200);
                this.SendSystemMessage(responseMessage);
            }

            // Alert to message to partecipants
            IMessage eventMessage = this.messageFactory.CreateEventMessageChannelDestroyed(channelId, channelName);
            this.SendMessageToAll(eventMessage);

            // Raise it
            ChannelEventArgs ce = new ChannelEventArgs(channelId, channelName);
            this.OnChannelDestroyed(ce);
        }

        /// <summary>
        /// Turns the LeavedMatch event into a request and response: the handler writes MatchGuid
        /// and Position into args, and both are read back once LeavedMatchEvent returns.
        /// </summary>
        public Guid GetLeavedMatch(string Username, out int LostPosition)
        {
            Guid response = Guid.Empty;

            LeavedMatchEventArgs args = new LeavedMatchEventArgs();
            args.Username = Username;

            this.LeavedMatchEvent(args);

            response = args.MatchGuid;
            LostPosition = args.Position;

            return response;
        }

        /// <summary>
        /// Returns args.Stato, which replaces the initial -1 even when no handler is subscribed.
        /// The turnoID out value is args.TurnoID, and ProcessCommandMessage uses it as the
        /// position.
        /// </summary>
        public int GetTorneoStatusAndStart(string Username, bool start, int torneoID, out int turnoID, out string metadata)
        {
            int Stato = -1;
            TorneoStatusEventArgs args = new TorneoStatusEventArgs();
            args.Username = Username;
            args.Start = start;
            args.TorneoID = torneoID;

            this.GetTorneoStatusAndStartEvent(args);
            Stato = args.Stato;
            torneoID = args.TorneoID;
            turnoID = args.TurnoID;
            metadata = args.Metadata;
            return Stato;
        }

        /// <summary>
        /// Works like GetTorneoStatusAndStart but raises TorneoEliminaAssentiHandler, and its only
        /// out value is the handler's Metadata.
        /// </summary>
        public int TorneoEliminaAssenti(string Username, int torneoID, bool start, out string metadata)
        {
            int Stato = -1;
            TorneoStatusEventArgs args = new TorneoStatusEventArgs();
            args.Username = Username;
            args.TorneoID = torneoID;
            args.Start = start;


            this.TorneoEliminaAssentiEvent(args);
            Stato = args.Stato;
            torneoID = args.TorneoID;
            metadata = args.Metadata;
            return Stato;
        }

        /// <summary>
        /// Virtual, so a subclass can answer status requests itself instead of relying on
        /// GetTorneoStatus subscribers.
        /// </summary>
        protected virtual void GetTorneoStatusAndStartEvent(TorneoStatusEventArgs e)
        {
            if (null != GetTorneoStatus)
            {
                GetTorneoStatus(this, e);
            }
        }

        /// <summary>
        /// Raises TorneoEliminaAssentiHandler synchronously; with no subscriber,
        /// TorneoEliminaAssenti returns whatever the arguments held after construction.
        /// </summary>
        protected virtual void TorneoEliminaAssentiEvent(TorneoStatusEventArgs e)
        {
            if (null != TorneoEliminaAssentiHandler)
            {
                TorneoEliminaAssentiHandler(this, e);
            }
        }
    }
}
