using System;
using System.Xml.Serialization;
using System.Xml.XPath;
using System.Text.RegularExpressions;

namespace Ixlarix.GameManagement.Tressette.Types
{
    /// <summary>
    /// Classe che imlementa la tabella dei punti utilizzati nel gioco del Tressette
    /// </summary>
    [Serializable()]
    [XmlRoot("TressetteScoreTable", IsNullable = true)]
    [XmlType("TressetteScoreTable")]
    public class TressetteScoreTable : ICloneable
    {
        #region Attributes
        /// <summary>
        /// Punti raccolti sul tavolo
        /// </summary>
        private int cardsOnTableScore;

        /// <summary>
        /// Punti in mano
        /// </summary>
        private int cardsInHandScore;

        /// <summary>
        /// Malus pozzetto
        /// </summary>
        private int pozzettoNotTakenPenalty;

        /// <summary>
        /// Bonus chiusura
        /// </summary>
        private int closureBonus;

        /// <summary>
        /// Punteggio totale della mano
        /// </summary>
        private int grandTotal;

        /// <summary>
        /// Punti ottenuti per disarmare l'avversario
        /// </summary>
        private int victotPoint;

        /// <summary>
        /// Regular expression
        /// </summary>
        private static Regex reScoreTable = new Regex(@"<score cot=""(?<cardsOnTableScore>[^""]+)"" cih=""(?<cardsInHandScore>[^""]+)"" pp=""(?<pozzettoNotTakenPenalty>[^""]+)"" cb=""(?<closureBonus>[^""]+)"" gt=""(?<grandTotal>[^""]+)"" vp=""(?<victorPoint>[^""]+)"" />", RegexOptions.Compiled | RegexOptions.IgnoreCase);
        #endregion Attributes

        #region Constants

        /// <summary>
        /// Value of pozzetto not taken penalty
        /// </summary>
        public const int POZZETTO_NOT_TAKEN_PENALTY = 100;

        /// <summary>
        /// Value of closure bonus
        /// </summary>
        public const int CLOSURE_BONUS = 1;
        #endregion Constants

        #region Public properties

        /// <summary>
        /// Gets/Sets cards on table score
        /// </summary>
        public int CardsOnTableScore
        {
            get { return this.cardsOnTableScore; }
            set { this.cardsOnTableScore = value; }
        }

        /// <summary>
        /// Gets/Sets cards on hand score
        /// </summary>
        public int CardsInHandScore
        {
            get { return this.cardsInHandScore; }
            set { this.cardsInHandScore = value; }
        }


        /// <summary>
        /// Gets pozzetto not taken penalty
        /// </summary>
        public int PozzettoNotTakenPenalty
        {
            get { return this.pozzettoNotTakenPenalty; }
        }
    
        /// <summary>
        /// Gets closure bonus
        /// </summary>
        public int ClosureBonus
        {
            get { return this.closureBonus; }
        }

        /// <summary>
        /// Gets total score
        /// </summary>
        public int TotalScore
        {
            get
            {
                // Only table points and the closure bonus count; hand points, the pozzetto penalty
                // and the victor point play no part in this total.
                int currentTotal = this.cardsOnTableScore + this.closureBonus;
                return  currentTotal;
            }
        }

        /// <summary>
        /// Gets grand total
        /// </summary>
        public int GrandTotal
        {
            get { return this.grandTotal; }
        }

        /// <summary>
        /// Gets scoretable regular expression
        /// </summary>
        public static Regex RegularExpression
        {
            get { return reScoreTable; }
        }


        /// <summary>
        /// Gets/Sets victor point
        /// </summary>
        public int VictorPoint
        {
            get { return this.victotPoint; }
            set { this.victotPoint = value; }
        }

        #endregion Public properties

        #region Constructors
        /// <summary>
        /// Constructor
        /// </summary>
        public  TressetteScoreTable() :this(0)
        {
        }


        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="grandTotal">Grand total</param>
        public TressetteScoreTable(int grandTotal)
        {
            // The victor point is not set here and so starts at 0.
            this.cardsInHandScore = 0;
            this.cardsOnTableScore = 0;
            this.pozzettoNotTakenPenalty = 0;
            this.closureBonus = 0;
            // Initialize grant total
            this.grandTotal = grandTotal;
        }


        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="pozzettoNotTakenPenalty">Malus pozzetto not taken</param>
        /// <param name="closureBonus">Closure bonus</param>
        /// <param name="grandTotal">Grand total</param>
        protected TressetteScoreTable(int pozzettoNotTakenPenalty, int closureBonus, int grandTotal)
        {
            this.cardsInHandScore = 0;
            this.cardsOnTableScore = 0;
            this.pozzettoNotTakenPenalty = pozzettoNotTakenPenalty;
            this.closureBonus = closureBonus;
            // Initialize grant total
            this.grandTotal = grandTotal;
        }
        #endregion Constructors

        #region Public methods
    
        /// <summary>
        /// Set pozzetto not taken penalty
        /// </summary>
        public void SetPozzettoPenalty()
        {
            // Fixed at 100 each time, so calling it twice does not add up.
            this.pozzettoNotTakenPenalty = POZZETTO_NOT_TAKEN_PENALTY;
        }


        /// <summary>
        /// Set closure bonus
        /// </summary>
        public void SetClosureBonus()
        {
            this.closureBonus = CLOSURE_BONUS;
        }

        /// <summary>
        /// Sets to zero all point values
        /// </summary>
        public void Reset()
        {
            // The grand total and the victor point stay untouched, keeping the running total
            // across hands.
            this.cardsInHandScore = 0;
            this.cardsOnTableScore = 0;
            this.pozzettoNotTakenPenalty = 0;
            this.closureBonus = 0;
        }

        /// <summary>
        /// Update grand total
        /// </summary>
        public void UpdateGrandTotal()
        {
            // Adds this hand's TotalScore each time it is called, so calling it twice for one hand
            // counts the hand twice.
            this.grandTotal = this.grandTotal + this.TotalScore;
        }

        /// <summary>
        /// Reset grand total
        /// </summary>
        public void ResetGrandTotal()
        {
            this.grandTotal = 0;
        }
        #endregion Public methods

        #region ICloneable Members

        /// <summary>
        /// Cloning a TressetteScoreTable
        /// </summary>
        /// <returns></returns>
        public object Clone()
        {
            // All six fields are value types, so the clone shares no state with the original.
            TressetteScoreTable scoreTable = new TressetteScoreTable(this.pozzettoNotTakenPenalty, this.closureBonus, this.grandTotal);
            scoreTable.CardsInHandScore = this.CardsInHandScore;
            scoreTable.CardsOnTableScore = this.CardsOnTableScore;
            scoreTable.VictorPoint = this.VictorPoint;

            return scoreTable;
        }
        #endregion

        #region Serialization

        public string Serialize()
        {
            // The attribute order must stay in step with the regular expression used by
            // Deserialize.
            return string.Format("<score cot=\"{0}\" cih=\"{1}\" pp=\"{2}\" cb=\"{3}\" gt=\"{4}\" vp=\"{5}\" />",
                                        cardsOnTableScore,
                                        cardsInHandScore,
                                        pozzettoNotTakenPenalty,
                                        closureBonus,
                                        grandTotal,
                                        victotPoint);
        }

        public void Deserialize(string modelData)
        {
            Match m = reScoreTable.Match(modelData);
            // On no match every field keeps its previous value. A matching but non-numeric field
            // makes Convert throw partway, leaving earlier fields already overwritten.
            if (m.Success)
            {
                cardsOnTableScore       = Convert.ToInt32(m.Groups["cardsOnTableScore"].Value);
                cardsInHandScore        = Convert.ToInt32(m.Groups["cardsInHandScore"].Value);
                pozzettoNotTakenPenalty = Convert.ToInt32(m.Groups["pozzettoNotTakenPenalty"].Value);
                closureBonus            = Convert.ToInt32(m.Groups["closureBonus"].Value);
                grandTotal              = Convert.ToInt32(m.Groups["grandTotal"].Value);
                victotPoint             = Convert.ToInt32(m.Groups["victorPoint"].Value);
            }
        }
        #endregion
    }
}
