/*
 * Abstract player profile built on ASP.NET's ProfileBase that keeps the common player data
 * (identity, score, gender, avatar, level) in protected fields behind virtual properties.
 * Subclasses fill these fields directly in their constructors. A static helper turns match and
 * abandon counts into a reliability score from 0 to 5.
 */
using Ixlarix.GameManagement.Types;
using System;
using System.Web.Profile;
using System.Security.Permissions;

namespace Ixlarix.GameManagement
{
    /// <summary>
    /// This class allows to collecting user information
    /// It implements IPlayerProfile interface 
    /// </summary>
    public abstract class BasePlayerProfile : ProfileBase, IPlayerProfile
    {
        protected Guid userId;
        protected String username;
        protected int providerUserKey;
        protected int score;
        protected Gender gender;
        protected String avatarUrl;
        /// <summary>
        /// Starts as a new Level, so PlayerLevel is not null unless a caller sets it to null.
        /// </summary>
        private Level playerLevel = new Level();

        public virtual Guid UserId
        {
            get { return userId; }
            set { userId = value; }
        }

        public virtual int ProviderUserKey
        {
            get { return providerUserKey; }
            set { providerUserKey = value; }
        }

        public virtual String Username
        {

            get { return username; }
            set { username = value; }
        }

        public virtual int Score
        {
            get { return score; }
            set { score = value; }
        }
        public virtual Ixlarix.GameManagement.Types.Gender Gender
        {
            get { return gender; }
            set { gender = value; }
        }

        public virtual String AvatarUrl
        {
            get { return avatarUrl; }
            set { avatarUrl = value; }
        }

        public virtual Ixlarix.GameManagement.Types.Level PlayerLevel
        {
            get { return playerLevel; }
            set { playerLevel = value; }
        }

        protected BasePlayerProfile()
        {
        }

        /// <summary>
        /// The score is 5 times the share of matches not abandoned, held to 0..5. For example, 20
        /// played and 4 abandoned gives (1 - 4/20) * 5 = 4.
        /// </summary>
        public static float ComputeFidelityIndex(int pPlayedMatches, int pAbandonCount)
        {
            float res = 0f;
            try
            {
                float playedMatches = (float)pPlayedMatches;
                float abandonCount = (float)pAbandonCount;
                // With zero or negative played matches there is nothing to divide by, so the
                // player gets the full score of 5.
                if (playedMatches > 0)
                {
                    res = (1 - (abandonCount / playedMatches)) * 5;
                }
                else
                {
                    res = 5;
                }
            }
            catch
            {
                // Any exception inside the try block gives a score of 0.
                res = 0f;
            }
            finally
            {
                // This runs after both the normal and the exception paths. More abandons than
                // matches (a negative score) becomes 0, and a negative abandon count (a score
                // above 5) becomes 5.
                if (res < 0f)
                {
                    res = 0f;
                }
                else if (res > 5f)
                {
                    res = 5;
                }
            }
            return res;
        }
    }
}
