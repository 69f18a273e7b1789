/*
 * Carries the details of a match event for handlers: the match's Guid and name, match type and set
 * type, a seat position, a player's Guid and username, flags for leaving, observers and forced
 * closure, and a numeric match id. Each constructor sets only a subset of the read-only values and
 * fills the rest with the same defaults: Guid.Empty, empty strings, NotSpecified, None,
 * allowObservers true, matchID -1 and gameId Burraco. Tournament, challenge, turn-timer, typology
 * and game settings stay mutable after construction through their setters.
 */
namespace Ixlarix.GameManagement
{

	using System;
	using Ixlarix.GameManagement.Types;

	public class MatchEventArgs : EventArgs
	{
		private System.Guid matchId;
		private string matchName;
		private MatchType matchType;
		private MatchSetType matchSetType;
		private OnTablePosition position;
		private System.Guid playerId;
		private string username;
		private bool isLeaving;
		private bool allowObservers;
		private bool forcedClosure;
		private int matchID;
		/// <summary>
		/// torneoID, sfidaID and torneoTipologia are set by no constructor, so they stay 0 until
		/// their setters are called.
		/// </summary>
		private int torneoID;
		private int sfidaID;
		/// <summary>
		/// The four timer fields are the only ones with initializers, so every constructor leaves
		/// them at 120 until the setters change them.
		/// </summary>
		private int durataTurno = 120;
		private int timeLessFourCards = 120;
		private int timeLessTenCards = 120;
		private int timeMoreTenCards = 120;
		private int torneoTipologia;
		private GameIdType gameId;

		#region Proprieta'

		/// <summary>
		/// The properties from here to IsRestored have only getters, so their values are fixed by
		/// whichever constructor built the instance.
		/// </summary>
		public System.Guid MatchId
		{
			get { return matchId; }
		}
		public string MatchName
		{
			get { return matchName; }
		}
		public MatchType MatchType
		{
			get { return matchType; }
		}
		public MatchSetType MatchSetType
		{
			get { return matchSetType; }
		}

		public bool AllowObservers
		{
			get { return allowObservers; }
		}

		public OnTablePosition Position
		{
			get { return position; }
		}
		public System.Guid PlayerId
		{
			get { return playerId; }
		}
		public string Username
		{
			get { return username; }
		}
		public bool IsLeaving
		{
			get { return isLeaving; }
		}

		public bool ForcedClosure
		{
			get { return forcedClosure; }
		}

		public int MatchID
		{
			get { return matchID; }
		}

		/// <summary>
		/// Restituisce vero se si tratta di un match recuperato
		/// </summary>
		public bool IsRestored
		{
			// This is true for any value other than -1, including 0. For example, matchID 0 gives
			// true, and the default -1 gives false. Only the six-parameter constructor can store a
			// value other than -1.
			get { return matchID != -1; }
		}

		/// <summary>
		/// These properties can be set after construction, so any code holding the instance can
		/// change them.
		/// </summary>
		public int TorneoID
		{
			get { return torneoID; }
			set { torneoID = value; }
		}
		public int SfidaID
		{
			get { return sfidaID; }
			set { sfidaID = value; }
		}
		public int DurataTurno
		{
			get { return durataTurno; }
			set { durataTurno = value; }
		}
		public int TimeLessFourCards
		{
			get { return timeLessFourCards; }
			set { timeLessFourCards = value; }
		}
		public int TimeLessTenCards
		{
			get { return timeLessTenCards; }
			set { timeLessTenCards = value; }
		}
		public int TimeMoreTenCards
		{
			get { return timeMoreTenCards; }
			set { timeMoreTenCards = value; }
		}
		public int TorneoTipologia
		{
			get { return torneoTipologia; }
			set { torneoTipologia = value; }
		}
		public GameIdType GameId
		{
			get { return gameId; }
			set { gameId = value; }
		}

		#endregion Proprieta'

		#region Costruttori

		/// <summary>
		/// allowObservers defaults to true here and in every constructor except the six-parameter
		/// one.
		/// </summary>
		public MatchEventArgs()
		{
			this.matchId = System.Guid.Empty;
			this.matchName = string.Empty;
			this.matchType = MatchType.NotSpecified;
			this.matchSetType = MatchSetType.NotSpecified;
			this.position = OnTablePosition.None;
			this.playerId = System.Guid.Empty;
			this.username = string.Empty;
			this.isLeaving = false;
			this.allowObservers = true;
			this.forcedClosure = false;
			this.matchID = -1;

			// Every constructor sets Burraco. Another game is reachable only through the GameId
			// setter.
			this.gameId = GameIdType.Burraco;
		}
		/// <summary>
		/// The constructor reads match without a null check, so a null argument throws
		/// NullReferenceException. Only the id and name are copied; type, set type and every other
		/// value take the defaults.
		/// </summary>
		public MatchEventArgs(IMatch match)
		{
			this.matchId = match.MatchId;
			this.matchName = match.MatchName;
			this.matchType = MatchType.NotSpecified;
			this.matchSetType = MatchSetType.NotSpecified;
			this.position = OnTablePosition.None;
			this.playerId = System.Guid.Empty;
			this.username = string.Empty;
			this.isLeaving = false;
			this.allowObservers = true;
			this.forcedClosure = false;
			this.matchID = -1;

			this.gameId = GameIdType.Burraco;
		}
		public MatchEventArgs(System.Guid matchId, string matchName)
		{
			this.matchId = matchId;
			this.matchName = matchName;
			this.matchType = MatchType.NotSpecified;
			this.matchSetType = MatchSetType.NotSpecified;
			this.position = OnTablePosition.None;
			this.playerId = System.Guid.Empty;
			this.username = string.Empty;
			this.isLeaving = false;
			this.allowObservers = true;
			this.forcedClosure = false;
			this.matchID = -1;

			this.gameId = GameIdType.Burraco;
		}
		/// <summary>
		/// This is the only constructor that can set forcedClosure to true.
		/// </summary>
		public MatchEventArgs(System.Guid matchId, string matchName, bool forcedClosure)
		{
			this.matchId = matchId;
			this.matchName = matchName;
			this.matchType = MatchType.NotSpecified;
			this.matchSetType = MatchSetType.NotSpecified;
			this.position = OnTablePosition.None;
			this.playerId = System.Guid.Empty;
			this.username = string.Empty;
			this.isLeaving = false;
			this.allowObservers = true;
			this.forcedClosure = forcedClosure;
			this.matchID = -1;

			this.gameId = GameIdType.Burraco;
		}
		public MatchEventArgs(System.Guid matchId, string matchName, MatchType matchType)
		{
			this.matchId = matchId;
			this.matchName = matchName;
			this.matchType = matchType;
			this.matchSetType = MatchSetType.NotSpecified;
			this.position = OnTablePosition.None;
			this.playerId = System.Guid.Empty;
			this.username = string.Empty;
			this.isLeaving = false;
			this.allowObservers = true;
			this.forcedClosure = false;
			this.matchID = -1;

			this.gameId = GameIdType.Burraco;
		}
		public MatchEventArgs(System.Guid matchId, string matchName, MatchSetType matchSetType)
		{
			this.matchId = matchId;
			this.matchName = matchName;
			this.matchType = MatchType.NotSpecified;
			this.matchSetType = matchSetType;
			this.position = OnTablePosition.None;
			this.playerId = System.Guid.Empty;
			this.username = string.Empty;
			this.isLeaving = false;
			this.allowObservers = true;
			this.forcedClosure = false;
			this.matchID = -1;

			this.gameId = GameIdType.Burraco;
		}
		public MatchEventArgs(System.Guid matchId, string matchName, MatchType matchType, MatchSetType matchSetType)
		{
			this.matchId = matchId;
			this.matchName = matchName;
			this.matchType = matchType;
			this.matchSetType = matchSetType;
			this.position = OnTablePosition.None;
			this.playerId = System.Guid.Empty;
			this.username = string.Empty;
			this.isLeaving = false;
			this.allowObservers = true;
			this.forcedClosure = false;
			this.matchID = -1;

			this.gameId = GameIdType.Burraco;
		}
		/// <summary>
		/// This is the only constructor that takes allowObservers and matchID. Passing -1 as
		/// matchID keeps IsRestored false.
		/// </summary>
		public MatchEventArgs(System.Guid matchId, string matchName, MatchType matchType, MatchSetType matchSetType, bool allowObservers, int matchID)
		{
			this.matchId = matchId;
			this.matchName = matchName;
			this.matchType = matchType;
			this.matchSetType = matchSetType;
			this.position = OnTablePosition.None;
			this.playerId = System.Guid.Empty;
			this.username = string.Empty;
			this.isLeaving = false;
			this.allowObservers = allowObservers;
			this.forcedClosure = false;
			this.matchID = matchID;

			this.gameId = GameIdType.Burraco;
		}
		/// <summary>
		/// This is the player-seat constructor. It is the only one that sets position, playerId,
		/// username and isLeaving, and it leaves matchName empty.
		/// </summary>
		public MatchEventArgs(System.Guid matchId, OnTablePosition position, System.Guid playerId, string username, bool isLeaving)
		{
			this.matchId = matchId;
			this.matchName = string.Empty;
			this.matchType = MatchType.NotSpecified;
			this.matchSetType = MatchSetType.NotSpecified;
			this.position = position;
			this.playerId = playerId;
			this.username = username;
			this.isLeaving = isLeaving;
			this.allowObservers = true;
			this.forcedClosure = false;
			this.matchID = -1;

			this.gameId = GameIdType.Burraco;
		}

		#endregion Costruttori
	}
}
