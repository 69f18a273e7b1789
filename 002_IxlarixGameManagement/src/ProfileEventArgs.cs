using Ixlarix.GameManagement.Types;
using System;

namespace Ixlarix.GameManagement
{
    /// <summary>
    /// Class used to launch events from profile manager to handler
    /// </summary>
    public class ProfileEventArgs : EventArgs
    {
            /// <summary>
            /// User id
            /// </summary>
            private Guid userId;

            /// <summary>
            /// Username
            /// </summary>
            private string username;

            /// <summary>
            /// Provider user key
            /// </summary>
            private int providerUserKey;

            /// <summary>
            /// Score
            /// </summary>
            private int score;

            /// <summary>
            /// Gender
            /// </summary>
            private Gender gender;

            /// <summary>
            /// Avatar url
            /// </summary>
            private string avatarUrl;

            #region Public properties

            /// <summary>
            /// Gets user id
            /// </summary>
            public Guid UserId
            {
                get { return this.userId; }
            }

            /// <summary>
            /// Gets provider user key
            /// </summary>
            public int ProviderUserKey
            {
                get { return this.providerUserKey; }
            }

            /// <summary>
            /// Gets player's name
            /// </summary>
            public string Username
            {
                get { return this.username; }
            }

            /// <summary>
            /// Gets the score
            /// </summary>
            public int Score
            {
                get { return this.score; }
            }

            /// <summary>
            /// Gets the gender
            /// </summary>
            public Gender Gender
            {
                get { return this.gender; }
            }

            /// <summary>
            /// Gets the avatar url
            /// </summary>
            public string AvatarUrl
            {
                get { return this.avatarUrl; }
            }
            #endregion Public properties

            #region Construtors
            /// <summary>
            /// Constructor. Create an empty object
            /// </summary>
            public ProfileEventArgs()
            {
                this.userId = Guid.Empty;
                this.username = string.Empty;
                // -1 marks that no provider user key is known; gender and score keep their
                // defaults and the avatar stays null here.
                this.providerUserKey = -1;
            }


            /// <summary>
            /// Constructor
            /// </summary>
            /// <param name="player"></param>
            public ProfileEventArgs(IPlayer player)
            {
                this.userId = player.PlayerId;
                this.username = player.Username;
                // Only id and name come from the player; score and gender keep defaults and the
                // avatar is empty rather than null.
                this.providerUserKey = -1;
                this.avatarUrl = string.Empty;
            }

            public ProfileEventArgs(Guid userId, string username, int providerUserKey, Gender gender, int score, string avatarUrl)
            {
                this.userId = userId;
                this.username = username;
                this.providerUserKey = providerUserKey;

                this.gender = gender;
                this.score = score;

                // A null avatar becomes an empty string, so handlers of this constructor's events
                // never see null there.
                this.avatarUrl = avatarUrl != null ? avatarUrl : string.Empty;
            }
            #endregion Constructors
        }
}
