using System;

namespace Ixlarix.CommunicationLayer
{

	/// <summary>
	/// A session lives inside a channel, and its commands use the channel id as DstId.
	/// </summary>
	public interface ISession : IMessageConsumer
	{

		#region PROPERTIES
		/// <summary>
		/// Taken from the server's CreateSession reply DstId.
		/// </summary>
		Guid SessionId { get; }

		string SessionName { get; }

        UserCollection Users { get; }
		#endregion

        #region METHODS

        /// <summary>
        /// purpose: To comunicate Session an user has join.
        /// </summary>
        void JoinSession(IUser user);

        /// <summary>
        /// purpose: To comunicate Session a user has join.
        /// </summary>
        void JoinSession(Guid userId, string username);

        /// <summary>
        /// purpose: To comunicate Session an user has left.
        /// </summary>
        void LeaveSession(IUser user);
        
        /// <summary>
        /// purpose: To comunicate Session a user has left.
        /// </summary>
        void LeaveSession(Guid userId);

		/// <summary>
		/// purpose: To comunicate to server a list request.
		/// </summary>
		UserCollection GetUsers();
    
		/// <summary>
		/// purpose: To comunicate to server get user request.
		/// </summary>
		IUser GetUserById(Guid userId);

		/// <summary>
		/// purpose: To comunicate to server is user in session query.
		/// </summary>
		bool IsUserInSession(Guid userId);
		#endregion
        
        #region EVENT HANDLERS
        /// <summary>
        /// Raised from UserJoinedSession notifications sent by the server.
        /// </summary>
        event UserEventHandler UserJoinedSession;
        
        event UserEventHandler UserLeavedSession;
        #endregion
	}
}
