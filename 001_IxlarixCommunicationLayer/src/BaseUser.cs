using System;

namespace Ixlarix.CommunicationLayer
{
    /// <summary>
    /// Base class for users: a message consumer registered under the user's id.
    /// </summary>
    public abstract class BaseUser : BaseMessageConsumer, IUser
    {
        private String username;
        private Boolean isAdmin;
        private Boolean isHiddenObserver;
        private UserRole role;

        protected BaseUser(Guid userId, String username, Boolean isAdmin, Boolean isHiddenObserver, UserRole role)
            : base(userId)
        {
            this.username = username;
            this.isAdmin = isAdmin;
            this.isHiddenObserver = isHiddenObserver;
            this.role = role;
        }

        #region IUser Members

        public Guid UserId
        {
            get { return UniqueId; }
        }

        public String Username
        {
            get { return username; }
        }

        public Boolean IsAdmin
        {
            get { return isAdmin; }
        }

        public Boolean IsHiddenObserver
        {
            get { return isHiddenObserver; }
        }

        public UserRole Role
        {
            get { return role; }
        }
        #endregion
    }
}
