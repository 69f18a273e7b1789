using System;
using System.Collections.Generic;
using System.Security.Permissions;

namespace Ixlarix.CommunicationLayer
{
    /// <summary>
    /// Base class for sessions: a message consumer that keeps track of its connected users.
    /// </summary>
    public abstract class BaseSession : BaseMessageConsumer, ISession
    {
        /// <summary>
		/// Default message factory associated with this collection. 
		/// Each server should implement his own message factory.
        /// The message factory is used for session administrative message (new user joined the session, ...).
		/// </summary>
        protected CommProtocolMessageFactory messageFactory;

        /// <summary>
        /// Connected users list.
        /// </summary>
        protected List<Guid> users;

        /// <summary>
        /// The session's name.
        /// </summary>
        private String sessionName;

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="sessionId">Specifies the new instance's Id.</param>
        /// <param name="sessionName">Specifies the new instance's name.</param>
        protected BaseSession(Guid sessionId, String sessionName)
            : base(sessionId)
        {
            this.messageFactory = new CommProtocolMessageFactory();
            this.users = new List<Guid>();
            this.sessionName = sessionName;
        }

        #region ISession Members

        /// <summary>
        /// The end point's Id.
        /// </summary>
        public Guid SessionId
        {
            get { return UniqueId; }
        }

        /// <summary>
        /// The session's name.
        /// </summary>
        public String SessionName
        {
            get { return sessionName; }
        }

        /// <summary>
        /// Users connected to this session.
        /// </summary>
        public UserCollection Users
        {
            get { return UserDirectory.GetUsers(users); }
        }

        public abstract void JoinSession(Guid userId, String username);
        public abstract void LeaveSession(Guid userId);
        public virtual void JoinSession(IUser user)
        {
            this.JoinSession(user.UserId, user.Username);
        }
        public virtual void LeaveSession(IUser user)
        {
            this.LeaveSession(user.UserId);
        }
        public abstract UserCollection GetUsers();
        public abstract IUser GetUserById(Guid userId);

        public abstract Boolean IsUserInSession(Guid userId);

        #region Events
        public event UserEventHandler UserJoinedSession;
        public event UserEventHandler UserLeavedSession;

        protected virtual void OnUserJoinedSession(UserEventArgs e)
        {
            if (UserJoinedSession != null)
                UserJoinedSession(this, e);
        }

        protected virtual void OnUserLeavedSession(UserEventArgs e)
        {
            if (UserLeavedSession != null)
                UserLeavedSession(this, e);
        }
        #endregion
        #endregion
    }
}
