using System;
using System.Text.RegularExpressions;

namespace Ixlarix.GameManagement.Scopone.Types
{
	/// <summary>
	/// This class represents the score chart
	/// </summary>
	public class ScoponeScoreTable : ICloneable
    {
        #region constants
        /// <summary>
        /// Pozzetto not taken penalty
        /// </summary>
        public const int POZZETTO_NOT_TAKEN_PENALTY = 100;

		/// <summary>
		/// Closure
		/// </summary>
		public const int CLOSURE_BONUS = 1;
        #endregion

        #region private members
        private int cardsOnTableScore;
        private int cardsInHandScore;
        private int pozzettoNotTakenPenalty;
        private int closureBonus;
        private int grandTotal;
        /// <summary>
        /// Only this field is set through VictorPoint and carried by Serialize, Deserialize and
        /// Clone; no constructor assigns it, so it starts at 0.
        /// </summary>
        private int victotPoint;
        #endregion

        #region static properties
        /// <summary>
        /// Regular expression.
        /// </summary>
        public static Regex RegularExpression
        {
            get
            {
                return reScoreTable;
            }
        }
        #endregion

        #region static members

        /// <summary>
        /// Attributes must appear in exactly this order, with double quotes and single spaces, or
        /// the whole tag fails to match; Serialize writes the same layout, so change both together.
        /// </summary>
        static private Regex reScoreTable = new Regex(@"<score cot=""(?<cardsOnTableScore>[^""]+)"" cih=""(?<cardsInHandScore>[^""]+)"" pp=""(?<pozzettoNotTakenPenalty>[^""]+)"" cb=""(?<closureBonus>[^""]+)"" gt=""(?<grandTotal>[^""]+)"" vp=""(?<victorPoint>[^""]+)"" />", RegexOptions.IgnoreCase | RegexOptions.Compiled);
        #endregion

		#region public properties
		/// <summary>
		/// Gets or sets the cards on the table score.
		/// </summary>
		/// <value>The cards on table score.</value>
		public int CardsOnTableScore
		{
			get
			{                
				return cardsOnTableScore;
			}
			set
			{
				cardsOnTableScore = value;
			}
        }

		/// <summary>
		/// Gets or sets the cards in the players hand score.
		/// </summary>
		/// <value>The cards in hand score.</value>
		public int CardsInHandScore
		{
			get
			{
                return cardsInHandScore;
			}
			set
			{
				cardsInHandScore = value;
			}
		}

		/// <summary>
		/// Gets the pozzetto not taken penalty.
		/// </summary>
		/// <value>The pozzetto not taken score.</value>
		public int PozzettoNotTakenPenalty
		{
			get
			{
			    return pozzettoNotTakenPenalty;
			}
		}

		/// <summary>
		/// Gets the closure bonus.
		/// </summary>
		/// <value>The closure bonus.</value>
		public int ClosureBonus
		{
			get
			{
				return closureBonus;
			}
		}

		/// <summary>
		/// Gets the total score.
		/// </summary>
		/// <value>The total score.</value>
		public int TotalScore
		{
			get
			{
                // Only the table score and the closure bonus count; the cards-in-hand score and
                // the pozzetto penalty are stored and serialized but never added. Example: cot 7
                // with the bonus set gives 7 + 1 = 8.
                int ret = cardsOnTableScore + closureBonus; 
                return ret;
			}
		}

		/// <summary>
		/// Gets the grand total.
		/// </summary>
		/// <value>The grand total.</value>
		public int GrandTotal
		{
			get
			{
				return grandTotal;
			}
		}

		/// <summary>
		/// Gets or sets the victot point.
		/// </summary>
		/// <value>The victot point.</value>
		public int VictorPoint
		{
			get
			{
				return victotPoint;
			}
			set
			{
				victotPoint = value;
			}
        }
        # endregion

        #region constructors
        /// <summary>
        /// Constructs a ScoreTable with a 0 grand total score.
        /// </summary>
        public ScoponeScoreTable()
            : this(0){
		}

        /// <summary>
        /// Initializes a new instance of the <see cref="ScoponeScoreTable"/> class.
        /// </summary>
        /// <param name="grandTotal">The grand total.</param>
		public ScoponeScoreTable(int grandTotal)
		{
			// Set score to 0...
            this.cardsInHandScore = 0;
            this.cardsOnTableScore = 0;
            this.pozzettoNotTakenPenalty = 0;
            this.closureBonus = 0;
            // The victor point is not set here and stays at its default of 0.
            this.grandTotal = grandTotal;
		}

        /// <summary>
        /// Initializes a new instance of the <see cref="ScoponeScoreTable"/> class.
        /// </summary>
        /// <param name="pozzettoNotTakenPenalty">The pozzetto not taken penalty.</param>
        /// <param name="closureBonus">The closure bonus.</param>
        /// <param name="grandTotal">The grand total.</param>
		protected ScoponeScoreTable( int pozzettoNotTakenPenalty, 
			int closureBonus, int grandTotal ) 
        {
            this.cardsInHandScore = 0;
            this.cardsOnTableScore = 0;
            // Protected so that only Clone and subclasses can seed the penalty and bonus directly;
            // public callers must use SetPozzettoPenalty and SetClosureBonus.
            this.pozzettoNotTakenPenalty = pozzettoNotTakenPenalty;
            this.closureBonus = closureBonus;
            this.grandTotal = grandTotal;

        }
        #endregion       
        
        #region public members
        /// <summary>
        /// Sets the pozzetto penalty.
        /// </summary>
        public void SetPozzettoPenalty()
		{
            // Assigns the fixed constant rather than adding it, so calling this twice still leaves
            // 100.
            this.pozzettoNotTakenPenalty = POZZETTO_NOT_TAKEN_PENALTY;
        }

        /// <summary>
        /// Sets the closure bonus.
        /// </summary>
        public void SetClosureBonus()
		{
            this.closureBonus = CLOSURE_BONUS;
		}

		/// <summary>
		/// Resets (but not the grand total).
		/// </summary>
        public void Reset()
		{
            // The grand total and the victor point are left untouched so that they carry over from
            // one hand to the next.
            this.cardsInHandScore = 0;
            this.cardsOnTableScore = 0;
            this.pozzettoNotTakenPenalty = 0;
            this.closureBonus = 0;
		}

        /// <summary>
        /// Updates the grand total.
        /// </summary>
        public void UpdateGrandTotal()
		{
            // Call this once per hand, before Reset; each extra call adds TotalScore again.
            // Example: 20 + 8 gives 28.
            this.grandTotal = this.grandTotal + TotalScore;
		}

        /// <summary>
        /// Resets the grand total.
        /// </summary>
        public void ResetGrandTotal()
		{
            this.grandTotal = 0;
        }
        #endregion

        #region ICloneable Members
        /// <summary>
        /// Creates a new object (clone) that is a copy of the current instance.
        /// </summary>
        /// <returns>
        /// A new object that is a copy of this instance.
        /// </returns>
        public object Clone()
        {
            // The cloned table starts as a separate object, so changes to its scores do not affect
            // the source.
            ScoponeScoreTable newScoreTable = new ScoponeScoreTable(this.pozzettoNotTakenPenalty,
                this.closureBonus, this.grandTotal);
            newScoreTable.CardsInHandScore = this.CardsInHandScore;
            newScoreTable.CardsOnTableScore = this.CardsOnTableScore;
			newScoreTable.VictorPoint = this.VictorPoint;
            return newScoreTable;
        }
        #endregion

		#region public members
		/// <summary>
		/// Serializes this instance.
		/// </summary>
		/// <returns></returns>
        public string Serialize()
        {
            string modelString = @"<score cot=""{0}"" cih=""{1}"" pp=""{2}"" cb=""{3}"" gt=""{4}"" vp=""{5}"" />";
            // string.Format uses the current culture, while Deserialize reads each group back with
            // Convert.ToInt32, so both ends should run under a compatible culture.
            return string.Format(modelString, cardsOnTableScore, cardsInHandScore, pozzettoNotTakenPenalty, closureBonus,
                                    grandTotal, victotPoint);
        }
        
		/// <summary>
		/// Deserializes the model data.
		/// </summary>
		/// <param name="modelData">The model data.</param>
		public void Deserialize( string modelData )
		{
            Match m = reScoreTable.Match(modelData);
            // If the markup does not match, every field keeps its previous value and the caller is
            // not told.
            if (m.Success)
            {
                // A group that matches but is not an integer makes Convert throw a FormatException
                // after the earlier fields have already been overwritten.
                cardsOnTableScore = Convert.ToInt32(m.Groups["cardsOnTableScore"].Value);
                cardsInHandScore = Convert.ToInt32(m.Groups["cardsInHandScore"].Value);
                pozzettoNotTakenPenalty = Convert.ToInt32(m.Groups["pozzettoNotTakenPenalty"].Value);
                closureBonus = Convert.ToInt32(m.Groups["closureBonus"].Value);
                grandTotal = Convert.ToInt32(m.Groups["grandTotal"].Value);
				victotPoint = Convert.ToInt32(m.Groups["victorPoint"].Value);
            }
		}		
		#endregion
    }
}
