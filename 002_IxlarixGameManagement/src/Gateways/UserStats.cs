/*
 * Holds one user's statistics for a game as a mutable record. Three constructors fill the fields,
 * and every field is exposed through a plain get/set property with no validation. No constructor
 * takes a position, so Position starts at 0 until a caller assigns it.
 */
using System;

namespace Ixlarix.GameManagement.Gateways
{
	/// <summary>
	/// Descrizione di riepilogon.
	/// </summary>
	public class UserStats
	{
		#region private variables
		private Int32 gameID;
		private Int32 userId;
		private String username;
		private Int32 matchPlayedCount;
		private Int32 wonMatchCount;
		private Int32 lostMatchCount;
		/// <summary>
		/// Stored as float, but both full constructors take the score as Int32, so a value set
		/// through them is a whole number until the Score setter assigns a fractional one.
		/// </summary>
		private float score;
		private Int32 abandonCount;
		private Int32 technicalAbandonCount;
		private float fidelityIndex;
		private float suspentionMatchIndex;
		private DateTime lastUpdateDate;
		private Int32 position;
		/// <summary>
		/// This initializer gives Partners an empty string. Only the constructor with a partners
		/// parameter replaces it, so the other two constructors leave it empty rather than null.
		/// </summary>
		private String partners="";
		#endregion

		/// <summary>
		/// Default record: gameID 1, userId -1, empty username, all counters and the score 0,
		/// fidelityIndex 5, and LastUpdateDate set to DateTime.MinValue.
		/// </summary>
		public UserStats()
		{
			this.gameID = 1;
			this.userId = -1;
			this.username = String.Empty;
			this.matchPlayedCount = 0;
			this.wonMatchCount = 0;
			this.lostMatchCount = 0;
			this.score = 0;
			this.abandonCount = 0;
			this.technicalAbandonCount = 0;
			this.fidelityIndex = 5;
			this.suspentionMatchIndex = 0;
			this.lastUpdateDate = DateTime.MinValue;
			this.position = 0;
		}

		/// <summary>
		/// Copies every argument straight into its field without checks, so a null username stays
		/// null; Partners keeps its empty-string initializer.
		/// </summary>
		public UserStats(Int32 gameID, Int32 userId, String username,
			Int32 matchPlayedCount, Int32 wonMatchCount, Int32 lostMatchCount,
			Int32 score, Int32 abandonCount, Int32 technicalAbandonCount,
			float fidelityIndex, float suspentionMatchIndex, DateTime lastUpdateDate)
		{
			this.gameID = gameID;
			this.userId = userId;
			this.username = username;
			this.matchPlayedCount = matchPlayedCount;
			this.wonMatchCount = wonMatchCount;
			this.lostMatchCount = lostMatchCount;
			this.score = score;
			this.abandonCount = abandonCount;
			this.technicalAbandonCount = technicalAbandonCount;
			this.fidelityIndex = fidelityIndex;
			this.suspentionMatchIndex = suspentionMatchIndex;
			this.lastUpdateDate = lastUpdateDate;
			this.position = 0;
		}

		/// <summary>
		/// Same as the previous constructor plus the partners string, which replaces the
		/// empty-string default; passing null here leaves Partners null.
		/// </summary>
		public UserStats(Int32 gameID, Int32 userId, String username,
			Int32 matchPlayedCount, Int32 wonMatchCount, Int32 lostMatchCount,
			Int32 score, Int32 abandonCount, Int32 technicalAbandonCount,
			float fidelityIndex, float suspentionMatchIndex, DateTime lastUpdateDate,
			String partners)
		{
			this.gameID = gameID;
			this.userId = userId;
			this.username = username;
			this.matchPlayedCount = matchPlayedCount;
			this.wonMatchCount = wonMatchCount;
			this.lostMatchCount = lostMatchCount;
			this.score = score;
			this.abandonCount = abandonCount;
			this.technicalAbandonCount = technicalAbandonCount;
			this.fidelityIndex = fidelityIndex;
			this.suspentionMatchIndex = suspentionMatchIndex;
			this.lastUpdateDate = lastUpdateDate;
			this.position = 0;
			this.partners = partners;
		}

		public Int32 GameID
		{
			get { return this.gameID; }
			set { this.gameID = value; }
		}

		public Int32 UserId
		{
			get { return this.userId; }
			set { this.userId = value; }
		}

		public String Username
		{
			get { return this.username; }
			set { this.username = value; }
		}

		public Int32 MatchPlayedCount
		{
			get { return this.matchPlayedCount; }
			set { this.matchPlayedCount = value; }
		}

		public Int32 WonMatchCount
		{
			get { return this.wonMatchCount; }
			set { this.wonMatchCount = value; }
		}

		public Int32 LostMatchCount
		{
			get { return this.lostMatchCount; }
			set { this.lostMatchCount = value; }
		}

		public float Score
		{
			get { return this.score; }
			set { this.score = value; }
		}

		public Int32 AbandonCount
		{
			get { return this.abandonCount; }
			set { this.abandonCount = value; }
		}

		public Int32 TechnicalAbandonCount
		{
			get { return this.technicalAbandonCount; }
			set { this.technicalAbandonCount = value; }
		}

		public float FidelityIndex
		{
			get { return this.fidelityIndex; }
			set { this.fidelityIndex = value; }
		}

		public float SuspentionMatchIndex
		{
			get { return this.suspentionMatchIndex; }
			set { this.suspentionMatchIndex = value; }
		}

		/// <summary>
		/// Nothing here updates this date when other properties change; it keeps its constructor
		/// value until a caller sets it explicitly.
		/// </summary>
		public DateTime LastUpdateDate
		{
			get { return this.lastUpdateDate; }
			set { this.lastUpdateDate = value; }
		}

		public Int32 Position
		{
			get { return this.position; }
			set { this.position = value; }
		}

		public String Partners
		{
			get { return this.partners; }
			set { this.partners = value; }
		}
	}
}
