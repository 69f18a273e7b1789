/*
 * Holds an ordered list of Card objects with an id, a table flag, a type, a tris flag and a score.
 * Cards are matched by ObjectKey and sorted with the two comparers declared after the class.
 * Serialize writes a <cs> element that contains each card's own serialized text, and Deserialize
 * parses it back with reCardSet and Card's regular expression.
 */
using System;
using System.Collections;
using System.Text;
using System.Text.RegularExpressions;

namespace Ixlarix.GameManagement.Types
{
	/// <summary>
	/// Summary description for CardSet.
	/// </summary>
	public class CardSet
	{
		public CardSet()
		{
			cards = new ArrayList();
			isOnPlayingTable = false;
			cardSetId = Guid.NewGuid();
			isTris = false;
			score = 0;
			burracoType = BurracoTypeEnum.none;
		}

		/// <summary>
		/// A null array throws when its Length is read; a fresh id is created after the cards are
		/// added.
		/// </summary>
		public CardSet(Card[] arrayCards)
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
		
		public CardSet(Card[] arrayCards, Guid cardSetId)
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
			// The getter hands out the internal list, so changes made through it alter this set;
			// the setter replaces the list.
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

		#endregion

		#region Public Method
		/// <summary>
		/// Add a Card to the CardSet
		/// </summary>
		/// <param name="card"></param>
		public void AddCard(Card card)
		{
			cards.Add(card);
		}

		/// <summary>
		/// position must be between 0 and NumberOfCards inclusive, otherwise ArrayList.Insert
		/// throws.
		/// </summary>
		public void AddCard(Card card, int position)
		{
			cards.Insert(position, card);
		}

		/// <summary>
		/// Remove a Card from the CardSet
		/// </summary>
		/// <param name="card"></param>
		public void RemoveCard(Card card)
		{
			// The loop keeps going after a hit, so the last card with an equal ObjectKey is the
			// one chosen and one entry is removed; a missing key leaves the set as it was.
			Card cardToRemove = null;

			foreach (Card playingCard in cards)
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

		/// <summary>
		/// Stops at the first card whose ObjectKey equals that of the argument.
		/// </summary>
		public bool ContainsCard(Card card)
		{
			bool bContains = false;

			foreach (Card playingCard in cards)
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
		public Card GetCard(int position)
		{
			return (Card) cards[position];
		}

		public int GetScore()
		{
			throw new Exception("The method or operation is not implemented.");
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
		/// The copy gets the same CardSetId and flags and is filled with the same card objects, so
		/// a change to a card through either set shows in both.
		/// </summary>
		public CardSet Clone()
		{
			CardSet newCardSet = new CardSet();

			newCardSet.BurracoType = this.BurracoType;
			newCardSet.IsOnPlayingTable  = this.IsOnPlayingTable;
			newCardSet.IsTris = this.IsTris;
			newCardSet.Score = this.Score;
			newCardSet.CardSetId = this.CardSetId;

			int totalCards = this.NumberOfCards;

			for(int index=0; index < totalCards; index++) 
			{
				Card playingCard = (Card) this.cards[index];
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

			// Format N writes the id as 32 hex digits without hyphens, and the booleans come out
			// as True or False, the forms Deserialize parses.
			sb.AppendFormat("<cs id=\"{0}\" ist=\"{1}\" isot=\"{2}\" bt=\"{3}\" sc=\"{4}\">",
			CardSetId.ToString("N"),IsTris, IsOnPlayingTable, (int)BurracoType, Score);
			
			for(int index=0; index < cards.Count; index++) 
			{
				Card playingCard = (Card) cards[index];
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
			// Text that does not match leaves the object untouched. On a match, every card found
			// is appended to the existing list, which is not cleared first.
			Match match = reCardSet.Match(modelData);

			if (match.Success)
			{
				this.cardSetId = new Guid(match.Groups["cardSetId"].Value);
				this.isTris = Convert.ToBoolean(match.Groups["isTris"].Value);
				this.isOnPlayingTable = Convert.ToBoolean(match.Groups["isOnTable"].Value);
				this.burracoType  = (BurracoTypeEnum) Convert.ToInt32( match.Groups["burracoType"].Value);
				this.score = Convert.ToInt32( match.Groups["score"].Value);
				System.Text.RegularExpressions.MatchCollection coll = Card.RegularExpression.Matches(match.Groups["cards"].Value);

				foreach(Match cardValue in coll)
				{
					Card card = new Card();
					card.Deserialize(cardValue.Value);
					AddCard(card);
				}
			}
		}
		
		/// <summary>
		/// Attribute values are any run of non-quote characters. The cards group takes zero or more
		/// self-closing elements that start with &lt;c and hold no slash before /&gt;, and matching
		/// ignores case.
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

		#endregion
	}

	/// <summary>
	/// Compares Suit first, and CardValue only for equal suits. These comparers sit in
	/// Ixlarix.GameManagement.Types, apart from the Tressette ones of the same names, and cast both
	/// arguments to Card, so any other element type throws.
	/// </summary>
	class SorterBySuit : IComparer 
	{
		#region IComparer Members

		public int Compare(object x, object y)
		{
			int iReturn = 0;

			Card card1 =  (Card) x;
			Card card2 =  (Card) y;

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
	/// Compares CardValue first, and Suit only for equal values, so SortByValue puts lower values
	/// first.
	/// </summary>
	class SorterByValue : IComparer 
	{
		#region IComparer Members

		public int Compare(object x, object y)
		{
			int iReturn = 0;

			Card card1 =  (Card) x;
			Card card2 =  (Card) y;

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
