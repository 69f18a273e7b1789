using System;
using System.Collections;
using Ixlarix.GameManagement.Types;

namespace Ixlarix.GameManagement.Tressette.RuleEngine
{
	/// <summary>
	/// The Tris concrete central composite.
	/// 
	/// Gli oggetti di questa classe gestiscono ogni aspetto logico
	/// del tris: scala, inserimenti, doppie pinelle, ecc.
	/// </summary>
	internal class TressetteScale
	{
		/// <summary>
		/// Rappresenta la lista delle carte appartenenti al tris.
		/// </summary>
		ArrayList cardsList; // contiene le carte che compongono la scala

		/// <summary>
		/// Il seme della scala.
		/// </summary>
		Suit scaleSuit;

		TressettePinelleGroup pinelle; // rappresenta la pinella della scala stessa
		TressettePinelleGroup pinelleToAdd; // rappresenta le pinelle presenti nella scala da andare a completare
		CardValue pinellaValue; // il valore corretto della pinella, a seconda di come essa si trova nella scala

		bool pinellaUsed; // indica se il 4 o il 2 pinella sono usati, e quindi se e' disponibile la pinella

		ErrorCode error;
		int pinellaDisplacement;

		/// <summary>
		/// Il costruttore della scala. Fa uso dei services forniti
		/// in modo da poter gestire composite e non le singole carte.
		/// </summary>
		/// <param name="originalCardSet">La carta di partenza nell'ingresso di una scala.</param>
		public TressetteScale(CardSet originalCardSet)
		{
            error = ErrorCode.UNDEFINED;

			pinelle = new TressettePinelleGroup();

			cardsList = new ArrayList();

			// The run keeps its own list, so later inserts change cardsList and leave the card
			// set's list as it was.
			foreach(Card c in originalCardSet.ListOfPlayingCards)
			{
				cardsList.Add(c);
			}

			pinellaUsed = false;

			CardValue nextCardValue = CardValue.Undefined;

			// adesso vediamo se l'oggetto scala (e' un oggetto che rappresenta l'intero tris) contiene delle pinelle
			// e se, per caso, sono in numero maggiore a due.

			int i;
			Card c2;

			// il primo ciclo lo utilizzo per individuare le pinelle e per costruire un oggetto raggruppamento di
			// pinelle.
			for(i=0;i<cardsList.Count;i++)
			{
				c2 = (Card)cardsList[i];

				// se la carta corrente e' una pinella, allora rappresento con TressettePinelleGroup il fatto che
				// esistono una o piu' pinelle.

				if(TressettePinelleGroup.IsPinella(c2.CardValue)) // se e' una carta di tipo pinella, allora fanne il JUMP e cerca di capire di che pinella si tratta
				{
					if(i<cardsList.Count-1)
					{
						// mi segno il valore numerico della carta successiva alla carta corrente
						nextCardValue = ((Card)cardsList[i+1]).CardValue;
					}
					else
					{
						nextCardValue = CardValue.Undefined;
					}

					// The pinella is recorded with its index and with the value of the card after
					// it, which is Undefined when it is the last card.
					pinelle.Add(c2, i, nextCardValue);
					pinellaUsed = true;
				}
				else
				{
                    // The suit is taken from the natural cards; the last one scanned sets it.
                    scaleSuit = c2.Suit;
				}
			}

            pinelle.SetSuit(scaleSuit);
			pinellaValue = GetRealPinellaValue(cardsList); // mi restituisce il valore della pinella basato sulla sua posizione SE eistono pinelle. Vedi il metodo piu' in basso.

			if(pinelle.GetPinelleNumber() == 1 && pinellaUsed)
			{
				Card x = pinelle.GetRealPinella(false);

				// A lone Two of the run's own suit that sits exactly where the run needs a Two is
				// played as a natural card, so no pinella is available to swap.
				if(x.CardValue == CardValue.Two && x.Suit==scaleSuit && GetRealPinellaValue(cardsList) == CardValue.Two)
				{
					this.pinellaUsed = false;
				}

			}

			// Displacement starts at zero because the stored pinella positions match the list as
			// it was just built.
			this.pinellaDisplacement = 0;
		} // end costruttore TressetteScale


		/// <summary>
		/// Il metodo calcola il valore della pinella
		/// a seconda della posizione che occupa nella scala.
		/// </summary>
		/// <param name="cardList">Lista delle carte presenti nella scala.</param>
		/// <returns>CardValue Il valore della pinella a seconda della sua posizione occupata nella scala.</returns>
		private CardValue GetRealPinellaValue(ArrayList cardList)
		{
			CardValue realPinellaValue = CardValue.Undefined;

			// riporoto la posizione della pinella all'interno della scala.
			int pinellaPosition = pinelle.GetRealPinellaPosition() + pinellaDisplacement;

			// se la pinella e' la prima carta della scala, il suo valore
			// e' quello della carta successiva meno uno
			if(pinellaPosition == 0)
			{
				// With the pinella first, its value is the next card's value minus one, so pinella
				// then 5 stands for 4. This needs at least two cards in the run.
				Card c = (Card)cardList[1];

				// poichè sono sicuro che il primo elemento della scala e' una pinella, e'
				// sensato chiedere semplicemente a quella successiva il suo valore
				// e ricavando cosi' il valore necessario per la pinella.
				realPinellaValue = (CardValue)c.CardValue - 1;
			}
			else
			{
				// altrimenti, mi basta estrarre la carta precedente alla mia
				// pinella per ricavarne il suo valore corretto

				Card c = (Card)cardList[pinellaPosition-1];

				// nel caso di carte alla fine della scala.
				if(c.CardValue == CardValue.King)
				{
					// The Ace counts as high after a King, and a card after an Ace counts as Two.
					realPinellaValue = CardValue.Ace;
				}
				else if(c.CardValue == CardValue.Ace)
				{
					realPinellaValue = CardValue.Two;
				}
				else
				{
					realPinellaValue = c.CardValue + 1;
				}
			} // end se la pinella non e' la prima carta

			return realPinellaValue;
		} // end GetRealPinellaValue.

		public Suit GetScaleSuit()
		{
			return this.scaleSuit; // return the scale suit
		}

		/// <summary>
		/// Metodo per stabilire le pinelle da utilizzare
		/// per il completamento della scala.
		/// </summary>
		/// <param name="pinelleToAdd">Il gruppo di pinelle lavorate da TressettePinelleGroup.</param>
		/// <returns>bool se l'inserimento delle pinelle e' andato a buon fine.</returns>
		public bool SetPinelleToAdd(TressettePinelleGroup pinelleToAdd)
		{
            bool blnRetVal = true;
			// per prima cosa faccio una verifica, se la quantita' delle pinelle da inserire
			// e' maggiore di 2 non possiamo accettare l'inserimento
			if(pinelleToAdd.GetPinelleNumber() + pinelle.GetPinelleNumber() > 2)
			{
                blnRetVal = false;
			}
			else
			{
				this.pinelleToAdd = pinelleToAdd; // se e' accettabile l'inserimento, allora segna le pinelle ditte come pinelle da aggiungere
                blnRetVal = pinelleToAdd.SetSuit(this.scaleSuit);
			}

            // se la pinella da aggiungere e' il 2 del seme della scala e nella scala
            // la pinella precede un 3, le due pinelle vengono scambiate.
            if (blnRetVal && pinelle.GetPinelleNumber() == 1 && pinelleToAdd.GetPinelleNumber() == 1)
            {
                Card cTemp = pinelleToAdd.GetRealPinella(false);
                Card cTemp2 = pinelle.GetRealPinella(false);

                // If the added pinella is the natural Two of the suit and the run's pinella sits
                // right before a 3, the Two takes that slot. The displaced pinella then becomes
                // the one still to add.
                if (cTemp.CardValue == CardValue.Two && cTemp.Suit == this.scaleSuit)
                {
                    int pinellePosition = pinelle.GetRealPinellaPosition();

                    if (pinellePosition + 1 < this.cardsList.Count &&
                        ((Card)this.cardsList[pinellePosition + 1]).CardValue == CardValue.Three)
                    {
                        this.cardsList[pinellePosition] = cTemp;
                        pinelleToAdd.SetRealPinella(cTemp2);
                        pinelleToAdd.SetSuit(this.scaleSuit);
                        
                        pinelle.SetRealPinella(cTemp);
                        pinellaUsed = false;
                    }
                }
                else if (cTemp2.CardValue != CardValue.Two || cTemp2.Suit != this.scaleSuit)
                {
                    blnRetVal = false;
                }
            }

            if (!blnRetVal)
            {
                this.error = ErrorCode.TOO_MANY_PINELLE;
            }

            return blnRetVal;
		} // end SetPinelleToAdd

		public ErrorCode GetErrorCode()
		{
			ErrorCode err = ErrorCode.UNDEFINED;

			if(this.error != ErrorCode.UNDEFINED)
			{
				err = ErrorCode.INSERTION_NOT_POSSIBLE;
			}
			else
			{
				err = this.error;
			}

			return err;
		}

		public CardValue GetMinValue()
		{
			// The first card is the lowest card of the run. When it is a pinella, the value it
			// stands for is returned instead.
			Card c = (Card)cardsList[0];
			CardValue CardValue = c.CardValue;

			if(TressettePinelleGroup.IsPinella(CardValue))
			{
				CardValue = GetRealPinellaValue(cardsList); // mi restituisce il valore della pinella a seconda della sua posizione nella scala.
			}

			return CardValue; // ritorniamo il valore minimo della scala
		} // end GetMinValue

		/// <summary>
		/// Il metodo di inserimento dinamico nella scala.
		/// </summary>
		/// <param name="c">Carta da inserire.</param>
		/// <returns>Tro se l'inserimento e' andato a buon fine.</returns>
		public bool InsertInScale(Card c)
		{
			bool status = true;

			// quando la pinella e' presente all'interno della scala come 2, allora attendiamo
			// dal giocatore un 4, nel caso in cui non sia presente. Viceversa, quando la pinella
			// e' presente all'interno della scala come 4, allora attendiamo dal giocatore un 2, nel caso in cui non sia presente.

			if(this.pinellaUsed)
			{
				// The player supplies the exact card that the pinella stands in for. That card
				// takes the pinella's slot, and the pinella goes into pinelleToAdd.
				if(this.GetRealPinellaValue(cardsList) == c.CardValue)
				{
					// recupero la pinella nella propria forma naturale.
					int pinellaPositionInScale = pinelle.GetRealPinellaPosition() + pinellaDisplacement;
					// aggiungiamo la pinella alla nostra struttura per il calcolo dei punti

					status = pinelleToAdd.Add((Card)cardsList[pinellaPositionInScale]);

					// e serve a setuppare le pinelle che abbiamo per le scale successive
					this.pinelle.DeleteRealPinella();

					// blocca la possibilita il piacere di effettuare altri tentativi inerenti alla pinella kin
					this.pinellaUsed = false;

					status = pinelleToAdd.SetSuit(this.scaleSuit);

					// andiamo a sostituire la pinella con la carta che abbiamo ricevuto, perche' ovviamente
					// il giocatore potrebbe andare ad inserire una 2 e ad appropriarsi, quindi, della pinella intera.

					this.cardsList[pinellaPositionInScale] = c;
				}
				else
				{
					status = this.InsertInEndScale(c);
				}
			}
			else
			{
				status = this.InsertInEndScale(c);
			}

			if(!status)
            {
                this.error = ErrorCode.INSERTION_NOT_POSSIBLE;
            }

			return status;
		} // end InsertInScale

		/// <summary>
		/// Restituisce l'intera scala.
		/// </summary>
		/// <returns>ArrayList La collezione delle carte presenti nella scala.</returns>
		public ArrayList GetScale()
		{
			return this.cardsList;
		} // end GetScale

		/// <summary>
		/// Questo metodo lavora su scale certe.
		/// Abbiamo visto nella composizione delle scale
		/// dal punto di vista della struttura dati che
		/// le scale sono un qualcosa che ha numero e colore fisso.
		/// </summary>
		/// <returns>bool se l'inserimento e' andato a buon fine.</returns>
		public bool CompleteScale(Card aceCard)
		{
			bool status = true;

			if(this.pinelle != null && this.pinelleToAdd != null)
			{
				if(this.pinelle.GetPinelleNumber() + this.pinelleToAdd.GetPinelleNumber() > 1 &&
					this.pinelle.GetPinelleNumber() < 2)
				{
					// aggiungi la pinella nella scala,
					// ricordando:
					// che ne esiste solo una,
					// che sono tutte dello stesso colore.

					if(this.pinelleToAdd.GetPinelleNumber() == 2)
					{
						// questo oggetto contiene le pinelle false.
						Card c = this.pinelleToAdd.GetFalsePinella();

						// With two pinelle to add, a leading 3 takes one pinella as the 2. A
						// leading 4 takes the real pinella as 3 and the other pinella in front of
						// it as 2.
						if(((Card)cardsList[0]).CardValue == CardValue.Three)
						{
							this.cardsList.Insert(0, c);
						}
						else if(this.pinelleToAdd.IsPinellaAvailable() &&
								((Card)cardsList[0]).CardValue == CardValue.Four)
						{
							this.cardsList.Insert(0, this.pinelleToAdd.GetRealPinella(true));
							this.cardsList.Insert(0, c);
							this.pinellaUsed = true;
						}
						else
						{
							status = false;
                            this.error = ErrorCode.INSERTION_NOT_POSSIBLE;
						}
					}
                    else // pinella reale (o 2 o 4, vedi sotto)
					{
						Card c = this.pinelleToAdd.GetRealPinella(false);

                        // nel caso di 2 pinella reale
						if(c.CardValue == CardValue.Two && c.Suit == scaleSuit)
						{
							// se la prima carta della scala e' un asso di denari, teoricamente non potremo
							// inserire la pinella perche' la scala sarebbe una scala dall'asso al due, quindi
							// dobbiamo spostare l'asso di denari alla fine della scala per salvare la possibilita'
							// di usare la pinella come 2 (non avrebbe senso spostarla alla fine, ma come possiamo
							// creare una nuova carta o contenitore per inserire la nostra pinella?
							if(((Card)cardsList[0]).CardValue == CardValue.Ace)
							{
                                // An Ace leading the run keeps its place, and the natural Two is
                                // slipped in after it. The card that held slot 1 is moved to the
                                // end, unless it is already the natural Two.
                                if(((Card)cardsList[1]).Suit != this.scaleSuit || ((Card)cardsList[1]).CardValue != CardValue.Two)
                                {
                                    cardsList.Insert(cardsList.Count, cardsList[1]);
                                    cardsList[1] = c;
                                }
							}
							// viceversa, se la prima carta della scala e' una pinella, significa
							// che c'e' un 3 e noi stiamo avendo a che fare con la scala
							// presentata nella forma di 2 4 5 6 7
							else if(TressettePinelleGroup.IsPinella(((Card)cardsList[0]).CardValue) &&
                                ((Card)cardsList[1]).CardValue == CardValue.Three)
							{
                                // The natural Two already leads the run, so the pinella taken from
                                // the group goes in front of it.
                                if (((Card)cardsList[0]).Suit == scaleSuit && ((Card)cardsList[0]).CardValue == CardValue.Two)
                                {
                                    cardsList.Insert(0, this.pinelleToAdd.GetRealPinella(true));
                                }
                                else
                                {
                                    // The leading pinella is moved to the end, and the natural Two
                                    // takes its place before the 3.
                                    cardsList.Insert(cardsList.Count, cardsList[0]);
                                    cardsList[0] = c;
                                }
							}
							else if(((Card)cardsList[0]).CardValue == CardValue.Three ||
                                (
                                (TressettePinelleGroup.IsPinella(((Card)cardsList[0]).CardValue))
                                &&
                                (GetRealPinellaValue(cardsList) == CardValue.Three)
                                ))
							{
                                cardsList.Insert(0, this.pinelleToAdd.GetRealPinella(true));
							}
							else
							{
								status = false;
                                this.error = ErrorCode.INSERTION_NOT_POSSIBLE;
							}
						}
                        // nel caso di 4 pinella reale
						else
						{
							// A real 4 pinella can be added only when the pinella already in the
							// run is the natural Two of the suit.
							Card c2 = this.pinelle.GetRealPinella(false);

							if(c2.CardValue == CardValue.Two && c2.Suit == scaleSuit) // il valore e' 2, il che significa che nella scala e' presente il 4 pinella.
							{
                                status = this.CheckFalsePinellaCondition();
							}
							else
							{
								status = false;
                                this.error = ErrorCode.INSERTION_NOT_POSSIBLE;
							}

						} // end nel caso di 4 pinella reale

					} // end nel caso sia di 2 che di 4 pinella reale
				}
			}
			else
			{
				status = false;
                this.error = ErrorCode.INSERTION_NOT_POSSIBLE;
			}

			// The ace is handled only after the pinelle are placed, because AddAce reads the first
			// and last cards that result.
			if(aceCard != null)
			{
				if(status)
				{
					status = this.AddAce(aceCard);
				}
			}

			if(status)
			{
				AddLastPinella();
			}
            else
            {
                this.error = ErrorCode.INSERTION_NOT_POSSIBLE;
            }

			return status;
		} // end:CompleteScale

        /// <summary>
        /// Il metodo verifica se con gli inserimenti possibili 
        /// si ha a dover inserire, di fatto, un duo di pinelle nella scala.
        /// </summary>
        /// <returns>bool se sono presenti due pinelle nella scala o meno.</returns>
        private bool CheckFalsePinellaCondition()
        {
            bool cfp = false;
            Card c;
            Card c2;

            for (int i = 0; i < cardsList.Count; i++)
            {
                c = (Card)cardsList[i];

                // cfp is overwritten at each Ace or 3, so the result reflects the last such card
                // in the list.
                if (c.CardValue == CardValue.Ace && i + 1 < cardsList.Count)
                {
                    c2 = (Card)cardsList[i + 1];
                    cfp = c2.CardValue == CardValue.Two && c2.Suit == scaleSuit;
                }
                else if (c.CardValue == CardValue.Three && i > 0)
                {
                    c2 = (Card)cardsList[i - 1];
                    cfp = c2.CardValue == CardValue.Two && c2.Suit == scaleSuit;
                }
            } // end for

            return cfp;
        } // end CheckFalsePinellaCondition

        /// <summary>
        /// Aggiunge l'asso alla scala.
        /// </summary>
        /// <param name="aceCard">L'asso considerato.</param>
        /// <returns>bool true se l'operazione e' andata a buon fine, altrimenti false.</returns>
        private bool AddAce(Card aceCard)
		{
            bool status = false;

			// An Ace already at either end means the run cannot take another, and the error is
			// reported as ACE_ALREADY_PRESENT.
			if(((Card)cardsList[0]).CardValue != CardValue.Ace &&
				((Card)cardsList[cardsList.Count-1]).CardValue != CardValue.Ace)
			{
				// Before a leading 3, the available pinella becomes the 2, and the Ace goes in
				// front of it.
				if(((Card)cardsList[0]).CardValue == CardValue.Three &&
					pinelleToAdd.IsPinellaAvailable())
				{
					cardsList.Insert(0, this.pinelleToAdd.GetRealPinella(true));
					cardsList.Insert(0, aceCard);
                    status = true;
				}
				else
				{
					if(TressettePinelleGroup.IsPinella(((Card)cardsList[0]).CardValue))
					{
						// A leading pinella that stands for 2 (before a 3, or before another
						// pinella and a 4) lets the Ace go first. These checks read indices 1 and
						// 2, so the run must hold at least three cards.
						if(((Card)cardsList[1]).CardValue == CardValue.Three ||
							(TressettePinelleGroup.IsPinella(((Card)cardsList[1]).CardValue) &&
							((Card)cardsList[2]).CardValue == CardValue.Four))
						{
                            cardsList.Insert(0, aceCard);
                            status = true;
						}
					} // end verifica pinella come prima carta

					if(!status)
					{
						// A pinella leading a natural 2 and 3 is not needed at the front, so it
						// moves to the end and the Ace takes index 0.
						if(TressettePinelleGroup.IsPinella(((Card)cardsList[0]).CardValue) &&
							((Card)cardsList[1]).CardValue == CardValue.Two &&
							((Card)cardsList[2]).CardValue == CardValue.Three)
						{
							Card c = (Card)cardsList[0];
							cardsList.Insert(cardsList.Count, c);
							cardsList[0] = aceCard;
	                        status = true;
						}
						else if(((Card)cardsList[cardsList.Count-1]).CardValue == CardValue.King)
						{
							cardsList.Insert(cardsList.Count, aceCard);
	                        status = true;
						}
						else if(((Card)cardsList[cardsList.Count-1]).CardValue == CardValue.Queen &&
							this.pinelleToAdd.IsPinellaAvailable())
						{
							cardsList.Insert(cardsList.Count, this.pinelleToAdd.GetRealPinella(true));
							cardsList.Insert(cardsList.Count, aceCard);
	                        status = true;
						}
						else if(((Card)cardsList[cardsList.Count-1]).CardValue == CardValue.Queen &&
							TressettePinelleGroup.IsPinella(((Card)cardsList[0]).CardValue))
						{
							// With no pinella to add, the run's own leading pinella moves to the
							// end to act as King before the high Ace.
							Card c = (Card)cardsList[0];
							cardsList.Remove(c);
							cardsList.Insert(cardsList.Count,c);
							cardsList.Insert(cardsList.Count, aceCard);
	                        status = true;
						} // end se scala finisce con la donna
					}
				} // end se non va bene per inserimento come 2 pinella sulla 3
			}
			else
			{
				status = false;
                this.error = ErrorCode.ACE_ALREADY_PRESENT;
			}

			return status;
		} // end AddAce

		/// <summary>
		/// Il metodo consente di aggiungere la pinella alla fine della scala.
		/// </summary>
		private void AddLastPinella()
		{
			// Nothing can go below an Ace, so the leftover pinella is placed at the end of a run
			// that starts with one. Otherwise it goes in front.
			if(this.pinelleToAdd.IsPinellaAvailable())
			{
				if(((Card)cardsList[0]).CardValue == CardValue.Ace)
				{
					// aggiunta in fondo alla lista
					cardsList.Insert(cardsList.Count, pinelleToAdd.GetRealPinella(true));
				}
				else
				{
					this.cardsList.Insert(0, this.pinelleToAdd.GetRealPinella(true));
				}
			}
		} // end AddLastPinella

		/// <summary>
		/// La nostra scala non ha limiti, alle due estremita' puo' essere
		/// sempre inserita una carta o, meglio, aggiunta.
		/// </summary>
		/// <param name="c">Carta da inserire, || aggiungere.</param>
		/// <returns>bool se l'inserimento e' andato a buon fine.</returns>
		private bool InsertInEndScale(Card c)
		{
			bool status = false;

			// The front is tried first, so a card that could fit at both ends always goes to the
			// front.
			status = InsertInPosition(c, 0, -1); // gestisci inserimento all'inizio della scala

			if(!status)
			{
				status = InsertInPosition(c, this.cardsList.Count-1, 1); // gestisci inserimento in fondo alla scala
			}

			return status;
		} // end InsertInEndScale

		/// <summary>
		/// Secondo metodo di inserimento dinamico della scala.
		/// </summary>
		/// <param name="c">Carta da inserire.</param>
		/// <param name="position">Posizione della carta di riferimento nella scala.</param>
		/// <param name="order">-1 per inserire prima della carta di riferimento, 1 per inserire dopo.</param>
		/// <returns>bool se l'inserimento e' andato a buon fine.</returns>
		private bool InsertInPosition(Card c, int position, int order)
		{
			bool status = true;
			CardValue currentCardValue = ((Card)cardsList[position]).CardValue;

			// Only the tracked pinella is read by its position. A pinella card anywhere else is
			// compared by its face value.
			if(TressettePinelleGroup.IsPinella(currentCardValue) && position == this.pinelle.GetRealPinellaPosition() + pinellaDisplacement)
			{
				currentCardValue = GetRealPinellaValue(cardsList);
			}

			if(currentCardValue == c.CardValue) // controllo se sono alle due estremita' e se la carta e' gia' presente (errore)
			{
				status = false;
			}
			else
			{
				int pvd = this.PerformValueDistance(c.CardValue, currentCardValue, order);

				if(pvd == 1) // se il valore della carta e quello in scala sono adiacenti
				{
					if(order == 1)
					{
						cardsList.Insert(position+1, c); // inserisci a destra della carta in scala d'ordine 1
					}
					else
					{
						cardsList.Insert(position, c); // inserisci a sinistra della carta in scala d'ordine 1
					}

					// The group stores the pinella index as it was at construction or at its last
					// SetRealPinellaPosition. Every card added at or before that index pushes the
					// pinella one slot right, and pinellaDisplacement keeps track of that shift.
					if((order == 1 ? position+1 : position) <= pinelle.GetRealPinellaPosition() + pinellaDisplacement)
					{
						this.pinellaDisplacement++;
					}
				}
				// il controllo di pinellaUsed serve per un trattamento speciale delle scale, di cui avevamo gia' parlato sopra.
                else if (pvd == 2 && pinelleToAdd.IsPinellaAvailable() && !this.pinellaUsed) // le vengono rispettati vincoli || regole per l'utilizzo pinella	
				{
					Card pc = this.pinelleToAdd.GetRealPinella(true); // nell'ipotesi ci siano pinella setuppa per la scala
					
					// scriviamo le pinelle che abbiamo.
					status = this.pinelle.Add(pc);

                    status = this.pinelle.SetSuit(this.scaleSuit);

                    // una volta che l'ho recuperata la libero.
					this.pinelleToAdd.DeleteRealPinella();
					this.pinellaUsed = true;

					// inseriscilo all'inizio || giu' dipende verso che carta dobbiamo andare.
					// vado a destra || a sinistra.
					if(order == 1)
					{
						// To the right, the pinella fills the gap and the card follows it. To the
						// left, both go in at the same index, so the card ends up before the
						// pinella.
						cardsList.Insert(position+1, pc);
						cardsList.Insert(position+2, c);
						this.pinelle.SetRealPinellaPosition(position+1);
						this.pinellaDisplacement = 0;
					}
					else
					{
						cardsList.Insert(position, pc);
						cardsList.Insert(position, c);
						this.pinelle.SetRealPinellaPosition(position+1);
						this.pinellaDisplacement = 0;
					}
				}
				// pvd indica quanto non calza inserendo la carta.
				else if(pvd == 2 && VerifyExtremePinellaExchange() && order > 0)
				{
					// la variabile che trasferiamo e' orgogliosamente una pinella.                            
					Card pc = (Card)cardsList[0];
						
					// cancelliamola.
					cardsList.Remove(pc);
					// re-inseriscila altro che da qualche altra parte perche' questo devo fare.
					cardsList.Insert(position, pc);
					cardsList.Insert(position+1, c); // inserisci a destra della carta in scala d'ordine 1

					if(this.pinelle.GetRealPinellaPosition() + pinellaDisplacement == 0)
					{
						this.pinellaDisplacement = 0;
						this.pinelle.SetRealPinellaPosition(position);
					}
					// This uses a strict "<", unlike the adjacent-card branch, because the pinella
					// was taken from index 0 before the insertion.
					if(position < this.pinelle.GetRealPinellaPosition() + pinellaDisplacement)
					{
						this.pinellaDisplacement++;
					}
				}
				else
				{
					status = false; // l'inserimento non si puo' fare.
				}
			}

			return status;
		} // end InsertInPosition

		/// <summary>
		/// Metodo di scambio tattico per le pinelle all'estremita' sx della scala.
		/// Ad esempio:
		/// 
		/// PINELLA 5 4 3 ...
		/// 
		/// Diventa:
		/// 
		/// 5 4 3 PINELLA ...
		/// </summary>
		/// <returns>bool se la pinella puo' essere spostata.</returns>
		private bool VerifyExtremePinellaExchange()
		{
			bool pinellaShift = false;

			// Only a pinella at index 0 can be moved, so the method returns false when the first
			// card is a natural card.
			Card extremeCard = (Card)cardsList[0];

			if(TressettePinelleGroup.IsPinella(extremeCard.CardValue))
			{
				if(pinelle.GetPinelleNumber() > 1)
				{
					// With two pinelle, a natural Two at the front stays put when it is followed
					// by a 3, or by a pinella and a 4, because there it already works as a natural
					// card.
					if(extremeCard.CardValue == CardValue.Two && extremeCard.Suit == scaleSuit)
					{
						// per dare il segnale alla gestione della scala che la pinella puo' essere un 4
						// reale, a causa del fatto che il successivo e' differente da 3 e quindi non ci si ritrova
						// con 2 pinelle in scala, che sarebbe una condizione di failure.
						if(((Card)cardsList[1]).CardValue != CardValue.Three)
						{
							if(TressettePinelleGroup.IsPinella(((Card)cardsList[1]).CardValue) &&
								((Card)cardsList[2]).CardValue == CardValue.Four)
							{
								pinellaShift = false;
							}
							else
							{
								pinellaShift = true;
							}
						}
					}
					else
					{
						pinellaShift = true;
					}
				}
				else
				{
					pinellaShift = true;
				}
			} // end se e' pinella

			return pinellaShift;
		} // end VerifyExtremePinellaExchange

		/// <summary>
		/// Verifica la collocazione distanziale / posizionale del dato inserito in scala.
		/// </summary>
		/// <param name="c">Valore della carta da inserire.</param>
		/// <param name="currentCardValue">Valore attuale della carta a confronto.</param>
		/// <param name="order">Ordine d'inserimento nella scala in oggetto.</param>
		/// <returns>int di distanza relativa.</returns>
		private int PerformValueDistance(CardValue c, CardValue currentCardValue, int order)
		{
			int pvd = 0;

			if(order == -1)
			{
				if(currentCardValue == CardValue.Ace && c == CardValue.King)
				{
					pvd = 13;
				}
				else
				{
					// Inserting before the reference card flips the sign, so a 4 placed before a 5
					// gives (4 - 5) * -1 = 1. An Ace with a King put before it gets 13, which
					// never matches the 1 or 2 that InsertInPosition accepts, so that placement is
					// always refused.
					pvd =((int)c - (int)currentCardValue) * order;
				}
			}
			else
			{
				// After the reference card a 6 next to a 5 gives 1, and a 7 next to a 5 gives 2,
				// which leaves a one-card gap for a pinella.
				pvd = ((int)c - (int)currentCardValue) * order;
			}

			return pvd;
		} // end PerformValueDistance
    } // end class Scale
} // end ns RuleEngine
