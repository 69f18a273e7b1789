namespace Ixlarix.GameManagement.Tressette.RuleEngine
{
	using Ixlarix.GameManagement.Types;

	/// <summary>
	/// Descrizione di riepilogo per TressettePinelleGroup.
	/// </summary>
	internal class TressettePinelleGroup
	{
		private int pinelleCount;
		private Ixlarix.GameManagement.Types.Suit scaleSuit;
		private bool pinellaUsed;
		private bool pinellaAlreadyPresent;
		private Card falsePinella;
		private Card firstPinella;
		private Card secondPinella;
		private Card realPinella;
		private int firstPinellaPosition;
		private int secondPinellaPosition;
		private CardValue firstNextCard;
		private CardValue secondNextValue;
		private int realPinellaPosition;


		public TressettePinelleGroup()
		{
			pinelleCount			= 0;
			falsePinella			= null;
			pinellaUsed				= false;
			pinellaAlreadyPresent	= false;
			firstNextCard			= CardValue.Undefined;
			secondNextValue			= CardValue.Undefined;
		}

		/// <summary>
		/// adds a pinella to the pinella group
		/// </summary>
		/// <param name="pinellaCard"></param>
		/// <returns></returns>
		public bool Add(Card pinellaCard)
		{
			bool added				= true;
			// At most two wildcards are held; a third Add returns false and leaves the group
			// unchanged.
			if (pinelleCount < 2)
			{
				if (pinelleCount == 0)
				{
					firstPinella			= pinellaCard;
				}
				else
				{
					secondPinella			= pinellaCard;
				}
				pinelleCount++;
			}
			else
			{
				added					= false;
			}
			return added;
		}
		/// <summary>
		/// adds a pinella to the pinella group
		/// </summary>
		/// <param name="pinellaCard"></param>
		/// <returns></returns>
		public bool Add(Card pinellaCard, int position, CardValue nextCard)
		{
			bool added				= true;
			if (pinelleCount < 2)
			{
				if (pinelleCount == 0)
				{
					firstPinella			= pinellaCard;
					firstPinellaPosition	= position;
					firstNextCard			= nextCard;
				}
				else
				{
					secondPinella			= pinellaCard;
					secondPinellaPosition	= position;
					secondNextValue			= nextCard;
				}
				pinelleCount++;
			}
			else
			{
				added					= false;
			}
			return added;
		}
		/// <summary>
		/// sets the position of the real pinella inside the scale
		/// </summary>
		/// <param name="position"></param>
		public void SetRealPinellaPosition(int position)
		{
			realPinellaPosition		= position;
		}
		/// <summary>
		/// gets if the pinella was already used to join the scale
		/// </summary>
		/// <returns></returns>
		public bool IsPinellaUsed()
		{
			return pinellaUsed;
		}

		/// <summary>
		/// gets if a pinella is available
		/// </summary>
		/// <returns></returns>
		public bool IsPinellaAvailable()
		{
			bool isAvailable		= false;
			// At most one wildcard can be taken as real, since any GetRealPinella(true) call marks
			// the group as used.
			if (pinelleCount > 0 && !pinellaUsed)
			{
				isAvailable				= true;
			}
			return isAvailable;
		}

		/// <summary>
		/// returns if the card is a pinella or not
		/// </summary>
		/// <param name="cValue"></param>
		/// <returns></returns>
		public static bool IsPinella(CardValue cValue)
		{
			bool isPinella			= false;
			if (cValue == CardValue.Jolly || cValue == CardValue.Two)
			{
				isPinella				= true;
			}
			return isPinella;
		}
		/// <summary>
		/// gets the pinelle number
		/// </summary>
		public int GetPinelleNumber()
		{
			return this.pinelleCount;
		}

		/// <summary>
		/// sets the right suit on the pinella group
		/// </summary>
		/// <returns></returns>
		public bool SetSuit(Ixlarix.GameManagement.Types.Suit scaleSuit)
		{
			bool validSuit			= true;
			this.scaleSuit			= scaleSuit;
			// With two wildcards, one must be a natural Two of the scala suit (the false
			// wildcard), and the other is the real one. If neither is a Two of that suit, the suit
			// is invalid.
			if (this.pinelleCount == 2)
			{
				if (firstPinella.CardValue == CardValue.Two && firstPinella.Suit == scaleSuit)
				{
					if (secondPinella.CardValue == CardValue.Two && secondPinella.Suit == scaleSuit)
					{
						if (firstNextCard != CardValue.Undefined || secondNextValue != CardValue.Undefined)
						{
							// firstNextCard and secondNextValue are the values after each wildcard
							// and drive which one counts as natural.
							if (firstNextCard != CardValue.Undefined && firstNextCard == CardValue.Three)
							{
								// caso 3,2p,2p e 3,Ja,2p
								falsePinella			= firstPinella;
								realPinella				= secondPinella;
								realPinellaPosition		= secondPinellaPosition;
							}
							else if (firstNextCard == CardValue.Two && secondNextValue == CardValue.Undefined)
							{
								// caso 2,2p,2p
								falsePinella			= firstPinella;
								realPinella				= secondPinella;
								realPinellaPosition		= secondPinellaPosition;
							}
							else if (secondNextValue != CardValue.Undefined && secondNextValue == CardValue.Three)
							{
								// caso 3,Ja,2p
								falsePinella			= secondPinella;
								realPinella				= firstPinella;
								realPinellaPosition		= firstPinellaPosition;
							}
							else if (secondNextValue != CardValue.Undefined && secondNextValue == CardValue.Four)
							{
								// caso 5,2p,Ja,4
								falsePinella			= firstPinella;
								realPinella				= secondPinella;
								realPinellaPosition		= secondPinellaPosition;
							}
							else
							{
								falsePinella			= firstPinella;
								realPinella				= secondPinella;
								realPinellaPosition		= secondPinellaPosition;
							}
						}
						else
						{
							// caso 2,2p,2p
							falsePinella			= firstPinella;
							realPinella				= secondPinella;
							realPinellaPosition		= secondPinellaPosition;
						}
					}
					else
					{
						// caso 3,2p,3
						falsePinella			= firstPinella;
						realPinella				= secondPinella;
						realPinellaPosition		= secondPinellaPosition;
					}
				}
				else if (secondPinella.CardValue == CardValue.Two && secondPinella.Suit == scaleSuit)
				{
					// caso 3,Ja,3,2p
					falsePinella			= secondPinella;
					realPinella				= firstPinella;
					realPinellaPosition		= firstPinellaPosition;
				}
				else
				{
					validSuit				= false;
				}
			}
			else
			{
				realPinellaPosition		= firstPinellaPosition;
			}
			return validSuit;
		}

		/// <summary>
		/// gets the position of the real pinella
		/// </summary>
		/// <returns></returns>
		public int GetRealPinellaPosition()
		{
			return this.realPinellaPosition;
		}
		/// <summary>
		/// gets the false pinella if present
		/// </summary>
		/// <returns></returns>
		public Card GetFalsePinella()
		{
			return falsePinella;
		}

		/// <summary>
		/// gets the real pinella
		/// </summary>
		/// <returns></returns>
		public Card GetRealPinella(bool usingPinella)
		{
			Card card				= new Card();
			if (usingPinella)
			{
				pinellaUsed				= true;
			}
			// With one wildcard it is the real one. With two, realPinella is set only by SetSuit,
			// so SetSuit must be called first.
			if (pinelleCount == 1)
			{
				card					= this.firstPinella;
			}
			else
			{
				card					= this.realPinella;
			}
			return card;
		}
		/// <summary>
		/// gets if the pinella was already present in the tris
		/// </summary>
		/// <returns></returns>
		public bool IsPinellaAlreadyPresent()
		{
			return pinellaAlreadyPresent;
		}
		/// <summary>
		/// sets the pinella as already present in the tris
		/// </summary>
		public void SetPinellaAlreadyPresent()
		{
			pinellaAlreadyPresent		= true;
		}

		public void SetRealPinella(Card c)
		{
			this.firstPinella		= c;
		}
		/// <summary>
		/// removes the real pinella from the group
		/// </summary>
		public void DeleteRealPinella()
		{
			// Reference comparison: if the real wildcard was the first, the second moves into the
			// first slot so a later lookup with a count of 1 returns it.
			if (this.pinelleCount == 2 && (object)this.realPinella == (object)firstPinella)
			{
				this.firstPinella		= secondPinella;
			}
			this.pinelleCount--;
		}
	}
}
