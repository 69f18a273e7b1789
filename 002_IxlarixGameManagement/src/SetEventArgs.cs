using Ixlarix.GameManagement.Types;
using System;

namespace Ixlarix.GameManagement
{
    /// <summary>
    /// Class used to launch events from set manager to handler
    /// </summary>
    public class SetEventArgs : EventArgs
    {
        /// <summary>
        /// Match id where the event scored
        /// </summary>
        private Guid matchId;

        /// <summary>
        /// Match name
        /// </summary>
        private string matchName;

        /// <summary>
        /// Current match type
        /// </summary>
        private MatchType matchType;

        /// <summary>
        /// Current set type
        /// </summary>
        private MatchSetType matchSetType;

        /// <summary>
        /// Current set
        /// </summary>
        private int currentSet;

        #region Public properties

        /// <summary>
        /// Gets matche id where the event scored
        /// </summary>
        public Guid MatchId
        {
            get { return this.matchId; }
        }

        /// <summary>
        /// Gets the match name
        /// </summary>
        public string MatchName
        {
            get { return this.matchName; }
        }

        /// <summary>
        /// Gets match type
        /// </summary>
        public MatchType MatchType
        {
            get { return this.matchType; }
        }

        /// <summary>
        /// Gets match set type
        /// </summary>
        public MatchSetType MatchSetType
        {
            get { return this.matchSetType; }
        }

        /// <summary>
        /// Gets current set
        /// </summary>
        public int CurrentSet
        {
            get { return this.currentSet; }
        }
        #endregion Public properties

        #region Construtors

        /// <summary>
        /// Constructor. Create an empty object
        /// </summary>
        public SetEventArgs()
        {
            // An empty event carries Guid.Empty and set 0, so a handler can tell it apart from one
            // raised for a real match.
            this.matchId = Guid.Empty;
            this.matchName = string.Empty;
            this.matchType = MatchType.NotSpecified;
            this.matchSetType = MatchSetType.NotSpecified;
            this.currentSet = 0;
        }


        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="match">Match object</param>
        public SetEventArgs(IMatch match)
        {
            // Only the id and name come from the match; type and set stay NotSpecified and the
            // current set stays 0, so handlers must not read them from events raised this way.
            this.matchId = match.MatchId;
            this.matchName = match.MatchName;
            this.matchType = MatchType.NotSpecified;
            this.matchSetType = MatchSetType.NotSpecified;
            this.currentSet = 0;
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="matchId">Match id</param>
        /// <param name="matchName">Match name</param>
        public SetEventArgs(Guid matchId, string matchName)
        {
            this.matchId = matchId;
            this.matchName = matchName;
            this.matchType = MatchType.NotSpecified;
            this.matchSetType = MatchSetType.NotSpecified;
            this.currentSet = 0;
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="matchId">Match id</param>
        /// <param name="matchName">Match name</param>
        /// <param name="matchType">Match type</param>
        public SetEventArgs(Guid matchId, string matchName, MatchType matchType)
        {
            // Carries the match type but no set information: set type stays NotSpecified and
            // current set 0.
            this.matchId = matchId;
            this.matchName = matchName;
            this.matchType = matchType;
            this.matchSetType = MatchSetType.NotSpecified;
            this.currentSet = 0;
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="matchId">Match id</param>
        /// <param name="matchName">Match name</param>
        /// <param name="matchSetType">Match set type</param>
        /// <param name="currentSet">Current set</param>
        public SetEventArgs(Guid matchId, string matchName, MatchSetType matchSetType, int currentSet)
        {
            // Set-level events leave the match type NotSpecified; only the three-argument
            // constructor fills it, and that one leaves the set type unset instead.
            this.matchId = matchId;
            this.matchName = matchName;
            this.matchType = MatchType.NotSpecified;
            this.matchSetType = matchSetType;
            this.currentSet = currentSet;
        }
        #endregion Constructors
    }
}
