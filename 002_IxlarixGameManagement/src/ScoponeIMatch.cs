/*
 * Contract for a Scopone match in which every player action is addressed by the player's Guid:
 * joining, leaving, observing, taking a seat, and the deal and play steps. Properties report the
 * match shape and the current set. The four status queries report started, completed, aborted and
 * suspended. The events announce each change to subscribers.
 */
using System;
using Ixlarix.GameManagement.Types;
using Ixlarix.GameManagement.Scopone.Types;

namespace Ixlarix.GameManagement
{
	public interface ScoponeIMatch
	{
		#region Properties

		Guid MatchId { get; }
		string MatchName { get; }
		MatchType MatchType { get; }
		MatchSetType MatchSetType { get; }
		int NumberOfUsers { get; }
		int NumberOfPlayers { get; }
		int NumberOfObservers { get; }
		int NumberOfSets { get; }
		int CurrentSet { get; }

		#endregion

		#region Events

		event MatchEventHandler MatchStarted;
		event MatchEventHandler MatchCompleted;
		event SetEventHandler SetStarted;
		event SetEventHandler SetCompleted;
		event PlayerEventHandler PlayerJoinedMatch;
		event PlayerEventHandler PlayerLeavedMatch;
		event PlayerEventHandler PlayerChangedStatus;
		event PlayerEventHandler PlayerObservingMatch;
		event PlayerEventHandler PlayerSetPosition;
		event PlayerEventHandler PlayerTurnedFor;
		event PlayerEventHandler PlayerReadyToPlay;
		event ChatMessageHandler ChatMessageReceived;
		event CardStackEventHandler CardTakenFromStack;
		event CardEventHandler CardDiscarded;
		event CardSetEventHandler PozzettoTaken;
		event CardSetEventHandler DiscardSetTaken;
		event CardStackEventHandler CardStackCutted;
		event CardStackEventHandler CardStackShuffled;
		event CardStackEventHandler CardStackDistributed;
		event CardStackEventHandler PozzettiMaked;

		#endregion

		void Initialize();
		void Destroy();

		void JoinMatch(Guid playerId, string username);
		void LeaveMatch(Guid playerId);

		// Game actions
		void Shuffle(Guid playerId);
		/// <summary>
		/// Cutting returns the cards as ScoponeCard[], while TakeACardFromStack below returns the
		/// base Card type.
		/// </summary>
		ScoponeCard[] CutCardStack(Guid playerId);
		void DistributesCards(Guid playerId, int numOfCardsToDistribute);
		void CreatesPozzetti(Guid playerId);
		Card TakeACardFromStack(Guid playerId);
		/// <summary>
		/// Takes and returns ScoponeCard with no declaration argument, unlike the Tressette
		/// contract's DiscardCard.
		/// </summary>
		ScoponeCard DiscardCard(Guid playerId, ScoponeCard card);
		void TakeDiscardCardSet(Guid playerId);
		void TakePozzetto(Guid playerId);
		void TurnFor(Guid playerId);
		void ReadyToPlay(Guid playerId);
		void ChangeStatus(Guid playerId, PlayerPersonalStatus status);
		void ObserveMatch(Guid playerId);
		void SetPlayerPosition(Guid playerId, OnTablePosition position);

		PlayersCollection GetPlayers();
		IPlayer GetPlayerById(Guid playerId);
		/// <summary>
		/// Turns a username into the Guid that every action above expects.
		/// </summary>
		Guid GetPlayerId(string username);

		bool IsPlayerInMatch(Guid playerId);

		bool HasStarted();
		bool IsCompleted();
		bool IsAborted();
		bool IsSuspended();

		void SaveMatchModel();

		void RetrieveMatchModel();

		void SendChatMessage(string message);
	}

	/// <summary>
	/// Delegate for SetStarted and SetCompleted; TressetteIMatch uses it as well.
	/// </summary>
	public delegate void SetEventHandler(object sender, SetEventArgs e);
}
