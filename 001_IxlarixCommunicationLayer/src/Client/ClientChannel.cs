/*
 * Implements the client side of a channel by turning each operation into a request and reply
 * exchange. A command is built by messageFactory, sent as a system message, and the call then
 * blocks until the reply whose correlation id equals the request's MessageId arrives. Each reply
 * is then either checked for type Document or parsed by CommProtocolMessageInterpreter. The shared
 * caches sessions and users mirror the server: query methods refresh them, and incoming event
 * messages are routed by ProcessEventMessage to the On overrides. Those overrides update the
 * caches before raising the base events, and they skip duplicates so each change is reported once.
 */
using System;
using Ixlarix.CommunicationLayer.Client;
using Ixlarix.CommunicationLayer.Messaging;
using System.Linq;
using System.Collections.Generic;

namespace Ixlarix.CommunicationLayer.Client
{
    /// <summary>
    /// Implements an agent's communication capabilities
    /// </summary>
    public class ClientChannel : BaseChannel
	{
		/**
		 * CONSTRUCTORS
		 * */

        public ClientChannel(Guid channelId, string channelName) : base(channelId, channelName)
        {
            
        }

        /**
        * PUBLIC METHODS
        * */

        #region Subscription

        public override void JoinChannel(Guid userId, string username)
        {
            // The join counts as accepted only when the reply is a Document message; any other
            // reply type throws with the reply body as its text. The users list is not touched
            // here; it changes when the UserJoinedChannel event arrives.
            IMessage message = messageFactory.CreateCommandMessageJoinChannel(userId, username);

            SendSystemMessage(message);

            // Waiting on the request's MessageId ties this call to its own reply rather than to
            // whichever system message comes next.
            IMessage response = ReceiveSystemMessageByCorrelationId(message.MessageId);

			if (response.Type != MessageTypes.Document)
			{
				throw new Exception("Error: " + response.Body);
			}
        }


        /// <summary>
        /// Follows the same rule as JoinChannel: a non-Document reply throws, and the users cache
        /// is only updated by the later leave event.
        /// </summary>
        public override void LeaveChannel(Guid userId)
        {
            IMessage message = messageFactory.CreateCommandMessageLeaveChannel(userId);

            SendSystemMessage(message);

            IMessage response = ReceiveSystemMessageByCorrelationId(message.MessageId);

			if (response.Type != MessageTypes.Document)
			{
				throw new Exception("Error: " + response.Body);
			}
        }

        #endregion

        #region Session

        public override Guid CreateSession(string sessionName)
        {
            // Delegates with empty metadata, so both overloads share one request path.
            return this.CreateSession(sessionName, string.Empty);
        }

        public override Guid CreateSession(string sessionName, string sessionMetadata)
        {
            // Stays Guid.Empty when the reply is not a Document. Unlike the other commands, a
            // failed create does not throw, so callers must check for Guid.Empty.
            Guid sessionId = Guid.Empty;

            IMessage message = messageFactory.CreateCommandMessageCreateSession(sessionName, sessionMetadata);

            SendSystemMessage(message);

            IMessage response = ReceiveSystemMessageByCorrelationId(message.MessageId);

			if (response.Type == MessageTypes.Document)
			{
				CommProtocolMessageInterpreter.ParseResponseMessageCreateSession(response, out sessionId);

                SessionEventArgs e = new SessionEventArgs(sessionId, sessionName, sessionMetadata);
                // Adds the session to the cache at once, so GetSessionById can find it without a
                // server round trip. The server's later SessionCreated event then finds it
                // present, as described in OnSessionCreated.
                OnSessionCreated(e);
			}

            return sessionId;
        }


        /// <summary>
        /// The local cache is not changed here; the session is removed and destroyed only when the
        /// SessionDestroyed event reaches OnSessionDestroyed.
        /// </summary>
        public override void DestroySession(Guid sessionId)
        {
            IMessage message = messageFactory.CreateCommandMessageDestroySession(sessionId);

            SendSystemMessage(message);

            IMessage response = ReceiveSystemMessageByCorrelationId(message.MessageId);

			if (response.Type != MessageTypes.Document)
			{
				throw new Exception("Error: " + response.Body);
			}
        }



        public override ISession GetSessionById(Guid sessionId)
        {
            ClientSession cSession = null;

            // Checks the cache first and asks the server only about unknown ids. A fetched session
            // is cached, so a second call for the same id is answered locally.
            if (! sessions.ContainsSession(sessionId))
            {
	            IMessage message = messageFactory.CreateCommandMessageGetSessionById(sessionId);
	
	            SendSystemMessage(message);
	
	            IMessage response = ReceiveSystemMessageByCorrelationId(message.MessageId);
	
				CommProtocolMessageInterpreter.ParseResponseMessageGetSessionById(response, out cSession);
	            
	            sessions.AddSession(cSession);
            }
            else
            {
	            // The cast requires every cached entry to be a ClientSession, which holds for the
	            // entries added in this class.
	            cSession = (ClientSession)sessions.GetSessionById(sessionId);
            }

            return cSession;
        }


        public override SessionCollection GetSessions()
        {
            SessionCollection colSessions = null;

            IMessage message = messageFactory.CreateCommandMessageGetSessions();

            SendSystemMessage(message);

            IMessage response = ReceiveSystemMessageByCorrelationId(message.MessageId);

            CommProtocolMessageInterpreter.ParseResponseMessageGetSessions(response, out colSessions);

            // Clearing before adding makes the cache match the server's list exactly, dropping
            // sessions the server no longer reports.
            sessions.ClearSessions();

            sessions.AddSessions(colSessions);

            // Returns the shared cache object, not colSessions, so callers see later event-driven
            // additions and removals as well as the next clear.
            return sessions;
        }

        #endregion

        #region User

        public override UserCollection GetUsers()
        {
            List<Guid> lstUserIds;
            
            IMessage message = messageFactory.CreateCommandMessageGetUsers();

            SendSystemMessage(message);

            IMessage response = ReceiveSystemMessageByCorrelationId(message.MessageId);

            CommProtocolMessageInterpreter.ParseResponseMessageGetUsers(response, out lstUserIds);

            // Replaces the list wholesale with the server's answer, so ids missed by earlier leave
            // events are dropped too.
            users.Clear();
            users.AddRange(lstUserIds);

            return Users;
        }



        public override IUser GetUserById(Guid userId)
        {
			// Answered from UserDirectory with no server message and no check that the user is in
			// this channel.
			IUser user = UserDirectory.GetUserById(userId);

			return user;
        }


        public override bool IsUserInChannel(Guid userId)
        {
            bool bIsInChannel = false;

            IMessage message = messageFactory.CreateCommandMessageIsUserInChannel(userId);

            SendSystemMessage(message);

            IMessage response = ReceiveSystemMessageByCorrelationId(message.MessageId);

            CommProtocolMessageInterpreter.ParseResponseMessageIsUserInChannel(response, out bIsInChannel);

			// Only a negative answer changes the cache. A true answer does not add an id that is
			// missing from users.
			if (!bIsInChannel && users.Contains(userId))
			{
				users.Remove(userId);
			}

			return bIsInChannel;
        }

        #endregion

        /**
        * PROTECTED METHODS
        * */

        #region Event Processing

        protected override void ProcessEventMessage(IMessage eventMessage)
        {
            UserEventArgs eua = null;
            Guid userId = Guid.Empty;
            string username = string.Empty;

            SessionEventArgs se = null;
            Guid sessionId = Guid.Empty;
            string sessionName = string.Empty;
            string sessionMetadata = string.Empty;

            // Four channel-level codes are handled here; every other code falls through to the
            // base class.
            int commandCode = eventMessage.Code;

            bool userJoinedChannel=false;
            bool userJoinedSession = false;

            switch (commandCode)
            {
                case MessageCodes.MsgsEventUserJoinedChannel:
                    // The two join flags are passed on so handlers can tell whether the user
                    // joined the channel, a session, or both.
                    CommProtocolMessageInterpreter.ParseEventMessageUserJoinedChannel(eventMessage, out userId, out username, out userJoinedChannel, out userJoinedSession);

                    eua = new UserEventArgs(userId, username, userJoinedChannel, userJoinedSession);
                    OnUserJoinedChannel(eua);
                    break;

                case MessageCodes.MsgsEventUserLeavedChannel:
                    CommProtocolMessageInterpreter.ParseEventMessageUserLeavedChannel(eventMessage, out userId, out username, out userJoinedChannel, out userJoinedSession);

                    eua = new UserEventArgs(userId, username, userJoinedChannel, userJoinedSession);
                    OnUserLeavedChannel(eua);
                    break;

                case MessageCodes.MsgsEventSessionCreated:
                    CommProtocolMessageInterpreter.ParseEventMessageSessionCreated(eventMessage, out sessionId, out sessionName, out sessionMetadata);

                    se = new SessionEventArgs(sessionId, sessionName, sessionMetadata);
                    OnSessionCreated(se);
                    break;

                case MessageCodes.MsgsEventSessionDestroyed:
                    CommProtocolMessageInterpreter.ParseEventMessageSessionDestroyed(eventMessage, out sessionId, out sessionName);

                    // The destroy event carries no metadata, so the args use the two-argument
                    // constructor.
                    se = new SessionEventArgs(sessionId, sessionName);
                    OnSessionDestroyed(se);
                    break;

                default:
                    base.ProcessEventMessage(eventMessage);
                    break;
            }
        }

        #endregion 

        #region Event Reactions

        protected override void OnSessionCreated(SessionEventArgs e)
        {
            // Guards against double handling: a session this client created itself is added here
            // directly from CreateSession, and the server's SessionCreated notice for the same id
            // then finds it present and neither re-adds it nor raises the event a second time.
            // The notice is handled on a dispatch thread while CreateSession runs: one at a time;
            // the event is raised outside the lock, since its handlers may wait on the window's
            // thread, which may be in CreateSession.
            bool added = false;
            lock (sessions)
            if (! sessions.ContainsSession(e.SessionId))
            {
				ClientSession cSession = new ClientSession(e.SessionId, e.SessionName);
                cSession.Initialize();
				sessions.AddSession(cSession);
                added = true;
            }
            if (added)
            {
                base.OnSessionCreated(e);
            }
        }


        protected override void OnSessionDestroyed(SessionEventArgs e)
        {
            // A session id that is not cached is ignored and no event is raised. Otherwise the
            // session is removed from the cache, destroyed, and only then is the event raised.
            if (sessions.ContainsSession(e.SessionId))
            {
                ISession s = sessions.GetSessionById(e.SessionId);
                sessions.RemoveSession(e.SessionId);
                s.Destroy();

                base.OnSessionDestroyed(e);
            }
        }


        protected override void OnUserJoinedChannel(UserEventArgs e)
        {
            // An id already in users is not added a second time and raises no event.
            // OnUserLeavedChannel mirrors this by ignoring leaves for ids that are not present, so
            // the list holds each user once.
            if (! users.Contains(e.UserId))
            {
                users.Add(e.UserId);
                base.OnUserJoinedChannel(e);
            }
        }


        protected override void OnUserLeavedChannel(UserEventArgs e)
        {
            if (users.Contains(e.UserId))
            {
                users.Remove(e.UserId);
                base.OnUserLeavedChannel(e);
            }
        }

        #endregion
    }
}
