using System;
using System.Drawing;
using System.Resources;
using System.Text.RegularExpressions;

namespace Ixlarix.GameManagement.Scopone.Types
{
	/// <summary>
	/// Summary description for ScoponeCard.
	/// </summary>
	public class ScoponeCard : IComparable
	{
		#region variable

		private Suit suit;
		private CardValue value;
		// value in the range <1..10>
		// is a cache for the ...Value property
		private int cardTypeValue;

		// value in the range <1..40>
		// is a cache for the CardIndex property
		private int cardValue;

		// with sort context
		private static bool sortWithSuit = true;

		private static Regex reCard = new Regex("<c s=\"(?<suit>[^\"]+)\" v=\"(?<value>[^\"]+)\" />", RegexOptions.Compiled | RegexOptions.IgnoreCase);
		#endregion

		#region constructor

		// constructor

		public ScoponeCard()
		{
		}

		public ScoponeCard(int suit, int value)
		{
			this.suit = (Suit)suit;
			this.value = (CardValue)value;

			// build the cached cardTypeValue field
			this.cardTypeValue = value;

			// build the cached cardValue field
			this.cardValue = suit;
			// Packs suit into the high bits and value into the low four bits: suit 2, value 7
			// gives (2 << 4) + 7 = 39. Values above 15 would spill into the suit bits.
			this.cardValue <<= 4;
			this.cardValue += value;
		}
		#endregion

		#region proprieties

		public int ObjectKey
		{
			get {
				int returnValue = 0;

				returnValue = cardValue;
				// Doubles the packed suit/value key, so suit 2, value 7 gives 78.
				returnValue <<= 1;

				return returnValue;
			}
		}

		public bool CompareWithSuit
		{
			get {
				return sortWithSuit;
			}

			// Writes a static field, so setting it on one card changes the sort mode for every
			// ScoponeCard.
			set {
				 sortWithSuit = value;
			}
		}

		// suit of the card
		public Suit Suit
		{
			get { return suit; }
		}

		// value (CardValue enumerator) of the card
		public CardValue CardValue
		{
			get { return value; }
		}

		// value in the range <1..40>
		// is a cache for the ...Value property
		public int GetCardValue
		{
			get { return cardValue; }
		}

		// value in the range <1..10>
		// is a cache for the Index property
		public int GetTypeValue
		{
			get { return cardTypeValue; }
		}

		public int CardIndex
		{
			get { return GetCardValue; }
		}

		public static Regex RegularExpression
		{
			get { return reCard; }
		}

		#endregion

		#region costructor

		// return the text of the card value

		public override string ToString()
		{
			return this.value.ToString() + this.suit.ToString() + "";
		}


		// return the .jpg image of the card ([value].jpg)
		public Image CardImage()
		{
			// fetch from the assembly resources
			return new Bitmap(this.GetType(), this.value + ".jpg");
		}

		// IComparable implementation
		public int CompareTo(object obj)
		{
			// is the parameter a Scopone card?
			if (obj is ScoponeCard)
			{
				ScoponeCard card = (ScoponeCard)obj;

				if (sortWithSuit == true)
				{
					// Compares the argument against this card, so sorting puts higher keys first.
					return card.cardValue.CompareTo(this.cardValue);
				}
				else
				{
					// Ignores the suit, so cards of equal value compare as equal.
					return card.cardTypeValue.CompareTo(this.cardTypeValue);
				}
			}
			else
				throw new ArgumentException("L'oggetto non è una carta valida");
		}

		#endregion

		#region Setter
		public string Serialize()
		{
			// Must stay in step with reCard; Deserialize parses this exact layout.
			return String.Format("<c s=\"{0}\" v=\"{1}\" />", (int)this.Suit, (int)this.CardValue);
		}
		public void Deserialize(string modelData)
		{
			int suitValue=0;
			int valueValue=0;

			Match m = reCard.Match(modelData);
			// When the text does not match, both parts stay 0 and the card ends up with suit 0,
			// value 0.
			if (m.Success) {
				// Throws FormatException or OverflowException if the captured text is not a valid
				// Int32.
				suitValue = Convert.ToInt32(m.Groups["suit"].Value);
				valueValue = Convert.ToInt32(m.Groups["value"].Value);
			}

			this.suit = (Suit)suitValue;
			this.value = (CardValue)valueValue;
			// build the cached cardTypeValue field
			this.cardTypeValue = valueValue;
			// build the cached cardValue field
			this.cardValue = suitValue;
			this.cardValue <<= 4;
			this.cardValue += valueValue;
		}
		#endregion
	}

}
