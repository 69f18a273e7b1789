using System;
using System.Collections.Generic;

namespace Ixlarix.CommunicationLayer
{
    /// <summary>
    /// Base class for channels: a message consumer that keeps track of its sessions and joined
    /// users.
    /// </summary>
    public abstract class BaseChannel : BaseMessageConsumer, IChannel
    {
        /// <summary>
        /// Message factory for the channel's administrative messages (user joined, session
        /// created, ...).
        /// </summary>
        protected CommProtocolMessageFactory messageFactory;

        /// <summary>
        /// Sessions of this channel.
        /// </summary>
        protected SessionCollection sessions;

        /// <summary>
        /// Joined users list.
        /// </summary>
        protected List<Guid> users;

        /// <summary>
        /// The channel's name.
        /// </summary>
        private String channelName;

        protected BaseChannel(Guid channelId, String channelName)
            : base(channelId)
        {
            this.messageFactory = new CommProtocolMessageFactory();
            this.sessions = new SessionCollection();
            this.users = new List<Guid>();
            this.channelName = channelName;
        }

        #region IChannel Members

        public Guid ChannelId
        {
            get { return UniqueId; }
        }

        public String ChannelName
        {
            get { return channelName; }
        }

        public SessionCollection Sessions
        {
            get { return sessions; }
        }

        /// <summary>
        /// Users joined to this channel.
        /// </summary>
        public UserCollection Users
        {
            get { return UserDirectory.GetUsers(users); }
        }

        public virtual void JoinChannel(IUser user)
        {
            this.JoinChannel(user.UserId, user.Username);
        }
        public abstract void JoinChannel(Guid userId, String username);
        public virtual void LeaveChannel(IUser user)
        {
            this.LeaveChannel(user.UserId);
        }
        public abstract void LeaveChannel(Guid userId);
        public abstract Guid CreateSession(String sessionName);
        public abstract Guid CreateSession(String sessionName, String sessionMetadata);
        public abstract void DestroySession(Guid sessionId);
        public abstract SessionCollection GetSessions();
        public abstract ISession GetSessionById(Guid sessionId);
        public abstract UserCollection GetUsers();
        public abstract IUser GetUserById(Guid userId);
        public abstract Boolean IsUserInChannel(Guid userId);

        #region Events
        public event SessionEventHandler SessionCreated;
        public event SessionEventHandler SessionDestroyed;
        public event UserEventHandler UserJoinedChannel;
        public event UserEventHandler UserLeavedChannel;

        protected virtual void OnSessionCreated(SessionEventArgs e)
        {
            if (SessionCreated != null)
                SessionCreated(this, e);
        }

        protected virtual void OnSessionDestroyed(SessionEventArgs e)
        {
            if (SessionDestroyed != null)
                SessionDestroyed(this, e);
        }

        protected virtual void OnUserJoinedChannel(UserEventArgs e)
        {
            if (UserJoinedChannel != null)
                UserJoinedChannel(this, e);
        }

        protected virtual void OnUserLeavedChannel(UserEventArgs e)
        {
            if (UserLeavedChannel != null)
                UserLeavedChannel(this, e);
        }
        #endregion
        #endregion
    }
}
