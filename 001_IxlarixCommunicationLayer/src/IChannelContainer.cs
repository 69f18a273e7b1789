using System;

namespace Ixlarix.CommunicationLayer
{
	/// <summary>
	/// Top-level consumer that owns channels and the user list and talks to the server id.
	/// </summary>
	public interface IChannelContainer : IMessageConsumer
	{

		#region PROPERTIES
		ChannelCollection Channels { get; }

		UserCollection Users { get; }
		#endregion

		#region METHODS
		/// <summary>
		/// Connect to Connection Layer with userId
		/// </summary>
		void Connect(Guid userId);

		/// <summary>
		/// Connect to Connection Layer with username
		/// </summary>
		void Connect(Guid userId, string username);

		/// <summary>
		/// Connect to Connection Layer
		/// </summary>
		void Connect(Guid userId, string username, string password);

		/// <summary>
		/// purpose: Disconnection message
		/// </summary>
		void Disconnect(Guid userId);

		/// <summary>
		/// purpose: To comunicate to Connection Layer a new channel creation.
		/// </summary>
		Guid CreateChannel(string channelName);

		/// <summary>
		/// purpose: To comunicate to Connection Layer a channel destroy.
		/// </summary>
		void DestroyChannel(Guid channelId);

		/// <summary>
		/// purpose: To comunicate to Connection Layer a list request.
		/// </summary>
		ChannelCollection GetChannels();

		/// <summary>
		/// purpose: To comunicate to Connection Layer get channel request.
		/// </summary>
		IChannel GetChannelById(Guid channelId);

		/// <summary>
		/// purpose: To comunicate to Connection Layer a list request.
		/// </summary>
		UserCollection GetUsers();
    
		/// <summary>
		/// purpose: To comunicate to Connection Layer get user request.
		/// </summary>
		IUser GetUserById(Guid userId);

		/// <summary>
		/// purpose: To comunicate to Connection Layer is user connected query.
		/// </summary>
		bool IsUserConnected(Guid userId);
		#endregion
		#region EVENT HANDLERS
		event ChannelEventHandler ChannelCreated;

		event ChannelEventHandler ChannelDestroyed;

		/// <summary>
		/// Raised from server notifications for any user, not only the local one.
		/// </summary>
		event UserEventHandler UserConnected;

		event UserEventHandler UserDisconnected;
		#endregion
	}
}
