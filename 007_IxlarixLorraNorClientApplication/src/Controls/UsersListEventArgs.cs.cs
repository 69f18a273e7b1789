/*
 * Immutable event data describing one user: a Guid id, a name, an integer key and an integer role,
 * all set only through the constructor.
 */
namespace Ixlarix.LorraNor.ClientApplication.Controls
{
    using System;

    public class UsersListEventArgs : EventArgs
    {
        private Guid userId;
        private string username;
        private int userKey;
        private int role;

        public Guid UserId
        {
            get
            {
                return userId;
            }
        }

        public int UserKey
        {
            get
            {
                return userKey;
            }
        }

        public string Username
        {
            get
            {
                return username;
            }
        }

        public int Role
        {
            get
            {
                return role;
            }
        }

        /// <summary>
        /// Chains to the full constructor with Guid.Empty, an empty name, key -1 and role 0, so an
        /// argument-less instance carries key -1 rather than 0.
        /// </summary>
        public UsersListEventArgs() : this(Guid.Empty, string.Empty, -1, 0)
        {
        }
	
        /// <summary>
        /// Values are stored as given, with no null or range checks.
        /// </summary>
        public UsersListEventArgs(Guid userId, string username, int userKey, int role)
        {
            this.userId = userId;
            this.username = username;
            this.userKey = userKey;
            this.role = role;
        }
    }
}
