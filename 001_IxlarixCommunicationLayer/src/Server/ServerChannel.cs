using System;
using System.Threading;

namespace Ixlarix.CommunicationLayer.Server
{
	/// <summary>
	/// The server side of a channel: it answers the channel commands the clients send and tells
	/// the joined users about joins, leaves and sessions.
	/// </summary>
	public class ServerChannel : BaseChannel
	{
		/// <summary>
		/// Initializes a new instance of the ServerChannel class.
		/// </summary>
		/// <param name="channelId">The channel Id.</param>
		/// <param name="channelName">The name of the channel.</param>
		public ServerChannel(Guid channelId, string channelName)
			: base(channelId, channelName)
		{
		}

		public override void JoinChannel(Guid userId, string username)
		{
			JoinChannel(userId, username, null);
		}

		public override void LeaveChannel(Guid userId)
		{
			LeaveChannel(userId, null);
		}

		public override Guid CreateSession(string sessionName)
		{
			return CreateSession(sessionName, string.Empty, null);
		}

		public override Guid CreateSession(string sessionName, string sessionMetadata)
		{
			return CreateSession(sessionName, sessionMetadata, null);
		}

		public override void DestroySession(Guid sessionId)
		{
			DestroySession(sessionId, null);
		}

		public override SessionCollection GetSessions()
		{
			return this.sessions;
		}

		/// <summary>
		/// Returns the ServerSession with that id, or null.
		/// </summary>
		public override ISession GetSessionById(Guid sessionId)
		{
			return this.sessions.GetSessionById(sessionId);
		}

		public override UserCollection GetUsers()
		{
			return this.Users;
		}

		public override IUser GetUserById(Guid userId)
		{
			return this.UserDirectory.GetUserById(userId);
		}

		public override bool IsUserInChannel(Guid userId)
		{
			return this.users.Contains(userId);
		}

		/// <summary>
		/// Sends a (broadcast) message to all users in the channel.
		/// </summary>
		public void SendMessageToAll(IMessage message)
		{
			Monitor.Enter(this.users);

			try
			{
				IMessage fullMessage;

				foreach (Guid userId in this.users)
				{
					if (userId != Guid.Empty)
					{
						fullMessage = new Message(message.Type, message.Code);
						fullMessage.CorrelationId = message.CorrelationId;
						fullMessage.SenderId = message.SenderId;
						fullMessage.DestinationId = userId;
						fullMessage.ContainerId = message.ContainerId;
						fullMessage.Body = message.Body;
						SendSystemMessage(fullMessage);
					}
				}
			}
			finally
			{
				Monitor.Exit(this.users);
			}
		}

		/// <summary>
		/// Processes the command messages of the channel; the others go to the base, which raises
		/// CommandMessageReceived.
		/// </summary>
		protected override void ProcessCommandMessage(IMessage message)
		{
			IMessage msg = message;
			IMessage response = null;
			Guid userId = Guid.Empty;
			Guid sessionId = Guid.Empty;
			string username = string.Empty;
			string sessionName = string.Empty;
			string sessionMetadata = string.Empty;
			bool isAdmin = false;
			bool isHiddenObserver = false;

			switch (msg.Code)
			{
				case MessageCodes.JoinChannel:
					CommProtocolMessageInterpreter.ParseCommandMessageJoinChannel(msg, out userId, out username, out isAdmin, out isHiddenObserver);
					JoinChannel(userId, username, msg);
					break;

				case MessageCodes.LeaveChannel:
					CommProtocolMessageInterpreter.ParseCommandMessageLeaveChannel(msg, out userId);
					LeaveChannel(userId, msg);
					break;

				case MessageCodes.CreateSession:
					CommProtocolMessageInterpreter.ParseCommandMessageCreateSession(msg, out sessionName, out sessionMetadata);
					CreateSession(sessionName, sessionMetadata, msg);
					break;

				case MessageCodes.DestroySession:
					CommProtocolMessageInterpreter.ParseCommandMessageDestroySession(msg, out sessionId);
					DestroySession(sessionId, msg);
					break;

				case MessageCodes.GetSessions:
					CommProtocolMessageInterpreter.ParseCommandMessageGetSessions(msg);
					response = this.messageFactory.CreateResponseMessageGetSessions(msg, this.sessions);
					SendSystemMessage(response);
					break;

				case MessageCodes.GetSessionById:
					CommProtocolMessageInterpreter.ParseCommandMessageGetSessionById(msg, out sessionId);
					response = this.messageFactory.CreateResponseMessageGetSessionById(msg, GetSessionById(sessionId));
					SendSystemMessage(response);
					break;

				case MessageCodes.GetUsers:
					CommProtocolMessageInterpreter.ParseCommandMessageGetUsers(msg);
					response = this.messageFactory.CreateResponseMessageGetUsers(msg, this.Users);
					SendSystemMessage(response);
					break;

				case MessageCodes.GetUserById:
					CommProtocolMessageInterpreter.ParseCommandMessageGetUserById(msg, out userId);
					response = this.messageFactory.CreateResponseMessageGetUserById(msg, GetUserById(userId));
					SendSystemMessage(response);
					break;

				case MessageCodes.IsUserInChannel:
					CommProtocolMessageInterpreter.ParseCommandMessageIsUserInChannel(msg, out userId);
					response = this.messageFactory.CreateResponseMessageIsUserInChannel(msg, IsUserInChannel(userId));
					SendSystemMessage(response);
					break;

				default:
					base.ProcessCommandMessage(msg);
					break;
			}
		}

		/// <summary>
		/// Joins the user to the channel; a user already in it gets an error reply.
		/// </summary>
		private void JoinChannel(Guid userId, string username, IMessage sourceMessage)
		{
			if (!this.users.Contains(userId))
			{
				Monitor.Enter(this.users);
				this.users.Add(userId);
				Monitor.Exit(this.users);

				if (sourceMessage != null)
				{
					IMessage response = this.messageFactory.CreateResponseMessageJoinChannel(sourceMessage, MessageTypes.Document, MessageCodes.Ok);
					SendSystemMessage(response);
				}

				//notify the participants that a new user joined
				IMessage eventMessage = this.messageFactory.CreateEventMessageUserJoinedChannel(userId, username);
				SendMessageToAll(eventMessage);
				UserEventArgs args = new UserEventArgs(userId, username, false, false);
				OnUserJoinedChannel(args);
			}
			else
			{
				if (sourceMessage != null)
				{
					IMessage response = this.messageFactory.CreateResponseMessageJoinChannel(sourceMessage, MessageTypes.Error, MessageCodes.Forbidden);
					SendSystemMessage(response);
				}
			}
		}

		/// <summary>
		/// Takes the user out of the channel and tells the users left in it.
		/// </summary>
		private void LeaveChannel(Guid userId, IMessage sourceMessage)
		{
			if (this.users.Contains(userId))
			{
				IUser user = this.UserDirectory.GetUserById(userId);
				string username = user.Username;

				Monitor.Enter(this.users);
				this.users.Remove(userId);
				Monitor.Exit(this.users);

				if (sourceMessage != null)
				{
					IMessage response = this.messageFactory.CreateResponseMessageLeaveChannel(sourceMessage, MessageTypes.Document, MessageCodes.Ok);
					SendSystemMessage(response);
				}

				IMessage eventMessage = this.messageFactory.CreateEventMessageUserLeavedChannel(userId, username);
				SendMessageToAll(eventMessage);
				UserEventArgs args = new UserEventArgs(userId, username, false, false);
				OnUserLeavedChannel(args);
			}
		}

		private Guid CreateSession(string sessionName, string sessionMetadata, IMessage sourceMessage)
		{
			Guid sessionId = Guid.NewGuid();
			ServerSession session = new ServerSession(sessionId, sessionName);
			session.Initialize();
			this.sessions.AddSession(session);

			if (sourceMessage != null)
			{
				IMessage response = this.messageFactory.CreateResponseMessageCreateSession(sourceMessage, sessionId);
				SendSystemMessage(response);
			}

			IMessage eventMessage = this.messageFactory.CreateEventMessageSessionCreated(sessionId, sessionName, sessionMetadata);
			SendMessageToAll(eventMessage);

			SessionEventArgs se = new SessionEventArgs(sessionId, sessionName, sessionMetadata);
			OnSessionCreated(se);

			return sessionId;
		}

		private void DestroySession(Guid sessionId, IMessage sourceMessage)
		{
			ISession session = this.sessions.GetSessionById(sessionId);
			string sessionName = session.SessionName;

			this.sessions.RemoveSession(sessionId);
			session.Destroy();

			if (sourceMessage != null)
			{
				IMessage response = this.messageFactory.CreateResponseMessageDestroySession(sourceMessage, MessageTypes.Document, MessageCodes.Ok);
				SendSystemMessage(response);
			}

			IMessage eventMessage = this.messageFactory.CreateEventMessageSessionDestroyed(sessionId, sessionName);
			SendMessageToAll(eventMessage);

			SessionEventArgs se = new SessionEventArgs(sessionId, sessionName);
			OnSessionDestroyed(se);
		}
	}
}
