/*
 * A 108-card deck for the general Card type, held in cardsList. It is built as two back colours,
 * Red then Blue, each with four suits of values 2–14 plus two Jolly cards. Callers typically
 * shuffle and cut it, then deal from the front with GetCard or GetCardSets, while GetPozzetti
 * takes pairs from the back. Every random index comes from NextRandom, which uses a static
 * RNGCryptoServiceProvider shared by all instances. Serialize and Deserialize convert the deck to
 * and from a `<csk>` element that wraps each card's own serialized form, keeping the card order.
 */
using System;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;

namespace Ixlarix.GameManagement.Types
{
    public class CardStack
    {       
        /// <summary>
        /// Index 0 is the next card GetCard deals, and the last index is where GetPozzetti takes
        /// cards.
        /// </summary>
        public List<Card> cardsList;

        /// <summary>
        /// Used only as the initial list capacity. With 2 colours × (4 × 13 + 2 Jolly), the
        /// constructor builds exactly 108 cards.
        /// </summary>
        private static int CARDSTACK_NUMBER         = 108;
        /// <summary>
        /// Number of full shuffle passes made by Shuffle.
        /// </summary>
        private static int NUMBER_OF_SHUFFLES       = 5;

        /// <summary>
        /// Captures the run of self-closing `&lt;c .../&gt;` card elements inside
        /// `&lt;csk&gt;...&lt;/csk&gt;` as the group "cards", ignoring case.
        /// </summary>
        private static Regex reCardStack = new Regex(
            "<csk>(?<cards>(<c[^/]*/>)*)</csk>",
            RegexOptions.IgnoreCase | RegexOptions.Compiled);

        private Random random;

        private static readonly RNGCryptoServiceProvider rng = new RNGCryptoServiceProvider();

        #region Properties

        public int RemainingCardsCount 
        {
            get 
            { 
                int tmp = cardsList.Count; 
                return tmp; 
            }
        }

        public static Regex RegularExpression 
        {
            get { return reCardStack; }
        }

        #endregion

        #region Constructors

        public CardStack()
        {
            random = new Random((int)DateTime.Now.Ticks);

            cardsList = new List<Card>(CARDSTACK_NUMBER);

            for (int suit = 0; suit < 4; suit++)
            {
                // Values 2–14 give 13 cards per suit, so each colour has 52 cards before its Jolly
                // cards.
                for (int val = 2; val < 15; val++)
                {
                    cardsList.Add(new Card(suit, val, CardColor.Red));
                }
            }

            // Each colour gets two Jolly cards, one with suit Rosso and one with suit Nero.
            cardsList.Add(new Card(Convert.ToInt32(Suit.Rosso), Convert.ToInt32(Types.CardValue.Jolly), CardColor.Red));
            cardsList.Add(new Card(Convert.ToInt32(Suit.Nero), Convert.ToInt32(Types.CardValue.Jolly), CardColor.Red));

            for (int suit = 0; suit < 4; suit++)
            {
                for (int val = 2; val < 15; val++)
                {
                    cardsList.Add(new Card(suit, val, CardColor.Blue));
                }
            }
            
            cardsList.Add(new Card(Convert.ToInt32(Suit.Rosso), Convert.ToInt32(Types.CardValue.Jolly), CardColor.Blue));
            cardsList.Add(new Card(Convert.ToInt32(Suit.Nero), Convert.ToInt32(Types.CardValue.Jolly), CardColor.Blue));
        }

        /// <summary>
        /// When NotCreate is true, cardsList and random stay null. cardsList must then be assigned
        /// before any other member is used, since even Deserialize calls Clear on it.
        /// </summary>
        public CardStack(bool NotCreate)
        {
            if (!NotCreate)
            {
                random = new Random((int)DateTime.Now.Ticks);

                cardsList = new List<Card>(CARDSTACK_NUMBER);

                for (int suit = 0; suit < 4; suit++)
                {
                    for (int val = 2; val < 15; val++)
                    {
                        cardsList.Add(new Card(suit, val, CardColor.Red));
                    }
                }

                cardsList.Add(new Card(Convert.ToInt32(Suit.Rosso), Convert.ToInt32(Types.CardValue.Jolly), CardColor.Red));
                cardsList.Add(new Card(Convert.ToInt32(Suit.Nero), Convert.ToInt32(Types.CardValue.Jolly), CardColor.Red));

                for (int suit = 0; suit < 4; suit++)
                {
                    for (int val = 2; val < 15; val++)
                    {
                        cardsList.Add(new Card(suit, val, CardColor.Blue));
                    }
                }

                cardsList.Add(new Card(Convert.ToInt32(Suit.Rosso), Convert.ToInt32(Types.CardValue.Jolly), CardColor.Blue));
                cardsList.Add(new Card(Convert.ToInt32(Suit.Nero), Convert.ToInt32(Types.CardValue.Jolly), CardColor.Blue));
            }
        }
        #endregion

        #region Public Methods

        public void Shuffle()
        {
            int i = 0;
            Card swap;
            int cardsCount = cardsList.Count;

            // Each pass is a Fisher–Yates sweep: position count is swapped with a uniform index in
            // [count, cardsCount). The sweep is repeated five times over the whole list.
            for (int shuffles = 0; shuffles < NUMBER_OF_SHUFFLES; shuffles++)
                for (int count = 0; count < cardsCount; count++)
                {
                    i = NextRandom(count, cardsCount);
                    swap = cardsList[i];
                    cardsList[i] = cardsList[count];
                    cardsList[count] = swap;
                }
        }

        /// <summary>
        /// Each loop step takes the last card for the top pile and the one before it for the bottom
        /// pile. For example, with 108 cards and numTopPozzetto 2, top gets old indices 107 and 105
        /// and bottom gets 106 and 104. Only numTopPozzetto sets the number of iterations.
        /// </summary>
        public void GetPozzetti(out Card[] topPozzetto, int numTopPozzetto, out Card[] bottomPozzetto, int numBottomPozzetto)
        {
            topPozzetto = new Card[numTopPozzetto];
            bottomPozzetto = new Card[numBottomPozzetto];

            int cardsCount = cardsList.Count;

            for (int i = 0; i < numTopPozzetto; i++)
            {
                int index = cardsList.Count - 1;

                topPozzetto[i] = cardsList[index];

                cardsList.RemoveAt(index);

                bottomPozzetto[i] = cardsList[index - 1];

                cardsList.RemoveAt(index - 1);
            }
        }

        /// <summary>
        /// Deals alternately, one card at a time. With numOfCards 3, the first set gets front cards
        /// 0, 2 and 4 and the second gets 1, 3 and 5. If the deck runs out, GetCard throws
        /// ApplicationException partway through.
        /// </summary>
        public void GetCardSets(out Card[] firstCardSet, out Card[] secondCardSet, int numOfCards)
        {
            firstCardSet = new Card[numOfCards];
            secondCardSet = new Card[numOfCards];

            for (int i = 0; i < numOfCards; i++)
            {
                firstCardSet[i] = GetCard();
                secondCardSet[i] = GetCard();
            }
        }

        /// <summary>
        /// Deals round-robin to four sets, so the first set receives the original positions 0, 4, 8
        /// and so on. Any shortage surfaces as GetCard's ApplicationException.
        /// </summary>
        public void GetCardSets(out Card[] firstCardSet, out Card[] secondCardSet, out Card[] thirdCardSet, out Card[] fourthCardSet, int numOfCards)
        {
            firstCardSet = new Card[numOfCards];
            secondCardSet = new Card[numOfCards];
            thirdCardSet = new Card[numOfCards];
            fourthCardSet = new Card[numOfCards];

            for (int i = 0; i < numOfCards; i++)
            {
                firstCardSet[i] = GetCard();
                secondCardSet[i] = GetCard();
                thirdCardSet[i] = GetCard();
                fourthCardSet[i] = GetCard();
            }
        }

        /// <summary>
        /// Moves the first cut cards to the end in order. For example, with 108 cards and cut 30,
        /// old index 30 becomes the top card. A cut of 0 leaves the deck unchanged.
        /// </summary>
        public void Cut()
        {
            int cut = NextRandom(0, cardsList.Count);

            for (int i = 0; i < cut; i++)
            {
                Card swap = cardsList[i];
                cardsList.Add(swap);
            }

            cardsList.RemoveRange(0, cut);
        }

        public bool HasNext()
        {
            return (cardsList.Count > 0);
        }

        /// <summary>
        /// Returns a uniform value in [minValue, maxValue) by rejection sampling. For range 108,
        /// uint.MaxValue % 108 is 75, so limit is 4294967220, an exact multiple of 108. Draws at or
        /// above it are retried, so each remainder is equally likely.
        /// </summary>
        private static int NextRandom(int minValue, int maxValue)
        {
            // An empty or reversed range returns minValue. For example, Cut on an empty deck gets
            // 0.
            if (maxValue <= minValue)
                return minValue;

            uint range = (uint)(maxValue - minValue);
            uint limit = uint.MaxValue - (uint.MaxValue % range);
            byte[] buffer = new byte[4];
            uint value;

            do
            {
                rng.GetBytes(buffer);
                value = BitConverter.ToUInt32(buffer, 0);
            } while (value >= limit);

            return (int)(minValue + (value % range));
        }

        /// <summary>
        /// Deals from the front of the list. An empty deck throws ApplicationException instead of
        /// returning null.
        /// </summary>
        public Card GetCard()
        {
            Card retCard = null;

            if (cardsList.Count > 0)
            {
                retCard = cardsList[0];
                cardsList.RemoveAt(0);
            }
            else
            {
                throw new ApplicationException("Non ci sono più carte nel tallone");
            }

            return retCard;
        }

        public string Serialize()
        {
            StringBuilder buffer = new StringBuilder();

            buffer.Append("<csk>");
            foreach(Card card in cardsList)
                buffer.Append(card.Serialize());
            buffer.Append("</csk>");

            return buffer.ToString();
        }

        /// <summary>
        /// The list is cleared before matching, so a string without a `&lt;csk&gt;` element leaves
        /// the deck empty. Cards are parsed in document order with Card.Deserialize.
        /// </summary>
        public void Deserialize(string modelData)
        {
            Match m = reCardStack.Match(modelData);

            cardsList.Clear();

            if (m.Success)
            {
                System.Text.RegularExpressions.MatchCollection mCards = Card.RegularExpression.Matches(m.Groups["cards"].Value);
                Card card;
                foreach (Match mCard in mCards)
                {
                    card = new Card();
                    card.Deserialize(mCard.Value);
                    cardsList.Add(card);
                }
            }
        }

        #endregion
    }
}
