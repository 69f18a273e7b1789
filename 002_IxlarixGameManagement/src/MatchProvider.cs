#region

using System.Collections;
using System.Configuration.Provider;
using Ixlarix.GameManagement.Types;

#endregion

namespace Ixlarix.GameManagement
{
    /// <summary>
    /// Sample match provider abstract base class for for Game Match Management persistent repository.
    /// </summary>
    public abstract class MatchProvider
    {
        /// <summary>
        /// Creation reports its outcome through status, so the returned match is only meaningful
        /// together with that value.
        /// </summary>
        public abstract IMatch CreateMatch(out MatchCreateStatus status);

        /// <summary>
        /// Delete the match where gameID and matchID are specified as parameters
        /// </summary>
        public abstract bool DeleteMatch(int gameID, int matchID);

        /// <summary>
        /// Implementations decide what true means for a match status; the contract gives only a
        /// flag per match.
        /// </summary>
        public abstract bool GetMatchStatus(int matchID);

        /// <summary>
        /// Takes no match argument, so implementations must know which match to update from their
        /// own state.
        /// </summary>
        public abstract bool UpdateMatch(out MatchCreateStatus status);

        /// <summary>
        /// Return all matches stored on the provider
        /// </summary>
        public abstract ICollection GetAllMatches();

        /// <summary>
        /// Return all suspended matches
        /// </summary>
        public abstract ICollection GetAllSuspendedMatches();

        /// <summary>
        /// Return all finisched matches
        /// </summary>
        public abstract ICollection GetAllFinischedMatches();
    }
}
