/*
 * Event payload naming one player by id, paired with the PlayerEventHandler delegate that the
 * match contracts use for join, leave, status, seat, turn and ready events.
 */
using System;
using Ixlarix.GameManagement.Types;

namespace Ixlarix.GameManagement
{
	public class PlayerEventArgs : EventArgs
	{
		public PlayerEventArgs(Guid plId)
		{
			PlayerId = plId;
		}

		#region Properties

		public Guid PlayerId
		{
			get
			{
				return this.playerId;
			}
			set
			{
				this.playerId = value;
			}
		}

		#endregion

		#region Data Members

		private Guid playerId = Guid.Empty;

		#endregion
	}

	public delegate void PlayerEventHandler(object sender,
	                                        PlayerEventArgs e);
}
