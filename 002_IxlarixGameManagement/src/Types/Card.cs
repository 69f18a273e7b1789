/*
 * Represents a playing card by suit, value and color, and packs suit and value into one integer
 * used for ordering and keys. The constructor and Deserialize build that integer the same way, so
 * a card read back from Serialize output compares like the original. The ordering rule sits in a
 * static flag shared by all cards.
 */
using System;
using System.Text.RegularExpressions;
using System.Resources;
using System.Drawing;

namespace Ixlarix.GameManagement.Types
{
	/// <summary>
	/// Implementa la struttura di una carta da gioco
	/// </summary>
	[Serializable]
	public class Card : IComparable
	{
        private Suit suit;
        private CardValue value;
        private int cardTypeValue;
        /// <summary>
        /// Holds the suit in the bits above the low four and the value in the low four, so the
        /// value must stay below 16 or it spills into the suit bits; cardTypeValue keeps the value
        /// alone.
        /// </summary>
        private int cardValue;
        private CardColor color;
	
		// se la variabile è true, la comparazione successiva viene fatta per seme
		private static bool sortWithSuit = true;

        private static Regex reCard = new Regex("<c s=\"(?<suit>[^\"]+)\" v=\"(?<value>[^\"]+)\" c=\"(?<color>[^\"]+)\" />", RegexOptions.Compiled | RegexOptions.IgnoreCase);

		
		public Card() 
		{}

        
		public Card(int suit, int value, CardColor color)
		{
			this.suit = (Suit)suit;
			this.value = (CardValue)value;
			this.color = color;
            
            cardTypeValue = value;
            cardValue = suit;
			// Example: suit 2 and value 7 give (2 << 4) + 7 = 39.
			cardValue <<=4;
			cardValue += value;
		}

        /// <summary>
        /// Gets object key
        /// </summary>
        public int ObjectKey
        {
            get
            {
                int key = 0;
                key = cardValue;
                // Shifting left one bit leaves room for the color, e.g. packed 39 with color 1
                // gives 79.
                key <<= 1;
                key += Convert.ToInt32(color);
                return key;
            }
        }

		/// <summary>
		/// Imposta il tipo di comparazione tra carte
		/// </summary>
		public bool CompareWithSuit
		{
			get{return Card.sortWithSuit;}
			// The setter changes the static flag, so every Card, not only this one, switches
			// comparison mode.
			set{Card.sortWithSuit = value;}
		}


		public Suit Suit
		{
			get{return this.suit;}
		}
		
		public CardValue CardValue
		{
			get{return this.value;}
		}

        public int GetCardValue
        {
            get { return cardValue; }
        }
		
        public int GetTypeValue
        {
            get { return cardTypeValue; }
        }

        public CardColor CardColor
        {
            get { return this.color; }
            set { this.color = value; }
        }

        public int CardIndex
        {
            get { return Convert.ToInt32(this.color) + this.GetCardValue; }
        }

        public static Regex RegularExpression
        {
            get { return reCard; }
        }

        /// <summary>
        /// Returns carta in string format (value, suit and color)
        /// </summary>
        /// <returns></returns>
        public override string ToString()
        {
            return this.value.ToString() +
             this.suit.ToString() + "-" +
             this.CardColor.ToString();
        }
		
        /// <summary>
        /// Returns carta image
        /// </summary>
        /// <returns></returns>
        public Image CardImage()
		{
			// The resource name uses only the value, so cards of every suit and color with the
			// same value load the same image.
			return new Bitmap(this.GetType(),this.value + ".jpg");
		}
		
        /// <summary>
        /// Compara due carte
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        public int CompareTo(object obj)
		{
			if(obj is Card)
			{
				Card b = (Card) obj;
                // The arguments are compared as b against this, so sorting yields descending
                // order: by packed suit and value, or by value alone when the flag is off.
                if (Card.sortWithSuit)
                    return b.cardValue.CompareTo(this.cardValue);
                else
                    return b.cardTypeValue.CompareTo(this.cardTypeValue);
			}
			else
			{
				throw new ArgumentException("L'oggetto non è una carta valida");
			}
		}


        #region Serialization

        public string Serialize()
        {
            return string.Format(  "<c s=\"{0}\" v=\"{1}\" c=\"{2}\" />",
                                        (int) this.Suit ,
                                        (int) this.CardValue,
                                        (int) this.CardColor   );
        }

        public void Deserialize(string modelData)
        {
            // If the string does not match, these zeros are applied, so the card becomes suit,
            // value and color zero instead of keeping its old state.
            int suit = 0;
            int val = 0;
            int color = 0;


            Match m=reCard.Match(modelData);
            if(m.Success)
            {
                suit = Convert.ToInt32(m.Groups["suit"].Value);
                val = Convert.ToInt32(m.Groups["value"].Value);
                color = Convert.ToInt32(m.Groups["color"].Value);

            }
            
            this.suit = (Suit)suit;
            this.value = (CardValue)val;
            this.color = (CardColor)color;

            this.cardTypeValue = val;
            this.cardValue = suit;
            this.cardValue <<= 4;
            this.cardValue += val;


        }

        #endregion
    }
}
