/*
 * Checks whether the cards a player lays down form a valid tris or scala, either as a new set or
 * added to a set already on the table, and builds the resulting set with its burraco type and
 * score. Each constructor runs the whole check at once: the new-set constructor goes through
 * CheckNewCardSet (IsTris, then IsScala), and the other goes through CheckPresentCardSet
 * (AddToTris or AddToScale). PerformNewCardSet and CheckFinishCondition then run only while the
 * error code is still NO_ERROR. The checks share state through fields, above all otherCardsList,
 * the working list that becomes the new set's cards, and pinelle, which tracks the wild cards
 * still to be placed. Callers read the outcome afterwards through IsCorrect, GetErrorCode,
 * GetErrorMessage and GetNewCardSet.
 */
namespace Ixlarix.GameManagement.Tressette.RuleEngine
{
	using Ixlarix.GameManagement.Types;
	using System.Collections;

	/// <summary>
	/// Summary description for TressetteApplicatedRule.
	/// </summary>
	public class TressetteApplicatedRule
	{
		#region members

		/// <summary>
		/// Sets on the table, keyed by their Guid; read for the lookup, the duplicate-tris check
		/// and the burraco check, and never written here.
		/// </summary>
		private Hashtable onTableCards;
		private CardSet cardSetToAdd;
		private System.Guid cardSetId;
		/// <summary>
		/// Separate copy of the table set being extended, so the checks can rework it without
		/// touching the entry in onTableCards.
		/// </summary>
		private CardSet cardSetOnTable;
		private bool pozzettoTaken;
		private CardSet playerCards;
		private ErrorCode errorCode;
		private bool isCorrect;
		/// <summary>
		/// Working list filled by whichever check ran last; it becomes the card list of the new
		/// set.
		/// </summary>
		private ArrayList otherCardsList;
		/// <summary>
		/// Wild cards of the current play; each check replaces it with a fresh group.
		/// </summary>
		private TressettePinelleGroup pinelle;
		private bool isTris;
		/// <summary>
		/// Value that every non-wild card of the tris must match.
		/// </summary>
		private CardValue trisValue;
		/// <summary>
		/// Must be set before PerformNewCardSet runs, because that method uses it to choose between
		/// building a fresh set and reusing cardSetOnTable.
		/// </summary>
		private bool createNewCardSet;
		private CardSet lastCardsTaken;
		private CardSet newCardSet;
		#endregion

		#region Constructor

		/// <summary>
		/// Extends the set stored under cardSetId, which must be a key of onTableCards.
		/// </summary>
		public TressetteApplicatedRule(Hashtable onTableCards, CardSet cardSetToAdd, System.Guid cardSetId, CardSet playerCards,
			bool pozzettoTaken, CardSet lastCardsTaken)
		{
			this.onTableCards = onTableCards;
			this.cardSetToAdd = cardSetToAdd;
			this.cardSetId = cardSetId;
			this.playerCards = playerCards;
			this.pozzettoTaken = pozzettoTaken;
			isCorrect = false;
			isTris = false;
			this.lastCardsTaken = lastCardsTaken;
			errorCode = this.CheckPresentCardSet();
			createNewCardSet = false;

			if (errorCode == ErrorCode.NO_ERROR)
			{
				// On failure newCardSet keeps its default null, so GetNewCardSet returns null
				// whenever the check did not pass.
				newCardSet = this.PerformNewCardSet();
			}

			if (errorCode == ErrorCode.NO_ERROR)
			{
				// The closing rules are checked only after the set is built, because the
				// no-burraco check reads newCardSet.BurracoType.
				errorCode = this.CheckFinishCondition();

				if (errorCode != ErrorCode.NO_ERROR)
				{
					isCorrect = false;
				}
				else
				{
					isCorrect = true;
				}
			}
		}

		/// <summary>
		/// Starts a new set from cardSetToAdd; isCorrect ends true only if both the combination and
		/// the closing rules pass.
		/// </summary>
		public TressetteApplicatedRule(Hashtable onTableCards, CardSet cardSetToAdd, CardSet playerCards,
			bool pozzettoTaken, CardSet lastCardsTaken)
		{
			this.onTableCards = onTableCards;
			this.cardSetToAdd = cardSetToAdd;
			this.playerCards = playerCards;
			this.pozzettoTaken = pozzettoTaken;
			isCorrect = false;
			isTris = false;
			this.lastCardsTaken = lastCardsTaken;
			errorCode = this.CheckNewCardSet();
			// Set after the check but before PerformNewCardSet, its only reader.
			createNewCardSet = true;

			if (errorCode == ErrorCode.NO_ERROR)
			{
				newCardSet = this.PerformNewCardSet();
			}

			if (errorCode == ErrorCode.NO_ERROR)
			{
				errorCode = this.CheckFinishCondition();

				if (errorCode != ErrorCode.NO_ERROR)
				{
					isCorrect = false;
				}
				else
				{
					isCorrect = true;
				}
			}
		}

		#endregion

		#region Public methods
		public bool IsCorrect()
		{
			return isCorrect;
		}

		public ErrorCode GetErrorCode()
		{
			return errorCode;
		}

		/// <summary>
		/// Maps the stored code to an Italian message for the player; UNDEFINED and any code
		/// without a case fall through to the generic "Errore".
		/// </summary>
		public string GetErrorMessage()
		{
			string message = string.Empty;

			switch (errorCode)
			{
				case ErrorCode.FEW_CARDS:
					message = "E’ necessario calare almeno 3 carte";
					break;
				case ErrorCode.NO_COMBINATION:
					message = "Combinazione non valida";
					break;
				case ErrorCode.TRIS_ALREADY_PRESENT:
					message = "Tris già presente";
					break;
				case ErrorCode.TOO_MANY_CARDS:
					message = "Combinazione già completa";
					break;
				case ErrorCode.SUIT_ERROR:
					message = "Il seme delle carte aggiunte deve essere uguale a quello della scala";
					break;
				case ErrorCode.NO_CARDS_IN_HAND:
					message = "E’ obbligatorio chiudere scartando una carta";
					break;
				case ErrorCode.NO_BURRACO:
					message = "Non si può chiudere senza aver fatto burraco";
					break;
				case ErrorCode.NOT_POSSIBLE_DISCARD:
					message = "Non è possibile scartare l’unica carta presa dagli scarti";
					break;
				case ErrorCode.ONLY_PINELLA_IN_HAND:
					message = "Non si può chiudere scartando una pinella o un jolly";
					break;
				case ErrorCode.TOO_MANY_PINELLE:
					message = "Una scala può contenere al massimo una pinella o un jolly";
					break;
				case ErrorCode.INSERTION_NOT_POSSIBLE:
					message = "Impossibile effettuare l’inserimento nella scala";
					break;
				case ErrorCode.PINELLE_IN_TRIS:
					message = "Un tris può contenere al massimo una pinella o un jolly";
					break;
				case ErrorCode.DIFFERENT_FROM_TRIS:
					message = "Il valore della carta deve calata deve essere uguale a quello delle carte a terra o " +
						"deve essere una pinella o un jolly";
					break;
				case ErrorCode.ACE_ALREADY_PRESENT:
					message = "Una scala può contenere al massimo un asso.";
					break;
				default:
					message = "Errore";
					break;
			}
			return message;
		}

		public CardSet GetNewCardSet()
		{
			return newCardSet;
		}

		#endregion

		#region Private methods

		/// <summary>
		/// For a new set, the working list becomes a table set, flagged as a tris when IsTris
		/// matched. For an extension, the copied table set keeps its id and flags and takes the
		/// reworked list. The burraco type is computed before the score because GetScore adds its
		/// bonus from BurracoType.
		/// </summary>
		private CardSet PerformNewCardSet()
		{
			CardSet newCardSet = new CardSet();

			if (errorCode == ErrorCode.NO_ERROR)
			{
				if (createNewCardSet)
				{
					newCardSet.ListOfPlayingCards = otherCardsList;
					newCardSet.IsOnPlayingTable = true;
					if (isTris)
					{
						newCardSet.IsTris = true;
					}
				}
				else
				{
					newCardSet = cardSetOnTable;
					newCardSet.ListOfPlayingCards = otherCardsList;
				}
			}

			newCardSet.BurracoType = this.GetBurracoType(newCardSet);
			newCardSet.Score = GetScore(newCardSet, true);
			return newCardSet;
		}

		#region Check methods

		/// <summary>
		/// Fewer than three cards fail at once. IsTris is tried first and IsScala only if it fails;
		/// both rebuild otherCardsList and pinelle, so the surviving list comes from the check that
		/// decided the result. A valid tris whose value already has a tris on the table is rejected
		/// with TRIS_ALREADY_PRESENT.
		/// </summary>
		private ErrorCode CheckNewCardSet()
		{
			ErrorCode error = ErrorCode.UNDEFINED;

			if (cardSetToAdd.NumberOfCards < 3)
			{
				error = ErrorCode.FEW_CARDS;
			}
			else
			{
				if (this.IsTris())
				{
					if (this.IsTrisPresent())
					{
						isCorrect = false;
						error = ErrorCode.TRIS_ALREADY_PRESENT;
					}
					else
					{
						error = ErrorCode.NO_ERROR;
						isTris = true;
						isCorrect = true;
					}
				}
				else if (this.IsScala())
				{
					isCorrect = true;
					error = ErrorCode.NO_ERROR;
				}
				else
				{
					error = ErrorCode.NO_COMBINATION;
				}

			}
			return error;
		}

		/// <summary>
		/// The tris value comes from the first card, or from the second when the first is a
		/// pinella; two leading pinelle fail. Every card must match that value, except one pinella,
		/// which is held back and then placed at the front. For example P,5,5 gives value 5 and
		/// list 5,5, which becomes P,5,5 once the pinella is inserted.
		/// </summary>
		private bool IsTris()
		{
			otherCardsList = new ArrayList();
			pinelle = new TressettePinelleGroup();
			bool result = true;
			ArrayList cardSet = cardSetToAdd.ListOfPlayingCards;

			if (TressettePinelleGroup.IsPinella(((Card)cardSet[0]).CardValue))
			{
				if (TressettePinelleGroup.IsPinella(((Card)cardSet[1]).CardValue))
				{
					result = false;
				}
				else
				{
					trisValue = ((Card)cardSet[1]).CardValue;
				}
			}
			else
			{
				trisValue = ((Card)cardSet[0]).CardValue;
			}

			if (result)
			{
				foreach (Card cardToAdd in cardSet)
				{
					if (cardToAdd.CardValue != trisValue)
					{
						if ((TressettePinelleGroup.IsPinella(cardToAdd.CardValue)) && (!pinelle.IsPinellaAvailable()))
						{
							pinelle.Add(cardToAdd);
						}
						else result = false;
					}
					else otherCardsList.Add(cardToAdd);
				}
			}

			if (result && pinelle.IsPinellaAvailable())
			{
				otherCardsList.Insert(0, pinelle.GetRealPinella(true));
			}
			return result;
		}

		/// <summary>
		/// Accepts up to two pinelle and one ace; every other card, and the ace too, must share one
		/// suit. Regular cards go to otherCardsList. Then the sequence is checked and its gaps
		/// filled, a second pinella is placed at the low end, the ace is attached at either end,
		/// and a pinella still unused is added last. When no regular card is left, the three cards
		/// can only be an ace and two pinelle, which CheckOnlyAceAndPinella handles.
		/// </summary>
		private bool IsScala()
		{
			pinelle = new TressettePinelleGroup();
			bool result = true;
			ArrayList cardSet = cardSetToAdd.ListOfPlayingCards;
			otherCardsList = new ArrayList();
			Suit lastSuit = Suit.None;
			Card aceCard = null;

			foreach (Card cardToAdd in cardSet)
			{
				if (TressettePinelleGroup.IsPinella(cardToAdd.CardValue))
				{
					if (pinelle.GetPinelleNumber() < 2)
					{
						pinelle.Add(cardToAdd);
					}
					else result = false;
				}
				else if (cardToAdd.CardValue == CardValue.Ace)
				{
					if (aceCard == null)
					{
						aceCard = cardToAdd;
						if ((cardToAdd.Suit != lastSuit) && (lastSuit != Suit.None))
						{
							result = false;
						}
						else lastSuit = cardToAdd.Suit;
					}
					else result = false;
				}
				else if ((cardToAdd.Suit != lastSuit) && (lastSuit != Suit.None))
				{
					result = false;
				}
				else
				{
					lastSuit = cardToAdd.Suit;
					otherCardsList.Add(cardToAdd);
				}
			}
			if (result)
			{
				// The pinelle group is given the scala's suit before any of them is placed.
				result = pinelle.SetSuit(lastSuit);
			}

			if (otherCardsList.Count > 0)
			{
				if (result)
				{
					// Gaps are filled first, so the two later steps see a contiguous list and can
					// test its first and last cards.
					result = this.CheckCardSequence();
				}
				if (result)
				{
					result = IsScalaWithFalsePinella(lastSuit);
				}
				if (result && aceCard != null)
				{
					result = CheckAceCondition(aceCard, lastSuit);
				}
			}
			else
			{
				if (result)
				{
					result = this.CheckOnlyAceAndPinella(aceCard);
				}
			}

			if (result && pinelle.IsPinellaAvailable())
			{
				this.AddPinellaToScale();
			}

			return result;
		}

		/// <summary>
		/// After sorting, neighbouring values must differ by 1. A gap of exactly 2 is allowed when
		/// a pinella is available; that pinella is taken and inserted at the gap after the loop, so
		/// 4,5,7 becomes 4,5,P,7. Equal values give a difference of 0 and fail, so a duplicate card
		/// breaks the scala.
		/// </summary>
		private bool CheckCardSequence()
		{
			bool result = true;
			otherCardsList.Sort(new TressetteCardComparer());
			CardValue prevValue = CardValue.Ace;
			Card currentCard = new Card();
			Card pinellaCard = new Card();
			int add = -1;

			for (int i = 0; i < otherCardsList.Count; i++)
			{
				currentCard = (Card)otherCardsList[i];

				if ((i != 0) && (currentCard.CardValue - prevValue != 1))
				{
					if ((currentCard.CardValue - prevValue != 2) || (!pinelle.IsPinellaAvailable()))
					{
						result = false;
					}
					else if (currentCard.CardValue - prevValue == 2)
					{
						add = i;
						pinellaCard = pinelle.GetRealPinella(true);
					}
				}
				prevValue = currentCard.CardValue;
			}

			if (add > -1)
			{
				otherCardsList.Insert(add, pinellaCard);
			}
			return result;
		}

		/// <summary>
		/// Acts only when two pinelle were played. The false pinella goes in front of a Three. In
		/// front of a Four, a real pinella goes in first, giving false pinella, P, 4. Any other
		/// lowest card fails, so two pinelle need a scala that starts at Three or Four.
		/// </summary>
		private bool IsScalaWithFalsePinella(Suit lastSuit)
		{
			bool result = true;

			//Aggiungo eventuali pinelle mandanti
			if (pinelle.GetPinelleNumber() == 2)
			{
				Card falsePinella = pinelle.GetFalsePinella();

				if (((Card)otherCardsList[0]).CardValue == CardValue.Three)
				{
					otherCardsList.Insert(0, falsePinella);
					result = true;
				}
				else if ((pinelle.IsPinellaAvailable()) && (((Card)otherCardsList[0]).CardValue == CardValue.Four))
				{
					otherCardsList.Insert(0, pinelle.GetRealPinella(true));
					otherCardsList.Insert(0, falsePinella);
					result = true;
				}
				else result = false;
			}
			return result;
		}

		/// <summary>
		/// The ace must have the scala's suit and attach at one end: after a King, after a Queen
		/// with a pinella between them, before a Three with a pinella between them, or before a Two
		/// that is followed by a Three, or by a pinella and then a Four. Any other layout returns
		/// false.
		/// </summary>
		private bool CheckAceCondition(Card aceCard, Suit lastSuit)
		{
			bool result = false;

			if (aceCard.Suit == lastSuit)
			{
				if (((Card)otherCardsList[otherCardsList.Count - 1]).CardValue == CardValue.King)
				{
					otherCardsList.Insert(otherCardsList.Count, aceCard);
					result = true;
				}
				else if ((((Card)otherCardsList[otherCardsList.Count - 1]).CardValue == CardValue.Queen)
					&& (pinelle.IsPinellaAvailable()))
				{
					otherCardsList.Insert(otherCardsList.Count, pinelle.GetRealPinella(true));
					otherCardsList.Insert(otherCardsList.Count, aceCard);
					result = true;
				}
				else if ((((Card)otherCardsList[0]).CardValue == CardValue.Three) && (pinelle.IsPinellaAvailable()))
				{
					otherCardsList.Insert(0, pinelle.GetRealPinella(true));
					otherCardsList.Insert(0, aceCard);
					result = true;
				}
				else if ((((Card)otherCardsList[0]).CardValue == CardValue.Two) &&
					(((Card)otherCardsList[1]).CardValue == CardValue.Three))
				{
					otherCardsList.Insert(0, aceCard);
					result = true;
				}
				else if ((((Card)otherCardsList[0]).CardValue == CardValue.Two) &&
					(TressettePinelleGroup.IsPinella(((Card)otherCardsList[1]).CardValue)) &&
					(((Card)otherCardsList[2]).CardValue == CardValue.Four))
				{
					otherCardsList.Insert(0, aceCard);
					result = true;
				}
			}
			return result;
		}

		/// <summary>
		/// Builds ace, false pinella, real pinella; with no ace the play fails.
		/// </summary>
		private bool CheckOnlyAceAndPinella(Card aceCard)
		{
			bool result = false;

			if (aceCard != null)
			{
				otherCardsList.Insert(0, aceCard);
				otherCardsList.Insert(1, pinelle.GetFalsePinella());
				otherCardsList.Insert(2, pinelle.GetRealPinella(true));
				result = true;
			}
			return result;
		}

		/// <summary>
		/// A leftover pinella goes after the last card when the scala starts with an ace, and
		/// otherwise in front of the first card.
		/// </summary>
		private void AddPinellaToScale()
		{
			if (((Card)otherCardsList[0]).CardValue == CardValue.Ace)
			{
				//Aggiungo in fondo e basta
				otherCardsList.Insert(otherCardsList.Count, pinelle.GetRealPinella(true));
			}
			else
			{
				//Aggiungo in testa
				otherCardsList.Insert(0, pinelle.GetRealPinella(true));
			}
		}

		/// <summary>
		/// True when any tris on the table has trisValue, read from its first non-pinella card
		/// because a pinella may lead the list.
		/// </summary>
		private bool IsTrisPresent()
		{
			bool result = false;

			foreach (CardSet cardSet in onTableCards.Values)
			{
				if (cardSet.IsTris)
				{
					CardValue cardValueOnTable = this.GetFirstCardNotPinella(cardSet.ListOfPlayingCards);
					if (cardValueOnTable == trisValue)
					{
						result = true;
					}
				}
			}

			return result;
		}

		/// <summary>
		/// Returns the value of the first non-pinella card; if every card is a pinella, it returns
		/// the value of a default Card.
		/// </summary>
		private CardValue GetFirstCardNotPinella(ArrayList cardsList)
		{
			Card cardWithSuit = new Card();
			bool found = false;
			int i = 0;

			while ((!found) && (i < cardsList.Count))
			{
				Card tmp = (Card)cardsList[i];
				if (!TressettePinelleGroup.IsPinella(tmp.CardValue))
				{
					cardWithSuit = tmp;
					found = true;
				}
				else
				{
					i++;
				}
			}
			return cardWithSuit.CardValue;
		}

		/// <summary>
		/// Copies the table set field by field and card by card into cardSetOnTable, so
		/// onTableCards keeps the set as it was. The copy's IsTris flag chooses between AddToTris
		/// and AddToScale.
		/// </summary>
		private ErrorCode CheckPresentCardSet()
		{
			ErrorCode error = ErrorCode.UNDEFINED;
			CardSet tmpCardSet = (CardSet)onTableCards[cardSetId];

			cardSetOnTable = new CardSet();
			cardSetOnTable.BurracoType = tmpCardSet.BurracoType;
			cardSetOnTable.CardSetId = tmpCardSet.CardSetId;
			cardSetOnTable.IsTris = tmpCardSet.IsTris;
			cardSetOnTable.IsOnPlayingTable = tmpCardSet.IsOnPlayingTable;
			cardSetOnTable.Score = tmpCardSet.Score;

			foreach (Card card in tmpCardSet.ListOfPlayingCards)
			{
				cardSetOnTable.ListOfPlayingCards.Add(card);
			}

			if (cardSetOnTable.IsTris)
			{
				error = this.AddToTris();
			}
			else
			{
				error = this.AddToScale();
			}
			return error;
		}
		#endregion

		#region Add cards

		/// <summary>
		/// Copies the table tris into the working list and reads the tris value from its last card,
		/// which relies on pinelle being stored only at the front. Matching cards go to the front,
		/// or just after a leading pinella. One extra pinella is allowed only if the tris has none
		/// yet, and it goes to the front at the end. For example P,7,7 plus a 7 gives P,7,7,7. The
		/// loop does not stop on a bad card, so the returned code comes from the last bad card.
		/// </summary>
		private ErrorCode AddToTris()
		{
			bool result = true;
			// Di default la funzione torna UNDEFINED
			ErrorCode errorCode = ErrorCode.UNDEFINED;

			pinelle = new TressettePinelleGroup();
			otherCardsList = new ArrayList();

			foreach (Card card in cardSetOnTable.ListOfPlayingCards)
			{
				otherCardsList.Add(card);
			}

			ArrayList cardSetToAddList = cardSetToAdd.ListOfPlayingCards;

			trisValue = ((Card)otherCardsList[otherCardsList.Count - 1]).CardValue;
			if (TressettePinelleGroup.IsPinella(((Card)otherCardsList[0]).CardValue))
			{
				pinelle.SetPinellaAlreadyPresent();
			}

			foreach (Card cardToAdd in cardSetToAddList)
			{
				if (cardToAdd.CardValue != trisValue)
				{
					//Se non ho pinelle (2) in mano e la carta non è una pinella, 
					//allora non posso aggiungere la carta perchè il tris è già completo
					if ((TressettePinelleGroup.IsPinella(cardToAdd.CardValue)) &&
						(!pinelle.IsPinellaAvailable()) && (!pinelle.IsPinellaAlreadyPresent()))
					{
						pinelle.Add(cardToAdd);
					}
					else
					{
						result = false;
						//Se la carta non è di seme valido e non è una pinella E non ci sono pinelle in tris allora
						//non posso inserire la carta
						if (TressettePinelleGroup.IsPinella(cardToAdd.CardValue))
						{
							errorCode = ErrorCode.PINELLE_IN_TRIS;
						}
						else
						{
							errorCode = ErrorCode.DIFFERENT_FROM_TRIS;
						}
					}
				}
				else
				{
					//La carta ha valore valido per lo scarto
					//Se in tavola alla prima posizione c'è una pinella la inserisco nella seconda posizione altrimenti
					//la inserisco alla prima posizione
					if (TressettePinelleGroup.IsPinella(((Card)otherCardsList[0]).CardValue))
					{
						otherCardsList.Insert(1, cardToAdd);
					}
					else
					{
						otherCardsList.Insert(0, cardToAdd);
					}
				}
			}

			if (result)
			{
				if (pinelle.IsPinellaAvailable())
				{
					otherCardsList.Insert(0, pinelle.GetRealPinella(true));
				}
			}
			if (result)
			{
				errorCode = ErrorCode.NO_ERROR;
			}

			return errorCode;
		}

		/// <summary>
		/// A scala already holding 14 or more cards takes nothing (TOO_MANY_CARDS). Added cards are
		/// split into pinelle, one ace and regular cards of the scala's suit. A second ace, or a
		/// pinella the group rejects, fails with UNDEFINED, shown as "Errore", unless another card
		/// set SUIT_ERROR. Regular cards are ordered and inserted one by one into a TressetteScale
		/// built from the copy, and the ace is placed last through CompleteScale.
		/// </summary>
		private ErrorCode AddToScale()
		{
			ErrorCode errorCode = ErrorCode.UNDEFINED;
			bool result = true;
			TressettePinelleGroup pinelleToAdd = new TressettePinelleGroup();
			Card aceCard = null;

			if (cardSetOnTable.NumberOfCards < 14)
			{
				TressetteScale tmpScale = new TressetteScale(cardSetOnTable);
				Suit suit = tmpScale.GetScaleSuit();
				otherCardsList = new ArrayList();
				ArrayList cardSetToAddList = cardSetToAdd.ListOfPlayingCards;
				//Verifico se è possibile inserire le carte nella scala
				foreach (Card cardToAdd in cardSetToAddList)
				{
					if (TressettePinelleGroup.IsPinella(cardToAdd.CardValue))
					{
						result = pinelleToAdd.Add(cardToAdd) && result;
					}
					else if (cardToAdd.Suit != suit)
					{
						result = false;
						errorCode = ErrorCode.SUIT_ERROR;
					}
					else if (cardToAdd.CardValue == CardValue.Ace)
					{
						if (aceCard == null)
						{
							aceCard = cardToAdd;
						}
						else
						{
							result = false;
						}

					}
					else
					{
						otherCardsList.Add(cardToAdd);
					}
				}

				//Se sono riuscito a comporre la scala verifico se è possibile ancorarla già presente a tavola
				//e inserisco le varie carte se tgutto combacia
				if (result)
				{
					// Sort puts the cards high to low (Card.CompareTo); the ones above the scala's
					// minimum are reversed so they go in ascending at its top, and the lower ones
					// stay descending from the minimum. For a scala starting at 5, adding 3,4,8
					// gives 8,4,3.
					otherCardsList.Sort();
					bool found = false;
					int i = 0;
					CardValue minValue = tmpScale.GetMinValue();

					while ((!found) && (i < otherCardsList.Count))
					{
						Card tmp = (Card)otherCardsList[i];
						if (this.IsLessThen(tmp.CardValue, minValue))
						{
							found = true;
						}
						else
						{
							i++;
						}
					}

					// When minValue is Ace, IsLessThen never matches, so i reaches the count and
					// the whole list is reversed into ascending order.
					otherCardsList.Reverse(0, i);

					result = pinelleToAdd.SetSuit(suit);

					if (result)
					{
						result = tmpScale.SetPinelleToAdd(pinelleToAdd);
						
						// Insertion stops at the first card the scale rejects; the scale's own
						// error code then explains the failure.
						for (int j = 0; j < otherCardsList.Count && result != false; j++)
						{
							Card cardToAdd = (Card)otherCardsList[j];
							result = tmpScale.InsertInScale(cardToAdd);
						}

						if (result)
						{
							result = tmpScale.CompleteScale(aceCard);
						}

						if (result)
						{
							otherCardsList = tmpScale.GetScale();
						}
					}

					if (!result)
					{
						if (errorCode == ErrorCode.UNDEFINED)
						{
							errorCode = tmpScale.GetErrorCode();
						}
					}
				}
			}
			else
			{
				result = false;
				errorCode = ErrorCode.TOO_MANY_CARDS;
			}

			if (result)
			{
				errorCode = ErrorCode.NO_ERROR;
			}
			return errorCode;
		}


		/// <summary>
		/// With Ace as the minimum, no card counts as lower; otherwise the enum order decides.
		/// </summary>
		private bool IsLessThen(CardValue c, CardValue minValue)
		{
			bool result = true;

			if (minValue == CardValue.Ace)
			{
				result = false;
			}
			else
			{
				result = (c < minValue);
			}
			return result;
		}

		#endregion

		#region Finish Condition

		/// <summary>
		/// Once the pozzetto is taken, playing every card in hand is refused, since one card must
		/// stay for the discard. Leaving exactly one card requires a burraco, either already on the
		/// table or made by this play, and that card must not be a pinella. When the last pick was
		/// a single card and it is the card left in hand, VerifyPossibleDiscard decides.
		/// </summary>
		private ErrorCode CheckFinishCondition()
		{
			ErrorCode errorCode = ErrorCode.NO_ERROR;

			if ((cardSetToAdd.NumberOfCards == playerCards.NumberOfCards) && (pozzettoTaken))
			{
				errorCode = ErrorCode.NO_CARDS_IN_HAND;
			}
			else if ((cardSetToAdd.NumberOfCards == playerCards.NumberOfCards - 1) && pozzettoTaken)
			{
				// onTableCards still holds the table sets as they were before this play, so a
				// burraco made now shows only in newCardSet.
				if ((!this.BurracoPresent()) && (newCardSet.BurracoType == BurracoTypeEnum.none))
				{
					errorCode = ErrorCode.NO_BURRACO;
				}
				else
				{
					Card uniqueCard = this.GetUniqueCard();

					if (TressettePinelleGroup.IsPinella(uniqueCard.CardValue))
					{
						errorCode = ErrorCode.ONLY_PINELLA_IN_HAND;
					}
					else if (lastCardsTaken.NumberOfCards == 1 &&
						cardSetToAdd.NumberOfCards == playerCards.NumberOfCards - 1 &&
						lastCardsTaken.ContainsCard(uniqueCard))
					{
						errorCode = this.VerifyPossibleDiscard(uniqueCard);
					}
				}
			}
			else if (lastCardsTaken.NumberOfCards == 1 && cardSetToAdd.NumberOfCards == playerCards.NumberOfCards - 1)
			{
				Card uniqueCard = this.GetUniqueCard();

				if (lastCardsTaken.ContainsCard(uniqueCard))
				{
					errorCode = this.VerifyPossibleDiscard(uniqueCard);
				}
			}
			return errorCode;
		}

		/// <summary>
		/// Allows the discard only when the hand holds exactly two cards of that suit and value;
		/// one copy, or more than two, gives NOT_POSSIBLE_DISCARD.
		/// </summary>
		private ErrorCode VerifyPossibleDiscard(Card uniqueCard)
		{
			ErrorCode error = ErrorCode.NO_ERROR;
			int count = 0;

			foreach (Card tmpCard in playerCards.ListOfPlayingCards)
			{
				if (tmpCard.Suit == uniqueCard.Suit && tmpCard.CardValue == uniqueCard.CardValue)
				{
					count++;
				}
			}
			if (count != 2)
			{
				error = ErrorCode.NOT_POSSIBLE_DISCARD;
			}
			return error;
		}

		/// <summary>
		/// Returns the last hand card not contained in cardSetToAdd, or null when every card is;
		/// callers use it when exactly one card is left.
		/// </summary>
		private Card GetUniqueCard()
		{
			Card unique = null;

			foreach (Card card in playerCards.ListOfPlayingCards)
			{
				if (!cardSetToAdd.ContainsCard(card))
				{
					unique = card;
				}
			}
			return unique;
		}

		/// <summary>
		/// True when any table set has a burraco type other than none.
		/// </summary>
		private bool BurracoPresent()
		{
			bool result = false;
			CardSet cardSet;
			foreach (DictionaryEntry de in onTableCards)
			{
				cardSet = (CardSet)de.Value;
				if (cardSet.BurracoType != BurracoTypeEnum.none)
				{
					result = true;
				}
			}
			return result;
		}

		#endregion

		#region Methods for tests
		/// <summary>
		/// Seven or more cards make a burraco, puro unless a pinella is found. In a tris any
		/// pinella makes it sporco. In a scala a Two directly followed by a Three of its own suit
		/// stays natural, while any other pinella, including a Two in last place, makes it sporco.
		/// </summary>
		private BurracoTypeEnum GetBurracoType(CardSet cardSetToVerify)
		{
			ArrayList cardList = cardSetToVerify.ListOfPlayingCards;
			BurracoTypeEnum burracoPresent = BurracoTypeEnum.none;

			if (cardList.Count > 6)
			{
				burracoPresent = BurracoTypeEnum.puro;

				for (int i = 0; i < cardList.Count; i++)
				{
					Card card = (Card)cardList[i];
					if (TressettePinelleGroup.IsPinella(card.CardValue))
					{
						if (cardSetToVerify.IsTris)
						{
							burracoPresent = BurracoTypeEnum.sporco;
						}
						else if (card.CardValue == CardValue.Two && i + 1 < cardList.Count)
						{
							if (((Card)cardList[i + 1]).CardValue != CardValue.Three || ((Card)cardList[i + 1]).Suit != card.Suit)
							{
								burracoPresent = BurracoTypeEnum.sporco;
							}
						}
						else
						{
							burracoPresent = BurracoTypeEnum.sporco;
						}
					}
				}
			}
			return burracoPresent;
		}

		/// <summary>
		/// Sums card points: 30 per Jolly, 20 per Two, 15 per Ace, 10 for values after Seven in
		/// CardValue and 5 for the rest. With withBurracoCheck it adds 100 for sporco and 200 for
		/// puro. For example a Jolly, a Two and an Ace score 30 + 20 + 15 = 65 before any bonus.
		/// </summary>
		public static int GetScore(CardSet cardList, bool withBurracoCheck)
		{
			int score = 0;
			foreach (Card c in cardList.ListOfPlayingCards)
			{
				if (c.CardValue == CardValue.Jolly)
				{
					score += 30;
				}
				else if (c.CardValue == CardValue.Two)
				{
					score += 20;
				}
				//Aggiunto in quanto non si distinguevano Assi da 10 e Fanti con il punteggio corretto
				else if (c.CardValue == CardValue.Ace)
				{
						score += 15;
				}
				//Se la carta è maggiore di sette vale 10 punti, altrimenti vale 5
				else if (c.CardValue > CardValue.Seven)
				{
					score += 10;
				}
				else
				{
					score += 5;
				}
			}
			if (withBurracoCheck)
			{
				if (cardList.BurracoType == BurracoTypeEnum.sporco)
				{
					score += 100;
				}
				else if (cardList.BurracoType == BurracoTypeEnum.puro)
				{
					score += 200;
				}
			}
			return score;
		}
		#endregion
		#endregion
	}
}
