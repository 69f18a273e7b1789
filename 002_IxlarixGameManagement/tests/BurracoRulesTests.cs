using System;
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

        private static ApplicatedRule AddTo(Card[] onTable, params Card[] added)
        {
            Guid id = Guid.NewGuid();
            Hashtable table = new Hashtable();
            table[id] = new CardSet(onTable, id);
            CardSet hand = new CardSet(added);
            while (hand.NumberOfCards < 11)
                hand.AddCard(C(Suit.Picche, CardValue.King));
            return new ApplicatedRule(table, new CardSet(added), id, hand, false, new CardSet());
        }

        private static string Values(CardSet set)
        {
            string values = "";
            for (int i = 0; i < set.NumberOfCards; i++)
                values += (int)set.GetCard(i).CardValue + " ";
            return values.Trim();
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

        [Fact]
        public void CardsAddedToAScalaOnTheTableGoInOrder()
        {
            Card[] run = { C(Suit.Cuori, CardValue.Four), C(Suit.Cuori, CardValue.Five), C(Suit.Cuori, CardValue.Six) };
            ApplicatedRule higher = AddTo(run, C(Suit.Cuori, CardValue.Seven), C(Suit.Cuori, CardValue.Eight));
            // the wild at the high end stands for the seven and stays there
            ApplicatedRule bothEnds = AddTo(new[] { run[0], run[1], run[2], C(Suit.Fiori, CardValue.Two) },
                C(Suit.Cuori, CardValue.Eight), C(Suit.Cuori, CardValue.Three));

            Assert.True(higher.IsCorrect());
            Assert.Equal("4 5 6 7 8", Values(higher.GetNewCardSet()));
            Assert.True(bothEnds.IsCorrect());
            Assert.Equal("3 4 5 6 2 8", Values(bothEnds.GetNewCardSet()));
        }

        [Fact]
        public void ACardOfAnotherSuitIsRefusedEvenWithAWildAfterIt()
        {
            ApplicatedRule rule = AddTo(new[] { C(Suit.Cuori, CardValue.Four), C(Suit.Cuori, CardValue.Five), C(Suit.Cuori, CardValue.Six) },
                C(Suit.Picche, CardValue.Seven), C(Suit.Fiori, CardValue.Two));

            Assert.False(rule.IsCorrect());
            Assert.Equal(ErrorCode.SUIT_ERROR, rule.GetErrorCode());
        }
    }
}
