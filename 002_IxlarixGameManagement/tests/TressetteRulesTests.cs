using Ixlarix.GameManagement.Tressette.Types;
using Xunit;

namespace Ixlarix.GameManagement.Tests
{
    public class TressetteRulesTests
    {
        private static TressetteCard C(Suit suit, CardValue value)
        {
            return new TressetteCard((int)suit, (int)value);
        }

        [Fact]
        public void TheHighestCardOfTheLeadingSuitTakesTheTrick()
        {
            TressetteCard asso = C(Suit.Denari, CardValue.Asso);
            TressetteCardSet trick = new TressetteCardSet(new TressetteCard[] {
                C(Suit.Denari, CardValue.Quattro), C(Suit.Spade, CardValue.Tre), asso, C(Suit.Denari, CardValue.Sette) });
            trick.MainSuit = Suit.Denari;

            // The Tre is stronger but of another suit; the Asso beats the Sette and the Quattro.
            Assert.Equal(asso.ObjectKey, trick.GetWonCard().ObjectKey);
        }

        [Fact]
        public void AHandScoresAPointAnAssoAndOneForEveryThreeFiguresTwosOrThrees()
        {
            TressetteCardSet taken = new TressetteCardSet(new TressetteCard[] {
                C(Suit.Denari, CardValue.Asso), C(Suit.Coppe, CardValue.Asso), C(Suit.Spade, CardValue.Tre),
                C(Suit.Spade, CardValue.Due), C(Suit.Bastoni, CardValue.Dieci), C(Suit.Coppe, CardValue.Otto),
                C(Suit.Coppe, CardValue.Quattro) });

            // Two Assi, one point for the Tre, Due and Dieci; the Otto alone adds nothing.
            Assert.Equal(3, taken.GetScore());
            Assert.Equal(3, taken.Score);
        }
    }
}
