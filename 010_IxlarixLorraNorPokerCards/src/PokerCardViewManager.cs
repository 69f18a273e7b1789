using System.Drawing;
using Ixlarix.GameManagement.Types;

namespace Ixlarix.LorraNor.PokerCards
{
    public class PokerCardViewManager
    {
        #region Public methods

        /// <summary>
        /// Gets the bitmap of a specific poker card.
        /// </summary>
        /// <param name="value">The card's value.</param>
        /// <param name="suit">The card's suit.</param>
        /// <returns>The bitmap</returns>

        public static Bitmap GetCard (CardValue value, Suit suit)
        {
            return (GetCard(value, suit, CardColor.Blue));
        }

        /// <summary>
        /// Gets the bitmap of a specific poker card.
        /// </summary>
        /// <param name="value">The card's value.</param>
        /// <param name="suit">The card's suit.</param>
        /// <param name="color">The "ghost" card's color.</param>
        /// <returns>The bitmap</returns>

        public static Bitmap GetCard (CardValue value, Suit suit, CardColor color)
        {
            Bitmap card = null;

            // The key is value and suit joined by an underscore, such as Ace_Cuori, and must match
            // a resource name exactly.
            string bitmapName = string.Format("{0}_{1}", value, suit);
            // Returns null when no resource has that name; the lookup uses the current UI culture,
            // not Resources.Culture.
            card = (Bitmap)Resources.ResourceManager.GetObject(bitmapName);

            return card;
        }

        /// <summary>
        /// Gets the back side of a poker card.
        /// </summary>
        /// <param name="color">The user's color.</param>
        /// <returns>The bitmap</returns>

        public static Bitmap GetGhostCard(CardColor color)
        {
            Bitmap ghostCard = null;

            // Every colour other than Blue gets the red back.
            if (color == CardColor.Blue)
            {
                ghostCard = Resources.Back_Blue;
            }
            else
            {
                ghostCard = Resources.Back_Red;
            }

            return ghostCard;
        }

        #endregion
   }
}
