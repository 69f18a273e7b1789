/*
 * Client-side player profile that adds match statistics and a province to the base profile data.
 * The constructor writes the inherited protected fields directly. The statistics are plain
 * read/write values. FidelityIndex is recomputed from the played and abandon counts on every read,
 * so it always matches the current counters.
 */
using System;
using Ixlarix.GameManagement;
using Ixlarix.GameManagement.Types;

namespace Ixlarix.GameManagement.Client
{
    public class ClientPlayerProfile : BasePlayerProfile
    {
        // DATI CLIENT
        private int matchPlayedCount;
        private int wonMatchCount;
        private int lostMatchCount;
        private int abandonCount;
        private int tecnichalAbandonCount;
        private float suspensionMatchIndex;
        private string province;




        public ClientPlayerProfile(Guid userId, String username, 
                                                int providerUserKey, 
                                                Gender gender, 
                                                Int32 score, 
                                                String avatarUrl)
        {
            this.userId = userId;
            this.username = username;
            this.providerUserKey = providerUserKey;
            this.gender = gender;
            this.score = score;
            this.avatarUrl = avatarUrl;
            // Province starts as an empty string rather than null, because the constructor takes
            // no province.
            province = string.Empty;
        }

        public int MatchPlayedCount
        {
            get { return matchPlayedCount; }
            set { matchPlayedCount = value; }
        }

        public int WonMatchCount
        {
            get { return wonMatchCount; }
            set { wonMatchCount = value; }
        }

        public int LostMatchCount
        {
            get { return lostMatchCount; }
            set { lostMatchCount = value; }
        }

        public int AbandonCount
        {
            get { return abandonCount; }
            set { abandonCount = value; }
        }

        public int TecnichalAbandonCount
        {
            get { return tecnichalAbandonCount; }
            set { tecnichalAbandonCount = value; }
        }

        public float SuspensionMatchIndex
        {
            get { return suspensionMatchIndex; }
            set { suspensionMatchIndex = value; }
        }

        public string Province
        {
            get { return province; }
            set { province = value; }
        }



        /// <summary>
        /// Only the played count and abandonCount feed the index, and technical abandons are left
        /// out. For example, 10 played and 3 abandoned gives (1 - 0.3) * 5 = 3.5.
        /// </summary>
        public float FidelityIndex
        {
            get { return ComputeFidelityIndex(this.matchPlayedCount, this.abandonCount); }
        }


        
    }
}
