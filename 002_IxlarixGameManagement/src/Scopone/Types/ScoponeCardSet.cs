using System;
using System.Collections;
using System.Text;
using System.Text.RegularExpressions;

namespace Ixlarix.GameManagement.Scopone.Types
{
	/// <summary>
	/// This class represents a scopone cards set (ie: set of cards that are in the same position given the ratio of the table center)
	/// </summary>
	public class ScoponeCardSet
	{
		#region private members
		private ArrayList cards;
		private Guid cardSetId;
		private bool isOnPlayingTable;
		private bool isTris;
		private int score;
        private BurracoTypeEnum burracoType;
        private Suit mainSuit;
        private ArrayList scope;
        private bool primieraDone;
		#endregion

		#region static properties
		/// <summary>
		/// Regular expression.
		/// </summary>
		public static Regex RegularExpression
		{
			get
			{
				return reCardSet;
			}
		}
		#endregion

		#region static members
		/// <summary>
		/// The cards group accepts only self-closing tags beginning with "&lt;c" and containing no
		/// slash before "/&gt;". A card whose serialized text contains another "/" stops the
		/// pattern from matching. The cards that made a scopa follow in an optional
		/// "&lt;scope&gt;" element.
		/// </summary>
		static private Regex reCardSet = new Regex(@"<cs id=""(?<cardSetId>[^""]+)"" ist=""(?<isTris>[^""]+)"" isot=""(?<isOnTable>[^""]+)"" bt=""(?<burracoType>[^""]+)"" sc=""(?<score>[^""]+)"">(?<cards>(<c[^/]*/>)*)(<scope>(?<scope>(<c[^/]*/>)*)</scope>)?</cs>", RegexOptions.IgnoreCase | RegexOptions.Compiled);

		/// <summary>
		/// Primiera value of each card value (index = CardValue): 7 is 21, 6 is 18, Asso 16, 5 15,
		/// 4 14, 3 13, 2 12, the figures 10.
		/// </summary>
		static private int[] primieraPoints = new int[] { 0, 16, 12, 13, 14, 15, 18, 21, 10, 10, 10 };
		#endregion

		#region constructors
		/// <summary>
		/// Constructs a codesSet without cards...
		/// </summary>
		public ScoponeCardSet()
		{
            cards = new ArrayList();
            scope = new ArrayList();
			isOnPlayingTable = false;
			// Only this constructor leaves mainSuit unset, so its default is the first Suit value.
			cardSetId = Guid.NewGuid();
			isTris = false;
			score = 0;
			burracoType = BurracoTypeEnum.none;
		}

		/// <summary>
		/// Constructor (without specifying the cards set Guid).
		/// </summary>
		/// <param name="arrayCards"></param>
		public ScoponeCardSet( ScoponeCard[] arrayCards )
		{
            cards = new ArrayList();
            scope = new ArrayList();
			isOnPlayingTable = false;
			isTris = false;
			score = 0;
			burracoType = BurracoTypeEnum.none;

            // A null array throws here, before any id is assigned.
            for (int i = 0; i < arrayCards.Length; i++)
			{
				AddCard( arrayCards[i] );
			}
			
			// The id is assigned after the cards are added, so each set built with this
			// constructor gets a fresh id.
			cardSetId = Guid.NewGuid();
		}

		/// <summary>
		/// Constructor.
		/// </summary>
		/// <param name="arrayCards"></param>
		/// <param name="cardSetId"></param>
		public ScoponeCardSet( ScoponeCard[] arrayCards, Guid cardSetId )
		{
            cards = new ArrayList();
            scope = new ArrayList();
			isOnPlayingTable = false;
			isTris = false;
			score = 0;
			burracoType = BurracoTypeEnum.none;

            for (int i = 0; i < arrayCards.Length; i++)
			{
				AddCard( arrayCards[i] );
			}

			this.cardSetId = cardSetId;
		}
		#endregion

		#region public members
		/// <summary>
		/// Adds a card to the cards set.
		/// </summary>
		public void AddCard( ScoponeCard card )
		{
			cards.Add( card );
		}

		/// <summary>
		/// Adds a card to the cards set in position <paramref name="position" />.
		/// </summary>
		/// <param name="card"></param>
		/// <param name="position"></param>
		public void AddCard( ScoponeCard card, int position )
		{
			// The position must lie between 0 and the card count, or ArrayList throws
			// ArgumentOutOfRangeException.
			cards.Insert( position, card );
		}

		/// <summary>
		/// Metodo che consente di rimuovere la carta specificata dal set.
		/// </summary>
		/// <param name="card"></param>
		public void RemoveCard( ScoponeCard card )
		{
            // Cerco l'elemento nel set...
            ScoponeCard objToRemove = null;
            // The loop does not break, so among cards sharing the key the last one found is
            // chosen; only that one is removed.
            foreach (ScoponeCard curr in cards)
            {
                    // Cards are matched by ObjectKey rather than by reference, so an equal card
                    // from a different instance still counts.
                    if (curr.ObjectKey == card.ObjectKey)
                        objToRemove = curr;
            }
            // Rimuovo...
            if (objToRemove != null)
            {
                cards.Remove(objToRemove);
            }
		}

		/// <summary>
		/// Restituisce true se il set contiene <paramref name="card" />, false altrimenti.
		/// </summary>
		/// <param name="card"></param>
		public bool ContainsCard( ScoponeCard card )
		{
            bool contains = false;

            foreach (ScoponeCard curr in cards)
            {
                if (curr.ObjectKey == card.ObjectKey)
                {
                    contains = true;
                    break;
                }
            }

			return contains;
		}

		/// <summary>
		/// Removes the card in position <paramref name="position" />
		/// </summary>
		/// <param name="position"></param>
		public void RemoveCard( int position )
		{
			cards.RemoveAt( position );
		}

		/// <summary>
		/// Svuota la lista delle carte nel set (gli altri parametri non vengono toccati).
		/// </summary>
		public void Clear()
		{
			cards.Clear();
		}

        /// <summary>
        /// Gets the cards set.
        /// </summary>
        /// <value>The cards set.</value>
        public ArrayList ListOfPlayingCards
		{
			get
			{
                return cards;
			}
            set
            {
                // This replaces the list reference itself. A null value makes every later card
                // method throw, and Clone does not see the outside list.
                cards = value;
            }
		}

		/// <summary>
		/// Gets or sets the cards set id.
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
		/// Gets number of cards.
		/// </summary>
		public int NumberOfCards
		{
			get
			{
				return cards.Count;
			}
		}

		/// <summary>
		/// Gets a value indicating if the set is on the playing table or not.
		/// </summary>
		public bool IsOnPlayingTable
		{
			get
			{
				return isOnPlayingTable;
			}
			set
			{
				isOnPlayingTable = value;
			}
        }

        /// <summary>
        /// Gets or sets the type of the burraco.
        /// </summary>
        /// <value>The type of the burraco.</value>
        public BurracoTypeEnum BurracoType
        {
            get
            {
                return burracoType;
            }
            set
            {
                burracoType = value;
            }
        }

		/// <summary>
		/// Gets or sets a value indicating whether this instance is tris.
		/// </summary>
		/// <value><c>true</c> if this instance is tris; otherwise, <c>false</c>.</value>
		public bool IsTris
		{
			get
			{
				return isTris;
			}
			set
			{
				isTris = value;
			}
        }

        /// <summary>
        /// Sorts list of cards by suit...
        /// </summary>
        public void SortBySuit()
        {
            IComparer comparer = new SorterBySuit();
            cards.Sort(comparer);
        }

        /// <summary>
        /// Sorts list of cards by value.
        /// </summary>
        public void SortByValue()
        {
            IComparer comparer = new SorterByValue();
            cards.Sort(comparer);
        }


		/// <summary>
		/// Computes and stores the score of this cards set (the pile a pair has taken): one point
		/// for more than 20 cards, one for more than 5 Denari, one for the settebello and one for
		/// each scopa. The primiera point is given by comparing the two piles' PrimieraValue.
		/// </summary>
		public int GetScore()
		{
			int totalScore = 0;
			int numDenari = 0;
            foreach (ScoponeCard card in cards)
            {
                if (card.Suit == Suit.Denari)
                {
                    numDenari++;
                }
            }
            if (cards.Count > 20)
            {
                totalScore++;
            }
            if (numDenari > 5)
            {
                totalScore++;
            }
            if (SetteBelloDone)
            {
                totalScore++;
            }
            totalScore += scope.Count;
			// Overwrites Score as a side effect, replacing any value that was set or deserialized
			// before.
			score = totalScore;
			return totalScore;
		}

		/// <summary>
		/// Gets whether the set holds the settebello (the 7 of Denari).
		/// </summary>
		public bool SetteBelloDone
		{
			get
			{
				return ContainsCard(new ScoponeCard((int)Suit.Denari, (int)CardValue.Sette));
			}
		}

		/// <summary>
		/// Gets the cards that made a scopa, one per scopa.
		/// </summary>
		public ArrayList Scope
		{
			get
			{
				return scope;
			}
		}

		/// <summary>
		/// Gets the best primiera card of each suit (index = Suit); a missing suit gives null.
		/// </summary>
		public ScoponeCard[] PrimieraCards
		{
			get
			{
				ScoponeCard[] primiera = new ScoponeCard[4];
				for (int i = 0; i < primiera.Length; i++)
				{
					primiera[i] = GetWonCard((Suit)i);
				}
				return primiera;
			}
		}

		/// <summary>
		/// Gets the primiera value: the sum of the primiera values of the best card of each suit,
		/// or 0 when a suit is missing.
		/// </summary>
		public int PrimieraValue
		{
			get
			{
				int value = 0;
				foreach (ScoponeCard card in PrimieraCards)
				{
					if (card == null)
					{
						return 0;
					}
					value += primieraPoints[(int)card.CardValue];
				}
				return value;
			}
		}

		/// <summary>
		/// Gets or sets whether this set won the primiera point.
		/// </summary>
		public bool PrimieraDone
		{
			get
			{
				return primieraDone;
			}
			set
			{
				primieraDone = value;
			}
		}

		/// <summary>
		/// Gets or sets the score associated with this cards set.
		/// </summary>
		public int Score
		{
			get
			{
				return score;
			}
			set
			{
				score = value;
			}
        }

        /// <summary>
        /// Gets or sets the main suit.
        /// </summary>
        /// <value>The main suit.</value>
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

        /// <summary>
        /// Restituisce la migliore carta del seme principale per la primiera (null se il seme manca).
        /// </summary>
        /// <returns></returns>
        public ScoponeCard GetWonCard()
        {
            return GetWonCard(this.MainSuit);
        }

        private ScoponeCard GetWonCard(Suit suit)
        {
            ScoponeCard card = null;

            for (int i=0; i<cards.Count; i++)
            {
                // Within the suit the higher primiera value wins: 7, 6, Asso, 5, 4, 3, 2, figures.
                if (((ScoponeCard)cards[i]).Suit == suit) // E' del seme richiesto...
                {
                    if (card == null || primieraPoints[(int)((ScoponeCard)cards[i]).CardValue] > primieraPoints[(int)card.CardValue])
                    {
                        card = (ScoponeCard)cards[i];
                    }
                }                 
            }

            return card;
        }

        /// <summary>
        /// Gets the card.
        /// </summary>
        /// <param name="position">The position.</param>
        /// <returns></returns>
        public ScoponeCard GetCard(int position)
        {
            return (ScoponeCard)cards[position];
        }
		
		/// <summary>
		/// Clones a cards set.
		/// </summary>
		/// <returns></returns>
        public ScoponeCardSet Clone()
		{
            // The new set starts with its own lists; MainSuit is not copied, so the clone has its
            // default suit.
            ScoponeCardSet clone = new ScoponeCardSet();
			clone.BurracoType = this.BurracoType;
			clone.IsOnPlayingTable = this.IsOnPlayingTable;
			clone.IsTris = this.IsTris;
			clone.Score = this.Score;
			// The clone keeps the same id as the source, so the two cannot be told apart by
			// CardSetId.
			clone.CardSetId = this.CardSetId;
			int num = this.NumberOfCards;

			for (int i=0;i<num;i++)
			{
                ScoponeCard card = (ScoponeCard)cards[i];
				// The card objects are shared with the original, not duplicated.
				clone.AddCard(card);
			}
			clone.Scope.AddRange(this.scope);

			return clone;
		}
        #endregion

		#region public members
		/// <summary>
		/// Serializes this instance.
		/// </summary>
		/// <returns></returns>
        public string Serialize()
        {
            StringBuilder sb = new StringBuilder();
            // "N" writes the Guid as 32 digits with no hyphens, which new Guid accepts on read.
            // The booleans are written as True or False for Convert.ToBoolean, and the enum as its
            // int value.
            sb.AppendFormat(@"<cs id=""{0}"" ist=""{1}"" isot=""{2}"" bt=""{3}"" sc=""{4}"">", CardSetId.ToString("N"), IsTris, IsOnPlayingTable, (int)BurracoType, Score);
            for (int i=0; i<cards.Count; i++)
			{
                ScoponeCard card = (ScoponeCard)cards[i];
				sb.Append(card.Serialize());
			}
			sb.Append("<scope>");
			foreach (ScoponeCard card in scope)
			{
				sb.Append(card.Serialize());
			}
			sb.Append("</scope></cs>");
			return sb.ToString();
		}
        
		/// <summary>
		/// Deserializes the specified model data.
		/// </summary>
		/// <param name="modelData">The model data.</param>
		public void Deserialize( string modelData )
		{
			// Deserializzo i parametri di questo CardSet
			Match m = reCardSet.Match(modelData);
			// On a failed match the set keeps its old state. On success, cards are appended to
			// those already present, so call Clear first to avoid doubling them.
			if (m.Success)
			{
				cardSetId = new Guid(m.Groups["cardSetId"].Value);
				isTris = Convert.ToBoolean(m.Groups["isTris"].Value);
				isOnPlayingTable = Convert.ToBoolean(m.Groups["isOnTable"].Value);
                // The int is cast without checking, so a number outside BurracoTypeEnum is still
                // stored.
                burracoType = (BurracoTypeEnum)Convert.ToInt32(m.Groups["burracoType"].Value);
				score = Convert.ToInt32(m.Groups["score"].Value);

				// Deserializzo le carte che compongono questo set
                MatchCollection cardsMatchCollection = ScoponeCard.RegularExpression.Matches(m.Groups["cards"].Value);
				foreach (Match mCard in cardsMatchCollection)
				{
                    ScoponeCard card = new ScoponeCard();
					card.Deserialize(mCard.Value);
					this.AddCard(card);
				}
				foreach (Match mCard in ScoponeCard.RegularExpression.Matches(m.Groups["scope"].Value))
				{
                    ScoponeCard card = new ScoponeCard();
					card.Deserialize(mCard.Value);
					scope.Add(card);
				}
			}
		}		
		#endregion
	}

	#region Private classes
	internal class SorterBySuit : System.Collections.IComparer
	{
		#region IComparer Members

		public int Compare(object x, object y)
		{
			int ret = 0;
		    ScoponeCard a = (ScoponeCard)x;
			ScoponeCard b = (ScoponeCard)y;

			if (a.Suit == b.Suit)
			{
				// Orders by suit first and then by value within each suit.
				ret = a.CardValue.CompareTo(b.CardValue);
			}
			else
			{
				ret = a.Suit.CompareTo(b.Suit);
			}

		     return ret;		
		}

		#endregion
	}

	internal class SorterByValue : System.Collections.IComparer
	{
		#region IComparer Members

		public int Compare(object x, object y)
		{
			int ret = 0;
		    ScoponeCard a = (ScoponeCard)x;
			ScoponeCard b = (ScoponeCard)y;

			if (a.CardValue == b.CardValue)
			{
				// Orders by value first and uses suit only to break ties, which gives equal values
				// a fixed order.
				ret = a.Suit.CompareTo(b.Suit);
			}
			else
			{
				ret = a.CardValue.CompareTo(b.CardValue);
			}

		     return ret;		
		}

		#endregion
	}

	#endregion
}
