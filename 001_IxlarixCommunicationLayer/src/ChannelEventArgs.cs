using System;

namespace Ixlarix.CommunicationLayer
{
	#region Event Arguments
	/// <summary>
	/// The channel event arguments.
	/// </summary>
	public class ChannelEventArgs : EventArgs
	{
		#region Fields
		Guid channelId;
		string channelName;
		#endregion

		#region Properties
		/// <summary>
		/// Gets the channel id.
		/// </summary>
		public Guid ChannelId
		{
			get { return channelId; }
		}

		/// <summary>
		/// Gets the channel name.
		/// </summary>
		public string ChannelName
		{
			get { return channelName; }
		}
		#endregion

		#region Constructors
		/// <summary>
		/// Inizialize a new instance of the ChannelEventArgs class.
		/// </summary>
		public ChannelEventArgs()
		{
			this.channelId = Guid.Empty;
			this.channelName = String.Empty;
		}
		
		/// <summary>
		/// Inizialize a new instance of the ChannelEventArgs class.
		/// </summary>
		/// <param name="channel">Channel with the data.</param>
		public ChannelEventArgs(IChannel channel)
		{
			this.channelId = channel.ChannelId;
			this.channelName = channel.ChannelName;
		}
		
		/// <summary>
		/// Inizialize a new instance of the ChannelEventArgs class.
		/// </summary>
		/// <param name="channelId">Channel id.</param>
		/// <param name="channelName">Channel name.</param>
		public ChannelEventArgs(Guid channelId, string channelName)
		{
			this.channelId = channelId;
			this.channelName = channelName;
		}
		#endregion
	}
	#endregion
}
