using System;
using System.Collections;

using Ixlarix.GameManagement.Scopone;
using Ixlarix.GameManagement.Types;

namespace Ixlarix.GameManagement.Scopone.RuleEngine
{
	/// <summary>
	/// Rappresenta la scala di gioco e l'insieme delle pinelle in mano al dichiarante.
	/// </summary>
	internal class ScoponeScale
	{
		/// <summary>
		/// La lista, ordinata, delle carte che compone la scala di gioco.
		/// </summary>
		private ArrayList cardsList;

		/// <summary>
		/// Il seme (Suit) della scala di gioco.
		/// </summary>
		private Suit scaleSuit;

		/// <summary>
		/// L'insieme delle pinelle sulla scala di gioco.
		/// </summary>
		private ScoponePinelleGroup pinelle;

		/// <summary>
		/// L'insieme delle pinelle della mano di gioco.
		/// </summary>
		private ScoponePinelleGroup pinelleToAdd;

		/// <summary>
		/// il valore della pinella per aggiungere l'asso nella scala
		/// </summary>
		private CardValue pinellaValue;

		/// <summary>
		/// Verifica se la pinella è stata utilizzata
		/// </summary>
		private bool pinellaUsed;

		/// <summary>
		/// Il codice dell'ultimo errore riscontrato
		/// </summary>
		private ErrorCode error;

		private int pinellaDisplacement;	// displacement of the REAL pinella due
		// (internal use only, to preserve card position)

		public ScoponeScale(CardSet originalCardSet)
		{
			// Starts as UNDEFINED; later failures overwrite it with the most recent error code.
			this.error = ErrorCode.UNDEFINED;
			this.pinelle = new ScoponePinelleGroup();

			cardsList = new ArrayList();
			foreach (Card card in originalCardSet.ListOfPlayingCards)
			{
				this.cardsList.Add(card);
			}
			pinellaUsed = false;
			CardValue prevCardValue = CardValue.Undefined;
			{
				for (int i=0; i<cardsList.Count; i++)
				{
					Card currentCard = (Card)cardsList[i];

					// Wildcard cards are recorded with their index and the value of the card that
					// follows them. They never set scaleSuit, so the suit comes from the last
					// non-wildcard card.
					if (ScoponePinelleGroup.IsPinella(currentCard.CardValue))
					{
						if (i<cardsList.Count-1)
							prevCardValue = ((Card)cardsList[i+1]).CardValue;
						else
							prevCardValue = CardValue.Undefined;
						this.pinelle.Add(currentCard, i, prevCardValue);
						pinellaUsed = true;
					}
					else
					{
						scaleSuit = currentCard.Suit;
					}
				}
				this.pinelle.SetSuit(scaleSuit);
				// pinellaDisplacement is still 0 here, so the position used is the one recorded by
				// the loop.
				pinellaValue = GetRealPinellaValue(cardsList);

				// Caso particolare in cui il dichiarante utilizza la pinella falsa per
				// disfarsene ed il due risiede all'interno della scala di gioco
				if (this.pinelle.GetPinelleNumber()==1 && this.pinellaUsed)
				{
					Card c=pinelle.GetRealPinella(false);
					if (c.CardValue==CardValue.Two && c.Suit==this.scaleSuit && GetRealPinellaValue(cardsList)==CardValue.Two)
					{
						pinellaUsed=false;
					}
				}
				pinellaDisplacement = 0;
			}
		}

		#region Internal use only
		/// <summary>
		/// Calcola il valore reale della pinella che si trova sulla scala di gioco.
		/// </summary>
		/// <param name="cardList">La lista delle carte che compone la scala di gioco.</param>
		/// <returns>Il valore reale della pinella sulla scala di gioco.</returns>
		private CardValue GetRealPinellaValue(ArrayList cardList)
		{
			CardValue cardValue;

			// Indexes into cardList must add pinellaDisplacement, because cards inserted before
			// the wildcard shift it to the right.
			int pinellaPosition = this.pinelle.GetRealPinellaPosition()+pinellaDisplacement;
			if (pinellaPosition == 0)
			{
				// A wildcard at index 0 takes the value one below the next card; this needs at
				// least two cards in the list.
				Card card = (Card)cardList[1];
				cardValue = card.CardValue - 1;
			}
			else
			{
				Card card = (Card)cardList[pinellaPosition-1];
				// Wraps the run so that King is followed by Ace and Ace by Two.
				if (card.CardValue==CardValue.King)
				{
					cardValue = CardValue.Ace;
				}
				else if (card.CardValue==CardValue.Ace)
				{
					cardValue = CardValue.Two;
				}
				else
				{
					cardValue = card.CardValue + 1;
				}
			}
			return cardValue;
		}
		#endregion

		#region Internal use only
		/// <summary>
		/// Restituisce il seme della scala di gioco.
		/// </summary>
		/// <returns>Il seme della scala di gioco.</returns>
		public Suit GetScaleSuit()
		{
			return this.scaleSuit;
		}
		#endregion

		#region Internal use only
		/// <summary>
		/// Imposta le pinelle nella mano in gioco e verifica se possono realmente essere aggiunte alla scala di gioco.
		/// Le pinelle si considerano come un tutt'uno, per tanto se in una delle carte che si sta cercando di aggiungere alla scala c'è una pinella, Ok le pinelle verranno meno.
		/// </summary>
		/// <param name="pinelleToAdd">Le pinelle nella mano di gioco.</param>
		/// <returns>True se le pinelle possono esser aggangiate alla scala, falso altrimenti.</returns>
		public bool SetPinelleToAdd(ScoponePinelleGroup pinelleToAdd)
		{
			bool insertionPossible = true;
			// At most two wildcards may be on the run and in the hand together.
			if (pinelleToAdd.GetPinelleNumber() + this.pinelle.GetPinelleNumber() > 2)
			{
				insertionPossible = false;
			}
			else
			{
				this.pinelleToAdd = pinelleToAdd;
				insertionPossible = pinelleToAdd.SetSuit(this.scaleSuit);
			}

			if (insertionPossible==true && this.pinelle.GetPinelleNumber()==1 && pinelleToAdd.GetPinelleNumber()==1)
			{
				Card pinella1 = pinelleToAdd.GetRealPinella(false);
				Card pinella2 = this.pinelle.GetRealPinella(false);

				if (pinella1.CardValue==CardValue.Two && pinella1.Suit==this.scaleSuit)
				{
					// switch due pinella
					int pinellaPosition = this.pinelle.GetRealPinellaPosition();
					// Swaps only when a Three follows the run's wildcard. The hand's Two then
					// takes the wildcard's slot and the displaced wildcard goes to the hand group.
					if ( pinellaPosition+1 < this.cardsList.Count && ((Card)cardsList[pinellaPosition+1]).CardValue == CardValue.Three)
					{
						cardsList[pinellaPosition] = pinella1;
						pinelleToAdd.SetRealPinella(pinella2);
						pinelleToAdd.SetSuit(this.scaleSuit);
						pinelle.SetRealPinella(pinella1);
						this.pinellaUsed=false;
					}
				}
				else if (pinella2.CardValue!=CardValue.Two || pinella2.Suit!=this.scaleSuit)
								insertionPossible = false;
			}

			if (!insertionPossible)
			{
				this.error = ErrorCode.TOO_MANY_PINELLE;
			}
			return insertionPossible;
		}
		#endregion

		#region Internal use only
		public ErrorCode GetErrorCode()
		{
			ErrorCode errorCode = ErrorCode.UNDEFINED;
			// Any recorded error is reported as INSERTION_NOT_POSSIBLE, and UNDEFINED is returned
			// only when nothing failed.
			if (this.error != ErrorCode.UNDEFINED)
				errorCode = ErrorCode.INSERTION_NOT_POSSIBLE;
			else
				errorCode = this.error;
			return errorCode;
		}
		#endregion

		#region Internal use only
		/// <summary>
		/// Restituisce il valore minimo della scala di gioco, il GetMinValue può esser utilizzato soltanto se nella scala di gioco non risiedono assi e pinelle false,
		/// un eventuale valore errato potrebbe esser usato per verifiche in seguito relative all'aggancio dell'asso.
		/// </summary>
		/// <returns>Il valore minimo della scala di gioco; se la prima carta è una pinella, il valore reale della pinella.</returns>
		public CardValue GetMinValue()
		{
			Card card = (Card)this.cardsList[0];
			CardValue cardValue = card.CardValue;
			if (ScoponePinelleGroup.IsPinella(cardValue))
			{
				cardValue = GetRealPinellaValue(this.cardsList);
			}
			return cardValue;
		}
		#endregion

		#region Internal use only
		/// <summary>
		/// Inserisce una carta nella scala di gioco.
		/// </summary>
		/// <param name="c">La carta da inserire.</param>
		/// <returns>True se è possibile inserire la carta nella scala di gioco, false altrimenti.</returns>
		public bool InsertInScale(Card c)
		{
			bool insertionPossible = true;
		
			// Caso in cui si tenta di aggangiare una carta in presenza di una pinella falsa
			// e nella mano di gioco ci sono le pinelle
			if (this.pinellaUsed == true)
			{
				// La carta da aggangiare si trova all'estremita della scala di gioco
				if (GetRealPinellaValue(this.cardsList) == c.CardValue)
				{
					// Replaces the wildcard with the natural card and sends the wildcard back to
					// the hand group.
					int pinellaPos = pinelle.GetRealPinellaPosition()+pinellaDisplacement;
					insertionPossible = pinelleToAdd.Add((Card)cardsList[pinellaPos]);
					// deletes only real pinella
					pinelle.DeleteRealPinella();
					pinellaUsed = false;
					// The result of the earlier Add is overwritten here, so only the SetSuit
					// outcome decides success.
					insertionPossible = this.pinelleToAdd.SetSuit(scaleSuit);
					cardsList[pinellaPos] = c;
				}
				else
				{
					// la pinella falsa non sarà utilizzata per aggangiare la scala.
					// Potrebbe verificarsi però una situazione inversa, dove avrebbe senso
					// utilizzare soltanto la pinella falsa e non la carta tal quale.
					insertionPossible = this.InsertInEndScale(c);
				}
			}
			else
			{
				insertionPossible = this.InsertInEndScale(c);
			}

			if (!insertionPossible)
			{
				this.error = ErrorCode.INSERTION_NOT_POSSIBLE;
			}
			return insertionPossible;		
		}
		#endregion

		#region Internal use only
		public ArrayList GetScale()
		{
			// Returns the live list, so changes made by the caller alter this run.
			return this.cardsList;
		}
		#endregion

		#region Internal use only
		/// <summary>
		/// Completa la scala di gioco aggiungendo le pinelle e l'asso (se presente) all'inizio e alla fine della stessa.
		/// Dettaglio: Tale metodo deve esser chiamato SOLO nel caso in cui il tre sia presente nella scala di gioco.
		/// </summary>
		/// <param name="aceCard">La carta avente valore l'asso.</param>
		/// <returns>True se la scala di gioco è stata completata con successo, false altrimenti.</returns>
		public bool CompleteScale(Card aceCard)
		{
			bool insertionPossible = true;
		
			if (this.pinelle != null && this.pinelleToAdd != null)
			{
				// Acts only when the run has fewer than two wildcards and the two groups hold more
				// than one in total.
				if (this.pinelle.GetPinelleNumber()+pinelleToAdd.GetPinelleNumber() > 1 &&
					this.pinelle.GetPinelleNumber() < 2)
				{
					if (pinelleToAdd.GetPinelleNumber()==2)
					{
						Card falsePinella = pinelleToAdd.GetFalsePinella();

						// With two wildcards in hand, a run starting at Three gets the false one
						// in front, and a run starting at Four gets both.
						if (((Card)cardsList[0]).CardValue==CardValue.Three)
						{
							// inserts falsePinella at beginning
							cardsList.Insert(0,falsePinella);
						}
						else if (this.pinelleToAdd.IsPinellaAvailable() && ((Card)cardsList[0]).CardValue==CardValue.Four)
						{
							// inserts falsePinella at beginning
							cardsList.Insert(0,pinelleToAdd.GetRealPinella(true));
							cardsList.Insert(0,falsePinella);
							pinellaUsed=true;
						}
						else
						{
							insertionPossible = false;
							this.error=ErrorCode.INSERTION_NOT_POSSIBLE;
						}
					}
					else
					{
						// if you have one pinella
						Card pinella = pinelleToAdd.GetRealPinella(false);

						// Con questo controllo accertiamo che l'utente non inserisca a scala
						// completa il due e la scala non finisca con l'asso.
						if (pinella.CardValue==CardValue.Two && pinella.Suit==this.scaleSuit)
						{
							if (((Card)cardsList[0]).CardValue==CardValue.Ace)
							{
								if (((Card)cardsList[1]).Suit!=this.scaleSuit || ((Card)cardsList[1]).CardValue!=CardValue.Two)
								{
									// move the second card to the end and put the pinella in its place
									this.cardsList.Insert(this.cardsList.Count, this.cardsList[1]);
									this.cardsList[1]=pinella;
								}
							}
							else if (ScoponePinelleGroup.IsPinella(((Card)this.cardsList[0]).CardValue) && ((Card)this.cardsList[1]).CardValue==CardValue.Three)
							{
								if (((Card)this.cardsList[0]).Suit==this.scaleSuit && ((Card)this.cardsList[0]).CardValue==CardValue.Two)
								{
									this.cardsList.Insert(0,this.pinelleToAdd.GetRealPinella(true));
								}
								else
								{
									// in questo caso il giocatore aveva utilizzato la pinella falsa per aggangiare il tre.
									this.cardsList.Insert(this.cardsList.Count, this.cardsList[0]);
									this.cardsList[0]=pinella;
								}
							}
							else if (((Card)this.cardsList[0]).CardValue==CardValue.Three ||
								ScoponePinelleGroup.IsPinella(((Card)this.cardsList[0]).CardValue) && this.GetRealPinellaValue(this.cardsList)==CardValue.Three)
							{
								// Caso in cui la scala risiede fra Ace e Four o fra Ace e King.
								// controlled by insertionPossible=AddAce(aceCard)
								this.cardsList.Insert(0,this.pinelleToAdd.GetRealPinella(true));
							}
							else
							{
								insertionPossible = false;
								error=ErrorCode.INSERTION_NOT_POSSIBLE;
							}
						}
						else
						{
							Card pinella2 = pinelle.GetRealPinella(false);

							// caso in cui il dichiarante possiede una pinella falsa
							// e sulla mano di gioco c'è il due di denari
							if (pinella2.CardValue==CardValue.Two && pinella2.Suit==this.scaleSuit)
							{
								// check if pinella false can be used
								insertionPossible = CheckFalsePinellaCondition();
							}
							else
							{
								insertionPossible = false;
								this.error=ErrorCode.INSERTION_NOT_POSSIBLE;
							}
						}
					}
				}
			}
			else
			{
				insertionPossible = false;
				this.error=ErrorCode.INSERTION_NOT_POSSIBLE;
			}

			// A secondo di alcune condizioni che si sono verificate il giocatore potrebbe aver
			// concluso la scala di gioco nel migliore dei modi possibili e deve tirare l'asso, in tal caso
			// deve esser chiamato l'ultimo metodo con la carta aceCard .
			if (aceCard != null)
			{
				if (insertionPossible)
				{
					insertionPossible = AddAce(aceCard);
				}
			}

			// se la mano di gioco ancora detiene pinelle vengono aggregate alla scala di gioco
			// in particolari punti individuati da AddLastPinella.
			if (insertionPossible)
			{
				// Any wildcard left in hand goes to the end if the run starts with Ace, otherwise
				// to the front.
				AddLastPinella();
			}
			else
			{
				this.error=ErrorCode.INSERTION_NOT_POSSIBLE;
			}
			return insertionPossible;		
		}
		#endregion

		#region Internal use only
		private bool CheckFalsePinellaCondition()
		{
			bool falsePinellaConditionMet = false;

			Card currentCard = new Card();
			Card nextCard = new Card();

			// se il dichiarante possiede una pinella falsa ed ha in mano il due di denaro
			// possiamo provare ad utilizzare la pinella falsa per aggangiare la scala di gioco,
			// l'asso e il tre sono le uniche carte avente ruolo nella verifica di gioco.
			for (int i=0; i<this.cardsList.Count; i++)
			{
				currentCard = (Card)cardsList[i];
				// Each match overwrites the flag, so only the last Ace or Three found in the list
				// decides the result.
				if (currentCard.CardValue == CardValue.Ace && i+1 < this.cardsList.Count)
				{
					nextCard = (Card)this.cardsList[i+1];
					falsePinellaConditionMet = (nextCard.CardValue==CardValue.Two && nextCard.Suit==this.scaleSuit);
				}
				else if (currentCard.CardValue == CardValue.Three && i > 0)
				{
					nextCard = (Card)this.cardsList[i-1];
					falsePinellaConditionMet = (nextCard.CardValue==CardValue.Two && nextCard.Suit==this.scaleSuit);
				}
			}
			return falsePinellaConditionMet;
		}
		#endregion

		#region Internal use only
		/// <summary>
		/// Aggrega l'asso alla scala di gioco.
		/// </summary>
		/// <param name="aceCard">L'asso.</param>
		/// <returns>True se l'asso puo' essere tirato, false altrimenti.</returns>
		private bool AddAce(Card aceCard)
		{
			bool insertionPossible = false;
			
			// ===========================================================
			// START Verifica se è possibile tirare un asso

			// Dal tre abbiamo 3 casi in cui è possibile aggangiare l'asso:
			// - Ace Four
			// - Ace Four <NO TRE NERO/ROSSO> Tre
			// - Ace King
			// Stesso discorso dovuto all'utilizzo della pinella falsa con l'asso
			// Dal re abbiamo 3 casi:
			// - queen King Ace
			// - queen <NO DUE NERO/ROSSO + TRE NERO/ROSSO> Ace King
			// - King Ace
			// Analogamente alla pinella falsa utilizzata dal dichiarante (due di denari)
			// possiamo aver le stesse regole seguite per il tre.

			// Caso in cui il dichiarante ha completato una scala del tipo
			// Tre Quattro Cinque Sei Sette o Ace King.
			// l'Asso deve esser inserito all'inizio della scala.
			if (((Card)this.cardsList[0]).CardValue==CardValue.Ace)
			{
				// l'asso è già presente nella scala
				insertionPossible = false;
				error=ErrorCode.ACE_ALREADY_PRESENT;
			}
			else if (((Card)this.cardsList[cardsList.Count-1]).CardValue==CardValue.Ace)
			{
				// l'asso è già presente nella scala
				insertionPossible = false;
				error=ErrorCode.ACE_ALREADY_PRESENT;
			}
			else if (((Card)this.cardsList[0]).CardValue==CardValue.Three &&
						this.pinelleToAdd.IsPinellaAvailable())
			{
				this.cardsList.Insert(0,this.pinelleToAdd.GetRealPinella(true));
				this.cardsList.Insert(0,aceCard);
				insertionPossible = true;
			}
			// Ace Pinella Three
			// or
			// Ace Pinella Pinella Four
			else if ((ScoponePinelleGroup.IsPinella(((Card)this.cardsList[0]).CardValue) &&
				((Card)this.cardsList[1]).CardValue == CardValue.Three) ||
				(ScoponePinelleGroup.IsPinella(((Card)cardsList[0]).CardValue) &&
				ScoponePinelleGroup.IsPinella(((Card)cardsList[1]).CardValue) &&
				((Card)cardsList[2]).CardValue == CardValue.Four))
			{
				this.cardsList.Insert(0,aceCard);
				insertionPossible = true;
			}
			// Pinella Two Three
			else if (ScoponePinelleGroup.IsPinella(((Card)this.cardsList[0]).CardValue) &&
					((Card)this.cardsList[1]).CardValue==CardValue.Two &&
					((Card)this.cardsList[2]).CardValue==CardValue.Three)
			{
				// Pinella, Two, Three: the wildcard moves to the end and the Ace takes its place
				// at the front.
				Card first = (Card)this.cardsList[0];
				this.cardsList.Insert(this.cardsList.Count, first);
				this.cardsList[0] = aceCard;
				insertionPossible = true;
			}
			// Due King Ace
			else if (((Card)cardsList[cardsList.Count-1]).CardValue==CardValue.King)
			{
				cardsList.Insert(this.cardsList.Count, aceCard);
				insertionPossible = true;
			}
			// Due Pinella King Ace
			else if (((Card)cardsList[cardsList.Count-1]).CardValue==CardValue.Queen &&
						this.pinelleToAdd.IsPinellaAvailable() == true)
			{
				cardsList.Insert(this.cardsList.Count, pinelleToAdd.GetRealPinella(true));
				cardsList.Insert(this.cardsList.Count, aceCard);
				insertionPossible = true;
			}
			// King Pinella Ace
			else if (((Card)this.cardsList[cardsList.Count-1]).CardValue==CardValue.Queen &&
						ScoponePinelleGroup.IsPinella(((Card)cardsList[0]).CardValue))
			{
				Card extremePinellaConfig = (Card)this.cardsList[0];
				// Moves the leading wildcard to the end to fill the King slot after a Queen, then
				// adds the Ace.
				cardsList.Remove(extremePinellaConfig);
				cardsList.Insert(this.cardsList.Count, extremePinellaConfig);
				cardsList.Insert(this.cardsList.Count, aceCard);
				insertionPossible = true;
			}
			// END Verifica se è possibile tirare un asso
			// ===========================================================
			return insertionPossible;
		}
		#endregion

		private void AddLastPinella()
		{
			// Questo controllo sarà verificato sempre eccetto il caso in cui il dichiarante abbia
			// completato la scala di gioco e non detiene più pinelle nella mano di gioco.
			if (this.pinelleToAdd.IsPinellaAvailable())
			{
				if (((Card)cardsList[0]).CardValue==CardValue.Ace)
				{
					cardsList.Insert(cardsList.Count, this.pinelleToAdd.GetRealPinella(true));
				}
				else
				{
					this.cardsList.Insert(0, this.pinelleToAdd.GetRealPinella(true));
				}
			}
		}

		#region Internal use only
		/// <summary>
		/// Sequenza di istruzioni per inserire la carta c in una delle estremità della scala di gioco
		/// </summary>
		private bool InsertInEndScale(Card c)
		{
			bool insertionPossible = false;

			// Tries the low end first and uses the high end only if that fails.
			insertionPossible = InsertInPosition(c, 0, -1);
			if (!insertionPossible)
				insertionPossible = InsertInPosition(c, this.cardsList.Count-1, 1);

			return insertionPossible;
		}

		/// <summary>
		/// Esegue l'agancio
		/// position = posizione o posizione dello scarto nel caso in cui venga disteso il due,
		/// order = ordine, -1 o 1, 
		/// c = la carta da inserire, 
		/// return = true se eseguito con successo false altrimenti.
		/// </summary>
		private bool InsertInPosition(Card c, int position, int order)
		{
			bool insertionPossible = true;
			CardValue currentCardValue = ((Card)cardsList[position]).CardValue;
			// Only the run's wildcard takes its represented value; any other wildcard counts by
			// face value.
			if (ScoponePinelleGroup.IsPinella(currentCardValue) &&
				position==(pinelle.GetRealPinellaPosition()+pinellaDisplacement))
			{
				currentCardValue = GetRealPinellaValue(this.cardsList);
			}

			// Questa condizione verifica, se siamo in presenza di due carte, anche se in posizioni diverse
			// ovviamente, aventi lo stesso valore.
			// Es. 3 Quattro 5 6 7   e   3 atterra col tre di picche e in mano ha il tre di denari.
			if (currentCardValue == c.CardValue)
			{
				insertionPossible = false;
			}
			else
			{
				// 2 == pinella
				int distance = PerformValueDistance(c.CardValue, currentCardValue, order);
				if (distance == 1)
				{
					if (order == 1)
					{
						cardsList.Insert(position+1, c);
					}
					else
					{
						cardsList.Insert(position, c);
					}
					// An insert at or before the wildcard shifts its index, so the offset grows to
					// keep it in place.
					if ((order == 1 ? position+1 : position) <= pinelle.GetRealPinellaPosition()+pinellaDisplacement)
					{
						pinellaDisplacement++;
					}
				}
				else if (distance == 2 && pinelleToAdd.IsPinellaAvailable() && !pinellaUsed)
				{
					Card currentPinella = pinelleToAdd.GetRealPinella(true);
					insertionPossible = pinelle.Add(currentPinella);
					// Only the SetSuit result is kept; the result of Add is discarded.
					insertionPossible = pinelle.SetSuit(this.scaleSuit);
					pinelleToAdd.DeleteRealPinella();
					pinellaUsed = true;
					if (order == 1)
					{
						this.cardsList.Insert(position+1, currentPinella);
						this.cardsList.Insert(position+2, c);
						pinellaDisplacement = 0;
						pinelle.SetRealPinellaPosition(position+1);
					}
					else
					{
						this.cardsList.Insert(position, currentPinella);
						// Both inserts use the same index, so c ends up in front of the wildcard.
						this.cardsList.Insert(position , c);
						pinelle.SetRealPinellaPosition(position+1-pinellaDisplacement);
					}
				}
				else if (distance == 2 && VerifyExtremePinellaExchange() && order>0)
				{
					// Moves the leading wildcard to the far end to bridge a gap of 2 there; this
					// runs only for order > 0.
					Card temp = (Card)cardsList[0];
					bool realPinellaMoved = (pinelle.GetRealPinellaPosition()+pinellaDisplacement == 0);
					cardsList.Remove(temp);
					cardsList.Insert(position, temp);
					cardsList.Insert(position+1, c);
					if (realPinellaMoved)
					{
						pinelle.SetRealPinellaPosition(position-pinellaDisplacement);
					}
					else if (position>=pinelle.GetRealPinellaPosition()+pinellaDisplacement)
					{
						pinellaDisplacement--;
					}
				}
				else
				{
					insertionPossible = false;
				}
			}
			return insertionPossible;
		}
		#endregion

		#region Internal use only
		/// <summary>
		/// Verifica se possibile scambiare i valori iniziali della scala di gioco.
		/// Caso Particolare:
		/// Scala con al primo posto una pinella e la pinella piu' vicina o una pinella falsa, effettuare lo scambio tra le carte serve soltanto nel caso in cui la pinella non sia il due od il tre di denaro.
		/// </summary>
		/// <returns>True se possibile procedere con exchanges (scambi), false altrimenti.</returns>
		private bool VerifyExtremePinellaExchange()
		{
			bool exchangePossible = false;

			Card firstCard = (Card)cardsList[0];
			if (ScoponePinelleGroup.IsPinella(firstCard.CardValue))
			{
				// Scala Con più pinelle scala (2)+pinella falsa oppure (2)+(2)
				if (this.pinelle.GetPinelleNumber()>1)
				{
					// Nel caso in cui la scala di gioco contenga (Due + Pinella Falsa), effettuiamo lo scambio.
					if (firstCard.CardValue==CardValue.Two && firstCard.Suit==this.scaleSuit)
					{
						if(((Card)cardsList[1]).CardValue!=CardValue.Three)
						{
							// Scala Con Pinella Due O (Pinella Pinella Falsa)
							if (ScoponePinelleGroup.IsPinella(((Card)cardsList[1]).CardValue) && ((Card)cardsList[2]).CardValue==CardValue.Four)
							{
								exchangePossible = false;
							}
							else
							{
								exchangePossible = true;
							}
						}
					}
						// Nel caso in cui la scala di gioco inizi con la pinella vera (2) e si aggancino
						// altre pinelle false, effettuiamo lo scambio. Tranne il caso in cui ci siano due false pinelle.
					else
					{
						exchangePossible = true;
					}
				}
					// Scala Con una pinella 
				else
				{
					exchangePossible = true;
				}
			}
			return exchangePossible;
		}
		#endregion

		#region Internal use only
		/// <summary>
		/// Calcola la distanza fra i due valori.
		/// </summary>
		/// <param name="c">Il primo valore.</param>
		/// <param name="currentCardValue">Il secondo valore.</param>
		/// <param name="order">L'ordine preso in esame (+1,-1).</param>
		/// <returns>La distanza fra i due valori nell'ordine preso in esame.</returns>
		private int PerformValueDistance(CardValue c, CardValue currentCardValue, int order)
		{
			int distance = 0;
			if (order == -1)
			{
				// Special Case: cards are on an infinite wheel (Asso [...] Due AND Due [...] Asso)
				if (currentCardValue == CardValue.Ace && c == CardValue.King)
				{
					// At the front, King before Ace counts as 13, not 1, so this pairing is never
					// adjacent.
					distance = 13;
				}
				else
				{
					distance = ((int)c - (int)currentCardValue) * order;
				}
			}
			else
			{
				// Nothing wraps at the back, so Ace after King gives 1 - 13, which is negative.
				distance = ((int)c - (int)currentCardValue) * order;
			}
			return distance;
		}
		#endregion
	}
}
