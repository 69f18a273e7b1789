/*
 * Event payload carrying one match id, with its handler delegate. The field starts as Guid.Empty,
 * but the constructor overwrites it, and the public setter stays open afterwards.
 */
using System;

namespace Ixlarix.GameManagement
{
	public class MatchEventArgs : EventArgs
	{
		#region Constructors

		public MatchEventArgs(Guid id)
		{
			MatchId = id;
		}

		#endregion

		#region Properties

		public Guid MatchId
		{
			get
			{
				return this.matchId;
			}
			set
			{
				this.matchId = value;
			}
		}

		#endregion

		#region Data Members

		private Guid matchId = Guid.Empty;

		#endregion
	}

	public delegate void MatchEventHandler(object sender, MatchEventArgs e);
}
