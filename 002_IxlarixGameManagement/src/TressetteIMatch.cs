/*
 * Contract for a Tressette match. It matches ScoponeIMatch member for member, with two exceptions:
 * cards are TressetteCard, and DiscardCard also carries a DeclarationType. Each action names the
 * acting player by Guid. Properties give the match shape and the current set, and the four status
 * queries report whether the match has started, completed, aborted or been suspended. The events
 * announce joins, seating, turns and each card movement to subscribers.
 */
using System;
using Ixlarix.GameManagement.Types;
using Ixlarix.GameManagement.Tressette.Types;

namespace Ixlarix.GameManagement
{
	public interface TressetteIMatch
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
		/// Cutting returns TressetteCard[], while TakeACardFromStack returns the base Card type.
		/// </summary>
		TressetteCard[] CutCardStack(Guid playerId);
		void DistributesCards(Guid playerId, int numOfCardsToDistribute);
		void CreatesPozzetti(Guid playerId);
		Card TakeACardFromStack(Guid playerId);
		/// <summary>
		/// The declaration travels with the card, so a player announces it in the same call that
		/// plays the card.
		/// </summary>
		TressetteCard DiscardCard(Guid playerId, TressetteCard card, DeclarationType declarationValue);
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
		/// Turns a username into the Guid that the actions above require.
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
}
