#region

using System;
using System.Collections.Generic;
using Ixlarix.CommunicationLayer.Collections;
using Ixlarix.CommunicationLayer.DataEngine;

#endregion

namespace Ixlarix.CommunicationLayer.Client
{
    /// <summary>
    /// Represents the user in the client side of the comm protocol
    /// </summary>
    public class ClientSession : BaseSession
    {
        #region Constructors (1) 

        /// <summary>
        /// Initializes a new instance of the ClientSession class.
        /// </summary>
        /// <param name="sessionId">
        /// Id of the session
        /// </param>
        /// <param name="sessionName">
        /// Name of the session
        /// </param>
        public ClientSession(Guid sessionId, string sessionName) : base(sessionId, sessionName)
        {
        }

        #endregion Constructors 

        #region Methods (8) 

        /// <summary>
        /// Send a message command to join the current session.
        /// </summary>
        /// <param name="userId">
        /// User associated with the session.
        /// </param>
        public override void JoinSession(Guid userId, string username)
        {
            // Construct the command message
            IMessage messageCommand = messageFactory.CreateCommandMessageJoinSession(userId, username);

            // Send the message
            SendSystemMessage(messageCommand);

            // Wait for the response
            IMessage messageResponse = ReceiveSystemMessageByCorrelationId(messageCommand.MessageId);

            // Any reply type other than Document counts as a failure, and its body is used as the
            // error text.
            if (messageResponse.Type != MessageTypes.Document)
            {
                throw new Exception("Error: " + messageResponse.Body);
            }
        }

        /// <summary>
        /// Send a message command to leave the current session.
        /// </summary>
        /// <param name="userId">
        /// User associated with the session.
        /// </param>
        public override void LeaveSession(Guid userId)
        {
            // Construct the command message
            IMessage messageCommand = messageFactory.CreateCommandMessageLeaveSession(userId);

            // Send the message
            SendSystemMessage(messageCommand);

            // Wait for the response
            IMessage messageResponse = ReceiveSystemMessageByCorrelationId(messageCommand.MessageId);

            // As in JoinSession, any reply type other than Document counts as a failure, and its
            // body becomes the error text.
            if (messageResponse.Type != MessageTypes.Document)
            {
                throw new Exception("Error: " + messageResponse.Body);
            }
        }

        /// <summary>
        /// Retrieve all users in the current session.
        /// </summary>
        public override UserCollection GetUsers()
        {
            List<Guid> userIds = null;

            // Construct the command message
            IMessage messageCommand = messageFactory.CreateCommandMessageGetUsers();

            // Send the message
            SendSystemMessage(messageCommand);

            // Wait for the response
            IMessage messageResponse = ReceiveSystemMessageByCorrelationId(messageCommand.MessageId);

            // Parse the response
            CommProtocolMessageInterpreter.ParseResponseMessageGetUsers(messageResponse, out userIds);

            // The reply is the full list, so the local copy is replaced rather than merged; ids
            // left over from missed leave events are dropped here.
            users.Clear();
            users.AddRange(userIds);

            // Only the ids come from the session; user details are resolved from UserDirectory for
            // the refreshed list.
            return UserDirectory.GetUsers(users);
        }

        /// <summary>
        /// Retrieve the specified user.
        /// </summary>
        /// <param name="userId">
        /// Id of the user to look for.
        /// </param>
        /// <returns>
        /// User corresponding to the specified id.
        /// </returns>
        public override IUser GetUserById(Guid userId)
        {
            // No message is sent here; the lookup goes to UserDirectory only, so it does not check
            // whether the user is still in the session.
            IUser user = UserDirectory.GetUserById(userId);

            return user;
        }

        /// <summary>
        /// Checks whether the specified user is in the current session.
        /// </summary>
        /// <param name="userId">
        /// User to look for in the session.
        /// </param>
        /// <returns>
        /// True if the user is in the session, false if not.
        /// </returns>
        public override bool IsUserInSession(Guid userId)
        {
            bool result = false;

            // Construct the command message
            IMessage messageCommand = messageFactory.CreateCommandMessageIsUserInSession(userId);

            // Send the message
            SendSystemMessage(messageCommand);

            // Wait for the response
            IMessage messageResponse = ReceiveSystemMessageByCorrelationId(messageCommand.MessageId);

            // Parse the response
            CommProtocolMessageInterpreter.ParseResponseMessageIsUserInSession(messageResponse, out result);

            // A negative answer also removes the user from the local list, which covers a missed
            // leave event. A positive answer never adds the user, so only GetUsers or a join event
            // can do that.
            if (!result)
            {
                if (users.Contains(userId))
                {
                    users.Remove(userId);                    
                }    
            }

            return result;
        }

        /// <summary>
        /// Uses specific fields in the specified message to process the event in the client side
        /// </summary>
        /// <param name="eventMessage">
        /// Event message with specific data.   
        /// </param>
        protected override void ProcessEventMessage(IMessage eventMessage)
        {
            UserEventArgs args = null;

            Guid userId = Guid.Empty;
            string username = String.Empty;
            bool isAdmin = false;
            bool isOwner = false;

            switch (eventMessage.Code)
            {
                // Code 18 is the user-joined notice; the parsed fields go to OnUserJoinedSession,
                // which updates the list and raises the event.
                case 18: // User joined the session

                    // Parse the response
                    CommProtocolMessageInterpreter.ParseEventMessageUserJoinedSession(
                        eventMessage, out userId, out username, out isAdmin, out isOwner);

                    args = new UserEventArgs(userId, username, isAdmin, isOwner);
                    OnUserJoinedSession(args);

                    break;

                // Code 19 is the user-left notice and is handled like code 18, but through
                // OnUserLeavedSession.
                case 19: // User left the session
                    // Parse the response
                    CommProtocolMessageInterpreter.ParseEventMessageUserLeavedSession(
                        eventMessage, out userId, out username, out isAdmin, out isOwner);

                    args = new UserEventArgs(userId, username, isAdmin, isOwner);
                    OnUserLeavedSession(args);

                    break;

                // Every other event code is passed to the base class for handling.
                default:

                    base.ProcessEventMessage(eventMessage);

                    break;
            }
        }

        /// <summary>
        /// Checks whether the user is already in the users list,
        /// and if not, then the users list is updated and the method
        /// from the base object is called back
        /// </summary>
        /// <param name="e">
        /// Event arguments with the information about the user that has joined
        /// the session.
        /// </param>
        protected override void OnUserJoinedSession(UserEventArgs e)
        {
            // The duplicate check keeps the list free of repeats and raises the base join event
            // once per user, even if the same join notice arrives twice or the user was already
            // loaded by GetUsers.
            if (!users.Contains(e.UserId))
            {
                users.Add(e.UserId);
                base.OnUserJoinedSession(e);
            }
        }

        /// <summary>
        /// Checks whether the user is in the users list,
        /// and if so, then the users list is updated and the method
        /// from the base object is called back
        /// </summary>
        /// <param name="e">
        /// Event arguments with the information about the user that has left
        /// the session.
        /// </param>
        protected override void OnUserLeavedSession(UserEventArgs e)
        {
            // Only a user in the local list raises the leave event, so a repeated leave notice, or
            // one for a user already dropped by IsUserInSession, is ignored quietly.
            if (users.Contains(e.UserId))
            {
                users.Remove(e.UserId);
                base.OnUserLeavedSession(e);
            }
        }

        #endregion Methods 
    }
}
