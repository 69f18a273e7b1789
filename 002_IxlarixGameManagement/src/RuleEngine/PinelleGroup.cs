/*
 * Holds at most two wild cards (a Jolly or any Two) found in a scale, each with its index in the
 * scale and the value of the card after it. Cards go in through Add, and SetSuit must run after
 * the adds, because it reads the stored cards. With two cards, SetSuit chooses one Two of the
 * scale suit as the false pinella and the other card as the real one, and records the real card's
 * index. GetRealPinella then hands that card out and can mark the group as used. DeleteRealPinella
 * drops it and moves the remaining card into the first slot.
 */
namespace Ixlarix.GameManagement.RuleEngine
{
	using Ixlarix.GameManagement.Types;

	/// <summary>
	/// Summary description for PinelleGroup.
	/// </summary>
	internal class PinelleGroup
	{
		/// <summary>
		/// Ranges from 0 to 2: both Add overloads refuse a third card, and only DeleteRealPinella
		/// lowers the count.
		/// </summary>
		private int pinelleCount;
		private Suit scaleSuit;
		private	bool pinellaUsed;
		private bool pinellaAlreadyPresent;
		/// <summary>
		/// Stays null until SetSuit runs with two cards. When set, it is always a Two of the scale
		/// suit, which plays as its own value.
		/// </summary>
		private Card falsePinella;
		private Card firstPinella;
		private Card secondPinella;
		private Card realPinella;
		private int firstPinellaPosition;
		private int secondPinellaPosition;
		/// <summary>
		/// Undefined when the card was added through the one-argument Add or was the last card in
		/// the scale.
		/// </summary>
		private CardValue firstNextCard;
		private CardValue secondNextValue;
		private int realPinellaPosition;

		public PinelleGroup()
		{
			pinelleCount = 0;
			falsePinella = null;
			pinellaUsed = false;
			pinellaAlreadyPresent = false;
			firstNextCard = CardValue.Undefined;
			secondNextValue = CardValue.Undefined;
		}

		/// <summary>
		/// Stores only the card, so the first and second positions and next values keep whatever
		/// they held before.
		/// </summary>
		public bool Add(Card pinellaCard)
		{
			bool success = true;
			if(pinelleCount < 2)
			{
				if(pinelleCount == 0)
				{
					firstPinella = pinellaCard;
				}
				else
				{
					secondPinella = pinellaCard;
				}
				pinelleCount++;
			}
			else
			{
				success = false;
			}
			return success;
		}

		public bool Add(Card pinellaCard, int position, CardValue nextCard)
		{
			bool success = true;
			if(pinelleCount < 2)
			{
				if(pinelleCount == 0)
				{
					firstPinella = pinellaCard;
					firstPinellaPosition = position;
					firstNextCard = nextCard;
				}
				else
				{
					secondPinella = pinellaCard;
					secondPinellaPosition = position;
					secondNextValue = nextCard;
				}
				pinelleCount++;
			}
			else
			{
				success = false;
			}
			return success;
		}

		public void SetRealPinellaPosition(int position)
		{
			realPinellaPosition = position;
		}

		public bool IsPinellaUsed()
		{
			return pinellaUsed;
		}

		/// <summary>
		/// True only while the group holds at least one card that GetRealPinella(true) has not yet
		/// consumed.
		/// </summary>
		public bool IsPinellaAvailable()
		{
			bool available = false;
			if(pinelleCount > 0 && !pinellaUsed)
			{
				available = true;
			}
			return available;
		}

		/// <summary>
		/// Suit plays no part here, so every Two counts as a pinella.
		/// </summary>
		public static bool IsPinella(CardValue cValue)
		{
			bool isPinella = false;
			if(cValue == CardValue.Jolly || cValue == CardValue.Two)
			{
				isPinella = true;
			}
			return isPinella;
		}

		public int GetPinelleNumber()
		{
			return pinelleCount;
		}

		/// <summary>
		/// Returns false only when two cards are held and neither is a Two of the scale suit. In
		/// that case no real card or false card is chosen, although the suit is still stored.
		/// </summary>
		public bool SetSuit(Suit scaleSuit)
		{
			bool result = true;
			this.scaleSuit = scaleSuit;
			if(pinelleCount == 2)
			{
				if(firstPinella.CardValue == CardValue.Two && firstPinella.Suit == scaleSuit)
				{
					if(secondPinella.CardValue == CardValue.Two && secondPinella.Suit == scaleSuit)
					{
						// Both cards are Twos of the scale suit, so the next values decide. If the
						// first is followed by a Three, it keeps its own place, making it false
						// and the second real. If the second is followed by a Three, it is the
						// false one. A first card followed by a Two while the second ends the
						// scale also makes the first false, as does every other case.
						if(firstNextCard != CardValue.Undefined || secondNextValue != CardValue.Undefined)
						{
							if(firstNextCard != CardValue.Undefined && firstNextCard == CardValue.Three)
							{
								falsePinella = firstPinella;
								realPinella = secondPinella;
								realPinellaPosition = secondPinellaPosition;
							}
							else if(firstNextCard == CardValue.Two && secondNextValue == CardValue.Undefined)
							{
								falsePinella = firstPinella;
								realPinella = secondPinella;
								realPinellaPosition = secondPinellaPosition;
							}
							else if(secondNextValue != CardValue.Undefined && secondNextValue == CardValue.Three)
							{
								falsePinella = secondPinella;
								realPinella = firstPinella;
								realPinellaPosition = firstPinellaPosition;
							}
							else if(secondNextValue != CardValue.Undefined && secondNextValue == CardValue.Four)
							{
								falsePinella = firstPinella;
								realPinella = secondPinella;
								realPinellaPosition = secondPinellaPosition;
							}
							else
							{
								falsePinella = firstPinella;
								realPinella = secondPinella;
								realPinellaPosition = secondPinellaPosition;
							}
						}
						else
						{
							falsePinella = firstPinella;
							realPinella = secondPinella;
							realPinellaPosition = secondPinellaPosition;
						}
					}
					else
					{
						falsePinella = firstPinella;
						realPinella = secondPinella;
						realPinellaPosition = secondPinellaPosition;
					}
				}
				else if(secondPinella.CardValue == CardValue.Two && secondPinella.Suit == scaleSuit)
				{
					falsePinella = secondPinella;
					realPinella = firstPinella;
					realPinellaPosition = firstPinellaPosition;
				}
				else
				{
					result = false;
				}
			}
			else
			{
				// With zero or one card, no choice is needed, and the first card's recorded index
				// serves as the real position.
				realPinellaPosition = firstPinellaPosition;
			}
			return result;
		}

		public int GetRealPinellaPosition()
		{
			return realPinellaPosition;
		}

		public Card GetFalsePinella()
		{
			return falsePinella;
		}

		public Card GetRealPinella(bool usingPinella)
		{
			Card c = new Card();
			if(usingPinella)
			{
				pinellaUsed = true;
			}
			// With one card, the first slot is returned directly, so SetRealPinella changes what
			// this method gives back.
			if(pinelleCount == 1)
			{
				c = firstPinella;
			}
			else
			{
				c = realPinella;
			}
			return c;
		}

		public bool IsPinellaAlreadyPresent()
		{
			return pinellaAlreadyPresent;
		}

		public void SetPinellaAlreadyPresent()
		{
			pinellaAlreadyPresent = true;
		}

		/// <summary>
		/// Overwrites only the first slot and leaves realPinella untouched, so the change is
		/// visible only while the count is 1.
		/// </summary>
		public void SetRealPinella(Card c)
		{
			this.firstPinella = c;
		}

		public void DeleteRealPinella()
		{
			// When the real card was in the first slot, the second card is shifted into it before
			// the count drops. After that, the single-card reads in GetRealPinella return the card
			// that remains.
			if(pinelleCount == 2 && realPinella == firstPinella)
			{
				firstPinella = secondPinella;
			}
			pinelleCount--;
		}
	}
}
