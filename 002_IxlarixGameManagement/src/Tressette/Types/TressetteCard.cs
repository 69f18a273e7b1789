/*
 * Tressette playing card made of a suit and a face value, which are also packed into one integer
 * with the suit in the upper bits and the value in the low four bits. Cards sort in descending
 * order, either by the packed number or by face value alone, depending on a static flag that all
 * cards share. A card writes itself to a one-element XML-like string and reads itself back through
 * a regex that matches that format. A static helper turns declaration enum values into Italian
 * display text.
 */
#region Using directives

using System;
using System.Drawing;
using System.Text.RegularExpressions;

#endregion Using directives

namespace Ixlarix.GameManagement.Tressette.Types
{
    /// <summary>
    /// Summary description for TressetteCard
    /// </summary>
    public class TressetteCard : System.IComparable
    {
		private Suit suit;
		private CardValue value;
        /// <summary>
        /// Static, so setting CompareWithSuit on any card changes how every card sorts.
        /// </summary>
        private static bool sortWithSuit = true;
        private int cardTypeValue;
        private int cardValue;
        /// <summary>
        /// Captures the raw text of the s and v attributes, ignoring case. Deserialize reads the
        /// named groups "suit" and "value".
        /// </summary>
        private static Regex reCard = new Regex(@"<c s=""(?<suit>[^""]+)"" v=""(?<value>[^""]+)"" />", 
                                                            RegexOptions.IgnoreCase | RegexOptions.Compiled);
        /// <summary>
        /// Used by XML serialization
        /// </summary>
        public TressetteCard()
        {

        }

		/// <summary>
		/// Inizializa una carta
		/// </summary>
		/// <param name="suit">Semi</param>
		/// <param name="value">Valori</param>
		public TressetteCard(int suit, int value)
		{
			// Both are stored twice: as enums, and as integers used for ordering.
			this.suit		= (Suit)suit;
			this.value		= (CardValue)value;
            cardTypeValue   = value;
            cardValue       = suit;
            // Shifting by 4 leaves the low four bits for the value. Suit 2 and value 7 give (2 <<
            // 4) + 7 = 39. A value above 15 would spill into the suit bits.
            cardValue     <<= 4;
            cardValue      += value; 
		}

        public int ObjectKey
        {
            get
            {
                int index = 0;

                // Starts from the packed suit/value number, not the face value.
                index = cardValue;
                
                // Move left to generate an index
                index <<= 1;
                
                // Doubling makes every key even. For example, a packed value of 39 gives the key
                // 78.
                return index;
            }
        }

        public bool CompareWithSuit
        {
            get
            {
                return sortWithSuit;
            }
            set
            {
                sortWithSuit = value;
            }
        }

        public Suit Suit
        {
            get
            {
                return suit;
            }
        }

        /// <summary>
        /// Card value from 1 to 10
        /// </summary>
        public CardValue CardValue
        {
            get
            {
                return value;
            }
        }

        /// <summary>
        /// Returns the packed suit/value number. The face value alone comes from GetTypeValue or
        /// CardValue.
        /// </summary>
        public int GetCardValue
        {
            get
            {
                return cardValue;
            }
        }

        public int GetTypeValue
        {
            get
            {
                return cardTypeValue;
            }
        }
        
        
        /// <summary>
        /// Card index, equal to the combined suit and value
        /// </summary>
        public int CardIndex
        {
            get
            {
                return this.GetCardValue;
            }
        }

        public static Regex RegularExpression
        {
            get
            {
                return reCard;
            }
        }

		public override string ToString()
		{
			// Joins the value and suit enum names with a trailing space, so several cards can be
			// concatenated directly.
			return this.value.ToString() + this.suit.ToString() + " "; 
        }

        public Image CardImage()
        {
            // Loads an embedded resource named after the value enum plus ".jpg", looked up
            // relative to this type's namespace. Because the suit is not in the name, every suit
            // with the same value gets the same image.
            return new Bitmap(this.GetType(), this.value + ".jpg");
        }
        #region IComparable Members

        /// <summary>
        /// The other card is compared to this one, which reverses the usual result and gives
        /// descending order. For example, if this card is 39 and the other is 20, 20.CompareTo(39)
        /// is negative, so this card sorts first.
        /// </summary>
        public int CompareTo(object obj)
        {
            if (obj is TressetteCard)
            {
                TressetteCard tressetteCard = (TressetteCard)obj;

                if (sortWithSuit)
                {
                    return tressetteCard.cardValue.CompareTo(this.cardValue);
                }
                else
                {
                    // Suit is ignored here, so cards of equal face value but different suits
                    // compare as equal.
                    return tressetteCard.cardTypeValue.CompareTo(this.cardTypeValue);
                }
            }
            else
            {
                // This path is taken for null as well, since null is not a TressetteCard.
                throw new ArgumentException("L'oggetto non è una carta valida");
            }
        }
        #endregion

        public string Serialize()
        {
            // Writes numeric enum values in the exact format reCard matches, so Deserialize can
            // read the output back.
            return string.Format("<c s=\"{0}\" v=\"{1}\" />", (int)this.Suit, (int)this.CardValue);
        }

        public void Deserialize(string modelData)
        {
            int suit  = 0;
            int value = 0;

            // If the pattern does not match, suit and value stay 0 and the card becomes suit 0 /
            // value 0. Captured text that is not numeric makes Convert.ToInt32 throw
            // FormatException.
            Match match = reCard.Match(modelData);
            if (match.Success)
            {
                suit = Convert.ToInt32(match.Groups[@"suit"].Value);
                value = Convert.ToInt32(match.Groups[@"value"].Value);
            }

            // Rebuilds both representations with the same packing as the constructor, so sorting
            // and keys stay consistent after deserialization.
            this.suit = (Suit)suit;
            this.value = (CardValue)value;
            cardTypeValue = value;
            cardValue = suit;
            cardValue <<= 4;
            cardValue += value;

        }

        /// <summary>
        /// Transform enumerative declaration into a descriptive string declaration
        /// </summary>
        /// <param name="declarationValue"></param>
        /// <returns></returns>
        public static string GetDeclarationStringByValue(DeclarationType declarationValue)
        {
            string strDeclaration = "";

            // Each declaration maps to its Italian display phrase.
            switch (declarationValue)
            {
                case DeclarationType.Busso:
                    {
                        strDeclaration = "Busso";
                    }break;
                case DeclarationType.BussoLunghissimo:
                    {
                        strDeclaration = "Busso lunghissimo";
                    }break;
                case DeclarationType.BussoLungo:
                    {
                        strDeclaration = "Busso lungo";
                    }break;
                case DeclarationType.BussoLiscio:
                    {
                        strDeclaration = "Busso e liscio";
                    } break;
                case DeclarationType.BussoLiscioLunghissimo:
                    {
                        strDeclaration = "Busso e liscio lughissimo";
                    }break;
                case DeclarationType.BussoLiscioLungo:
                    {
                        strDeclaration = "Busso e liscio lungo";
                    }break;
                case DeclarationType.LaMigliore:
                    {
                        strDeclaration = "La migliore";
                    }break;
				case DeclarationType.Piombo:
					 {
						 strDeclaration = "Piombo";
					 }break;
				case DeclarationType.Ribusso:
				{
					strDeclaration = "Ribusso";
				}break;
				case DeclarationType.RibussoLunghissimo:
				{
					strDeclaration = "Ribusso lunghissimo";
				}break;
				case DeclarationType.RibussoLungo:
				{
					strDeclaration = "Ribusso lungo";
				}break;
				case DeclarationType.Liscio:
				{
					strDeclaration = "Liscio";
				}break;
                // Values with no case return an empty string instead of throwing.
                default:
                    {
                        strDeclaration = "";
                    }break;
            }
            
            return strDeclaration;
        }
    }
}
