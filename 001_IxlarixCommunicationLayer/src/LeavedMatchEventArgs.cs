using System;

namespace Ixlarix.CommunicationLayer
{
	#region Event Arguments
	/// <summary>
	/// The handler of LeavedMatch fills in the match the user left and the user's position in it.
	/// </summary>
	public class LeavedMatchEventArgs : EventArgs
	{
		#region Fields
		string username;
		Guid matchGuid;
		int position;
		#endregion

		#region Properties
		public string Username
		{
			get { return username; }
			set { username = value; }
		}

		public Guid MatchGuid
		{
			get { return matchGuid; }
			set { matchGuid = value; }
		}

		public int Position
		{
			get { return position; }
			set { position = value; }
		}
		#endregion
	}
	#endregion
}
