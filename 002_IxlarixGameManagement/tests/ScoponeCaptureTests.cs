using System.Collections.Generic;
using System.Linq;
using Ixlarix.GameManagement.Scopone.RuleEngine;
using Ixlarix.GameManagement.Scopone.Types;
using Xunit;

namespace Ixlarix.GameManagement.Tests
{
    /// <summary>
    /// The capture options that ScoponeDiscardRule.CheckDiscard lists, through Combinations.
    /// </summary>
    public class ScoponeCaptureTests
    {
        private static ScoponeCardSet Table(params CardValue[] values)
        {
            ScoponeCardSet table = new ScoponeCardSet();
            for (int i = 0; i < values.Length; i++)
                table.AddCard(new ScoponeCard(i % 4, (int)values[i]));
            return table;
        }

        private static List<int[]> Options(CardValue played, ScoponeCardSet table)
        {
            List<ScoponeCardSet> options = ScoponeDiscardRule.CheckDiscard(new ScoponeCard((int)Suit.Bastoni, (int)played), table);
            return options.Select(o => Enumerable.Range(0, o.NumberOfCards)
                                                 .Select(i => (int)o.GetCard(i).CardValue).OrderBy(v => v).ToArray()).ToList();
        }

        [Fact]
        public void ACardOfEqualValueIsTheOnlyOption()
        {
            // 3 + 4 would also make seven, but the equal card comes first.
            List<int[]> options = Options(CardValue.Sette, Table(CardValue.Tre, CardValue.Sette, CardValue.Quattro));

            Assert.Equal(new[] { new[] { 7 } }, options);
        }

        [Fact]
        public void EverySumOfTwoOrMoreCardsIsAnOption()
        {
            List<int[]> options = Options(CardValue.Sette, Table(CardValue.Asso, CardValue.Due, CardValue.Quattro, CardValue.Cinque, CardValue.Dieci));

            Assert.Equal(2, options.Count);
            Assert.Contains(new[] { 2, 5 }, options);
            Assert.Contains(new[] { 1, 2, 4 }, options);
        }

        [Fact]
        public void NoEqualCardAndNoSumGiveNoOption()
        {
            Assert.Empty(Options(CardValue.Sei, Table(CardValue.Asso, CardValue.Quattro, CardValue.Nove)));
        }
    }
}
