/*
 * Checks a meld move, either laying a new tris or scala or adding cards to a set already on the
 * table, and when the move is valid builds the resulting CardSet with its burraco type and score.
 * Each constructor does all the work: a structural check (CheckNewCardSet or CheckPresentCardSet)
 * fills otherCardsList with the cards in their final table order, PerformNewCardSet wraps that
 * list in a CardSet, and CheckFinishCondition then looks at what the move leaves in the player's
 * hand. Callers read the outcome through IsCorrect, GetErrorCode, GetErrorMessage and
 * GetNewCardSet. The check methods share otherCardsList, pinelle and trisValue, so they depend on
 * running in this order.
 */
using System;
using System.Collections;

using Ixlarix.GameManagement.Types;
using log4net;
using Ixlarix.CommunicationLayer;
using CardList = System.Collections.ArrayList;

namespace Ixlarix.GameManagement.Scopone.RuleEngine
{
	public class ScoponeApplicatedRule {
		/// <summary>
		/// Table sets keyed by card set Guid; read for the lookup of the target set, the duplicate
		/// tris check and BurracoPresent.
		/// </summary>
		private Hashtable onTableCards;
		
		private CardSet cardSetToAdd;
		private Guid cardSetId;

		private CardSet cardSetOnTable;
		private CardSet playerCards;
		private bool pozzettoTaken;

		private ErrorCode errorCode;
		private bool isCorrect;

		/// <summary>
		/// Working list built by the structural checks in final order; it becomes
		/// ListOfPlayingCards of the resulting set.
		/// </summary>
		private CardList otherCardsList;
		/// <summary>
		/// Pinella cards collected by the current check; each check method starts from a new group.
		/// </summary>
		private ScoponePinelleGroup pinelle;

		private bool isTris;
		/// <summary>
		/// Non-pinella value of the tris being built, set by IsTris or AddToTris and read by
		/// IsTrisPresent.
		/// </summary>
		private CardValue trisValue;

		/// <summary>
		/// Read only by PerformNewCardSet to choose between a fresh set and the copied table set.
		/// </summary>
		private bool createNewCardSet;

		/// <summary>
		/// Cards from the player's last pickup; CheckFinishCondition uses it when the one card left
		/// in hand came from that pickup.
		/// </summary>
		private CardSet lastCardsTaken;

		private CardSet newCardSet;

		/// <summary>
		/// Adds cardSetToAdd to the table set stored under cardSetId. newCardSet stays null when
		/// the structural check fails, but it is already built when only the finish check fails.
		/// </summary>
		public ScoponeApplicatedRule(Hashtable onTableCards, CardSet cardSetToAdd, Guid cardSetId,
									CardSet playerCards, bool pozzettoTaken, CardSet lastCardsTaken) {
			this.onTableCards = onTableCards;
			this.cardSetToAdd = cardSetToAdd;
			this.cardSetId = cardSetId;
			this.playerCards = playerCards;
			this.pozzettoTaken = pozzettoTaken;
			isCorrect = false;
			isTris = false;
			this.lastCardsTaken = lastCardsTaken;
			errorCode = CheckPresentCardSet();
			// Set after CheckPresentCardSet, which never reads it, and before PerformNewCardSet,
			// its only reader.
			createNewCardSet = false;
			if (errorCode == ErrorCode.NO_ERROR) {
				newCardSet = PerformNewCardSet();
			}
			if (errorCode == ErrorCode.NO_ERROR) {
				// The finish check runs after newCardSet exists because it reads
				// newCardSet.BurracoType.
				errorCode = CheckFinishCondition();
				if (errorCode != ErrorCode.NO_ERROR) {
					isCorrect = false;
				}
				else {
					isCorrect = true;
				}
			}
		}

		/// <summary>
		/// Lays cardSetToAdd as a new set and follows the same three steps as the other
		/// constructor.
		/// </summary>
		public ScoponeApplicatedRule(Hashtable onTableCards, CardSet cardSetToAdd,
									CardSet playerCards, bool pozzettoTaken, CardSet lastCardsTaken) {
			this.onTableCards = onTableCards;
			this.cardSetToAdd = cardSetToAdd;
			this.playerCards = playerCards;
			this.pozzettoTaken = pozzettoTaken;
			isCorrect = false;
			isTris = false;
			this.lastCardsTaken = lastCardsTaken;
			errorCode = CheckNewCardSet();
			createNewCardSet = true;
			if (errorCode == ErrorCode.NO_ERROR) {
				newCardSet = PerformNewCardSet();
			}
			if (errorCode == ErrorCode.NO_ERROR) {
				errorCode = CheckFinishCondition();
				if (errorCode != ErrorCode.NO_ERROR) {
					isCorrect = false;
				}
				else {
					isCorrect = true;
				}
			}
		}

		public bool IsCorrect() {
			return isCorrect;
		}

		public ErrorCode GetErrorCode() {
			return errorCode;
		}

		/// <summary>
		/// Any code without a case, including NO_ERROR and UNDEFINED, falls through to the generic
		/// default message.
		/// </summary>
		public string GetErrorMessage() {
			string msg = string.Empty;
			switch (errorCode) {
				case ErrorCode.FEW_CARDS :
				msg = "E’ necessario calare almeno 3 carte";
					break;
				case ErrorCode.NO_COMBINATION :
					msg = "Combinazione non valida";
					break;
				case ErrorCode.TRIS_ALREADY_PRESENT :
					msg = "Tris già presente";
					break;
				case ErrorCode.TOO_MANY_CARDS :
					msg = "Combinazione già completa";
					break;
				case ErrorCode.SUIT_ERROR :
					msg = "Il seme delle carte aggiunte deve essere uguale a quello della scala";
					break;
				case ErrorCode.NO_CARDS_IN_HAND :
					msg = "E’ obbligatorio chiudere scartando una carta";
					break;
				case ErrorCode.NO_BURRACO :
					msg = "Non si può chiudere senza aver fatto burraco";
					break;
				case ErrorCode.NOT_POSSIBLE_DISCARD :
					msg = "Non è possibile scartare l’unica carta presa dagli scarti";
					break;
				case ErrorCode.ONLY_PINELLA_IN_HAND :
					msg = "Non si può chiudere scartando una pinella o un jolly";
					break;
				case ErrorCode.TOO_MANY_PINELLE :
					msg = "Una scala può contenere al massimo una pinella o un jolly";
					break;
				case ErrorCode.INSERTION_NOT_POSSIBLE :
					msg = "Impossibile effettuare l’inserimento nella scala";
					break;
				case ErrorCode.PINELLE_IN_TRIS :
					msg = "Un tris può contenere al massimo una pinella o un jolly";
					break;
				case ErrorCode.DIFFERENT_FROM_TRIS :
					msg = "Il valore della carta deve calata deve essere uguale a quello delle carte a terra o deve essere una pinella o un jolly";
					break;
				case ErrorCode.ACE_ALREADY_PRESENT :
					msg = "Una scala può contenere al massimo un asso.";
					break;
				default :
					msg = "Errore";
					break;
			}
			return msg;
		}

		public CardSet GetNewCardSet() {
			return newCardSet;
		}

		/// <summary>
		/// For a new set a fresh CardSet is marked as on the table, and as a tris when IsTris
		/// succeeded; otherwise the copy cardSetOnTable is reused, so its id and flags carry over
		/// and only its cards are replaced. The burraco type must be set before GetScore, which
		/// reads it for the bonus.
		/// </summary>
		private CardSet PerformNewCardSet() {
			CardSet cardSet = new CardSet();
			if (errorCode == ErrorCode.NO_ERROR) {
				if (createNewCardSet) {
					cardSet.ListOfPlayingCards = otherCardsList;
					cardSet.IsOnPlayingTable = true;
					if (isTris) {
						cardSet.IsTris = true;
					}
				} else {
					cardSet = cardSetOnTable;
					cardSet.ListOfPlayingCards = otherCardsList;
				}
			}
			cardSet.BurracoType = GetBurracoType(cardSet);
			cardSet.Score = GetScore(cardSet, true);
			return cardSet;
		}

		/// <summary>
		/// Tris is tried before scala; both rebuild otherCardsList and pinelle, so a failed tris
		/// attempt leaves nothing behind for IsScala. Two cards give FEW_CARDS even when they would
		/// form a sequence.
		/// </summary>
		private ErrorCode CheckNewCardSet() {
			ErrorCode returnedError = ErrorCode.UNDEFINED;
			if (cardSetToAdd.NumberOfCards < 3) {
				returnedError = ErrorCode.FEW_CARDS;
			}
			else if (IsTris()) {
				if (IsTrisPresent()) {
					isCorrect = false;
					returnedError = ErrorCode.TRIS_ALREADY_PRESENT;
				}
				else {
					returnedError = ErrorCode.NO_ERROR;
					isTris = true;
					isCorrect = true;
				}	
			}
			else if (IsScala()) {
				isCorrect = true;
				returnedError = ErrorCode.NO_ERROR;
			}
			else {
				returnedError = ErrorCode.NO_COMBINATION;
			}
			return returnedError;
		}
		
		/// <summary>
		/// The tris value comes from the first card, or from the second when the first is a
		/// pinella; two leading pinelle reject the tris. Matching cards go to otherCardsList, and a
		/// pinella is accepted only while the group reports none available, so a second pinella
		/// fails. Example with P a pinella: 5,P,5 gives trisValue 5 and the list P,5,5.
		/// </summary>
		private bool IsTris() {
			otherCardsList = new CardList();
			pinelle = new ScoponePinelleGroup();

			bool isTris = true;
			CardList cardList = cardSetToAdd.ListOfPlayingCards;
			// Indexes 0 and 1 exist because CheckNewCardSet already rejected sets of fewer than 3
			// cards.
			if (!ScoponePinelleGroup.IsPinella(((Card)cardList[0]).CardValue)) {
				trisValue = ((Card)cardList[0]).CardValue;
			} else if (!ScoponePinelleGroup.IsPinella(((Card)cardList[1]).CardValue)) {
				trisValue = ((Card)cardList[1]).CardValue;
			} else {
				isTris = false;
			}
			if (isTris) {
				foreach (Card card in cardList) {
					if (card.CardValue != trisValue) {
						if (ScoponePinelleGroup.IsPinella(card.CardValue) && !pinelle.IsPinellaAvailable()) {
							pinelle.Add(card);
						} else {
							isTris = false;
						}
					} else {
						otherCardsList.Add(card);
					}
				}
			}
			if (isTris && pinelle.IsPinellaAvailable()) {
				otherCardsList.Insert(0, pinelle.GetRealPinella(true));
			}
			return isTris;
		}

		/// <summary>
		/// One pass collects up to two pinelle and sets one ace aside. Every other card must share
		/// the suit of the first suited card seen and goes to otherCardsList. The natural cards are
		/// then checked as a sequence, the false pinella and the ace are placed, and any real
		/// pinella left over is added last.
		/// </summary>
		private bool IsScala() {
			pinelle = new ScoponePinelleGroup();
			bool isScala = true;
			CardList cardList = cardSetToAdd.ListOfPlayingCards;

			otherCardsList = new CardList();

			Suit lastSuit = Suit.None;
			Card aceCard = null;
			foreach (Card insertedCard in cardList) {
				if (ScoponePinelleGroup.IsPinella(insertedCard.CardValue)) {
					if (pinelle.GetPinelleNumber() < 2) {
						pinelle.Add(insertedCard);
					} else {
						isScala = false;
					}
				} else if (insertedCard.CardValue == CardValue.Ace) {
					if (aceCard == null) {
						aceCard = insertedCard;
						if (insertedCard.Suit != lastSuit && lastSuit != Suit.None) {
							isScala = false;
						} else {
							lastSuit = insertedCard.Suit;
						}
					}
					else {
						isScala = false;
					}
				} else {
					if (insertedCard.Suit != lastSuit && lastSuit != Suit.None) {
						isScala = false;
					} else {
						lastSuit = insertedCard.Suit;
						otherCardsList.Add(insertedCard);
					}
				}
			}

			if (isScala) {
				// The collected pinelle must accept the scala's suit; a false result rejects the
				// scala.
				isScala = pinelle.SetSuit(lastSuit);
			}
			if (otherCardsList.Count > 0) {
				if (isScala) {
					isScala = CheckCardSequence();
				}

				if (isScala) {
					isScala = IsScalaWithFalsePinella(lastSuit);
				}

				if (isScala && aceCard != null) {
					isScala = CheckAceCondition(aceCard, lastSuit);
				}
			}
			else if (isScala) {
				isScala = CheckOnlyAceAndPinella(aceCard);
			}
			if (isScala && pinelle.IsPinellaAvailable()) {
				AddPinellaToScale();
			}
			return isScala;
		}

		/// <summary>
		/// After sorting, each neighbour must differ by 1; a gap of 2 is filled with the real
		/// pinella while one is available. Example: 5,6,8 with a pinella records index 2 and yields
		/// 5,6,P,8. The insertion waits until after the loop so indexes do not shift during the
		/// scan.
		/// </summary>
		private bool CheckCardSequence() {
			bool isCorrect = true;
			otherCardsList.Sort(new ScoponeCardComparer());
			CardValue prevValue = CardValue.Ace;
			Card card = new Card();
			Card pinellaCard = new Card();
			int pinellaCheckOver = -1;
			for (int counter = 0; counter < otherCardsList.Count; counter++) {
				card = (Card)otherCardsList[counter];
				if (counter != 0) {
					if (card.CardValue - prevValue != 1) {
						if (card.CardValue - prevValue == 2 && pinelle.IsPinellaAvailable()) {
							pinellaCheckOver = counter;
							pinellaCard = pinelle.GetRealPinella(true);
						} else {
							isCorrect = false;
						}
					}
				}
				prevValue = card.CardValue;
			}
			if (pinellaCheckOver > -1) {
				otherCardsList.Insert(pinellaCheckOver, pinellaCard);
			}
			return isCorrect;
		}

		/// <summary>
		/// Applies only when two pinelle were collected: the one returned by GetFalsePinella goes
		/// first, before a lowest card of Three (P,3,...), or before the real pinella when the
		/// lowest card is Four (P,P,4,...). Any other lowest card rejects the scala.
		/// </summary>
		private bool IsScalaWithFalsePinella(Suit lastSuit) {
			bool isCorrect = true;
			if (pinelle.GetPinelleNumber() == 2) {
				Card firstPinella = pinelle.GetFalsePinella();
				if (((Card)otherCardsList[0]).CardValue == CardValue.Three) {
					otherCardsList.Insert(0, firstPinella);
					isCorrect = true;
				} else if (pinelle.IsPinellaAvailable() && ((Card)otherCardsList[0]).CardValue == CardValue.Four) {
					otherCardsList.Insert(0, pinelle.GetRealPinella(true));
					otherCardsList.Insert(0, firstPinella);
					isCorrect = true;
				} else {
					isCorrect = false;
				}
			}
			return isCorrect;
		}

		/// <summary>
		/// An ace of another suit is rejected. It goes last after a King, or after a Queen bridged
		/// by the real pinella (10,J,Q becomes 10,J,Q,P,A), or first before a Three bridged by the
		/// pinella, before 2,3, or before 2,pinella,4. Every other layout returns false.
		/// </summary>
		private bool CheckAceCondition(Card aceCard, Suit lastSuit) {
			bool isCorrect = false;
			if (aceCard.Suit == lastSuit) {
				if (((Card)otherCardsList[otherCardsList.Count - 1]).CardValue == CardValue.King) {
					otherCardsList.Insert(otherCardsList.Count, aceCard);
					isCorrect = true;
				} else if (((Card)otherCardsList[otherCardsList.Count - 1]).CardValue == CardValue.Queen 
					&& pinelle.IsPinellaAvailable()) {
					otherCardsList.Insert(otherCardsList.Count, pinelle.GetRealPinella(true));
					otherCardsList.Insert(otherCardsList.Count, aceCard);
					isCorrect = true;
				} else if (((Card)otherCardsList[0]).CardValue == CardValue.Three
					&& pinelle.IsPinellaAvailable()) {
					otherCardsList.Insert(0, pinelle.GetRealPinella(true));
					otherCardsList.Insert(0, aceCard);
					isCorrect = true;
				} else if (((Card)otherCardsList[0]).CardValue == CardValue.Two
					&& ((Card)otherCardsList[1]).CardValue == CardValue.Three) {
					otherCardsList.Insert(0, aceCard);
					isCorrect = true;
				} else if (((Card)otherCardsList[0]).CardValue == CardValue.Two
					&& ScoponePinelleGroup.IsPinella(((Card)otherCardsList[1]).CardValue)
					&& ((Card)otherCardsList[2]).CardValue == CardValue.Four) {
					otherCardsList.Insert(0, aceCard);
					isCorrect = true;
				}
			}
			return isCorrect;
		}

		/// <summary>
		/// Builds A,false pinella,real pinella; without an ace the set is only pinelle and is
		/// rejected.
		/// </summary>
		private bool CheckOnlyAceAndPinella(Card aceCard) {
			bool isCorrect = false;
			if (aceCard != null) {
				otherCardsList.Insert(0, aceCard);
				otherCardsList.Insert(1, pinelle.GetFalsePinella());
				otherCardsList.Insert(2, pinelle.GetRealPinella(true));
				isCorrect = true;
			}
			return isCorrect;
		}

		/// <summary>
		/// Places a remaining real pinella: 5,6,7 becomes P,5,6,7, while a list starting with an
		/// ace, such as A,2,3, gets it at the end.
		/// </summary>
		private void AddPinellaToScale() {
			if (((Card)otherCardsList[0]).CardValue == CardValue.Ace) {//skip the ace and insert the pinella in the end of the list
				otherCardsList.Insert(otherCardsList.Count, pinelle.GetRealPinella(true));
			}
			else {
				otherCardsList.Insert(0, pinelle.GetRealPinella(true));
			}

		}

		/// <summary>
		/// Compares trisValue with the first non-pinella value of every tris on the table.
		/// </summary>
		private bool IsTrisPresent() {
			bool isPresent = false;
			foreach (CardSet cardSet in onTableCards.Values) {
				if (cardSet.IsTris) {
					CardValue value = GetFirstCardNotPinella(cardSet.ListOfPlayingCards);
					if (value == trisValue) {
						isPresent = true;
					}
				}
			}
			return isPresent;
		}

		/// <summary>
		/// When every card is a pinella, the value of a newly constructed Card is returned.
		/// </summary>
		private CardValue GetFirstCardNotPinella(CardList cardsList) {
			Card card = new Card();
			bool found = false;
			int counter = 0;

			while (!found && counter < cardsList.Count) {
				Card tempCard = (Card)cardsList[counter];
				if (!ScoponePinelleGroup.IsPinella(tempCard.CardValue)) {
					card = tempCard;
					found = true;
				}
				else {
					counter++;
				}
			}
			return card.CardValue;
		}

		/// <summary>
		/// Copies the table set's fields and card references into a new CardSet, so building the
		/// result never changes the list stored in onTableCards. The set type then decides between
		/// adding to a tris and adding to a scala.
		/// </summary>
		private ErrorCode CheckPresentCardSet() {
			ErrorCode returnedError = ErrorCode.UNDEFINED;
			CardSet onTableCardSet = (CardSet)onTableCards[cardSetId];
			cardSetOnTable = new CardSet();

			cardSetOnTable.BurracoType = onTableCardSet.BurracoType;
			cardSetOnTable.CardSetId = onTableCardSet.CardSetId;
			cardSetOnTable.IsTris = onTableCardSet.IsTris;
			cardSetOnTable.IsOnPlayingTable = onTableCardSet.IsOnPlayingTable;
			cardSetOnTable.Score = onTableCardSet.Score;

			foreach (Card card in onTableCardSet.ListOfPlayingCards) {
				cardSetOnTable.ListOfPlayingCards.Add(card);
			}
			if (cardSetOnTable.IsTris) {
				returnedError = AddToTris();
			} else {
				returnedError = AddToScale();
			}
			return returnedError;
		}
		
		/// <summary>
		/// trisValue is read from the last card because a pinella is kept at the front. A pinella
		/// already at index 0 blocks any further pinella, and only one new pinella is accepted. The
		/// error returned is the one from the last rejected card.
		/// </summary>
		private ErrorCode AddToTris() {
			bool isCorrect = true;
			ErrorCode returnedError = ErrorCode.UNDEFINED;
			pinelle = new ScoponePinelleGroup();
			otherCardsList = new CardList();
			foreach (Card card in cardSetOnTable.ListOfPlayingCards) {
				otherCardsList.Add(card);
			}
			
			CardList cardList = cardSetToAdd.ListOfPlayingCards;
			trisValue = ((Card)otherCardsList[otherCardsList.Count - 1]).CardValue;

			if (ScoponePinelleGroup.IsPinella(((Card)otherCardsList[0]).CardValue)) {
				pinelle.SetPinellaAlreadyPresent();
			}

			foreach (Card card in cardList) {
				if (card.CardValue != trisValue) {
					if (ScoponePinelleGroup.IsPinella(card.CardValue) && !pinelle.IsPinellaAvailable() 
						&& !pinelle.IsPinellaAlreadyPresent()) {
						pinelle.Add(card);
					} else {
						isCorrect = false;
						if (ScoponePinelleGroup.IsPinella(card.CardValue)) {
							returnedError = ErrorCode.PINELLE_IN_TRIS;
						}
						else {
							returnedError = ErrorCode.DIFFERENT_FROM_TRIS;
						}
					}
				} else {
					// New matching cards go in at index 1 so that an existing pinella stays first.
					if (ScoponePinelleGroup.IsPinella(((Card)otherCardsList[0]).CardValue)) {//keep the pinella at the start of the list
						otherCardsList.Insert(1, card);
					} else {
						otherCardsList.Insert(0, card);
					}
				}
			}
			// An accepted new pinella also goes to the front.
			if (isCorrect && pinelle.IsPinellaAvailable()) {
				otherCardsList.Insert(0, pinelle.GetRealPinella(true));
			}
			if (isCorrect) {
				returnedError = ErrorCode.NO_ERROR;
			}
			return returnedError;
		}
		
		/// <summary>
		/// A table scala of 14 or more cards is rejected at once with TOO_MANY_CARDS. Otherwise the
		/// added cards are split into pinelle, a single ace and same-suit naturals, and the
		/// naturals are inserted one by one into a ScoponeScale built from the table set. The ace
		/// is handled last by CompleteScale.
		/// </summary>
		private ErrorCode AddToScale() {
			ErrorCode returnedError = ErrorCode.UNDEFINED;
			bool isCorrect = true;
			ScoponePinelleGroup tempPinelleGroup = new ScoponePinelleGroup();
			Card aceCard = null;
			if (cardSetOnTable.NumberOfCards < 14) {
				ScoponeScale scale = new ScoponeScale(cardSetOnTable);
				Suit suit = scale.GetScaleSuit();
				otherCardsList = new CardList();

				foreach (Card card in cardSetToAdd.ListOfPlayingCards) {
					if (ScoponePinelleGroup.IsPinella(card.CardValue)) {
						// Add is called before the && so every pinella is offered to the group
						// even after an earlier failure.
						isCorrect = tempPinelleGroup.Add(card) && isCorrect;
					} else if (card.Suit != suit) {
						isCorrect = false;
						returnedError = ErrorCode.SUIT_ERROR;
					} else if (card.CardValue == CardValue.Ace) {
						if (aceCard == null) {
							aceCard = card;
						} else {
							isCorrect = false;
						}
					} else {
						otherCardsList.Add(card);
					}
				}
				if (isCorrect) {
					// After sorting, counts the leading cards that are not below the scale's
					// minimum and reverses that leading run. When minValue is Ace no card counts
					// as lower, so the whole list is reversed.
					otherCardsList.Sort();
					CardValue minValue = scale.GetMinValue();
					int counter = 0;
					bool found = false;
					while (counter < otherCardsList.Count && !found) {
						Card tempCard = (Card)otherCardsList[counter];
						if (IsLessThen(tempCard.CardValue, minValue)) {
							found = true;
						} else {
							counter++;
						}
					}
					otherCardsList.Reverse(0, counter);
					isCorrect = tempPinelleGroup.SetSuit(suit);

					if (isCorrect) {
						isCorrect = scale.SetPinelleToAdd(tempPinelleGroup);
						for (int scaleCounter = 0; scaleCounter < otherCardsList.Count && isCorrect != false; scaleCounter++) {
							Card card = (Card)otherCardsList[scaleCounter];
							isCorrect = scale.InsertInScale(card);
						}
						if (isCorrect) {
							isCorrect = scale.CompleteScale(aceCard);
						}
						if (isCorrect) {
							otherCardsList = scale.GetScale();
						}
					}
				}
				// The scale's own error is used only when no SUIT_ERROR was recorded; a second ace
				// also reaches this path.
				if (!isCorrect && returnedError == ErrorCode.UNDEFINED) {
					returnedError = scale.GetErrorCode();
				}
			} else {
				isCorrect = false;
				returnedError = ErrorCode.TOO_MANY_CARDS;
			}
			
			if (isCorrect) {
				returnedError = ErrorCode.NO_ERROR;
			}
			return returnedError;
		}
		
		/// <summary>
		/// An Ace minimum makes every value count as not lower; otherwise the enum integers are
		/// compared.
		/// </summary>
		private bool IsLessThen(CardValue card, CardValue minValue) {
			bool less = true;
			if (minValue == CardValue.Ace) {
				less = false;
			}
			else {
				less = ((int)card < (int)minValue);
			}
			return less;
		}

		/// <summary>
		/// Compares the number of cards played with the hand size. Playing the whole hand after the
		/// pozzetto is taken gives NO_CARDS_IN_HAND. When one card remains after the pozzetto is
		/// taken, a burraco is needed on the table or in the new set, and that card must not be a
		/// pinella. Example: a hand of 4, 3 cards laid, pozzetto taken and no burraco gives
		/// NO_BURRACO. In either case, if the last pickup was that single card,
		/// VerifyPossibleDiscard decides.
		/// </summary>
		private ErrorCode CheckFinishCondition() {
			ErrorCode returnedError = ErrorCode.NO_ERROR;
			if (cardSetToAdd.NumberOfCards == playerCards.NumberOfCards) {
				if (pozzettoTaken) {
					returnedError = ErrorCode.NO_CARDS_IN_HAND;
				}
			} else if (cardSetToAdd.NumberOfCards == playerCards.NumberOfCards - 1) {
				if (pozzettoTaken) {
					if (!BurracoPresent() && newCardSet.BurracoType == BurracoTypeEnum.none) {
						returnedError = ErrorCode.NO_BURRACO;
					} else {
						Card card = GetUniqueCard();
						if (ScoponePinelleGroup.IsPinella(card.CardValue)) {
							returnedError = ErrorCode.ONLY_PINELLA_IN_HAND;
						} else if (lastCardsTaken.NumberOfCards == 1 
								&& cardSetToAdd.NumberOfCards == playerCards.NumberOfCards - 1 
								&& lastCardsTaken.ContainsCard(card)) {
							returnedError = VerifyPossibleDiscard(card);
						}
					}
				} else if (lastCardsTaken.NumberOfCards == 1
							&& cardSetToAdd.NumberOfCards == playerCards.NumberOfCards - 1){
					Card uniqueCard = GetUniqueCard();
					if (lastCardsTaken.ContainsCard(uniqueCard)) {
						returnedError = VerifyPossibleDiscard(uniqueCard);
					}
				}
			} else if (lastCardsTaken.NumberOfCards == 1
						&& cardSetToAdd.NumberOfCards == playerCards.NumberOfCards - 1 ) {
					Card uniqueCard = GetUniqueCard();
					if (lastCardsTaken.ContainsCard(uniqueCard)) {
						returnedError = VerifyPossibleDiscard(uniqueCard);
					}
			}

			return returnedError;
		}

		/// <summary>
		/// Counts the cards in hand that match the remaining card in suit and value, including any
		/// in the played set; any count other than 2 gives NOT_POSSIBLE_DISCARD. Example: the card
		/// just picked up with no identical copy in hand counts 1.
		/// </summary>
		private ErrorCode VerifyPossibleDiscard(Card uniqueCard) {
			ErrorCode returnedError = ErrorCode.NO_ERROR;

			int counter = 0;
			foreach (Card card in playerCards.ListOfPlayingCards) {
				if (card.Suit == uniqueCard.Suit && card.CardValue == uniqueCard.CardValue) {
					counter++;
				}
			}
			if (counter != 2) {
				returnedError = ErrorCode.NOT_POSSIBLE_DISCARD;
			}
			return returnedError;
		}

		/// <summary>
		/// Returns the last card in hand that cardSetToAdd does not contain, or null when it
		/// contains them all.
		/// </summary>
		private Card GetUniqueCard() {
			Card uniqueCard = null;
			foreach (Card card in playerCards.ListOfPlayingCards) {
				if (!cardSetToAdd.ContainsCard(card)) {
					uniqueCard = card;
				}
			}

			return uniqueCard;
		}

		/// <summary>
		/// True when any table set has a burraco type other than none.
		/// </summary>
		private bool BurracoPresent() {
			bool burracoPresent = false;
			foreach (DictionaryEntry hashItem in onTableCards) {
				CardSet cardSet = (CardSet)hashItem.Value;
				if (cardSet.BurracoType != BurracoTypeEnum.none) {
					burracoPresent = true;
				}
			}
			return burracoPresent;
		}

		/// <summary>
		/// Only sets of more than 6 cards can be a burraco. They start as puro, and any pinella
		/// makes them sporco, except in a scala where a Two-valued pinella is followed directly by
		/// a Three of its suit. A Two in last position therefore makes the set sporco.
		/// </summary>
		private BurracoTypeEnum GetBurracoType(CardSet cardSetToVerify) {
			CardList cardList = cardSetToVerify.ListOfPlayingCards;
			BurracoTypeEnum burracoType = BurracoTypeEnum.none;
			if (cardList.Count > 6) {
				burracoType = BurracoTypeEnum.puro;
				for(int counter = 0; counter < cardList.Count; counter++) {
					Card card = (Card)cardList[counter];
					if (ScoponePinelleGroup.IsPinella(card.CardValue)) {
						if (cardSetToVerify.IsTris) {
							burracoType = BurracoTypeEnum.sporco;
						} else if (card.CardValue == CardValue.Two && counter+1 < cardList.Count) {
							if (((Card)cardList[counter+1]).CardValue != CardValue.Three ||
								((Card)cardList[counter+1]).Suit != card.Suit) {
								burracoType = BurracoTypeEnum.sporco;
							}
						} else {
							burracoType = BurracoTypeEnum.sporco;
						}
					}
				}
			}
			return burracoType;
		}

		/// <summary>
		/// Per card: Jolly 30, Two 20, Ace 15, values whose enum integer exceeds 7 give 10, and the
		/// rest give 5. With withBurracoCheck, sporco adds 100 and puro adds 200. Example: A,2,3
		/// scores 15+20+5 = 40.
		/// </summary>
		public static int GetScore(CardSet cardList, bool withBurracoCheck) {
			int score = 0;
			foreach (Card card in cardList.ListOfPlayingCards) {
				if (card.CardValue == CardValue.Jolly) {
					score += 30;
				} else if (card.CardValue == CardValue.Two) {
					score += 20;
				} else if (card.CardValue == CardValue.Ace) {
					score += 15;
				} else if ((int)card.CardValue > 7) {
					score += 10;
				} else {
					score += 5;
				}
			}
			if (withBurracoCheck) {
				if (cardList.BurracoType == BurracoTypeEnum.sporco) {
					score += 100;
				} else if (cardList.BurracoType == BurracoTypeEnum.puro) {
					score += 200;
				}
			}
			return score;
		}

	}
}
