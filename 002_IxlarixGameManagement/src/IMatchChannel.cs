/*
 * Declares a channel that hosts many matches. It creates and destroys matches, tracks players
 * joining or leaving the channel, relays chat, and returns matches by Guid, by name or as
 * game-specific types.
 */
using System;

using Ixlarix.GameManagement.Types;

namespace Ixlarix.GameManagement
{
    public interface IMatchChannel
    {
        #region Properties

        Guid MatchChannelId
        {
            get;
        }

        string MatchChannelName
        {
            get;
        }

        /// <summary>
        /// TorneoID is the only property here with a setter.
        /// </summary>
        int TorneoID
        {
            get;
            set;
        }

        #endregion

        #region Events

        event MatchEventHandler MatchCreated;

        event MatchEventHandler MatchDestroyed;

        event MatchEventHandler MatchStatusUpdated;

        event MatchEventHandler MatchStarted;

        event PlayerEventHandler PlayerJoinedChannel;

        event PlayerEventHandler PlayerLeavedChannel;

        event ChatMessageHandler ChatMessageReceived;       

        #endregion

        #region Commands

        void Initialize();

        void Destroy();


        void JoinMatchChannel(Guid playerId, string username);

        void LeaveMatchChannel(Guid playerId);


        /// <summary>
        /// Returns the new match's Guid, which DestroyMatch and the GetMatchById family take. The
        /// game is chosen by a GameIdType value.
        /// </summary>
        Guid CreateMatch(string matchName, MatchType matchType, MatchSetType matchSetType, bool allowObservers, GameIdType gameId);

        void DestroyMatch(Guid matchId);

        #endregion

        #region Properties Getters

        MatchCollection GetMatches();

        IMatch GetMatchById(Guid matchId);

        /// <summary>
        /// These game-specific lookups return TressetteIMatch and ScoponeIMatch instead of the
        /// general IMatch.
        /// </summary>
        TressetteIMatch GetTressetteMatchById(Guid matchId);

        ScoponeIMatch GetScoponeMatchById(Guid matchId);

        Guid GetMatchId(string matchName);

        PlayersCollection GetPlayers();

        IPlayer GetPlayerById(Guid playerId);

        Guid GetPlayerId(string username);

        bool IsPlayerInMatchChannel(Guid playerId);

        #endregion

        #region Other

        void SendChatMessage(string message);

        #endregion
    }
}
