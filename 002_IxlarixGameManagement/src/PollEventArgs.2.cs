/*
 * Event payload for a vote: the match, the player and the vote as an int, with PollEventHandler
 * for subscribers. The constructor fills all three through public setters that stay writable, so
 * one handler can change what later handlers of the same event read.
 */
using System;
using Ixlarix.GameManagement.Types;

namespace Ixlarix.GameManagement
{
	public class PollEventArgs : EventArgs
	{
		#region Constructors

		public PollEventArgs(Guid matchId, Guid playerId, int vote)
		{
			MatchId = matchId;
			PlayerId = playerId;
			Vote = vote;
		}

		#endregion

		#region Data Members

		private Guid matchId;
		private Guid playerId;
		private int vote;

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

		/// <summary>
		/// Any int is accepted; no range is checked here.
		/// </summary>
		public int Vote
		{
			get
			{
				return this.vote;
			}
			set
			{
				this.vote = value;
			}
		}

		#endregion
	}

	public delegate void PollEventHandler(object sender, PollEventArgs e);
}
