namespace Ixlarix.GameManagement.RuleEngine
{
	using System;
	using System.Collections;
	using Ixlarix.GameManagement.Types;

	/// <summary>
	/// Descrizione di riepilogo per ApplicatedRule.
	/// </summary>
	public class ApplicatedRule
	{
		private Hashtable onTableCards;
		private CardSet cardSetToAdd;
		private Guid cardSetId;
		private CardSet cardSetOnTable;
		private CardSet playerCards;
		private bool	pozzettoTaken;
		private ErrorCode errorCode;
		private bool isCorrect;
		private ArrayList otherCardsList;
		private PinelleGroup pinelle;
		private bool isTris;
		private CardValue trisValue;
		private bool createNewCardSet;
		private CardSet lastCardsTaken;
		private CardSet newCardSet;
		
			/// <summary>
			/// Validates cards added to an existing set on the table, identified by cardSetId;
			/// onTableCards must contain that id.
			/// </summary>
			public ApplicatedRule(Hashtable onTableCards, CardSet cardSetToAdd, Guid cardSetId, CardSet playerCards, bool pozzettoTaken, CardSet lastCardsTaken)
		{
			this.onTableCards		= onTableCards;
			this.cardSetToAdd		= cardSetToAdd;
			this.cardSetId			= cardSetId;
			this.playerCards		= playerCards;
			this.pozzettoTaken		= pozzettoTaken;
			isCorrect				= false;
			isTris					= false;
			this.lastCardsTaken		= lastCardsTaken;
			// The check must run before PerformNewCardSet, because it fills otherCardsList with
			// the merged, ordered cards that become the new set.
			errorCode				= this.CheckPresentCardSet();
			// Set after the check and before PerformNewCardSet, which reads it to decide whether
			// to reuse the copied table set.
			createNewCardSet		= false;
			if (errorCode == ErrorCode.NO_ERROR)
			{
				newCardSet				= this.PerformNewCardSet();
			}
			if (errorCode == ErrorCode.NO_ERROR)
			{
				// Closing rules are checked last because they read newCardSet.BurracoType, which
				// only exists once the set has been built.
				errorCode				= this.CheckFinishCondition();
				if (errorCode != ErrorCode.NO_ERROR)
				{
					isCorrect				= false;
				}
				else
				{
					isCorrect				= true;
				}
			}
		}

		/// <summary>
		/// Constructor for cards calated in a new cardset
		/// </summary>
		/// <param name="onTableCards"></param>
		/// <param name="cardSetToAdd"></param>
		/// <param name="playerCards"></param>
			public ApplicatedRule(Hashtable onTableCards, CardSet cardSetToAdd, CardSet playerCards, bool pozzettoTaken, CardSet lastCardsTaken)
		{
			this.onTableCards		= onTableCards;
			this.cardSetToAdd		= cardSetToAdd;
			this.playerCards		= playerCards;
			this.pozzettoTaken		= pozzettoTaken;
			isCorrect				= false;
			isTris					= false;
			this.lastCardsTaken		= lastCardsTaken;
			errorCode				= this.CheckNewCardSet();
			// Unlike the other constructor, this flag is set after the check, so the check itself
			// never sees it as true.
			createNewCardSet		= true;
			if (errorCode == ErrorCode.NO_ERROR)
			{
				newCardSet				= this.PerformNewCardSet();
			}
			if (errorCode == ErrorCode.NO_ERROR)
			{
				errorCode				= this.CheckFinishCondition();
				if (errorCode != ErrorCode.NO_ERROR)
				{
					isCorrect				= false;
				}
				else
				{
					isCorrect				= true;
				}
			}
		}

		
		/// <summary>
		/// gets if the rule was correct ot not
		/// </summary>
		/// <returns></returns>
		public bool IsCorrect()
		{
			return isCorrect;
		}

		/// <summary>
		/// gets the error code
		/// </summary>
		/// <returns></returns>
		public ErrorCode GetErrorCode()
		{
			return this.errorCode;
		}
		
		/// <summary>
		/// gets the error message
		/// </summary>
		/// <returns></returns>
		public string GetErrorMessage()
		{
			string message = string.Empty;

			switch(errorCode)
			{
				case ErrorCode.FEW_CARDS:
					message			= "E’ necessario calare almeno 3 carte";
					break;
				case ErrorCode.NO_COMBINATION:
					message			= "Combinazione non valida";
					break;
				case ErrorCode.TRIS_ALREADY_PRESENT:
					message			= "Tris già presente";
					break;
				case ErrorCode.TOO_MANY_CARDS:
					message			= "Combinazione già completa";
					break;
				case ErrorCode.SUIT_ERROR:
					message			= "Il seme delle carte aggiunte deve essere uguale a quello della scala";
					break;
				case ErrorCode.NO_CARDS_IN_HAND:
					message			= "E’ obbligatorio chiudere scartando una carta";
					break;
				case ErrorCode.NO_BURRACO:
					message			= "Non si può chiudere senza aver fatto burraco";
					break;
				case ErrorCode.NOT_POSSIBLE_DISCARD:
					message			= "Non è possibile scartare l’unica carta presa dagli scarti";
					break;
				case ErrorCode.ONLY_PINELLA_IN_HAND:
					message			= "Non si può chiudere scartando una pinella o un jolly";
					break;
				case ErrorCode.TOO_MANY_PINELLE:
					message			= "Una scala può contenere al massimo una pinella o un jolly";
					break;
				case ErrorCode.INSERTION_NOT_POSSIBLE:
					message			= "Impossibile effettuare l’inserimento nella scala";
					break;
				case ErrorCode.PINELLE_IN_TRIS:
					message			= "Un tris può contenere al massimo una pinella o un jolly";
					break;
				case ErrorCode.DIFFERENT_FROM_TRIS:
					message			= "Il valore della carta deve calata deve essere uguale a quello delle carte a terra o deve essere una pinella o un jolly";
					break;
				case ErrorCode.ACE_ALREADY_PRESENT:
					message			= "Una scala può contenere al massimo un asso.";
					break;
				default:
					message			= "Errore";
					break;
			}
			return message;
		}

		
		public CardSet GetNewCardSet()
		{
			return newCardSet;
		}
		
		/// <summary>
		/// Performs the new cardSet (used when the player adds cards to an old set usually other carsd than from his hand)
		/// </summary>
		/// <returns></returns>
		private CardSet PerformNewCardSet()
		{
			CardSet newCardSet		= new CardSet();
			if (errorCode == ErrorCode.NO_ERROR)
			{
				if (createNewCardSet)
				{
					newCardSet.ListOfPlayingCards	= otherCardsList;
					newCardSet.IsOnPlayingTable		= true;
					if (isTris)
					{
						newCardSet.IsTris				= true;
					}
				}
				else
				{
					// cardSetOnTable is a copy made in CheckPresentCardSet, so replacing its list
					// leaves the table entry in onTableCards unchanged.
					newCardSet						= cardSetOnTable;
					newCardSet.ListOfPlayingCards	= otherCardsList;
				}
			}
			newCardSet.BurracoType			= this.GetBurracoType(newCardSet);
			// The score includes the burraco bonus, so BurracoType has to be set before it.
			newCardSet.Score				= GetScore(newCardSet, true);
			return newCardSet;
		}

		/// <summary>
		/// Checks the validity of the cards in cardSetToAdd
		/// </summary>
		/// <returns>the error message</returns>
		private ErrorCode CheckNewCardSet()
		{
			ErrorCode ec = ErrorCode.UNDEFINED;
			// Checked first because IsTris reads the first two cards without a bounds check.
			if (cardSetToAdd.NumberOfCards < 3)
			{
				ec				= ErrorCode.FEW_CARDS;
			}
			else if (IsTris())
			{
				if (IsTrisPresent())
				{
					isCorrect				= false;
					ec						= ErrorCode.TRIS_ALREADY_PRESENT;
				}
				else
				{
					ec						= ErrorCode.NO_ERROR;
					isTris					= true;
					isCorrect				= true;
				}
			}
			else if (this.IsScala())
			{
				isCorrect				= true;
				ec						= ErrorCode.NO_ERROR;
			}
			else
			{
				ec						= ErrorCode.NO_COMBINATION;
			}
			return ec;
		}

		/// <summary>
		/// Verifies that the cards contains a tris
		/// </summary>
		private bool IsTris()
		{
			otherCardsList			= new ArrayList();
			pinelle					= new PinelleGroup();
			bool isTris				= true;
			ArrayList candidateTrisCards	= cardSetToAdd.ListOfPlayingCards;
			// The tris value comes from the first non-wildcard among the first two cards; if both
			// are wildcards, the group is rejected.
			if (! PinelleGroup.IsPinella(((Card)candidateTrisCards[0]).CardValue))
			{
				 trisValue= ((Card)candidateTrisCards[0]).CardValue;
			}
			else if (! PinelleGroup.IsPinella(((Card)candidateTrisCards[1]).CardValue))
			{
				trisValue				=((Card)candidateTrisCards[1]).CardValue;
			}
			else
			{
				isTris					= false;
			}
			if (isTris)
			{
				foreach(Card c in candidateTrisCards)
				{
					if (c.CardValue != trisValue)
					{
						// At most one wildcard is allowed in a tris: the first one goes into the
						// group, and any later one fails the tris.
						if (PinelleGroup.IsPinella(c.CardValue) && !pinelle.IsPinellaAvailable())
						{
							pinelle.Add(c);
						}
						else
						{
							isTris					= false;
						}
					}
					else
					{
						otherCardsList.Add(c);
					}
				}
			}
			if (isTris && pinelle.IsPinellaAvailable())
			{
				// The wildcard is placed at the front of the tris list.
				otherCardsList.Insert(0, pinelle.GetRealPinella(true));
			}
			return isTris;
		}
		/// <summary>
		/// Verifieds that the cards contains a scala
		/// </summary>
		/// <returns></returns>
		private bool IsScala()
		{
			pinelle					= new PinelleGroup();
			bool isScala			= true;
			ArrayList candidateScalaCards	= cardSetToAdd.ListOfPlayingCards;
			otherCardsList			= new ArrayList();
			Suit lastSuit			= Suit.None;
			Card aceCard			= null;
			foreach(Card c in candidateScalaCards)
			{
				if (PinelleGroup.IsPinella(c.CardValue))
				{
					// A scala accepts up to two wildcards; a third one fails it.
					if (pinelle.GetPinelleNumber() < 2)
					{
						pinelle.Add(c);
					}
					else
					{
						isScala					= false;
					}
				}
				else if (c.CardValue == CardValue.Ace)
				{
					if (aceCard == null)
					{
						aceCard						= c;
						if ((c.Suit != lastSuit) && (lastSuit != Suit.None))
						{
							isScala						= false;
						}
						else
						{
							lastSuit					= c.Suit;
						}
					}
					else
					{
						isScala				= false;
					}
				}
				else if (c.Suit != lastSuit && lastSuit != Suit.None)
				{
					isScala					= false;
				}
				else
				{
					lastSuit				= c.Suit;
					otherCardsList.Add(c);
				}
			}
			if (isScala)
			{
				// With two wildcards, SetSuit decides which is the natural two of the suit and
				// which is the real wildcard; it fails if neither Two matches the suit.
				isScala					= pinelle.SetSuit(lastSuit);
			}
			// If the scala holds only wildcards and an ace, a separate check applies, because
			// there are no ordinary cards to sequence.
			if (otherCardsList.Count > 0)
			{
				if (isScala)
				{
					isScala					= this.CheckCardSequence();
				}
				if (isScala)
				{
					isScala					= this.IsScalaWithFalsePinella(lastSuit);
				}
				if (isScala && aceCard != null)
				{
					isScala					= this.CheckAceCondition(aceCard, lastSuit);
				}
			}
			else if (isScala)
			{
				isScala					= this.CheckOnlyAceAndPinella(aceCard);
			}
			if (isScala && pinelle.IsPinellaAvailable())
			{
				this.AddPinellaToScale();
			}
			return isScala;
		}

		/// <summary>
		/// checks the sequence of values
		/// </summary>
		private bool CheckCardSequence()
		{
			bool isCorrect			= true;
			otherCardsList.Sort(new CardComparer());
			// The ace is not in otherCardsList here, so the sorted list starts from its lowest
			// card; the first comparison is skipped.
			CardValue lastValue		= CardValue.Ace;
			Card pinella			= new Card();
			Card c					= new Card();
			int pos = -1;
			for (int i=0; i<otherCardsList.Count; i++)
			{
				c						= (Card)otherCardsList[i];
				if (i != 0)
				{
					if ((c.CardValue - lastValue) != 1)
					{
						// A gap of exactly one missing value can be filled by the single real
						// wildcard, for example 5 then 7 with the wildcard placed as 6. Any other
						// gap fails.
						if (((c.CardValue - lastValue) == 2) && pinelle.IsPinellaAvailable())
						{
							if ((c.CardValue - lastValue) == 2)
							{
								pos = i;
								pinella				= pinelle.GetRealPinella(true);
							}
						}
						else
						{
							isCorrect				= false;
						}
					}
				}
				lastValue				= c.CardValue;
			}
			if (pos > -1)
			{
				// The insert is done after the loop so that the indices used while looping stay
				// unchanged.
				otherCardsList.Insert(pos, pinella);
			}
			return isCorrect;
		}
		/// <summary>
		/// checks if only the ace and the pinelle exist
		/// </summary>
		/// <param name="aceCard"></param>
		/// <returns></returns>
		private bool CheckOnlyAceAndPinella(Card aceCard)
		{
			bool isCorrect		= false;
			if (aceCard != null)
			{
				// The resulting order is ace, false wildcard, real wildcard. This needs a second
				// wildcard; a single one leaves the false wildcard null.
				otherCardsList.Insert(0, aceCard);
				otherCardsList.Insert(1, pinelle.GetFalsePinella());
				otherCardsList.Insert(2, pinelle.GetRealPinella(true));
				isCorrect					= true;
			}
			return isCorrect;
		}

		/// <summary>
		/// the ace pinella is at the head of the scale, or at the end
		/// </summary>
		/// <param name="aceCard"></param>
		/// <param name="lastSuit"></param>
		/// <returns></returns>
		private bool CheckAceCondition(Card aceCard, Suit lastSuit)
		{
			bool isCorrect			= false;
			if (aceCard.Suit == lastSuit)
			{
				// The ace goes high after a King, or after Queen plus wildcard. It goes low before
				// 3 with the wildcard, before 2-3, or before 2, wildcard, 4.
				if (((Card)(otherCardsList[otherCardsList.Count - 1])).CardValue == CardValue.King)
				{
					otherCardsList.Insert(otherCardsList.Count, aceCard);
					isCorrect				= true;
				}
				else if (((Card)(otherCardsList[otherCardsList.Count - 1])).CardValue == CardValue.Queen && pinelle.IsPinellaAvailable())
				{
					otherCardsList.Insert(otherCardsList.Count, pinelle.GetRealPinella(true));
					otherCardsList.Insert(otherCardsList.Count, aceCard);
					isCorrect				= true;
				}
				else if (((Card)(otherCardsList[0])).CardValue == CardValue.Three && pinelle.IsPinellaAvailable())
				{
					otherCardsList.Insert(0, pinelle.GetRealPinella(true));
					otherCardsList.Insert(0, aceCard);
					isCorrect				= true;
				}
				else if (((Card)(otherCardsList[0])).CardValue == CardValue.Two && ((Card)(otherCardsList[1])).CardValue == CardValue.Three)
				{
					otherCardsList.Insert(0, aceCard);
					isCorrect				= true;
				}
				else if (((Card)(otherCardsList[0])).CardValue == CardValue.Two && PinelleGroup.IsPinella(((Card)(otherCardsList[1])).CardValue) && ((Card)(otherCardsList[2])).CardValue == CardValue.Four)
				{
					otherCardsList.Insert(0, aceCard);
					isCorrect				= true;
				}
			}				
			return isCorrect;
		}

		/// <summary>
		/// checks if the scale contains a false pinella
		/// </summary>
		/// <param name="lastSuit"></param>
		/// <returns></returns>
		private bool IsScalaWithFalsePinella(Suit lastSuit)
		{
			bool isCorrect		= true;
			Card card			= new Card();
			if (pinelle.GetPinelleNumber() == 2)
			{
				card				= pinelle.GetFalsePinella();
				// With two wildcards, the Two of the suit is placed as a natural two before a 3,
				// or before wildcard-then-4 when the real wildcard fills the 3.
				if (((Card)(otherCardsList[0])).CardValue == CardValue.Three)
				{
					otherCardsList.Insert(0, card);
					isCorrect			= true;
				}
				else if (pinelle.IsPinellaAvailable() && ((Card)(otherCardsList[0])).CardValue == CardValue.Four)
				{
					otherCardsList.Insert(0, pinelle.GetRealPinella(true));
					otherCardsList.Insert(0, card);
					isCorrect			= true;
				}
				else
				{
					isCorrect			= false;
				}
			}
			return isCorrect;
		}

		/// <summary>
		/// adds the pinella to the scale ordered list
		/// </summary>
		private void AddPinellaToScale()
		{
			// The leftover wildcard goes at the end when the scala starts with an ace, and at the
			// front otherwise.
			if (((Card)(otherCardsList[0])).CardValue == CardValue.Ace)
			{
				otherCardsList.Insert(otherCardsList.Count, pinelle.GetRealPinella(true));
			}
			else
			{
				otherCardsList.Insert(0, pinelle.GetRealPinella(true));
			}
		}

		/// <summary>
		/// Checks if a tris is already present
		/// </summary>
		/// <returns></returns>
		private bool IsTrisPresent()
		{
			bool isPresent			= false;
			CardValue cv;
			// non c'è bisogno del blocco sincronizzato dato che l'operazione riguarda un altro oggetto creato all'inizio
			foreach(CardSet cs in onTableCards.Values)
			{
				if (cs.IsTris)
				{
					cv						= this.GetFirstCardNotPinella(cs.ListOfPlayingCards);
					// Only one tris per value is allowed on the table. Tris lists are looked up by
					// their first non-wildcard card.
					if (cv == trisValue)
					{
						isPresent				= true;
					}
				}
			}
			
			return isPresent;
		}

		/// <summary>
		/// Gets the first card not a pinella in the cardSet
		/// </summary>
		/// <param name="cardsList"></param>
		/// <returns></returns>
		private CardValue GetFirstCardNotPinella(ArrayList cardsList)
		{
			Card cv					= new Card();
			bool found				= false;
			int pos					= 0;
			while(! found && pos < cardsList.Count)
			{
				Card card = (Card)cardsList[pos];
				if (! PinelleGroup.IsPinella(card.CardValue))
				{
					cv						= card;
					found					= true;
				}
				else
				{
					pos++;
				}
			}
			// If every card is a wildcard, this returns the value of a default Card.
			return cv.CardValue;
		}
		/// <summary>
		/// check the validity of the input cardSetId
		/// </summary>
		/// <returns></returns>
		private ErrorCode CheckPresentCardSet()
		{
			ErrorCode ec			= ErrorCode.UNDEFINED;
			// Fails if cardSetId is not on the table. The set is copied so that a rejected move
			// leaves the table set untouched.
			CardSet cs				= (CardSet)onTableCards[cardSetId];
			cardSetOnTable			= new CardSet();
			cardSetOnTable.BurracoType		= cs.BurracoType;
			cardSetOnTable.CardSetId		= cs.CardSetId;
			cardSetOnTable.IsTris			= cs.IsTris;
			cardSetOnTable.IsOnPlayingTable	= cs.IsOnPlayingTable;
			cardSetOnTable.Score			= cs.Score;
			foreach(Card c in cs.ListOfPlayingCards)
			{
				cardSetOnTable.ListOfPlayingCards.Add(c);
			}
			
			if (cardSetOnTable.IsTris)
			{
				ec						= this.AddToTris();
			}
			else
			{
				ec						= this.AddToScale();
			}
			return ec;
		}

		/// <summary>
		/// Verifies the validity of the new cards in the tris
		/// </summary>
		/// <returns></returns>
		private ErrorCode AddToTris()
		{
			bool isCorrect			= true;
			ErrorCode ec			= ErrorCode.UNDEFINED;
			pinelle					= new PinelleGroup();
			otherCardsList			= new ArrayList();
			foreach(Card c in cardSetOnTable.ListOfPlayingCards)
			{
				otherCardsList.Add(c);
			}
			ArrayList cardsToAdd	= cardSetToAdd.ListOfPlayingCards;
			// The last card is used as the tris value, because wildcards are inserted at index 0
			// only.
			trisValue				= ((Card)otherCardsList[otherCardsList.Count - 1]).CardValue;
			if (PinelleGroup.IsPinella(((Card)otherCardsList[0]).CardValue))
			{
				pinelle.SetPinellaAlreadyPresent();
			}
			foreach(Card c in cardsToAdd)
			{
				if (c.CardValue != trisValue)
				{
					if (PinelleGroup.IsPinella(c.CardValue) && !pinelle.IsPinellaAvailable() && ! pinelle.IsPinellaAlreadyPresent())
					{
						pinelle.Add(c);
					}
					else
					{
						isCorrect					= false;
						if (PinelleGroup.IsPinella(c.CardValue))
						{
							ec							= ErrorCode.PINELLE_IN_TRIS;
						}
						else
						{
							ec							= ErrorCode.DIFFERENT_FROM_TRIS;
						}
					}
				}
				else
				{
					// New same-value cards go after an existing leading wildcard, so the wildcard
					// stays at index 0.
					if (PinelleGroup.IsPinella(((Card)otherCardsList[0]).CardValue))
					{
						otherCardsList.Insert(1, c);
					}
					else
					{
						otherCardsList.Insert(0, c);
					}
				}
			}
			if (isCorrect && pinelle.IsPinellaAvailable())
			{
				otherCardsList.Insert(0, pinelle.GetRealPinella(true));
			}
			if (isCorrect)
			{
				ec						= ErrorCode.NO_ERROR;
			}
			return ec;
		}

		/// <summary>
		/// Verifies the validity of the new cards in the scale
		/// </summary>
		/// <returns></returns>
		private ErrorCode AddToScale()
		{
			ErrorCode ec			= ErrorCode.UNDEFINED;
			bool isCorrect			= true;
			PinelleGroup pinelle	= new PinelleGroup();
			Card aceToAdd			= null;
			// A scala already holding 14 cards cannot grow.
			if (cardSetOnTable.NumberOfCards < 14)
			{
				Scale scale				= new Scale(cardSetOnTable);
				Suit scaleSuit			= scale.GetScaleSuit();
				otherCardsList			= new ArrayList();

				foreach(Card c in cardSetToAdd.ListOfPlayingCards)
				{
					if (PinelleGroup.IsPinella(c.CardValue))
					{
						isCorrect			= pinelle.Add(c) && isCorrect;
					}
					else if (c.Suit != scaleSuit)
					{
						isCorrect			= false;
						ec					= ErrorCode.SUIT_ERROR;
					}
					else if (c.CardValue == CardValue.Ace)
					{
						if (aceToAdd == null)
						{
							aceToAdd			= c;
						}
						else
						{
							isCorrect			= false;
						}
					}
					else
					{
						otherCardsList.Add(c);
					}
				}
				// la pinella, se presente, viene gestita da scale direttamente nell'inserimento delle carte
				if (isCorrect)
				{
					otherCardsList.Sort();
					CardValue minValue = scale.GetMinValue();
					// determino la posizione delle carte precedenti nella scala
					int index = 0;
					bool found = false;
					while (index < otherCardsList.Count && ! found)
					{
						Card testedCard		= (Card)otherCardsList[index];
						// Sort puts the cards high to low (Card.CompareTo). The ones above the
						// current minimum, before the first lower card, are reversed so that they
						// go in ascending at the scala's top; the lower ones stay descending, each
						// next to its low end. When the scala's minimum is an ace, no card counts
						// as lower.
						if (IsLessThen(testedCard.CardValue, minValue))
						{
							found				= true;
						}
						else
						{
							index++;
						}
					}
					// inverto le carte precedenti alla carta minima della scala in modo tale da facilitarne l'inserimento
					otherCardsList.Reverse(0, index);

					isCorrect				= pinelle.SetSuit(scaleSuit);
					if (isCorrect)
					{
						isCorrect				= scale.SetPinelleToAdd(pinelle);
						for (int j=0; j<otherCardsList.Count && isCorrect != false; j++)
						{
							// finchè ha successo l'inserimento
							Card card			= (Card) otherCardsList[j];
							isCorrect			= scale.InsertInScale(card);
						}
						if (isCorrect)
						{
							isCorrect			= scale.CompleteScale(aceToAdd);
						}
						if (isCorrect)
						{
							otherCardsList		= scale.GetScale();
						}
					}
				}
				if (! isCorrect && ec == ErrorCode.UNDEFINED)
				{
					ec						= scale.GetErrorCode();
				}
			}
			else
			{
				isCorrect				= false;
				ec						= ErrorCode.TOO_MANY_CARDS;
			}
			if (isCorrect)
			{
				ec						= ErrorCode.NO_ERROR;
			}
			return ec;
		}

		/// <summary>
		/// Checks the if the card is less than the minimum value present in the scale
		/// </summary>
		/// <param name="c"></param>
		/// <param name="minValue"></param>
		/// <returns></returns>
		private bool IsLessThen(CardValue c, CardValue minValue)
		{
			bool less = true;
			if (minValue == CardValue.Ace)
			{
				less						= false;
			}
			else
			{
				less						= (c < minValue);
			}
			return less;
		}
		/// <summary>
		/// check if the player can close
		/// </summary>
		/// <returns></returns>
		private ErrorCode CheckFinishCondition()
		{
			ErrorCode ec			= ErrorCode.NO_ERROR;
			// With the pozzetto taken, putting down every card in hand leaves nothing to discard,
			// so the move is refused.
			if ((cardSetToAdd.NumberOfCards == playerCards.NumberOfCards) && pozzettoTaken)
			{
				ec						= ErrorCode.NO_CARDS_IN_HAND;
			}
			else if (cardSetToAdd.NumberOfCards == playerCards.NumberOfCards - 1 && pozzettoTaken)
			{
				// Closing with one card left needs a burraco, either already on the table or made
				// by this move.
				if (!this.BurracoPresent() && newCardSet.BurracoType == BurracoTypeEnum.none)
				{
					ec						= ErrorCode.NO_BURRACO;
				}
				else
				{
					Card uniqueCard			= this.GetUniqueCard();
					if (PinelleGroup.IsPinella(uniqueCard.CardValue))
					{
						ec						= ErrorCode.ONLY_PINELLA_IN_HAND;
					}
					// caso dello scarto con presa dagli scarti
					else if ((lastCardsTaken.NumberOfCards == 1) && (cardSetToAdd.NumberOfCards == playerCards.NumberOfCards - 1) && lastCardsTaken.ContainsCard(uniqueCard))
					{
						ec						= this.VerifyPossibleDiscard(uniqueCard);
					}
				}
			}
			// caso dello scarto con presa dagli scarti
			else if ((lastCardsTaken.NumberOfCards == 1) && (cardSetToAdd.NumberOfCards == playerCards.NumberOfCards - 1))
			{
				Card uniqueCard			= this.GetUniqueCard();
				if (lastCardsTaken.ContainsCard(uniqueCard))
				{
					ec						= this.VerifyPossibleDiscard(uniqueCard);
				}
			}
			return ec;
		}

		/// <summary>
		/// Check if the exchange of the last played carde is between two equal cards
		/// </summary>
		/// <param name="uniqueCard"></param>
		/// <returns></returns>
		private ErrorCode VerifyPossibleDiscard(Card uniqueCard)
		{
			ErrorCode ec			= ErrorCode.NO_ERROR;
			int counter				= 0;
			foreach(Card c in playerCards.ListOfPlayingCards)
			{
				if (c.Suit == uniqueCard.Suit && c.CardValue == uniqueCard.CardValue)
				{
					counter++;
				}
			}
			if (counter != 2)
			{
				ec						= ErrorCode.NOT_POSSIBLE_DISCARD;
			}
			return ec;
		}

		/// <summary>
		/// gets the only card in hand not added to the cardSet
		/// </summary>
		/// <returns></returns>
		private Card GetUniqueCard()
		{
			Card lastCard			= null;
			foreach(Card c in this.playerCards.ListOfPlayingCards)
			{
				// With exactly one card left out, this returns that card. If every card is used,
				// it returns null.
				if (! cardSetToAdd.ContainsCard(c))
				{
					lastCard					= c;
				}
			}
			return lastCard;
		}

		/// <summary>
		/// check the presence of burraco on table
		/// </summary>
		/// <returns></returns>
		private bool BurracoPresent()
		{
			bool isPresent			= false;
			CardSet cs;
			foreach(DictionaryEntry de in this.onTableCards)
			{
				cs					= (CardSet)de.Value;
				if (cs.BurracoType != BurracoTypeEnum.none)
				{
					isPresent				= true;
				}
			}
			return isPresent;
		}

		/// <summary>
		/// determines if the burraco made is natural or with pinelle
		/// </summary>
		/// <param name="cardSetToVerify"></param>
		/// <returns></returns>
		private BurracoTypeEnum	GetBurracoType(CardSet cardSetToVerify)
		{
			ArrayList cl			= cardSetToVerify.ListOfPlayingCards;
			BurracoTypeEnum bt		= BurracoTypeEnum.none;
			// A burraco needs at least 7 cards. It is puro unless a wildcard is used as a
			// substitute, which makes it sporco.
			if (cl.Count > 6)
			{
				bt						= BurracoTypeEnum.puro;
				for(int i=0; i<cl.Count; i++)
				{
					Card c = (Card)cl[i];
					if (PinelleGroup.IsPinella(c.CardValue))
					{
						if (cardSetToVerify.IsTris)
						{
							bt						= BurracoTypeEnum.sporco;
						}
						else if (c.CardValue == CardValue.Two && i+1 < cl.Count)
						{
							if (((Card)cl[i+1]).CardValue != CardValue.Three || ((Card)cl[i+1]).Suit != c.Suit)
							{
								bt						= BurracoTypeEnum.sporco;
							}
						}
						else
						{
							bt						= BurracoTypeEnum.sporco;
						}
					}
				}
			}
			return bt;
		}
		/// <summary>
		/// returns the score of the cardSet (if the cards are all occurred in a burraco: 200 is added)
		/// </summary>
		/// <param name="cardList"></param>
		/// <returns></returns>
		public static int GetScore(CardSet cardList, bool withBurracoCheck)
		{
			// Example: Jolly + Ace + King + 5 = 30+15+10+5 = 60, plus 200 for a puro burraco.
			int score				= 0;
			foreach(Card c in cardList.ListOfPlayingCards)
			{
				if (c.CardValue == CardValue.Jolly)
				{
					score						+= 30;
				}
				else if (c.CardValue == CardValue.Two)
				{
					score						+= 20;
				}
				else if (c.CardValue == CardValue.Ace)
				{
					score						+= 15;
				}
				else if ((int)c.CardValue > 7)
				{
					score						+= 10;
				}
				else
				{
					score						+= 5;
				}
			}
			if (withBurracoCheck)
			{
				if (cardList.BurracoType == BurracoTypeEnum.sporco)
				{
					score					+= 100;
				}
				else if (cardList.BurracoType == BurracoTypeEnum.puro)
				{
					score					+= 200;
				}
			}
			return score;
		}
	}
}
