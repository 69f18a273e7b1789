namespace Ixlarix.GameManagement.RuleEngine
{
	using System;
	using System.Collections;
	using Ixlarix.GameManagement.Types;


	/// <summary>
	/// A class used to manage the scale.
	/// </summary>
	internal class Scale
	{
		private ArrayList cardsList;
		private Suit scaleSuit;
		private PinelleGroup pinelle;
		private PinelleGroup pinelleToAdd;
		private CardValue pinellaValue; 
		private bool pinellaUsed;
		private ErrorCode error;
		/// <summary>
		/// Counts cards inserted at or before the stored wild-card position, so position plus
		/// displacement tracks where the wild card currently sits.
		/// </summary>
		private int pinellaDisplacement;	//using this variable the exact value of the false pinella can be easily obtained

		/// <summary>
		/// Class constructor.
		/// </summary>
		/// <param name="originalCardSet">The set of cards from which the scale will be created.</param> 
		public Scale(CardSet originalCardSet)
		{
			error = ErrorCode.UNDEFINED;
			pinelle = new PinelleGroup();
			this.cardsList = new ArrayList();
			// Copied into a new list so inserts and swaps here do not change the original card
			// set.
			foreach(Card c in originalCardSet.ListOfPlayingCards)
			{
				cardsList.Add(c);
			}
			pinellaUsed = false;
			CardValue nextCard = CardValue.Undefined;
			for(int i = 0; i < cardsList.Count; i++)
			{
				Card c = (Card)cardsList[i];
				// Twos and jokers are both treated as wild; the suit of the run comes from the
				// last non-wild card.
				if(PinelleGroup.IsPinella(c.CardValue))
				{
					if(i < cardsList.Count - 1)
					{
						nextCard = ((Card)cardsList[i+1]).CardValue;
					}
					else
					{
						nextCard = CardValue.Undefined;
					}
					// The following card's value is recorded so PinelleGroup can tell a two
					// standing for itself (followed by a three) from one used as a wild.
					pinelle.Add(c, i, nextCard);
					pinellaUsed = true;
				}
				else
				{
					scaleSuit = c.Suit;
				}
			}
			pinelle.SetSuit(scaleSuit);
			pinellaValue = GetRealPinellaValue(cardsList);
			// A single two of the run's suit in the slot where a two belongs is a natural card, so
			// no wild is counted as in use.
			if(pinelle.GetPinelleNumber() == 1 && pinellaUsed)
			{
				Card c = pinelle.GetRealPinella(false);
				if(c.CardValue == CardValue.Two && c.Suit == scaleSuit && GetRealPinellaValue(cardsList) == CardValue.Two)
				{
					pinellaUsed = false;
				}
			}
			pinellaDisplacement = 0;
		}

		/// <summary>
		/// Function used to the the real value of the false pinella.
		/// </summary>
		/// <param name="cardList">The list of card contained inthe scale.</param>
		/// <returns>CardValue - The real value of the false pinella.</returns>
		private CardValue GetRealPinellaValue(ArrayList cardList)
		{
			CardValue value;
			// Position 0 is inferred from the next card, otherwise from the previous one; e.g. a
			// wild after a King stands for Ace, after an Ace for Two.
			int position = pinelle.GetRealPinellaPosition() + pinellaDisplacement;
			if(position == 0)
			{
				Card c = (Card)cardList[1];
				value = (CardValue)(c.CardValue - 1);
			}
			else
			{
				Card c = (Card)cardList[position-1];
				if(c.CardValue == CardValue.King)
				{
					value = CardValue.Ace;
				}
				else if(c.CardValue == CardValue.Ace)
				{
					value = CardValue.Two;
				}
				else
				{
					value = (CardValue)(c.CardValue + 1);
				}
			}
			return value;
		}

		/// <summary>
		/// Method that returns the scale suit (no pinella suit).
		/// </summary>
		/// <returns>Suit - The scale suit.</returns>
		public Suit GetScaleSuit()
		{
			return scaleSuit;
		}

		/// <summary>
		/// Method that sets the pinelle group to add into the current pinelle group.
		/// </summary>
		/// <param name="pinelleToAdd">The pinelle group to add into the current pinelle group.</param>
		/// <returns>bool - True if successful, false otherwise.</returns>
		public bool SetPinelleToAdd(PinelleGroup pinelleToAdd)
		{
			bool result = true;
			// A run holds at most two wild cards in total.
			if(pinelleToAdd.GetPinelleNumber() + pinelle.GetPinelleNumber() > 2)
			{
				result = false;
			}
			else
			{
				this.pinelleToAdd = pinelleToAdd;
				result = pinelleToAdd.SetSuit(scaleSuit);
			}
			if(result && pinelle.GetPinelleNumber() == 1 && pinelleToAdd.GetPinelleNumber() == 1)
			{
				Card c1 = pinelleToAdd.GetRealPinella(false);
				Card c2 = pinelle.GetRealPinella(false);
				// If the incoming card is the natural two and the current wild sits just before a
				// three, the two takes that slot and the old wild moves to the group to add.
				if(c1.CardValue == CardValue.Two && c1.Suit == scaleSuit)
				{
					int position = pinelle.GetRealPinellaPosition();
					if(position+1 < cardsList.Count && ((Card)cardsList[position+1]).CardValue == CardValue.Three)
					{
						cardsList[position] = c1;
						pinelleToAdd.SetRealPinella(c2);
						pinelleToAdd.SetSuit(scaleSuit);
						pinelle.SetRealPinella(c1);
						pinellaUsed = false;
					}
				}
				else if(c2.CardValue == CardValue.Two && c2.Suit == scaleSuit)
				{}
				else
				{
					result = false;
				}
			}
			if(!result)
			{
				error = ErrorCode.TOO_MANY_PINELLE;
			}
			return result;	
			}

		/// <summary>
		/// Method that returns the last error code.
		/// </summary>
		/// <returns>ErrorCode - The last error code.</returns>
		public ErrorCode GetErrorCode()
		{
			ErrorCode ecode = ErrorCode.UNDEFINED;
			// Any recorded error is reported as INSERTION_NOT_POSSIBLE.
			if(error != ErrorCode.UNDEFINED)
			{
				ecode = ErrorCode.INSERTION_NOT_POSSIBLE;
			}
			else
			{
				ecode = error;
			}
			return ecode;
		}

		/// <summary>
		/// Function that returns the minimal value of the scale.
		/// </summary>
		/// <returns>CardValue - The minimal value of the scale.</returns>
		public CardValue GetMinValue()
		{
			Card c = (Card)cardsList[0];
			CardValue value = c.CardValue;
			if(PinelleGroup.IsPinella(value))
			{
				value = GetRealPinellaValue(cardsList);
			}
			return value;
		}

		/// <summary>
		/// Function used to insert a single card into the scale.
		/// </summary>
		/// <param name="c">The card to insert into the scale.</param>
		/// <returns>bool - True if successful, false otherwise.</returns>
		public bool InsertInScale(Card c)
		{
			bool result = true;
			if(pinellaUsed)
			{
				// A card equal to what the wild stands for replaces it, and the freed wild goes to
				// the group to add.
				if(GetRealPinellaValue(cardsList) == c.CardValue)
				{
					int position = pinelle.GetRealPinellaPosition() + pinellaDisplacement;
					// Assumes SetPinelleToAdd was called first; pinelleToAdd is null until then.
					result = pinelleToAdd.Add((Card)cardsList[position]);
					pinelle.DeleteRealPinella();
					pinellaUsed = false;
					result = pinelleToAdd.SetSuit(scaleSuit);
					cardsList[position] = c;
				}
				else
				{
					result = InsertInEndScale(c);
				}
			}
			else
			{
				result = InsertInEndScale(c);
			}
			if(!result)
			{
				error = ErrorCode.INSERTION_NOT_POSSIBLE;
			}
			return result;
		}

		/// <summary>
		/// Method that returns the current list of cards contained in the scale.
		/// </summary>
		/// <returns>ArrayList - The card list of cards contained in the scale.</returns>
		public ArrayList GetScale()
		{
			return cardsList;
		}

		/// <summary>
		/// Method that completes the scale after the player closes.
		/// </summary>
		/// <param name="aceCard">The last ace card the player has inthe hand if it's color is the correct one, null otherwise.</param>
		public bool CompleteScale(Card aceCard)
		{
			bool result = true;
			if(pinelle != null && pinelleToAdd != null)
			{
				// Runs only when two wilds are involved in total and the run does not already hold
				// two.
				if((pinelle.GetPinelleNumber() + pinelleToAdd.GetPinelleNumber() > 1) && (pinelle.GetPinelleNumber() < 2))
				{
					if(pinelleToAdd.GetPinelleNumber() == 2)
					{
						Card falsePinella = pinelleToAdd.GetFalsePinella();
						if(((Card)cardsList[0]).CardValue == CardValue.Three)
						{
							cardsList.Insert(0, falsePinella);
						}
						else if(pinelleToAdd.IsPinellaAvailable() && ((Card)cardsList[0]).CardValue == CardValue.Four)
						{
							cardsList.Insert(0, pinelleToAdd.GetRealPinella(true));
							cardsList.Insert(0, falsePinella);
							pinellaUsed = true;
						}
						else
						{
							result = false;
							error = ErrorCode.INSERTION_NOT_POSSIBLE;
						}
					}
					else
					{
						Card c = pinelleToAdd.GetRealPinella(false);
						if(c.CardValue == CardValue.Two && c.Suit == scaleSuit)
						{
							if(((Card)cardsList[0]).CardValue == CardValue.Ace)
							{
								if(((Card)cardsList[1]).Suit != scaleSuit || ((Card)cardsList[1]).CardValue != CardValue.Two)
								{
									// The wild sitting at index 1 is moved to the end so the
									// natural two can follow the ace.
									cardsList.Insert(cardsList.Count, cardsList[1]);
									cardsList[1] = c;
								}
							}
							else if(PinelleGroup.IsPinella(((Card)cardsList[0]).CardValue) && ((Card)cardsList[1]).CardValue == CardValue.Three)
							{
								if(((Card)cardsList[0]).Suit == scaleSuit && ((Card)cardsList[0]).CardValue == CardValue.Two)
								{
									cardsList.Insert(0, pinelleToAdd.GetRealPinella(true));
								}
								else
								{
									cardsList.Insert(cardsList.Count, cardsList[0]);
									cardsList[0] = c;
								}
							}
							else if(((Card)cardsList[0]).CardValue == CardValue.Three || (PinelleGroup.IsPinella(((Card)cardsList[0]).CardValue) && GetRealPinellaValue(cardsList) == CardValue.Three))
							{
								cardsList.Insert(0, pinelleToAdd.GetRealPinella(true));
							}
							else
							{
								result = false;
								error = ErrorCode.INSERTION_NOT_POSSIBLE;
							}
						}
						else
						{
							Card c2 = pinelle.GetRealPinella(false);
							if(c2.CardValue == CardValue.Two && c2.Suit == scaleSuit)
							{
								result = CheckFalsePinellaCondition();
							}
							else
							{
								result = false;
								error = ErrorCode.INSERTION_NOT_POSSIBLE;
							}
						}
					}
				}
			}
			else
			{
				result = false;
				error = ErrorCode.INSERTION_NOT_POSSIBLE;
			}
			// The ace is tried only when the completion step succeeded.
			if(aceCard != null)
			{
				if(result)
				{
					result = AddAce(aceCard);
				}
			}
			if(result)
			{
				AddLastPinella();
			}
			else
			{
				error = ErrorCode.INSERTION_NOT_POSSIBLE;
			}
			return result;
		}

		/// <summary>
		/// Function used to check if exists a false pinella that can accept an ace inthe scale.
		/// </summary>
		/// <returns>bool - True if is possible, false otherwise.</returns>
		private bool CheckFalsePinellaCondition()
		{
			bool found = false;
			Card c1 = new Card();
			Card c2 = new Card();
			for(int i = 0; i < cardsList.Count; i++)
			{
				c1 = (Card)cardsList[i];
				// Loops to the end, so only the last ace or three found decides the result.
				if(c1.CardValue == CardValue.Ace && i + 1 < cardsList.Count)
				{
					c2 = (Card)cardsList[i+1];
					found = (c2.CardValue == CardValue.Two && c2.Suit == scaleSuit);
				}
				else if(c1.CardValue == CardValue.Three && i > 0)
				{
					c2 = (Card)cardsList[i-1];
					found = (c2.CardValue == CardValue.Two && c2.Suit == scaleSuit);
				}
			}
			return found;
		}

		/// <summary>
		/// Function used to add the Ace after scale has been completed.
		/// </summary>
		/// <param name="aceCard">The ace card the player has inthe hand.</param>
		/// <returns>bool - True if insertion is possible, false otherwise.</returns>
		private bool AddAce(Card aceCard)
		{
			bool result = false;
			// Only one ace per run, at either end.
			if(((Card)cardsList[0]).CardValue != CardValue.Ace && ((Card)cardsList[cardsList.Count-1]).CardValue != CardValue.Ace)
			{
				if(((Card)cardsList[0]).CardValue == CardValue.Three && pinelleToAdd.IsPinellaAvailable())
				{
					cardsList.Insert(0, pinelleToAdd.GetRealPinella(true));
					cardsList.Insert(0, aceCard);
					result = true;
				}
				else if(PinelleGroup.IsPinella(((Card)cardsList[0]).CardValue) && (((Card)cardsList[1]).CardValue == CardValue.Three || (PinelleGroup.IsPinella(((Card)cardsList[1]).CardValue) && ((Card)cardsList[2]).CardValue == CardValue.Four)))
				{
					cardsList.Insert(0, aceCard);
					result = true;
				}
				else if(PinelleGroup.IsPinella(((Card)cardsList[0]).CardValue) && ((Card)cardsList[1]).CardValue == CardValue.Two && ((Card)cardsList[2]).CardValue == CardValue.Three)
				{
					// The leading wild is moved to the end so the ace can head Ace-Two-Three.
					Card pinella = (Card)cardsList[0];
					cardsList.Insert(cardsList.Count, pinella);
					cardsList[0] = aceCard;
					result = true;
				}
				else if(((Card)cardsList[cardsList.Count-1]).CardValue == CardValue.King)
				{
					cardsList.Insert(cardsList.Count, aceCard);
					result = true;
				}
				else if(((Card)cardsList[cardsList.Count-1]).CardValue == CardValue.Queen && pinelleToAdd.IsPinellaAvailable())
				{
					cardsList.Insert(cardsList.Count, pinelleToAdd.GetRealPinella(true));
					cardsList.Insert(cardsList.Count, aceCard);
					result = true;
				}
				else if(((Card)cardsList[cardsList.Count-1]).CardValue == CardValue.Queen && PinelleGroup.IsPinella(((Card)cardsList[0]).CardValue))
				{
					Card c = (Card)cardsList[0];
					cardsList.Remove(c);
					cardsList.Insert(cardsList.Count, c);
					cardsList.Insert(cardsList.Count, aceCard);
					result = true;
				}
			}
			else
			{
				result = false;
				error = ErrorCode.ACE_ALREADY_PRESENT;
			}
			return result;
		}

		/// <summary>
		/// Function used to add the last pinella after scale has been completed and ace has been added.
		/// </summary>
		private void AddLastPinella()
		{
			// Any wild still unused goes to the end after a leading ace, since nothing comes
			// before an ace, otherwise to the front.
			if(pinelleToAdd.IsPinellaAvailable())
			{
				if(((Card)cardsList[0]).CardValue == CardValue.Ace)
				{
					cardsList.Insert(cardsList.Count, pinelleToAdd.GetRealPinella(true));
				}
				else
				{
					cardsList.Insert(0, pinelleToAdd.GetRealPinella(true));
				}
			}
		}

		/// <summary>
		/// Function used to insert a card into one of the scale's extremes.
		/// </summary>
		/// <param name="c">The card to insert into the scale.</param>
		/// <returns>bool - True if insertion is possible, false otherwise.</returns>
		private bool InsertInEndScale(Card c)
		{
			bool result = false;
			// The low end is tried first; the high end only if that fails.
			result = InsertInPosition(c, 0, -1);
			if(!result)
			{
				result = InsertInPosition(c, cardsList.Count - 1, 1);
			}
			return result;
		}

		/// <summary>
		/// Function used to insert the card in a given position of the scale.
		/// </summary>
		/// <param name="c">The card to insert into the scale.</param>
		/// <param name="position">The position ofthe scale where the card will be inserted.</param>
		/// <param name="order">An integer indicating the order of insertion.</param>
		private bool InsertInPosition(Card c, int position, int order)
		{
			bool result = true;
			CardValue currentCardValue = ((Card)cardsList[position]).CardValue;
			// Only the tracked wild card is read as its represented value; any other two is taken
			// at face value.
			if(PinelleGroup.IsPinella(currentCardValue) && (position == pinelle.GetRealPinellaPosition() + pinellaDisplacement))
			{
				currentCardValue = GetRealPinellaValue(cardsList);
			}
			if(currentCardValue == c.CardValue)
			{
				result = false;
			}
			else
			{
				int distance = PerformValueDistance(c.CardValue, currentCardValue, order);
				// Distance 1 is an adjacent value, e.g. 5 before 6 at the low end gives (5-6)*-1 =
				// 1.
				if(distance == 1)
				{ //use only one card of the desk
					if(order == 1)
					{
						cardsList.Insert(position+1, c);
					}
					else
					{
						cardsList.Insert(position, c);
					}
					// Inserting at or before the wild shifts it one place right.
					if((order == 1 ? position + 1 : position) <= pinelle.GetRealPinellaPosition() + pinellaDisplacement)
					{
						pinellaDisplacement++;
					}
				}
				else if(distance == 2 && pinelleToAdd.IsPinellaAvailable() && !pinellaUsed)
				{ //employ a pinella of the desk for this insertion
					Card card = pinelleToAdd.GetRealPinella(true);
					result = pinelle.Add(card);
					result = pinelle.SetSuit(scaleSuit);
					pinelleToAdd.DeleteRealPinella();
					pinellaUsed = true;
					if(order == 1)
					{
						cardsList.Insert(position+1, card);
						cardsList.Insert(position+2, c);
						pinellaDisplacement = 0;
						pinelle.SetRealPinellaPosition(position+1);
					}
					else
					{
						cardsList.Insert(position, card);
						cardsList.Insert(position, c);
						pinellaDisplacement = 0;
						pinelle.SetRealPinellaPosition(position+1);
					}
				}
				else if(distance == 2 && VerifyExtremePinellaExchange() && order > 0)
				{ //condition: a 4 after one extreme pinella and insert a 3 inthe other extreme of the scale
					Card card = (Card)cardsList[0];
					cardsList.Remove(card);
					cardsList.Insert(position, card);
					cardsList.Insert(position+1, c);
					if(pinelle.GetRealPinellaPosition() + pinellaDisplacement == 0)
					{
						pinellaDisplacement = 0;
						pinelle.SetRealPinellaPosition(position);
					}
					if(position < pinelle.GetRealPinellaPosition() + pinellaDisplacement)
					{
						pinellaDisplacement++;
					}
				}
				else
				{
					result = false;
				}
			}
			return result;
		}

		/// <summary>
		/// Function used to veify if exists a condition to exchange the pinella position.
		/// </summary>
		/// <returns>bool - True if exchange is possibile, false otherwise.</returns>
		private bool VerifyExtremePinellaExchange()
		{
			bool result = false;
			Card c = (Card)cardsList[0];
			if(PinelleGroup.IsPinella(c.CardValue))
			{
				if(pinelle.GetPinelleNumber() > 1)
				{
					if(c.CardValue == CardValue.Two && c.Suit == scaleSuit)
					{
						if(((Card)cardsList[1]).CardValue != CardValue.Three)
						{
							if(PinelleGroup.IsPinella(((Card)cardsList[1]).CardValue) && ((Card)cardsList[2]).CardValue == CardValue.Four)
							{
								result = false;
							}
							else
							{
								result = true;
							}
						}
					}
					else
					{
						result = true;
					}
				}
				else
				{
					result = true;
				}
			}
			return result;
		}

		/// <summary>
		/// Function used to perform the distance between two cards depending onthe kind of insertion.
		/// </summary>
		/// <param name="value1">The value of the first card.</param>
		/// <param name="value2">The value of the second card.</param>
		/// <param name="order">An integer indicating the kind of insertion.</param>
		/// <returns>int - The distance between the two cards.</returns>
		private int PerformValueDistance(CardValue value1, CardValue value2, int order)
		{
			int distance = 0;
			if(order == -1)
			{
				// At the low end a King placed before an Ace gets distance 13, which matches no
				// rule, so it is refused.
				if(value2 == CardValue.Ace && value1 == CardValue.King)
				{
					distance = 13;
				}
				else
				{
					// Order -1 flips the sign so a lower card before the low end gives a positive
					// distance.
					distance = ((int)value1 - (int)value2) * order;
				}
			}
			else
			{
				distance = ((int)value1 - (int)value2) * order;
			}
			return distance;
		}
	}
}
