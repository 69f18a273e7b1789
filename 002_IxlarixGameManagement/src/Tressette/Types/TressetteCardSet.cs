/*
 * Holds an ordered list of Tressette cards with an id, a table flag, a type, a tris flag, a score
 * and a main suit. Cards are matched by ObjectKey, sorted with the two comparers after the class,
 * scored by GetScore and judged against MainSuit by GetWonCard. Serialize writes a <cs> element
 * that contains each card's own serialized text, and Deserialize reads it back through reCardSet
 * and TressetteCard's regular expression.
 */
using System;
using System.Collections;
using System.Text;
using System.Text.RegularExpressions;

namespace Ixlarix.GameManagement.Tressette.Types
{
	/// <summary>
	/// Summary description for TressetteCardSet.
	/// </summary>
	public class TressetteCardSet
	{
		public TressetteCardSet()
		{
			cards = new ArrayList();
			isOnPlayingTable = false;
			cardSetId = Guid.NewGuid();
			isTris = false;
			score = 0;
			burracoType = BurracoTypeEnum.none;
		}

		/// <summary>
		/// A null array throws when its Length is read; the cards are added in array order and a
		/// fresh id is created.
		/// </summary>
		public TressetteCardSet(TressetteCard[] arrayCards)
		{
			cards = new ArrayList();
			isOnPlayingTable = false;
			isTris = false;
			score = 0;
			burracoType = BurracoTypeEnum.none;
			for(int c =0; c < arrayCards.Length; c++)
			{
				this.AddCard(arrayCards[c]);
			}
			cardSetId = Guid.NewGuid(); 
		}
		
		public TressetteCardSet(TressetteCard[] arrayCards, Guid cardSetId)
		{
			cards = new ArrayList();
			isOnPlayingTable = false;
			isTris = false;
			score = 0;
			burracoType = BurracoTypeEnum.none;
			for(int c =0; c < arrayCards.Length; c++)
			{
				this.AddCard(arrayCards[c]);
			}
			this.cardSetId = cardSetId; 
		}

		#region Properties
		/// <summary>
		/// Get and Set the value to ListOfPlayingCards
		/// </summary>
		public ArrayList ListOfPlayingCards
		{ 
			// The getter returns the internal list itself, so changes made through it change this
			// set; the setter replaces the list outright.
			get 
			{
				return cards;
			}
			set
			{
				cards = value;
			}
		}
		/// <summary>
		/// Get and Set the value to CardSetId
		/// </summary>
		public Guid CardSetId
		{ 
			get 
			{
				return cardSetId;
			}
			set
			{
				cardSetId = value;
			}
		}

		/// <summary>
		/// Get a the number of cards.
		/// </summary>
		public int NumberOfCards
		{
			get { return cards.Count; }
		}

		public bool IsOnPlayingTable
		{
			get { return isOnPlayingTable; }
			set { isOnPlayingTable = value; }
		}

		public BurracoTypeEnum BurracoType
		{
			get { return burracoType; }
			set { burracoType = value; }
		}

		public bool IsTris
		{
			get { return isTris; }
			set { isTris = value; }
		}

		public int Score
		{
			get { return score; }
			set { score = value; }
		}

		/// <summary>
		/// Returns the regular expression used to match the serialized object.
		/// </summary>
		public static Regex RegularExpression
		{
			get { return reCardSet; }
		}

		public Suit MainSuit
		{
			get
			{
				return mainSuit;
			}
			set
			{
				mainSuit = value;
			}
		}

		#endregion

		#region Public Method
		/// <summary>
		/// Add a Card to the CardSet
		/// </summary>
		/// <param name="card"></param>
		public void AddCard(TressetteCard card)
		{
			cards.Add(card);
		}

		/// <summary>
		/// position must lie between 0 and NumberOfCards inclusive, or ArrayList.Insert throws.
		/// </summary>
		public void AddCard(TressetteCard card, int position)
		{
			cards.Insert(position, card);
		}

		/// <summary>
		/// Remove a Card from the CardSet
		/// </summary>
		/// <param name="card"></param>
		public void RemoveCard(TressetteCard card)
		{
			// The scan does not stop at a match, so when several cards share a key the last one is
			// picked and one entry is removed; an absent key leaves the set unchanged.
			TressetteCard cardToRemove = null;

			foreach (TressetteCard playingCard in cards)
			{
				if (playingCard.ObjectKey == card.ObjectKey)
				{
					cardToRemove = playingCard;
				}
			}

			if (cardToRemove != null)
			{
				cards.Remove(cardToRemove);
			}
		}

		public bool ContainsCard(TressetteCard card)
		{
			bool bContains = false;

			foreach (TressetteCard playingCard in cards)
			{
				if (playingCard.ObjectKey == card.ObjectKey)
				{
					bContains = true;
					break;
				}
			}

			return bContains;
		}


		/// <summary>
		/// Remove a Card from the cardset using the give position
		/// </summary>
		/// <param name="position"></param>
		public void RemoveCard(int position)
		{
			cards.RemoveAt(position);
		}

		/// <summary>
		/// Clear the CardSet
		/// </summary>
		public void Clear()
		{
			cards.Clear();
		}

		/// <summary>
		/// Get a Card using the position.
		/// </summary>
		/// <param name="position">card position</param>
		/// <returns>Card Object</returns>
		public TressetteCard GetCard(int position)
		{
			return (TressetteCard) cards[position];
		}

		/// <summary>
		/// Adds one point for every third card whose value is 8 to 10, Due or Tre, plus one per
		/// Asso, and stores the total in Score. Example: Asso, Due, Tre, Due scores 1 for the Asso
		/// and 1 for the other three, so 2. A leftover one or two such cards add nothing, and the
		/// counter is shared across all those values rather than kept per value.
		/// </summary>
		public int GetScore()
		{
			int returnScore = 0;
			int numberOfCardsOfOneValue = 0;

			foreach (TressetteCard card in cards)
			{
				if (((int)card.CardValue >= 8) && ((int) card.CardValue <= 10) ||
					(card.CardValue == CardValue.Due) || (card.CardValue == CardValue.Tre))
				{
					numberOfCardsOfOneValue++;
					if (numberOfCardsOfOneValue == 3)
					{
						returnScore++;
						numberOfCardsOfOneValue = 0;
					}
				}
				else if (card.CardValue == CardValue.Asso) 
				{
					returnScore++;
				}

			}

			score = returnScore;
			return returnScore;
		}

		/// <summary>
		/// Sort Cards by Suit
		/// </summary>
		public void SortBySuit()
		{
			IComparer comparer = new SorterBySuit();
			
			cards.Sort(comparer);	
		}

		/// <summary>
		/// Sort Cards by Value
		/// </summary>
		public void SortByValue()
		{
			IComparer comparer = new SorterByValue();
			
			cards.Sort( comparer);
		}

		/// <summary>
		/// Sorts the set by value first, which reorders the cards for every later reader. The
		/// result starts as the lowest card. The first MainSuit card replaces it, and any higher
		/// MainSuit card replaces that one. It ends as the highest MainSuit card, or the lowest
		/// card overall when no card is of MainSuit. An empty set throws on cards[0].
		/// </summary>
		public TressetteCard GetWonCard()
		{
			TressetteCard returnCard = null;
			SortByValue();
			returnCard = (TressetteCard)cards[0];
			for (int i=0; i < cards.Count; i++)
			{
				if (((TressetteCard)cards[i]).Suit == MainSuit)
				{
					if (returnCard.Suit == MainSuit)
					{
						if (((TressetteCard)cards[i]).CardValue > returnCard.CardValue)
						{
							returnCard = (TressetteCard)cards[i];
						}
					}
					else
					{
						returnCard = (TressetteCard)cards[i];
					}
				}
			}
			return returnCard;
		}

		/// <summary>
		/// Copies the flags, the score and the id, so the clone shares CardSetId. It adds the same
		/// card objects rather than copies, and MainSuit is not carried over, so it stays at its
		/// default.
		/// </summary>
		public TressetteCardSet Clone()
		{
			TressetteCardSet newCardSet = new TressetteCardSet();

			newCardSet.BurracoType = this.BurracoType;
			newCardSet.IsOnPlayingTable  = this.IsOnPlayingTable;
			newCardSet.IsTris = this.IsTris;
			newCardSet.Score = this.Score;
			newCardSet.CardSetId = this.CardSetId;

			int totalCards = this.NumberOfCards;

			for(int index=0; index < totalCards; index++) 
			{
				TressetteCard playingCard = (TressetteCard) this.cards[index];
				newCardSet.AddCard(playingCard);
			}

			return newCardSet;
		}

		#endregion

		#region Serialize Methods

		/// <summary>
		/// Serialize this object into a string.
		/// </summary>
		public string Serialize()
		{				
			StringBuilder sb = new StringBuilder();

			// Format N writes the id as 32 hex digits without hyphens, and the booleans print as
			// True or False; Deserialize parses both forms.
			sb.AppendFormat("<cs id=\"{0}\" ist=\"{1}\" isot=\"{2}\" bt=\"{3}\" sc=\"{4}\">",
				CardSetId.ToString("N"),IsTris, IsOnPlayingTable, (int)BurracoType, Score);
			
			for(int index=0; index < cards.Count; index++) 
			{
				TressetteCard playingCard = (TressetteCard) cards[index];
				sb.Append(playingCard.Serialize());
			}

			sb.Append("</cs>");

			return sb.ToString();
		}


		/// <summary>
		/// Deserialize the specified string into this object.
		/// </summary>
		/// <param name="modelData"></param>
		public void Deserialize(string modelData)
		{
			// Text that does not match leaves the object unchanged. On a match, the cards found
			// are appended to any cards already held, since the list is not cleared. MainSuit is
			// not read, because Serialize does not write it.
			Match match = reCardSet.Match(modelData);

			if (match.Success)
			{
				this.cardSetId = new Guid(match.Groups["cardSetId"].Value);
				this.isTris = Convert.ToBoolean(match.Groups["isTris"].Value);
				this.isOnPlayingTable = Convert.ToBoolean(match.Groups["isOnTable"].Value);
				this.burracoType  = (BurracoTypeEnum) Convert.ToInt32( match.Groups["burracoType"].Value);
				this.score = Convert.ToInt32( match.Groups["score"].Value);
				MatchCollection coll = TressetteCard.RegularExpression.Matches(match.Groups["cards"].Value);

				foreach(Match cardValue in coll)
				{
					TressetteCard card = new TressetteCard();
					card.Deserialize(cardValue.Value);
					AddCard(card);
				}
			}
		}
		
		/// <summary>
		/// Each attribute captures any run of non-quote characters. The cards group accepts zero or
		/// more self-closing elements that start with &lt;c and contain no slash before /&gt;, and
		/// matching ignores case.
		/// </summary>
		private static Regex reCardSet = new Regex(@"<cs id=""(?<cardSetId>[^""]+)"" ist=""(?<isTris>[^""]+)"" isot=""(?<isOnTable>[^""]+)"" bt=""(?<burracoType>[^""]+)"" sc=""(?<score>[^""]+)"">(?<cards>(<c[^/]*/>)*)</cs>", RegexOptions.IgnoreCase | RegexOptions.Compiled);

		#endregion
		#region Private Members
		private ArrayList cards;
		private Guid cardSetId;
		private bool isOnPlayingTable;
		private bool isTris;
		private int score;
		private BurracoTypeEnum burracoType;

		private Suit mainSuit;
		#endregion
	}

	/// <summary>
	/// Orders cards by Suit, then by CardValue within one suit.
	/// </summary>
	class SorterBySuit : IComparer 
	{
		#region IComparer Members

		public int Compare(object x, object y)
		{
			int iReturn = 0;

			TressetteCard card1 =  (TressetteCard) x;
			TressetteCard card2 =  (TressetteCard) y;

			if (card1.Suit == card2.Suit)
			{
				iReturn = card1.CardValue.CompareTo(card2.CardValue);
			}
			else
			{
				iReturn = card1.Suit.CompareTo(card2.Suit);
			}
			return iReturn;
		}

		#endregion
	}

	/// <summary>
	/// Orders cards by CardValue, then by Suit for equal values; GetWonCard relies on this
	/// ascending order.
	/// </summary>
	class SorterByValue : IComparer 
	{
		#region IComparer Members

		public int Compare(object x, object y)
		{
			int iReturn = 0;

			TressetteCard card1 =  (TressetteCard) x;
			TressetteCard card2 =  (TressetteCard) y;

			if (card1.CardValue == card2.CardValue)
			{
				iReturn = card1.Suit.CompareTo(card2.Suit);
			}
			else
			{
				iReturn = card1.CardValue.CompareTo(card2.CardValue);
			}
			return iReturn;
		}

		#endregion
	}
}
