/*
 * Keeps up to two pinella cards (Jolly or Two, per IsPinella) for one group, with each card's
 * position and the value that follows it. Callers fill it through Add, then SetSuit picks which
 * card is real and which is false, and GetRealPinella and GetRealPinellaPosition read that choice.
 * The used and already-present flags only ever become true, and DeleteRealPinella shrinks the
 * group.
 */
using Ixlarix.GameManagement.Types;

namespace Ixlarix.GameManagement.Scopone.RuleEngine
{
	class ScoponePinelleGroup
	{
		private int pinelleCount;
		
		private Suit scaleSuit;
		private bool pinellaUsed;
		private bool pinellaAlreadyPresent;
		private Card falsePinella;
		private Card firstPinella;
		private Card secondPinella;
		private Card realPinella;
		private int firstPinellaPosition;
		private int secondPinellaPosition;
		/// <summary>
		/// Undefined means no next value was recorded; SetSuit compares these to decide between two
		/// Twos of the suit.
		/// </summary>
		private CardValue firstNextCard;
		private CardValue secondNextValue;
		private int realPinellaPosition; 

		public ScoponePinelleGroup()
		{
			pinelleCount = 0;
			falsePinella = null;
			pinellaUsed = false;
			pinellaAlreadyPresent = false;
			firstNextCard = CardValue.Undefined;
			secondNextValue = CardValue.Undefined;
		}

		/// <summary>
		/// Fills the first free slot and leaves its position and next value untouched; a third card
		/// is refused with false and nothing changes.
		/// </summary>
		public bool Add(Card pinellaCard)
		{
			bool isAdded = true;

			if (pinelleCount < 2)
			{
				if (pinelleCount == 0)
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
				isAdded = false;
			}
			return isAdded;
		}

		public bool Add(Card pinellaCard, int position, CardValue nextCard)
		{
			bool isAdded = true;

			if (pinelleCount < 2)
			{
				if (pinelleCount == 0)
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
				isAdded = false;
			}
			return isAdded;
		}

		public void SetRealPinellaPosition(int position)
		{
			realPinellaPosition = position;
		}

		public bool IsPinellaUsed()
		{
			return pinellaUsed;
		}

		public bool IsPinellaAvailable()
		{
			bool isAvailable = false;
			if ( (pinelleCount > 0) && (!pinellaUsed))
			{
				isAvailable = true;
			}
			return isAvailable;
		}

		public static bool IsPinella(CardValue cValue)
		{
			bool isPinella = false;
			if  ((cValue == CardValue.Jolly) || (cValue == CardValue.Two))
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
		/// With two cards, a Two of scaleSuit is taken as the false pinella and the other card as
		/// the real one. Example: a Two of the suit first and a Jolly second gives false = first
		/// and real = second at secondPinellaPosition. With one card or none, only the position is
		/// copied from the first slot. When neither card is a Two of the suit, nothing is assigned
		/// and false is returned.
		/// </summary>
		public bool SetSuit(Suit scaleSuit)
		{
			bool returnValue = true;
			this.scaleSuit = scaleSuit;
			if (pinelleCount == 2)
			{
				if ((firstPinella.CardValue == CardValue.Two) && (firstPinella.Suit == scaleSuit))
				{
					if ((secondPinella.CardValue == CardValue.Two) && (secondPinella.Suit == scaleSuit))
					{
						// scambio

						if ((firstNextCard != CardValue.Undefined) || (secondNextValue != CardValue.Undefined))
						{
							if ((firstNextCard != CardValue.Undefined) && firstNextCard == CardValue.Three)
							{
								falsePinella = firstPinella;
								realPinella = secondPinella;
								realPinellaPosition = secondPinellaPosition;
							}
							else if ((firstNextCard == CardValue.Two)
								&& (secondNextValue == CardValue.Undefined))
							{
								falsePinella = firstPinella;
								realPinella = secondPinella;
								realPinellaPosition = secondPinellaPosition;
							}
							else if ((secondNextValue != CardValue.Undefined) && (secondNextValue == CardValue.Three))
							{
								falsePinella = secondPinella;
								realPinella = firstPinella;
								realPinellaPosition = firstPinellaPosition;
							}
							else if ((secondNextValue != CardValue.Undefined) && (secondNextValue == CardValue.Four))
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
				else if ((secondPinella.CardValue == CardValue.Two) && (secondPinella.Suit == scaleSuit))
				{
					falsePinella = secondPinella;
					realPinella = firstPinella;
					realPinellaPosition = firstPinellaPosition;
				}
				else
				{
					returnValue = false;
				}
			}
			else
			{
				realPinellaPosition = firstPinellaPosition;
			}
			return returnValue;

		}

		public int GetRealPinellaPosition()
		{
			return realPinellaPosition;
		}
		public Card GetFalsePinella()
		{
			return falsePinella;
		}

		/// <summary>
		/// A true usingPinella marks the group used, and IsPinellaAvailable then stays false. With
		/// one card the first slot is returned directly; otherwise the result is the card SetSuit
		/// chose, so SetSuit must run first.
		/// </summary>
		public Card GetRealPinella(bool usingPinella)
		{
			Card returnCard = new Card();
			if (usingPinella)
			{
				pinellaUsed = true;
			}

			if (pinelleCount == 1)
			{
				returnCard = firstPinella;
			}
			else
			{
				returnCard = realPinella;
			}
			return returnCard;
		}

		public bool IsPinellaAlreadyPresent()
		{
			return pinellaAlreadyPresent;
		}

		public void SetPinellaAlreadyPresent()
		{
			pinellaAlreadyPresent = true;
		}

		public void SetRealPinella(Card c)
		{
			this.firstPinella = c;
		}

		/// <summary>
		/// If the real pinella is in the first slot of a full group, the second card moves into
		/// that slot, so the card that remains is the one a single-card group returns.
		/// </summary>
		public void DeleteRealPinella()
		{
			if ((realPinella == firstPinella) && (pinelleCount == 2))
			{
				firstPinella = secondPinella;
			}
			pinelleCount--;
		}
	}
}
