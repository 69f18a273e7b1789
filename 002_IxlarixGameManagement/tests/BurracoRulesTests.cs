using System.Collections;
using Ixlarix.GameManagement.RuleEngine;
using Ixlarix.GameManagement.Types;
using Xunit;

namespace Ixlarix.GameManagement.Tests
{
    /// <summary>
    /// A meld put down from a hand of eleven, before the pozzetto and with nothing on the table.
    /// </summary>
    public class BurracoRulesTests
    {
        private static Card C(Suit suit, CardValue value)
        {
            return new Card((int)suit, (int)value, CardColor.Red);
        }

        private static ApplicatedRule PutDown(params Card[] meld)
        {
            CardSet hand = new CardSet(meld);
            while (hand.NumberOfCards < 11)
                hand.AddCard(C(Suit.Picche, CardValue.King));
            return new ApplicatedRule(new Hashtable(), new CardSet(meld), hand, false, new CardSet());
        }

        [Fact]
        public void AScalaOrATrisIsAValidMeld()
        {
            ApplicatedRule scala = PutDown(C(Suit.Cuori, CardValue.Four), C(Suit.Cuori, CardValue.Five), C(Suit.Cuori, CardValue.Six));
            ApplicatedRule tris = PutDown(C(Suit.Cuori, CardValue.Nine), C(Suit.Fiori, CardValue.Nine), C(Suit.Quadri, CardValue.Nine));

            Assert.True(scala.IsCorrect());
            Assert.False(scala.GetNewCardSet().IsTris);
            Assert.True(tris.IsCorrect());
            Assert.True(tris.GetNewCardSet().IsTris);
        }

        [Fact]
        public void MixedCardsOrTooFewAreRefused()
        {
            ApplicatedRule mixed = PutDown(C(Suit.Cuori, CardValue.Four), C(Suit.Picche, CardValue.Six), C(Suit.Quadri, CardValue.Nine));
            ApplicatedRule pair = PutDown(C(Suit.Cuori, CardValue.Four), C(Suit.Cuori, CardValue.Five));

            Assert.False(mixed.IsCorrect());
            Assert.Equal(ErrorCode.NO_COMBINATION, mixed.GetErrorCode());
            Assert.Equal(ErrorCode.FEW_CARDS, pair.GetErrorCode());
        }

        [Fact]
        public void SevenCardsInScalaAreABurraco()
        {
            ApplicatedRule puro = PutDown(C(Suit.Cuori, CardValue.Three), C(Suit.Cuori, CardValue.Four), C(Suit.Cuori, CardValue.Five),
                C(Suit.Cuori, CardValue.Six), C(Suit.Cuori, CardValue.Seven), C(Suit.Cuori, CardValue.Eight), C(Suit.Cuori, CardValue.Nine));
            ApplicatedRule sporco = PutDown(C(Suit.Cuori, CardValue.Three), C(Suit.Cuori, CardValue.Four), C(Suit.Cuori, CardValue.Five),
                C(Suit.None, CardValue.Jolly), C(Suit.Cuori, CardValue.Seven), C(Suit.Cuori, CardValue.Eight), C(Suit.Cuori, CardValue.Nine));

            Assert.Equal(BurracoTypeEnum.puro, puro.GetNewCardSet().BurracoType);
            Assert.Equal(BurracoTypeEnum.sporco, sporco.GetNewCardSet().BurracoType);
        }
    }
}
