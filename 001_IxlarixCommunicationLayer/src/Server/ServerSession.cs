using Ixlarix.Common.Log;
using System;
using System.Collections.Generic;
using System.Threading;

namespace Ixlarix.CommunicationLayer.Server
{
	/// <summary>
	/// Version Commentary:
	/// ServerSession implemented using the BaseSession class
	/// </summary>
	public class ServerSession : BaseSession
	{
		/// <summary>
		/// Initializes a new instance of the ServerSession class.
		/// </summary>
		/// <param name="sessionId">The session Id.</param>
		/// <param name="sessionName">The name of the session.</param>
		public ServerSession(Guid sessionId, string sessionName)
			: base(sessionId, sessionName)
		{
		}

		/// <summary>
		/// Joins the user to the session.
		/// </summary>
		/// <param name="userId">The user Id.</param>
		/// <param name="username">The username.</param>
		public override void JoinSession(Guid userId, string username)
		{
			JoinSession(userId, username, null, false, false);
		}

		/// <summary>
		/// Leaves the session.
		/// </summary>
		/// <param name="userId">The user Id.</param>
		public override void LeaveSession(Guid userId)
		{
			LeaveSession(userId, null);
		}

		/// <summary>
		/// Gets the collection of users.
		/// </summary>
		public override UserCollection GetUsers()
		{
			return this.Users;
		}

		/// <summary>
		/// Gets a specific user.
		/// </summary>
		/// <param name="userId">The user Id.</param>
		public override IUser GetUserById(Guid userId)
		{
			return this.UserDirectory.GetUserById(userId);
		}

		/// <summary>
		/// Determines whether the user is in the session.
		/// </summary>
		/// <param name="userId">The user Id.</param>
		public override bool IsUserInSession(Guid userId)
		{
			return this.users.Contains(userId);
		}

		/// <summary>
		/// Sends a (broadcast) message to all users in the session.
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
		/// Processes the command message.
		/// </summary>
		/// <param name="message">The command message.</param>
		protected override void ProcessCommandMessage(IMessage message)
		{
			IMessage msg = message;
			IMessage response = null;
			Guid userId = Guid.Empty;
			string username = string.Empty;

			switch (msg.Code)
			{
				case MessageCodes.JoinSession:
					bool isAdmin = false;
					bool isHiddenObserver = false;
					CommProtocolMessageInterpreter.ParseCommandMessageJoinSession(msg, out userId, out username, out isAdmin, out isHiddenObserver);
					JoinSession(userId, username, msg, isAdmin, isHiddenObserver);
					break;

				case MessageCodes.LeaveSession:
					logger.Warn("----------------------------> CLIENT REQUEST LEAVESESSION");
					CommProtocolMessageInterpreter.ParseCommandMessageLeaveSession(msg, out userId);
					LeaveSession(userId, msg);
					break;

				case MessageCodes.GetUsers:
					CommProtocolMessageInterpreter.ParseCommandMessageGetUsers(msg);
					response = this.messageFactory.CreateResponseMessageGetUsers(msg, this.Users);
					SendSystemMessage(response);
					break;

				case MessageCodes.GetUserById:
					CommProtocolMessageInterpreter.ParseCommandMessageGetUserById(msg, out userId);
					IUser user = GetUserById(userId);
					response = this.messageFactory.CreateResponseMessageGetUserById(msg, user);
					SendSystemMessage(response);
					break;

				case MessageCodes.IsUserInSession:
					CommProtocolMessageInterpreter.ParseCommandMessageIsUserInSession(msg, out userId);
					bool isUserInSession = IsUserInSession(userId);
					response = this.messageFactory.CreateResponseMessageIsUserInSession(msg, isUserInSession);
					SendSystemMessage(response);
					break;

				default:
					base.ProcessCommandMessage(msg);
					break;
			}
		}

		/// <summary>
		/// Joins the user the session.
		/// </summary>
		/// <param name="userId">The user Id.</param>
		/// <param name="username">The username.</param>
		/// <param name="sourceMessage">The source message.</param>
		private void JoinSession(Guid userId, string username, IMessage sourceMessage, bool isAdmin, bool isHiddenObserver)
		{
			if (!this.users.Contains(userId))
			{
				Monitor.Enter(this.users);
				this.users.Add(userId);
				Monitor.Exit(this.users);

				if (sourceMessage != null)
				{
					IMessage response = this.messageFactory.CreateResponseMessageJoinSession(sourceMessage, MessageTypes.Document, MessageCodes.Ok);
					SendSystemMessage(response);
				}

				//notify the participants that a new user joined
				IUser user = this.Users.GetUserById(userId);
				IMessage eventMessage = this.messageFactory.CreateEventMessageUserJoinedSession(userId, username, user.IsAdmin, user.IsHiddenObserver);
				SendMessageToAll(eventMessage);
				UserEventArgs args = new UserEventArgs(userId, username, isAdmin, isHiddenObserver);
				OnUserJoinedSession(args);
			}
			else
			{
				if (sourceMessage != null)
				{
					IMessage response = this.messageFactory.CreateResponseMessageJoinSession(sourceMessage, MessageTypes.Error, MessageCodes.Forbidden);
					SendSystemMessage(response);
				}
			}
		}

		/// <summary>
		/// Leaves the session.
		/// </summary>
		/// <param name="userId">The user Id.</param>
		/// <param name="sourceMessage">The source message.</param>
		private void LeaveSession(Guid userId, IMessage sourceMessage)
		{
			if (this.users.Contains(userId))
			{
				IUser user = this.UserDirectory.GetUserById(userId);
				string username = user.Username;

				try
				{
					//send response
					if (sourceMessage != null)
					{
						logger.Warn("------------------------------> COMM DISCONNECT LEAVESESSION BEFORE MESSAGE" + user.Username);
						IMessage response = this.messageFactory.CreateResponseMessageLeaveSession(sourceMessage, MessageTypes.Document, MessageCodes.Ok);
						SendSystemMessage(response);
					}
				}
				catch (Exception ex)
				{
					logger.Error("An error occurred while sending notify to user ", ex);
				}
				finally
				{
					Monitor.Enter(this.users);
					this.users.Remove(userId);
					Monitor.Exit(this.users);

					//notify the rest of users (except the user that is leaving)
					IMessage eventMessage = this.messageFactory.CreateEventMessageUserLeavedSession(userId, username,user.IsAdmin, user.IsHiddenObserver);
					SendMessageToAll(eventMessage);
					logger.Warn("------------------------------> COMM DISCONNECT LEAVESESSION SEND ALL " + user.Username);

					UserEventArgs args = new UserEventArgs(userId, username, user.IsAdmin, user.IsHiddenObserver,user.Role);

					OnUserLeavedSession(args);
					logger.Warn("USER LEAVING SESSION : " + username);
				}
			}
		}

		public void RemoveUser(Guid userID)
		{
			Monitor.Enter(this.users);
			this.users.Remove(userID);
			Monitor.Exit(this.users);
		}
	}
}
