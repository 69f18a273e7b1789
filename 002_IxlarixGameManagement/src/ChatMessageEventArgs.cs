using System;

namespace Ixlarix.GameManagement
{
	/// <summary>
	/// Event args for messages...
	/// </summary>
	public class ChatMessageEventArgs : EventArgs
	{
		private Guid userId;
		private string username;
		private string message;

		/// <summary>
		/// Gets the user id.
		/// </summary>
		public Guid UserId
		{
			get
			{
				return this.userId;
			}
		}

		/// <summary>
		/// Gets username.
		/// </summary>
		public string Username
		{
			get
			{
				return this.username;
			}
		}

		/// <summary>
		/// Gets message.
		/// </summary>
		public string Message
		{
			get
			{
				return this.message;
			}
		}

		/// <summary>
		/// Constructor.
		/// </summary>
		/// <param name="userId"></param>
		/// <param name="username"></param>
		/// <param name="message"></param>
		public ChatMessageEventArgs(Guid userId, string username, string message)
		{
			// All three values are fixed at construction; the args object offers only getters. The
			// username and message may be null, because nothing here checks them.
			this.userId = userId;
			this.username = username;
			this.message = message;
		}
	}
}
