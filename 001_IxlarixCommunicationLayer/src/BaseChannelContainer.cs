using System;

namespace Ixlarix.CommunicationLayer
{
    /// <summary>
    /// Base class for the channel containers. The client's and the server's container share one
    /// UniqueId: a reply carries the request's ContainerId, and the receiving dispatcher looks the
    /// container up by it.
    /// </summary>
    public abstract class BaseChannelContainer : BaseMessageConsumer, IChannelContainer
    {
        private static readonly Guid containerId = new Guid("5d2b6f0e-3c41-4a7e-9b1d-7e0c2a9f4b36");

        /// <summary>
        /// Message factory for the container's administrative messages (connect, channel
        /// created, ...).
        /// </summary>
        protected CommProtocolMessageFactory messageFactory;

        /// <summary>
        /// Channels of this container.
        /// </summary>
        protected ChannelCollection channels;

        protected BaseChannelContainer()
            : base(containerId)
        {
            this.messageFactory = new CommProtocolMessageFactory();
            this.channels = new ChannelCollection();
        }

        #region IChannelContainer Members

        public ChannelCollection Channels
        {
            get { return channels; }
        }

        /// <summary>
        /// Connected users.
        /// </summary>
        public UserCollection Users
        {
            get { return UserDirectory.GetUsers(); }
        }

        public abstract void Connect(Guid userId);
        public abstract void Connect(Guid userId, String username);
        public abstract void Connect(Guid userId, String username, String password);
        public abstract void Disconnect(Guid userId);
        public abstract Guid CreateChannel(String channelName);
        public abstract void DestroyChannel(Guid channelId);
        public abstract ChannelCollection GetChannels();
        public abstract IChannel GetChannelById(Guid channelId);
        public abstract UserCollection GetUsers();
        public abstract IUser GetUserById(Guid userId);
        public abstract Boolean IsUserConnected(Guid userId);

        #region Events
        public event ChannelEventHandler ChannelCreated;
        public event ChannelEventHandler ChannelDestroyed;
        public event UserEventHandler UserConnected;
        public event UserEventHandler UserDisconnected;

        protected virtual void OnChannelCreated(ChannelEventArgs e)
        {
            if (ChannelCreated != null)
                ChannelCreated(this, e);
        }

        protected virtual void OnChannelDestroyed(ChannelEventArgs e)
        {
            if (ChannelDestroyed != null)
                ChannelDestroyed(this, e);
        }

        protected virtual void OnUserConnected(UserEventArgs e)
        {
            if (UserConnected != null)
                UserConnected(this, e);
        }

        protected virtual void OnUserDisconnected(UserEventArgs e)
        {
            if (UserDisconnected != null)
                UserDisconnected(this, e);
        }
        #endregion
        #endregion
    }
}
