/*
 * Declares the contract for a single card match. It covers identity and progress counters, events
 * raised as players and cards act, lifecycle and player commands, state queries, and saving or
 * restoring the match model. Commands name the acting player by Guid, and GetPlayerId converts a
 * username to that Guid.
 */
using System;

using Ixlarix.GameManagement.Types;

namespace Ixlarix.GameManagement
{
    public interface IMatch
    {
        #region Properties

        Guid MatchId
        {
            get;
        }

        string MatchName
        {
            get;
        }

        MatchType MatchType
        {
            get;
        }

        MatchSetType MatchSetType
        {
            get;
        }

        int NumberOfUsers
        {
            get;
        }

        int NumberOfPlayers
        {
            get;
        }

        int NumberOfObservers
        {
            get;
        }

        int NumberOfSets
        {
            get;
        }

        int CurrentSet
        {
            get;
        }

        #endregion

        #region Events

        /// <summary>
        /// Events fall into groups by handler type: match and set lifecycle, player actions, chat,
        /// and events named after card actions such as taking, discarding, pulling down sets,
        /// cutting, shuffling and distributing.
        /// </summary>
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

        event CardSetEventHandler CardSetPulledDown;

        event CardSetEventHandler DiscardSetTaken;

        event CardStackEventHandler CardStackCutted;

        event CardStackEventHandler CardStackShuffled;

        event CardStackEventHandler CardStackDistributed;

        event CardStackEventHandler PozzettiMaked;

        #endregion

        void Initialize();

        void Destroy();

        #region Match Commands

        /// <summary>
        /// Each command takes the acting player's Guid first. JoinMatch also takes the username,
        /// the same key that GetPlayerId accepts.
        /// </summary>
        void JoinMatch(Guid playerId, string username);

        void LeaveMatch(Guid playerId);

        void Shuffle(Guid playerId);

        /// <summary>
        /// Cutting, taking from the stack and discarding return the Card or Card[] involved, so the
        /// caller gets the result without a separate query.
        /// </summary>
        Card[] CutCardStack(Guid playerId);

        void DistributesCards(Guid playerId, int numOfCardsToDistribute);

        void CreatesPozzetti(Guid playerId);

        Card TakeACardFromStack(Guid playerId);

        Card DiscardCard(Guid playerId, Card card);

        void TakeDiscardCardSet(Guid playerId);

        void PullDownCardSet(Guid playerId, CardSet cardSet);

        void TakePozzetto(Guid playerId);
                
        void TurnFor(Guid playerId);

        void ReadyToPlay(Guid playerId);        

        void ChangeStatus(Guid playerId, PlayerPersonalStatus status);

        void ObserveMatch(Guid playerId);

        void SetPlayerPosition(Guid playerId, OnTablePosition position);

        #endregion

        #region Properties Getters

        /// <summary>
        /// Lookups work by id, by username and by state. HasStarted, IsCompleted, IsAborted and
        /// IsSuspended are separate flags rather than one status value.
        /// </summary>
        PlayersCollection GetPlayers();

        IPlayer GetPlayerById(Guid playerId);

        Guid GetPlayerId(string username);

        bool IsPlayerInMatch(Guid playerId);

        bool HasStarted();

        bool IsCompleted();

        bool IsAborted();

        bool IsSuspended();

        #endregion

        #region Persistence

        /// <summary>
        /// SaveMatchModel and RetrieveMatchModel take no arguments and return nothing, leaving
        /// storage entirely to the implementation.
        /// </summary>
        void SaveMatchModel();

        void RetrieveMatchModel();

        #endregion

        #region Other

        /// <summary>
        /// Takes only the message text, with no player id, unlike the commands above.
        /// </summary>
        void SendChatMessage(string message);

        #endregion
    }        
}
