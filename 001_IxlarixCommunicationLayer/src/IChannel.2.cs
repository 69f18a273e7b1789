using System;

namespace Ixlarix.CommunicationLayer
{
	/// <summary>
	/// A channel is itself a message consumer, so it receives messages registered under its
	/// UniqueId.
	/// </summary>
	public interface IChannel : IMessageConsumer
	{

		#region PROPERTIES
		/// <summary>
		/// Used as DstId for session commands sent within this channel.
		/// </summary>
		Guid ChannelId { get; }
		string ChannelName { get; }
		SessionCollection Sessions { get; }
		UserCollection Users { get; }
		#endregion

		#region METHODS
		/// <summary>
		/// purpose: To comunicate Channel an user has joined.
		/// </summary>
		void JoinChannel(IUser user);

		/// <summary>
		/// purpose: To comunicate Channel a user has joined.
		/// </summary>
		void JoinChannel(Guid userId, string username);

        /// <summary>
        /// purpose: To comunicate Channel an user has left.
        /// </summary>
        /// <param name="user">User instance object</param>
        void LeaveChannel(IUser user);

		/// <summary>
		/// purpose: To comunicate Channel a user has left.
		/// </summary>
		void LeaveChannel(Guid userId);

		/// <summary>
		/// purpose: To comunicate to server a new session creation.
		/// </summary>
		Guid CreateSession(string sessionName);

		/// <summary>
		/// purpose: To comunicate to server a session destroy.
		/// </summary>
		void DestroySession(Guid sessionId);

		/// <summary>
		/// purpose: To comunicate to server a list request.
		/// </summary>
		SessionCollection GetSessions();

		/// <summary>
		/// purpose: To comunicate to server get session request.
		/// </summary>
		ISession GetSessionById(Guid sessionId);

		/// <summary>
		/// purpose: To comunicate to server a list request.
		/// </summary>
		UserCollection GetUsers();
    
		/// <summary>
		/// purpose: To comunicate to server get user request.
		/// </summary>
		IUser GetUserById(Guid userId);

		/// <summary>
		/// purpose: To comunicate to server is user in channel query.
		/// </summary>
		bool IsUserInChannel(Guid userId);
		#endregion

		#region EVENT HANDLERS
		/// <summary>
		/// Raised for server notifications, not just for changes made by this client.
		/// </summary>
		event SessionEventHandler SessionCreated;

		event SessionEventHandler SessionDestroyed;

		event UserEventHandler UserJoinedChannel;

		event UserEventHandler UserLeavedChannel;

		#endregion
	}
}
