using System;
using System.Text;
using EventMessageIds = Ixlarix.CommunicationLayer.CommProtocolMessageCodes;
using CommandMessageIds = Ixlarix.CommunicationLayer.CommProtocolMessageCodes;

namespace Ixlarix.CommunicationLayer
{
	/// <summary>
	/// This class is used to create messages
	/// based on the communication protocol.
	/// </summary>
	public class CommProtocolMessageFactory
	{
		#region Message creation
		/// <summary>
		/// Creates an event message "UserConnected" for the communication protocol.
		/// </summary>
		/// <param name="userId">User identifier.</param>
		/// <param name="username">Username.</param>
		/// <param name="isAdmin">Is the user an admin?</param>
		/// <param name="isHiddenObserver">Is the user an hidden observer?</param>
		/// <param name="role">User role.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateEventMessageUserConnected(Guid userId, string username, bool isAdmin, bool isHiddenObserver, UserRole role)
		{
			IMessage message = new Message(MessageTypes.Event, (int)EventMessageIds.UserConnected);
			message.Body = FormatUserData(userId, username, isAdmin, isHiddenObserver, role);

			return message;
		}

		public IMessage CreateEventMessageUserConnected(Guid userId, string username, string userMetadata, bool isAdmin, bool isHiddenObserver, UserRole role)
		{
			IMessage message = new Message(MessageTypes.Event, (int)EventMessageIds.UserConnected);
			message.Body = FormatUserDataWithMetadata(userId, username, userMetadata, isAdmin, isHiddenObserver, role);

			return message;
		}

		/// <summary>
		/// Creates an event message "UserDisconnected" for the communication protocol.
		/// </summary>
		/// <param name="userId">User identifier.</param>
		/// <param name="username">Username.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateEventMessageUserDisconnected(Guid userId, string username)
		{
			IMessage message = new Message(MessageTypes.Event, (int)EventMessageIds.UserDisconnected);
			message.Body = FormatUserData(userId, username);

			return message;
		}

		/// <summary>
		/// Creates an event message "ChannelCreated" for the communication protocol.
		/// </summary>
		/// <param name="channelId">Channel identifier.</param>
		/// <param name="channelName">Channel name.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateEventMessageChannelCreated(Guid channelId, string channelName)
		{
			IMessage message = new Message(MessageTypes.Event, (int)EventMessageIds.ChannelCreated);
			message.Body = FormatChannelData(channelId, channelName);

			return message;
		}

		/// <summary>
		/// Creates an event message "ChannelDestroyed" for the communication protocol.
		/// </summary>
		/// <param name="channelId">Channel identifier.</param>
		/// <param name="channelName">Channel name.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateEventMessageChannelDestroyed(Guid channelId, string channelName)
		{
			IMessage message = new Message(MessageTypes.Event, (int)EventMessageIds.ChannelDestroyed);
			message.Body = FormatChannelData(channelId, channelName);

			return message;
		}

		/// <summary>
		/// Creates an event message "UserJoinedChannel" for the communication protocol.
		/// </summary>
		/// <param name="userId">User identifier.</param>
		/// <param name="username">Username.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateEventMessageUserJoinedChannel(Guid userId, string username)
		{
			IMessage message = new Message(MessageTypes.Event, (int)EventMessageIds.UserJoinedChannel);
			message.Body = FormatUserData(userId, username);

			return message;
		}

		/// <summary>
		/// Creates an event message "UserLeavedChannel" for the communication protocol.
		/// </summary>
		/// <param name="userId">User identifier.</param>
		/// <param name="username">Username.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateEventMessageUserLeavedChannel(Guid userId, string username)
		{
			IMessage message = new Message(MessageTypes.Event, (int)EventMessageIds.UserLeavedChannel);
			message.Body = FormatUserData(userId, username);

			return message;
		}

		/// <summary>
		/// Creates an event message "SessionCreated" for the communication protocol.
		/// </summary>
		/// <param name="sessionId">Session identifier.</param>
		/// <param name="sessionName">Session name.</param>
		/// <param name="sessionMetadata">Session meta data.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateEventMessageSessionCreated(Guid sessionId, string sessionName, string sessionMetadata)
		{
			IMessage message = new Message(MessageTypes.Event, (int)EventMessageIds.SessionCreated);
			message.Body = FormatSessionData(sessionId, sessionName, sessionMetadata);

			return message;
		}

		/// <summary>
		/// Creates an event message "SessionDestroyed" for the communication protocol.
		/// </summary>
		/// <param name="sessionId">Session identifier.</param>
		/// <param name="sessionName">Session name.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateEventMessageSessionDestroyed(Guid sessionId, string sessionName)
		{
			IMessage message = new Message(MessageTypes.Event, (int)EventMessageIds.SessionDestroyed);
			message.Body = FormatSessionData(sessionId, sessionName);

			return message;
		}

		/// <summary>
		/// Creates an event message "UserJoinedSession" for the communication protocol.
		/// </summary>
		/// <param name="userId">User identifier.</param>
		/// <param name="username">Username.</param>
		/// <param name="isAdmin">Is the user an admin?</param>
		/// <param name="isHiddenObserver">Is the user an hidden observer?</param>
		/// <returns>The message object.</returns>
		public IMessage CreateEventMessageUserJoinedSession(Guid userId, string username, bool isAdmin, bool isHiddenObserver)
		{
			IMessage message = new Message(MessageTypes.Event, (int)EventMessageIds.UserJoinedSession);
			message.Body = FormatUserData(userId, username, isAdmin, isHiddenObserver);
			
			return message;
		}

		/// <summary>
		/// Creates an event message "UserLeavedSession" for the communication protocol.
		/// </summary>
		/// <param name="userId">User identifier.</param>
		/// <param name="username">Username.</param>
		/// <param name="isAdmin">Is the user an admin?</param>
		/// <param name="isHiddenObserver">Is the user an hidden observer?</param>
		/// <returns>The message object.</returns>
		public IMessage CreateEventMessageUserLeavedSession(Guid userId, string username, bool isAdmin, bool isHiddenObserver)
		{
			IMessage message = new Message(MessageTypes.Event, (int)EventMessageIds.UserLeavedSession);
			message.Body = FormatUserData(userId, username, isAdmin, isHiddenObserver);
			
			return message;
		}

		/// <summary>
		/// Creates a command message "Connect" for the communication protocol.
		/// </summary>
		/// <param name="userId">User identifier.</param>
		/// <param name="username">Username.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateCommandMessageConnect(Guid userId, string username)
		{
			IMessage message = new Message(MessageTypes.Command, (int)CommandMessageIds.Connect);
			message.Body = FormatUserData(userId, username);
			
			return message;
		}

		/// <summary>
		/// Creates a command message "Connect" for the communication protocol with password
		/// </summary>
		/// <param name="userId">User identifier.</param>
		/// <param name="username">Username.</param>
		/// <param name="password">Password.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateCommandMessageConnect(Guid userId, string username, string password)
		{
			IMessage message = new Message(MessageTypes.Command, (int)CommandMessageIds.Connect);
			message.Body = FormatUserData(userId, username, password);

			return message;
		}

		/// <summary>
		/// Creates a response message "Connect" for the communication protocol.
		/// </summary>
		/// <param name="sourceMessage">Message sent that generated this response.</param>
		/// <param name="messageType">Message type.</param>
		/// <param name="statusCode">Status code.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateResponseMessageConnect(IMessage sourceMessage, MessageTypes messageType, int statusCode, UserRole role)
		{
			IMessage message = new Message(messageType, (int)CommandMessageIds.Connect);
			message.CorrelationId = sourceMessage.MessageId;
			message.DestinationId = sourceMessage.SenderId;
			message.ContainerId = sourceMessage.ContainerId;

            StringBuilder body = new StringBuilder();
            body.AppendFormat("<s>{0}</s>", statusCode);
            body.AppendFormat("<r>{0}</r>", (int)role);
            
            message.Body = body.ToString();
			
			return message;
		}

		/// <summary>
		/// Creates a command message "Disconnect" for the communication protocol.
		/// </summary>
		/// <param name="userId">User identifier.</param>
		/// <param name="username">Username.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateCommandMessageDisconnect(Guid userId, string username)
		{
			IMessage message = new Message(MessageTypes.Command, (int)CommandMessageIds.Disconnect);
			message.Body = FormatUserData(userId, username);
			
			return message;
		}

		/// <summary>
		/// Creates a response message "Disconnect" for the communication protocol.
		/// </summary>
		/// <param name="sourceMessage">Message sent that generated this response.</param>
		/// <param name="messageType">Code of the message type.</param>
		/// <param name="statusCode">Status code.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateResponseMessageDisconnect(IMessage sourceMessage, MessageTypes messageType, int statusCode)
		{
			IMessage message = new Message(messageType, (int)CommandMessageIds.Disconnect);
			message.CorrelationId = sourceMessage.MessageId;
			message.DestinationId = sourceMessage.SenderId;
			message.ContainerId = sourceMessage.ContainerId;

			message.Body = string.Format("{0}", statusCode);

			return message;
		}

		/// <summary>
		/// Creates a command message "GetUsers" for the communication protocol.
		/// </summary>
		/// <returns>The message object.</returns>
		public IMessage CreateCommandMessageGetUsers()
		{
			IMessage message = new Message(MessageTypes.Command, (int)CommandMessageIds.GetUsers);
			message.Body = string.Empty;

			return message;
		}

        /// <summary>
        /// Creates a command message "LeavedMatch" for the communication protocol.
        /// </summary>
        /// <returns>The message object.</returns>
        public IMessage CreateCommandMessageLeavedMatch(string Username)
        {
            IMessage message = new Message(MessageTypes.Command, (int)CommandMessageIds.M_LeavedPartita);

            message.Body = string.Format("<un>{0}</un>", Escape(Username));

            return message;
        }

        /// <summary>
        /// Creates a response message "LeavedMatch" for the communication protocol.
        /// </summary>
        /// <param name="sourceMessage">Message sent that generated this response.</param>
        /// <returns>The message object.</returns>
        public IMessage CreateResponseMessageLeavedMatch(IMessage sourceMessage, Guid MatchGuid, int Position)
        {
            IMessage message = new Message(MessageTypes.Document, (int)CommandMessageIds.M_LeavedPartita);
            message.CorrelationId = sourceMessage.MessageId;
            message.DestinationId = sourceMessage.SenderId;
            message.ContainerId = sourceMessage.ContainerId;

            StringBuilder users = new StringBuilder();

            users.AppendFormat("<MatchGuid>{0}</MatchGuid>", MatchGuid);
            users.AppendFormat("<Position>{0}</Position>", Position);

            message.Body = users.ToString();

            return message;
        }

		/// <summary>
		/// Creates a response message "GetUsers" for the communication protocol.
		/// </summary>
		/// <param name="sourceMessage">Message sent that generated this response.</param>
		/// <param name="users">User collection.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateResponseMessageGetUsers(IMessage sourceMessage, UserCollection users)
		{
			IMessage message = new Message(MessageTypes.Document, (int)CommandMessageIds.GetUsers);
			StringBuilder usersInXML = new StringBuilder();

            foreach (IUser user in users)
            {
            	usersInXML.AppendFormat("<usr id=\"{0}\" ia={2} iho={3} r={4}>{1}</usr>", user.UserId.ToString("N"), Escape(user.Username), user.IsAdmin, user.IsHiddenObserver, (int)user.Role);
            }
            
            message.CorrelationId = sourceMessage.MessageId;
        	message.DestinationId = sourceMessage.SenderId;
        	message.ContainerId = sourceMessage.ContainerId;
        	message.Body = usersInXML.ToString();

			return message;
		}

		/// <summary>
		/// Creates a command message "GetUserById" for the communication protocol.
		/// </summary>
		/// <param name="userId">User identifier.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateCommandMessageGetUserById(Guid userId)
		{
			IMessage message = new Message(MessageTypes.Command, (int)CommandMessageIds.GetUserById);
			message.Body = string.Format("<id>{0}</id>", userId.ToString("N"));

			return message;
		}

		/// <summary>
		/// Creates a response message "GetUserById" for the communication protocol.
		/// </summary>
		/// <param name="sourceMessage">Message sent that generated this response.</param>
		/// <param name="user">User object.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateResponseMessageGetUserById(IMessage sourceMessage, IUser user)
		{
			IMessage message = new Message(MessageTypes.Document, (int)CommandMessageIds.GetUserById);
			
        	message.CorrelationId = sourceMessage.MessageId;
        	message.DestinationId = sourceMessage.SenderId;
        	message.ContainerId = sourceMessage.ContainerId;
			
        	if(user != null)
			{
        		message.Body = FormatUserData(user.UserId, user.Username, user.IsAdmin, user.IsHiddenObserver);
			}
			
        	return message;
		}

		/// <summary>
		/// Creates a command message "IsUserOnline" for the communication protocol.
		/// </summary>
		/// <param name="userId">User identifier.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateCommandMessageIsUserOnline(Guid userId)
		{
			IMessage message = new Message(MessageTypes.Command, (int)CommandMessageIds.IsUserOnline);
			message.Body = string.Format("<id>{0}</id>", userId.ToString("N"));

			return message;
		}

		/// <summary>
		/// Creates a response message "IsUserOnline" for the communication protocol.
		/// </summary>
		/// <param name="sourceMessage">Message sent that generated this response.</param>
		/// <param name="isOnline">Is user online? True or False.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateResponseMessageIsUserOnline(IMessage sourceMessage, bool isOnline)
		{
			IMessage message = new Message(MessageTypes.Document, (int)CommandMessageIds.IsUserOnline);
			message.CorrelationId = sourceMessage.MessageId;
        	message.DestinationId = sourceMessage.SenderId;
        	message.ContainerId = sourceMessage.ContainerId;
        	message.Body = string.Format("{0}", isOnline);

			return message;
		}

		/// <summary>
		/// Creates a command message "CreateChannel" for the communication protocol.
		/// </summary>
		/// <param name="channelName">Name of the new channel.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateCommandMessageCreateChannel(string channelName)
		{
			IMessage message = new Message(MessageTypes.Command, (int)CommandMessageIds.CreateChannel);
			message.Body = string.Format("<cn>{0}</cn>", channelName);

			return message;
		}

		/// <summary>
		/// Creates a response message "CreateChannel" for the communication protocol.
		/// </summary>
		/// <param name="sourceMessage">Message sent that generated this response.</param>
		/// <param name="channelId">Id of the created channel.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateResponseMessageCreateChannel(IMessage sourceMessage, Guid channelId)
		{
			IMessage message = new Message(MessageTypes.Document, (int)CommandMessageIds.CreateChannel);
			message.CorrelationId = sourceMessage.MessageId;
        	message.DestinationId = sourceMessage.SenderId;
        	message.ContainerId = sourceMessage.ContainerId;
        	message.Body = string.Format("<id>{0}</id>", channelId.ToString("N"));

			return message;
		}

		/// <summary>
		/// Creates a command message "DestroyChannel" for the communication protocol.
		/// </summary>
		/// <param name="channelId">Channel identifier.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateCommandMessageDestroyChannel(Guid channelId)
		{
			IMessage message = new Message(MessageTypes.Command, (int)CommandMessageIds.DestroyChannel);
			message.Body = string.Format("<id>{0}</id>", channelId.ToString("N"));

			return message;
		}

		/// <summary>
		/// Creates a response message "DestroyChannel" for the communication protocol.
		/// </summary>
		/// <param name="sourceMessage">Message sent that generated this response.</param>
		/// <param name="messageType">Message type.</param>
		/// <param name="statusCode">Status code.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateResponseMessageDestroyChannel(IMessage sourceMessage, MessageTypes messageType, int statusCode)
		{
			IMessage message = new Message(messageType, (int)CommandMessageIds.DestroyChannel);
			message.CorrelationId = sourceMessage.MessageId;
        	message.DestinationId = sourceMessage.SenderId;
        	message.ContainerId = sourceMessage.ContainerId;
        	message.Body = string.Format("{0}", statusCode);

			return message;
		}

		/// <summary>
		/// Creates a command message "GetChannels" for the communication protocol.
		/// </summary>
		/// <returns>The message object.</returns>
		public IMessage CreateCommandMessageGetChannels()
		{
			IMessage message = new Message(MessageTypes.Command, (int)CommandMessageIds.GetChannels);
			message.Body = string.Empty;

			return message;
		}

		/// <summary>
		/// Creates a response message "GetChannels" for the communication protocol.
		/// </summary>
		/// <param name="sourceMessage">Message sent that generated this response.</param>
		/// <param name="channels">Channel collection.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateResponseMessageGetChannels(IMessage sourceMessage, ChannelCollection channels)
		{
			IMessage message = new Message(MessageTypes.Document, (int)CommandMessageIds.GetChannels);
			StringBuilder channelsInXML = new StringBuilder();
            foreach(IChannel channel in channels)
            {
            	channelsInXML.AppendFormat("<cha id=\"{0}\">{1}</cha>", channel.ChannelId.ToString("N"), channel.ChannelName);
            }
            message.CorrelationId = sourceMessage.MessageId;
			message.DestinationId = sourceMessage.SenderId;
        	message.ContainerId = sourceMessage.ContainerId;
        	message.Body = channelsInXML.ToString();

			return message;
		}

		/// <summary>
		/// Creates a command message "GetChannelById" for the communication protocol.
		/// </summary>
		/// <param name="channelId">Channel identifier.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateCommandMessageGetChannelById(Guid channelId)
		{
			IMessage message = new Message(MessageTypes.Command, (int)CommandMessageIds.GetChannelById);
			message.Body = string.Format("<id>{0}</id>", channelId.ToString("N"));
			
			return message;
		}

		/// <summary>
		/// Creates a response message "GetChannelById" for the communication protocol.
		/// </summary>
		/// <param name="sourceMessage">Message sent that generated this response.</param>
		/// <param name="channel">Channel object.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateResponseMessageGetChannelById(IMessage sourceMessage, IChannel channel)
		{
			IMessage message = new Message(MessageTypes.Document, (int)CommandMessageIds.GetChannelById);
			message.CorrelationId = sourceMessage.MessageId;
        	message.DestinationId = sourceMessage.SenderId;
        	message.ContainerId = sourceMessage.ContainerId;
        	message.Body = FormatChannelData(channel.ChannelId, channel.ChannelName);

			return message;
		}

		/// <summary>
		/// Creates a command message "IsUserInChannel" for the communication protocol.
		/// </summary>
		/// <param name="userId">User identifier.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateCommandMessageIsUserInChannel(Guid userId)
		{
			IMessage message = new Message(MessageTypes.Command, (int)CommandMessageIds.IsUserInChannel);
			message.Body = string.Format("<id>{0}</id>", userId.ToString("N"));

			return message;
		}

		/// <summary>
		/// Creates a response message "IsUserInChannel" for the communication protocol.
		/// </summary>
		/// <param name="sourceMessage">Message sent that generated this response.</param>
		/// <param name="isInChannel">Is user in channel.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateResponseMessageIsUserInChannel(IMessage sourceMessage, bool isInChannel)
		{
			IMessage message = new Message(MessageTypes.Document, (int)CommandMessageIds.IsUserInChannel);
			message.CorrelationId = sourceMessage.MessageId;
        	message.DestinationId = sourceMessage.SenderId;
        	message.ContainerId = sourceMessage.ContainerId;
			message.Body = string.Format("{0}", isInChannel);

			return message;
		}

		/// <summary>
		/// Creates a command message "JoinChannel" for the communication protocol.
		/// </summary>
		/// <param name="userId">User identifier.</param>
		/// <param name="username">Username.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateCommandMessageJoinChannel(Guid userId, string username)
		{
			IMessage message = new Message(MessageTypes.Command, (int)CommandMessageIds.JoinChannel);
			message.Body = FormatUserData(userId, username);

			return message;
		}

		/// <summary>
		/// Creates a response message "JoinChannel" for the communication protocol.
		/// </summary>
		/// <param name="sourceMessage">Message sent that generated this response.</param>
		/// <param name="messageType">Message type.</param>
		/// <param name="statusCode">Status code.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateResponseMessageJoinChannel(IMessage sourceMessage, MessageTypes messageType, int statusCode)
		{
			IMessage message = new Message(messageType, (int)CommandMessageIds.JoinChannel);
			message.CorrelationId = sourceMessage.MessageId;
        	message.DestinationId = sourceMessage.SenderId;
        	message.ContainerId = sourceMessage.ContainerId;
        	message.Body = string.Format("{0}", statusCode);

			return message;
		}

		/// <summary>
		/// Creates a command message "LeaveChannel" for the communication protocol.
		/// </summary>
		/// <param name="userId">User identifier.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateCommandMessageLeaveChannel(Guid userId)
		{
			IMessage message = new Message(MessageTypes.Command, (int)CommandMessageIds.LeaveChannel);
			message.Body = string.Format("<id>{0}</id>", userId.ToString("N"));

			return message;
		}

		/// <summary>
		/// Creates a response message "LeaveChannel" for the communication protocol.
		/// </summary>
		/// <param name="sourceMessage">Message sent that generated this response.</param>
		/// <param name="messageType">Message type.</param>
		/// <param name="statusCode">Status code.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateResponseMessageLeaveChannel(IMessage sourceMessage, MessageTypes messageType, int statusCode)
		{
			IMessage message = new Message(messageType, (int)CommandMessageIds.LeaveChannel);
			message.CorrelationId = sourceMessage.MessageId;
        	message.DestinationId = sourceMessage.SenderId;
        	message.ContainerId = sourceMessage.ContainerId;
        	message.Body = string.Format("{0}", statusCode);

			return message;
		}

		/// <summary>
		/// Creates a command message "CreateSession" for the communication protocol.
		/// </summary>
		/// <param name="sessionName">Name of the new session.</param>
		/// <param name="sessionMetadata">Session metadata as string.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateCommandMessageCreateSession(string sessionName, string sessionMetadata)
		{
			IMessage message = new Message(MessageTypes.Command, (int)CommandMessageIds.CreateSession);

            StringBuilder body = new StringBuilder();
            body.AppendFormat("<sn>{0}</sn>", sessionName);
            body.AppendFormat("<meta>{0}</meta>", sessionMetadata);

            message.Body = body.ToString();
			
			return message;
		}

		/// <summary>
		/// Creates a response message "CreateSession" for the communication protocol.
		/// </summary>
		/// <param name="sourceMessage">Message sent that generated this response.</param>
		/// <param name="sessionId">Id of the created session.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateResponseMessageCreateSession(IMessage sourceMessage, Guid sessionId)
		{
			IMessage message = new Message(MessageTypes.Document, (int)CommandMessageIds.CreateSession);
			message.CorrelationId = sourceMessage.MessageId;
        	message.DestinationId = sourceMessage.SenderId;
        	message.ContainerId = sourceMessage.ContainerId;
        	message.Body = string.Format("<id>{0}</id>", sessionId.ToString("N"));

			return message;
		}

		/// <summary>
		/// Creates a command message "DestroySession" for the communication protocol.
		/// </summary>
		/// <param name="sessionId">Session identifier.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateCommandMessageDestroySession(Guid sessionId)
		{
			IMessage message = new Message(MessageTypes.Command, (int)CommandMessageIds.DestroySession);
			message.Body = string.Format("<id>{0}</id>", sessionId.ToString("N"));

			return message;
		}

		/// <summary>
		/// Creates a response message "DestroySession" for the communication protocol.
		/// </summary>
		/// <param name="sourceMessage">Message sent that generated this response.</param>
		/// <param name="messageType">Message type.</param>
		/// <param name="statusCode">Status code.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateResponseMessageDestroySession(IMessage sourceMessage, MessageTypes messageType, int statusCode)
		{
			IMessage message = new Message(messageType, (int)CommandMessageIds.DestroySession);
			message.CorrelationId = sourceMessage.MessageId;
        	message.DestinationId = sourceMessage.SenderId;
        	message.ContainerId = sourceMessage.ContainerId;
        	message.Body = string.Format("{0}", statusCode);

			return message;
		}

		/// <summary>
		/// Creates a command message "GetSessions" for the communication protocol.
		/// </summary>
		/// <returns>The message object.</returns>
		public IMessage CreateCommandMessageGetSessions()
		{
			IMessage message = new Message(MessageTypes.Command, (int)CommandMessageIds.GetSessions);
			message.Body = string.Empty;

			return message;
		}

		/// <summary>
		/// Creates a response message "GetSessions" for the communication protocol.
		/// </summary>
		/// <param name="sourceMessage">Message sent that generated this response.</param>
		/// <param name="sessions">Session collection.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateResponseMessageGetSessions(IMessage sourceMessage, SessionCollection sessions)
		{
			IMessage message = new Message(MessageTypes.Document, (int)CommandMessageIds.GetSessions);
			StringBuilder sessionsInXML = new StringBuilder();
            foreach(ISession session in sessions)
            {
            	sessionsInXML.AppendFormat("<ses id=\"{0}\">{1}</ses>", session.SessionId.ToString("N"), session.SessionName);
            }

            message.CorrelationId = sourceMessage.MessageId;
        	message.DestinationId = sourceMessage.SenderId;
        	message.ContainerId = sourceMessage.ContainerId;
        	message.Body = sessionsInXML.ToString();

			return message;
		}

		/// <summary>
		/// Creates a command message "GetSessionById" for the communication protocol.
		/// </summary>
		/// <param name="sessionId">Session identifier.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateCommandMessageGetSessionById(Guid sessionId)
		{
			IMessage message = new Message(MessageTypes.Command, (int)CommandMessageIds.GetSessionById);
			message.Body = string.Format("<id>{0}</id>", sessionId.ToString("N"));
			
			return message;
		}

		/// <summary>
		/// Creates a response message "GetSessionById" for the communication protocol.
		/// </summary>
		/// <param name="sourceMessage">Message sent that generated this response.</param>
		/// <param name="session">Session object.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateResponseMessageGetSessionById(IMessage sourceMessage, ISession session)
		{
			IMessage message = new Message(MessageTypes.Document, (int)CommandMessageIds.GetSessionById);
			message.CorrelationId = sourceMessage.MessageId;
        	message.DestinationId = sourceMessage.SenderId;
        	message.ContainerId = sourceMessage.ContainerId;
        	message.Body = FormatSessionData(session.SessionId, session.SessionName);

			return message;
		}

		/// <summary>
		/// Creates a command message "IsUserInSession" for the communication protocol.
		/// </summary>
		/// <param name="userId">User identifier.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateCommandMessageIsUserInSession(Guid userId)
		{
			IMessage message = new Message(MessageTypes.Command, (int)CommandMessageIds.IsUserInSession);
			message.Body = string.Format("<id>{0}</id>", userId.ToString("N"));

			return message;
		}

		/// <summary>
		/// Creates a response message "IsUserInSession" for the communication protocol.
		/// </summary>
		/// <param name="sourceMessage">Message sent that generated this response.</param>
		/// <param name="isInSession">Is user in session.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateResponseMessageIsUserInSession(IMessage sourceMessage, bool isInSession)
		{
			IMessage message = new Message(MessageTypes.Document, (int)CommandMessageIds.IsUserInSession);
			message.CorrelationId = sourceMessage.MessageId;
        	message.DestinationId = sourceMessage.SenderId;
        	message.ContainerId = sourceMessage.ContainerId;
        	message.Body = string.Format("{0}", isInSession);

			return message;
		}

		/// <summary>
		/// Creates a command message "JoinSession" for the communication protocol.
		/// </summary>
		/// <param name="userId">User identifier.</param>
		/// <param name="username">Username.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateCommandMessageJoinSession(Guid userId, string username)
		{
			IMessage message = new Message(MessageTypes.Command, (int)CommandMessageIds.JoinSession);
			message.Body = FormatUserData(userId, username);

			return message;
		}

		/// <summary>
		/// Creates a response message "JoinSession" for the communication protocol.
		/// </summary>
		/// <param name="sourceMessage">Message sent that generated this response.</param>
		/// <param name="messageType">Message type.</param>
		/// <param name="statusCode">Status code.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateResponseMessageJoinSession(IMessage sourceMessage, MessageTypes messageType, int statusCode)
		{
			IMessage message = new Message(messageType, (int)CommandMessageIds.JoinSession);
			message.CorrelationId = sourceMessage.MessageId;
        	message.DestinationId = sourceMessage.SenderId;
        	message.ContainerId = sourceMessage.ContainerId;
        	message.Body = string.Format("{0}", statusCode);

			return message;
		}

		/// <summary>
		/// Creates a command message "LeaveSession" for the communication protocol.
		/// </summary>
		/// <param name="userId">User identifier.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateCommandMessageLeaveSession(Guid userId)
		{
			IMessage message = new Message(MessageTypes.Command, (int)CommandMessageIds.LeaveSession);
			message.Body = string.Format("<id>{0}</id>", userId.ToString("N"));

			return message;
		}

		/// <summary>
		/// Creates a response message "LeaveSession" for the communication protocol.
		/// </summary>
		/// <param name="sourceMessage">Message sent that generated this response.</param>
		/// <param name="messageType">Message type.</param>
		/// <param name="statusCode">Status code.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateResponseMessageLeaveSession(IMessage sourceMessage, MessageTypes messageType, int statusCode)
		{
			IMessage message = new Message(messageType, (int)CommandMessageIds.LeaveSession);
			message.CorrelationId = sourceMessage.MessageId;
        	message.DestinationId = sourceMessage.SenderId;
        	message.ContainerId = sourceMessage.ContainerId;
        	message.Body = string.Format("{0}", statusCode);

			return message;
		}

		/// <summary>
		/// Creates an error message "ConnectionRefused" for the communication protocol.
		/// </summary>
		/// <param name="userId">The user identifier.</param>
		/// <param name="message">Error message.</param>
		/// <returns>The message object.</returns>
		public IMessage CreateErrorMessageConnectionRefused(Guid userId, string message)
		{
			IMessage msg = new Message(MessageTypes.Error, (int)ErrorMessageIds.ConnectionRefused);
			msg.DestinationId = userId;
			msg.Body = message;
			
			return msg;
		}
		#endregion

        #region Format methods
        /// <summary>
        /// Writes a user name as element text, so that markup in the name stays text.
        /// </summary>
        private static string Escape(string text)
        {
            return text == null ? null : text.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;");
        }

        /// <summary>
		/// Formats message body for a user object.
		/// </summary>
		/// <param name="userId">User identifier.</param>
		/// <param name="username">Username.</param>
		/// <param name="isAdmin">Is the user an admin?</param>
		/// <param name="isHiddenObserver">Is the user an hidden observer?</param>
		/// <returns>Formatted body.</returns>
		private string FormatUserData(Guid userId, string username, bool isAdmin, bool isHiddenObserver)
		{
			StringBuilder body = new StringBuilder();
			
        	body.AppendFormat("<id>{0}</id>", userId.ToString("N"));
        	body.AppendFormat("<un>{0}</un>", Escape(username));
            body.AppendFormat("<ia>{0}</ia>", isAdmin);
        	body.AppendFormat("<iho>{0}</iho>", isHiddenObserver);
			
			return body.ToString();
		}

		/// <summary>
		/// Formats message body for a user object.
		/// </summary>
		/// <param name="userId">User identifier.</param>
		/// <param name="username">Username.</param>
		/// <param name="isAdmin">Is the user an admin?</param>
		/// <param name="isHiddenObserver">Is the user an hidden observer?</param>
		/// <returns>Formatted body.</returns>
		private string FormatUserData(Guid userId, string username, bool isAdmin, bool isHiddenObserver, UserRole role)
		{
			StringBuilder body = new StringBuilder();
			
			body.AppendFormat("<id>{0}</id>", userId.ToString("N"));
			body.AppendFormat("<un>{0}</un>", Escape(username));
			body.AppendFormat("<ia>{0}</ia>", isAdmin);
			body.AppendFormat("<iho>{0}</iho>", isHiddenObserver);
			body.AppendFormat("<ro>{0}</ro>", (int) role);
			
			return body.ToString();
		}

		/// <summary>
		/// Formats message body for a user object.
		/// </summary>
		/// <param name="userId">User identifier.</param>
		/// <param name="username">Username.</param>
		/// <returns>Formatted body.</returns>
		private string FormatUserData(Guid userId, string username)
		{
			StringBuilder body = new StringBuilder();
			
        	body.AppendFormat("<id>{0}</id>", userId.ToString("N"));
        	body.AppendFormat("<un>{0}</un>", Escape(username));
			
			return body.ToString();
		}

		/// <summary>
		/// Formats message body for a user object.
		/// </summary>
		/// <param name="userId">User identifier.</param>
		/// <param name="username">Username.</param>
		/// <param name="password">Password</param>
		/// <returns>Formatted body.</returns>
		private string FormatUserData(Guid userId, string username, string password)
		{
			StringBuilder body = new StringBuilder();

			body.AppendFormat("<id>{0}</id>", userId.ToString("N"));
			body.AppendFormat("<un>{0}</un>", Escape(username));
			body.AppendFormat("<pw>{0}</pw>", password);

			return body.ToString();
		}

		/// <summary>
		/// Formats message body for a user object.
		/// </summary>
		/// <param name="userId">User identifier.</param>
		/// <param name="username">Username.</param>
		/// <param name="isAdmin">Is the user an admin?</param>
		/// <param name="isHiddenObserver">Is the user an hidden observer?</param>
		/// <returns>Formatted body.</returns>
		private string FormatUserDataWithMetadata(Guid userId, string username, string userMetadata, bool isAdmin, bool isHiddenObserver, UserRole role)
		{
			StringBuilder body = new StringBuilder();

			body.AppendFormat("<id>{0}</id>", userId.ToString("N"));
			body.AppendFormat("<un>{0}</un>", Escape(username));
			body.AppendFormat("<ia>{0}</ia>", isAdmin);
			body.AppendFormat("<iho>{0}</iho>", isHiddenObserver);
			body.AppendFormat("<meta>{0}</meta>", userMetadata);
			body.AppendFormat("<ro>{0}</ro>", (int) role);

			return body.ToString();
		}

		/// <summary>
		/// Formats message body for a channel object.
		/// </summary>
		/// <param name="channelId">Channel identifier.</param>
		/// <param name="channelName">Channel name.</param>
		/// <returns>Formatted body.</returns>
		private string FormatChannelData(Guid channelId, string channelName)
		{
			StringBuilder body = new StringBuilder();
			
			body.AppendFormat("<id>{0}</id>", channelId.ToString("N"));
			body.AppendFormat("<cn>{0}</cn>", channelName);
			
			return body.ToString();
		}

		/// <summary>
		/// Formats message body for a session object.
		/// </summary>
		/// <param name="sessionId">Session identifier.</param>
		/// <param name="sessionName">Session name.</param>
		/// <returns>Formatted body.</returns>
		private string FormatSessionData(Guid sessionId, string sessionName)
		{
			StringBuilder body = new StringBuilder();
			
			body.AppendFormat("<id>{0}</id>", sessionId.ToString("N"));
			body.AppendFormat("<sn>{0}</sn>", sessionName);
			
			return body.ToString();
		}

		private string FormatSessionData(Guid sessionId, string sessionName, string sessionMetadata)
		{
			StringBuilder body = new StringBuilder();
			
			body.AppendFormat("<id>{0}</id>", sessionId.ToString("N"));
			body.AppendFormat("<sn>{0}</sn>", sessionName);
			body.AppendFormat("<meta>{0}</meta>", sessionMetadata);
			
			return body.ToString();
		}
        #endregion

        #region New M_ command message

        public IMessage CreateCommandGetStatusTorneoAndStart(string username, bool start, int torneoID)
        {
            IMessage message = new Message(MessageTypes.Command, (int)CommandMessageIds.M_SendStatusTorneoAndStart);

            message.Body = string.Format("<un>{0}</un>", Escape(username));
            
            if (start)
                message.Body += string.Format("<start>{0}</start>", 1);
            else
                message.Body += string.Format("<start>{0}</start>", 0);

            message.Body += string.Format("<torneoid>{0}</torneoid>", torneoID);

            return message;
        }

        /// <summary>
        /// Creates a response message "GetStatusTorneoAndStart" for the communication protocol.
        /// </summary>
        /// <returns>The message object.</returns>
        public IMessage CreateResponseMessageGetStatusTorneoAndStart(IMessage sourceMessage, int stato, int torneoID, int turnoID, string metadata)
        {
            IMessage message = new Message(MessageTypes.Document, (int)CommandMessageIds.M_SendStatusTorneoAndStart);
            message.CorrelationId = sourceMessage.MessageId;
            message.DestinationId = sourceMessage.SenderId;
            message.ContainerId = sourceMessage.ContainerId;

            StringBuilder users = new StringBuilder();
            
            users.AppendFormat("<stato>{0}</stato>", stato);
            users.AppendFormat("<torneoid>{0}</torneoid>", torneoID);
            users.AppendFormat("<turnoid>{0}</turnoid>", turnoID);
            users.AppendFormat("<metadata>{0}</metadata>", metadata);

            message.Body = users.ToString();

            return message;
        }

        public IMessage CreateCommandTorneoEliminaAssenti(string username, int torneoID, bool start)
        {
            IMessage message = new Message(MessageTypes.Command, (int)CommandMessageIds.TorneoEliminaAssenti);

            message.Body = string.Format("<un>{0}</un>", Escape(username));
            message.Body += string.Format("<torneoid>{0}</torneoid>", torneoID);

            if (start)
                message.Body += string.Format("<start>{0}</start>", 1);
            else
                message.Body += string.Format("<start>{0}</start>", 0);

            return message;
        }

        /// <summary>
        /// Creates a response message "TorneoEliminaAssenti" for the communication protocol.
        /// </summary>
        /// <returns>The message object.</returns>
        public IMessage CreateResponseMessageTorneoEliminaAssenti(IMessage sourceMessage, int stato, int torneoID, string metadata)
        {
            IMessage message = new Message(MessageTypes.Document, (int)CommandMessageIds.TorneoEliminaAssenti);
            message.CorrelationId = sourceMessage.MessageId;
            message.DestinationId = sourceMessage.SenderId;
            message.ContainerId = sourceMessage.ContainerId;

            StringBuilder users = new StringBuilder();
            
            users.AppendFormat("<stato>{0}</stato>", stato);
            users.AppendFormat("<torneoid>{0}</torneoid>", torneoID);
            users.AppendFormat("<metadata>{0}</metadata>", metadata);

            message.Body = users.ToString();

            return message;
        }

        #endregion
    }
}
