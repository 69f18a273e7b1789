/*
 * Tracks the score of one hand plus a running grand total, and converts it to and from a single
 * XML-like tag. The per-hand values (cards on table, cards in hand, penalty and bonus) combine
 * into TotalScore. UpdateGrandTotal adds that total to the grand total, and Reset then clears the
 * per-hand values for the next hand. Serialize and Deserialize share one attribute layout, which
 * is matched by a static compiled regex that is also exposed to callers.
 */
using System;
using System.Text.RegularExpressions;

using Ixlarix.GameManagement.Tressette.Types;

namespace Ixlarix.GameManagement.Types
{
	public class ScoreTable : ICloneable
	{
		/// <summary>
		/// Fixed amounts used by SetPozzettoPenalty and SetClosureBonus. The penalty and bonus have
		/// no public setters, so only these methods, the constructors, Reset and Deserialize change
		/// them.
		/// </summary>
		public const int POZZETTO_NOT_TAKEN_PENALTY = 100;
		public const int CLOSURE_BONUS = 100;

		private int cardsOnTableScore;
		private int cardsInHandScore;
		private int pozzettoNotTakenPenalty;
		private int closureBonus;
		private int grandTotal;
		/// <summary>
		/// Read and written through VictorPoint. Reset leaves it unchanged, and the public
		/// constructors leave it at 0.
		/// </summary>
		private int victotPoint;

		public int CardsOnTableScore
		{
			get { return this.cardsOnTableScore; }
			set { this.cardsOnTableScore = value; }
		}

		public int CardsInHandScore
		{
			get { return this.cardsInHandScore; }
			set { this.cardsInHandScore = value; }
		}

		public int PozzettoNotTakenPenalty
		{
			get { return this.pozzettoNotTakenPenalty; }
		}

		public int ClosureBonus
		{
			get { return this.closureBonus; }
		}

		public int TotalScore
		{
			get 
			{ 
				// Table cards and bonus add, while hand cards and penalty subtract. For example,
				// cot 30 and cih 12 with the penalty set and no bonus give 30 + 0 - 12 - 100 =
				// -82.
				int totalScore = this.cardsOnTableScore + this.closureBonus - this.cardsInHandScore - this.pozzettoNotTakenPenalty;

				return totalScore;
			}
		}

		public int GrandTotal
		{
			get { return this.grandTotal; }
		}
		
		public static Regex RegularExpression
		{
			get { return ScoreTable.reScoreTable; }
		}

		public int VictorPoint
		{
			get { return this.victotPoint; }
			set { this.victotPoint = value; }
		}

		public ScoreTable() : this(0)
		{ }

		/// <summary>
		/// Per-hand values start at 0, and grandTotal can be seeded to carry an earlier total
		/// forward.
		/// </summary>
		public ScoreTable(int grandTotal)
		{
			this.cardsInHandScore = 0;
			this.cardsOnTableScore = 0;
			this.pozzettoNotTakenPenalty = 0;
			this.closureBonus = 0;
			this.grandTotal = grandTotal;
		}

		/// <summary>
		/// Used by Clone to copy the penalty and bonus, since neither has a public setter.
		/// </summary>
		protected ScoreTable(int pozzettoNotTakenPenalty,int closureBonus,int grandTotal)
		{
			this.cardsInHandScore = 0;
			this.cardsOnTableScore = 0;
			this.pozzettoNotTakenPenalty = pozzettoNotTakenPenalty;
			this.closureBonus = closureBonus;
			this.grandTotal = grandTotal;
		}

		public void SetPozzettoPenalty()
		{
			this.pozzettoNotTakenPenalty = POZZETTO_NOT_TAKEN_PENALTY;
		}

		public void SetClosureBonus()
		{
			this.closureBonus = CLOSURE_BONUS;
		}

		public void Reset()
		{
			this.cardsInHandScore = 0;
			this.cardsOnTableScore = 0;
			this.pozzettoNotTakenPenalty = 0;
			this.closureBonus = 0;
		}

		/// <summary>
		/// Call this once per hand, before Reset. Calling it twice adds the same hand twice, and
		/// calling it after Reset adds 0.
		/// </summary>
		public void UpdateGrandTotal()
		{
			this.grandTotal += this.TotalScore;
		}

		public void ResetGrandTotal()
		{
			this.grandTotal = 0;
		}

		#region ICloneable Members

		/// <summary>
		/// Copies all six stored values into a new instance, so later changes to the clone do not
		/// affect this table.
		/// </summary>
		public object Clone()
		{
			ScoreTable t = new ScoreTable(this.pozzettoNotTakenPenalty,this.closureBonus,this.grandTotal);
			t.CardsInHandScore = this.CardsInHandScore;
			t.CardsOnTableScore = this.CardsOnTableScore;
			t.VictorPoint = this.VictorPoint;
			return t;
		}
		#endregion

		#region IXmlSerializer Members

		public string Serialize()
		{
			// Attribute order and spacing must match reScoreTable exactly, or Deserialize will no
			// longer read this output. For example: <score cot="30" cih="12" pp="100" cb="0"
			// gt="-82" vp="0" />.
			string modelDataFormat = "<score cot=\"{0}\" cih=\"{1}\" pp=\"{2}\" cb=\"{3}\" gt=\"{4}\" vp=\"{5}\" />";
			return String.Format(modelDataFormat, this.cardsOnTableScore, this.cardsInHandScore, this.pozzettoNotTakenPenalty, this.closureBonus, this.grandTotal,this.victotPoint);
		}

		public void Deserialize(string modelData)
		{
			// The regex is not anchored, so the tag may sit inside a longer string. When nothing
			// matches, every field keeps its current value.
			System.Text.RegularExpressions.Match matchScoreTable = ScoreTable.reScoreTable.Match(modelData);
			if (matchScoreTable.Success)
			{
				// Captures accept any text without a quote, so a non-numeric value makes
				// Int32.Parse throw FormatException. Fields assigned earlier in the sequence keep
				// their new values.
				this.cardsOnTableScore = Int32.Parse(matchScoreTable.Groups["cardsOnTableScore"].Value);
				this.cardsInHandScore = Int32.Parse(matchScoreTable.Groups["cardsInHandScore"].Value);
				this.pozzettoNotTakenPenalty = Int32.Parse(matchScoreTable.Groups["pozzettoNotTakenPenalty"].Value);
				this.closureBonus = Int32.Parse(matchScoreTable.Groups["closureBonus"].Value);
				this.grandTotal = Int32.Parse(matchScoreTable.Groups["grandTotal"].Value);
				this.victotPoint = Int32.Parse(matchScoreTable.Groups["victorPoint"].Value);
			}
		}

		#endregion

		/// <summary>
		/// Case-insensitive and built once per type, with groups named after the fields they fill.
		/// </summary>
		private static readonly Regex reScoreTable = new Regex(@"<score cot=""(?<cardsOnTableScore>[^""]+)"" cih=""(?<cardsInHandScore>[^""]+)"" pp=""(?<pozzettoNotTakenPenalty>[^""]+)"" cb=""(?<closureBonus>[^""]+)"" gt=""(?<grandTotal>[^""]+)"" vp=""(?<victorPoint>[^""]+)"" />",RegexOptions.Compiled | RegexOptions.IgnoreCase);
	}
}
