/*
 * Carries one user row's id, name, key and role from the users list control to its event handlers.
 * The values are fixed at construction and exposed read-only.
 */
using System;

namespace Ixlarix.LorraNor.ClientApplication.Controls
{
    public delegate void UsersListEventHandler( object sender, UsersListEventArgs e );

	public class UsersListEventArgs : EventArgs
	{
		/// <summary>
		/// Leaves every field at its default: Guid.Empty, a null name, and zero key and role.
		/// </summary>
		public UsersListEventArgs()
		{
		}

        public UsersListEventArgs( Guid userId, String userName, int userKey, int role )
        {
            this.userId = userId;
            this.userName = userName;
            this.userKey = userKey;
            this.role = role;
        }

        #region campi privati

		private Guid userId;
		private string userName;
		private int userKey;
		private int role;

        #endregion

        #region proprieta

        public Guid UserId
        {
            get { return this.userId; }
        }

        public string UserName
        {
            get { return this.userName; }
        }

        public int UserKey
        {
            get { return this.userKey; }
        }

        public int UserRole
        {
            get { return this.role; }
        }

        #endregion


    }
}
