using System;

namespace Ixlarix.CommunicationLayer
{
	#region Event Arguments
	/// <summary>
	/// The user event arguments. The UserConnecting handler fills Role, Cancel, Reason and
	/// UserMetadata to accept or refuse a login.
	/// </summary>
	public class UserEventArgs : EventArgs
	{
		#region Fields
		Guid userId;
		string username;
		string password;
		bool isAdmin;
		bool isHiddenObserver;
		UserRole role;
		bool cancel;
		CommProtocolStatusCodes reason;
		string userMetadata;
		#endregion

		#region Properties
		public Guid UserId
		{
			get { return userId; }
			set { userId = value; }
		}

		public string Username
		{
			get { return username; }
			set { username = value; }
		}

		public string Password
		{
			get { return password; }
			set { password = value; }
		}

		public bool IsAdmin
		{
			get { return isAdmin; }
			set { isAdmin = value; }
		}

		public bool IsHiddenObserver
		{
			get { return isHiddenObserver; }
			set { isHiddenObserver = value; }
		}

		public UserRole Role
		{
			get { return role; }
			set { role = value; }
		}

		/// <summary>
		/// Set by a UserConnecting handler to refuse the login.
		/// </summary>
		public bool Cancel
		{
			get { return cancel; }
			set { cancel = value; }
		}

		/// <summary>
		/// The status the login reply carries.
		/// </summary>
		public CommProtocolStatusCodes Reason
		{
			get { return reason; }
			set { reason = value; }
		}

		public string UserMetadata
		{
			get { return userMetadata; }
			set { userMetadata = value; }
		}
		#endregion

		#region Constructors
		/// <summary>
		/// Inizialize a new instance of the UserEventArgs class.
		/// </summary>
		/// <param name="user">User with the data.</param>
		public UserEventArgs(IUser user)
			: this(user.UserId, user.Username, user.IsAdmin, user.IsHiddenObserver, user.Role)
		{
		}

		public UserEventArgs(Guid userId, string username, string password)
			: this(userId, username, false, false)
		{
			this.password = password;
		}

		/// <summary>
		/// Users created without an explicit role get NormalUser.
		/// </summary>
		public UserEventArgs(Guid userId, string username, bool isAdmin, bool isHiddenObserver)
			: this(userId, username, isAdmin, isHiddenObserver, UserRole.NormalUser)
		{
		}

		public UserEventArgs(Guid userId, string username, bool isAdmin, bool isHiddenObserver, UserRole role)
		{
			this.userId = userId;
			this.username = username;
			this.password = String.Empty;
			this.isAdmin = isAdmin;
			this.isHiddenObserver = isHiddenObserver;
			this.role = role;
			this.cancel = false;
			this.reason = CommProtocolStatusCodes.None;
			this.userMetadata = String.Empty;
		}
		#endregion
	}
	#endregion
}
