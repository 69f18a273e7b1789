using Ixlarix.GameManagement.Tressette.Types;
using log4net;

namespace Ixlarix.GameManagement.Tressette.RuleEngine
{
	/// <summary>
	/// Summary description for TressetteDiscardRule 
	/// </summary>
	/// <remarks>
	/// This class is stateless, so you don't have to create instances.
	/// </remarks>
	public class TressetteDiscardRule
	{
		public static bool CheckDiscard(TressetteCard discardCard, TressetteCardSet discardedCardSet, TressetteCardSet playerCards)
		{
			ILog log = LogManager.GetLogger("DiscardRule");
			bool ret = true;
			if(discardedCardSet.NumberOfCards > 0)
			{
				// The first card in the discarded set sets the suit every later card in the trick
				// must follow.
				Suit suit = ((TressetteCard)discardedCardSet.ListOfPlayingCards[0]).Suit;
				if(discardCard.Suit == suit)
				{
					return true;
				}
				else
				{
					// A card off suit is refused only when the hand still holds a card of the led
					// suit.
					foreach(TressetteCard tc in playerCards.ListOfPlayingCards)
					{
						if(tc.Suit == suit)
						{
							return false;
						}
					}
					ret = true;
				}
			}
			else
			{
				// An empty trick accepts any card as its opening card.
				ret = true;
			}
			return ret;
		}
	}
}
