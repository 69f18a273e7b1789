/*
 * Event payload naming a user by id and username, with ProfileEventHandler for subscribers. Both
 * values are set in the constructor and stay writable; the username is stored as given, without a
 * null or empty check.
 */
using System;
using Ixlarix.GameManagement.Types;

namespace Ixlarix.GameManagement
{
	public class ProfileEventArgs : EventArgs
	{
		#region Constructors

		public ProfileEventArgs(Guid userId, string username)
		{
			UserId = userId;
			Username = username;
		}

		#endregion

		#region Data Members

		private Guid userId;
		private string username;

		#endregion

		#region Properties

		public Guid UserId
		{
			get
			{
				return this.userId;
			}
			set
			{
				this.userId = value;
			}
		}

		public string Username
		{
			get
			{
				return this.username;
			}
			set
			{
				this.username = value;
			}
		}

		#endregion
	}

	public delegate void ProfileEventHandler(object sender, ProfileEventArgs e);
}
