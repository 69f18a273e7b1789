/*
 * Serializable event payload that describes one player. It holds identity (id, username),
 * statistics (score, played and abandoned matches, penalty), personal and match status, profile
 * data (gender, province, avatar, level), and the admin and hidden-observer flags. Only UserId and
 * Username are read-only. Every other value has a setter, so senders can fill it in after
 * construction. Each constructor sets userKey to -1, statuses and gender to NotSet, strings to
 * empty and role to Player. Statistics are zero unless a constructor takes them as arguments.
 */
using System;


using Ixlarix.CommunicationLayer;
using Ixlarix.GameManagement.Types;

namespace Ixlarix.GameManagement
{
    [Serializable]
    public class PlayerEventArgs : EventArgs
    {
        private Guid userId;
        private string username;
        /// <summary>
        /// Starts at -1 from every constructor and is only changed through the UserKey setter.
        /// </summary>
        private int userKey;
        private int score;
        private int playedMatches;
        private int abandonedMatches;
        private int penalty;
        private PlayerPersonalStatus personalStatus;
        private PlayerMatchStatus matchStatus;
        private Gender gender;
        private string province;
        private string avatarUrl;
        private bool isAdmin;
        private bool isHiddenObserver;
        private UserRole role;
        /// <summary>
        /// Set at declaration, so it is empty after any constructor, because none of them assign
        /// it.
        /// </summary>
        private string levelName = "";

        public Guid UserId
        {
            get { return userId; }
        }
        public string Username
        {
            get { return username; }
        }
        public int Score
        {
            get { return score; }
            set { score = value; }
        }
        public int Penalty
        {
            get { return penalty; }
            set { penalty = value; }
        }
        public int PlayedMatches
        {
            get { return playedMatches; }
            set { playedMatches = value; }
        }
        public int AbandonedMatches
        {
            get { return abandonedMatches; }
            set { abandonedMatches = value; }
        }
        public int UserKey
        {
            get { return userKey; }
            set { userKey = value; }
        }
        public PlayerPersonalStatus PersonalStatus
        {
            get { return personalStatus; }
            set { personalStatus = value; }
        }
        public PlayerMatchStatus MatchStatus
        {
            get { return matchStatus; }
            set { matchStatus = value; }
        }
        public Gender Gender
        {
            get { return gender; }
            set { gender = value; }
        }
        public string Province
        {
            get { return province; }
            set { province = value; }
        }
        public string AvatarUrl
        {
            get { return avatarUrl; }
            set { avatarUrl = value; }
        }
        public bool IsAdmin
        {
            get { return isAdmin; }
            set { isAdmin = value; }
        }
        public bool IsHiddenObserver
        {
            get { return isHiddenObserver; }
            set { isHiddenObserver = value; }
        }
        public UserRole Role
        {
            get { return role; }
            set { role = value; }
        }

        public string LevelName
        {
            get { return levelName; }
            set { levelName = value; }
        }

        /// <summary>
        /// Chains to the (Guid, string) overload, so the id is Guid.Empty, the username is empty
        /// and both flags stay false.
        /// </summary>
        public PlayerEventArgs()
            : this(Guid.Empty, String.Empty)
        {

        }

        /// <summary>
        /// Copies identity and both flags from the player. The player is dereferenced directly, so
        /// a null argument throws NullReferenceException before any field is set.
        /// </summary>
        public PlayerEventArgs(IPlayer player) : this(player.PlayerId, player.Username, player.IsAdmin, player.IsHiddenObserver)
        {
        }

        public PlayerEventArgs(Guid userId, string username, bool isAdmin, bool isHiddenObserver)
        {
            this.userId = userId;
            this.username = username;
            this.userKey = -1;
            this.score = 0;
            this.playedMatches = 0;
            this.abandonedMatches = 0;
            this.penalty = 0;
            this.matchStatus = PlayerMatchStatus.NotSet;
            this.personalStatus = PlayerPersonalStatus.NotSet;
            this.gender = Gender.NotSet;
            this.province = String.Empty;
            this.avatarUrl = String.Empty;
            this.isAdmin = isAdmin;
            this.isHiddenObserver = isHiddenObserver;
            this.role = UserRole.Player;
        }

        /// <summary>
        /// isAdmin and isHiddenObserver are not assigned here, so they keep their default of false.
        /// </summary>
        public PlayerEventArgs(Guid userId, string username)
        {
            this.userId = userId;
            this.username = username;
            this.userKey = -1;
            this.score = 0;
            this.playedMatches = 0;
            this.abandonedMatches = 0;
            this.penalty = 0;
            this.matchStatus = PlayerMatchStatus.NotSet;
            this.personalStatus = PlayerPersonalStatus.NotSet;
            this.gender = Gender.NotSet;
            this.province = String.Empty;
            this.avatarUrl = String.Empty;
            this.role = UserRole.Player;
        }

        /// <summary>
        /// Takes the statistics from the caller, but penalty still starts at 0.
        /// </summary>
        public PlayerEventArgs(Guid userId, string username, int score, int playedMatches, int abandonedMatches, 
            bool isAdmin, bool isHiddenObserver)
        {
            this.userId = userId;
            this.username = username;
            this.userKey = -1;
            this.score = score;
            this.playedMatches = playedMatches;
            this.abandonedMatches = abandonedMatches;
            this.penalty = 0;
            this.matchStatus = PlayerMatchStatus.NotSet;
            this.personalStatus = PlayerPersonalStatus.NotSet;
            this.gender = Gender.NotSet;
            this.province = String.Empty;
            this.avatarUrl = String.Empty;
            this.isAdmin = isAdmin;
            this.isHiddenObserver = isHiddenObserver;
            this.role = UserRole.Player;
        }

        /// <summary>
        /// No id is supplied, so userId is Guid.Empty. Only username and penalty carry data, and
        /// both flags stay false.
        /// </summary>
        public PlayerEventArgs(string username, int penalty)
        {
            this.userId = Guid.Empty;
            this.username = username;
            this.userKey = -1;
            this.score = 0;
            this.playedMatches = 0;
            this.abandonedMatches = 0;
            this.penalty = penalty;
            this.matchStatus = PlayerMatchStatus.NotSet;
            this.personalStatus = PlayerPersonalStatus.NotSet;
            this.gender = Gender.NotSet;
            this.province = String.Empty;
            this.avatarUrl = String.Empty;
            this.role = UserRole.Player;
        }
    }
}
