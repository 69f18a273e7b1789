/*
 * Decides whether a discard is legal after cards were taken from the discard pile.
 */
using Ixlarix.GameManagement.Types;

using log4net;

namespace Ixlarix.GameManagement.RuleEngine
{
    public class DiscardRule
    {
        public static bool CheckDiscard(Card discardCard, CardSet discardTaken, CardSet playerCards)
        {

            ILog log = log4net.LogManager.GetLogger("DiscardRule");

            bool discardLegal = true;
            // Only a single taken card that is itself being discarded is checked; it stays legal
            // only if the hand holds exactly two cards of its suit and value.
            if (discardTaken.NumberOfCards == 1 && discardTaken.ContainsCard(discardCard))
            {
                int countedSameSuit = 0;


                foreach (Card c in playerCards.ListOfPlayingCards)
                {
                    if (c.Suit == discardCard.Suit && c.CardValue == discardCard.CardValue)
                    {
                        countedSameSuit++;
                    }
                }
                if (countedSameSuit != 2)
                    discardLegal = false;
            }
            return discardLegal;
        }
    }
}
