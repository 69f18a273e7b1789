/*
 * A 40-card Scopone deck, held in cardsList and built in suit-major order. Callers typically
 * shuffle and cut it, then deal from the front with GetCard or GetCardSets, while GetPozzetti
 * takes cards from the back. Every random index comes from NextRandom, which uses a static
 * RNGCryptoServiceProvider shared by all instances. Serialize and Deserialize convert the deck to
 * and from a `<csk>` element that wraps each card's own serialized form, keeping the card order.
 */
using System;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;

namespace Ixlarix.GameManagement.Scopone.Types
{
    public class ScoponeCardStack
    {       
        /// <summary>
        /// Index 0 is the next card GetCard deals, and the last index is where GetPozzetti takes
        /// cards.
        /// </summary>
        public List<ScoponeCard> cardsList;

        /// <summary>
        /// Used only as the initial list capacity. The constructor loops decide the actual card
        /// count.
        /// </summary>
        private static int CARDSTACK_NUMBER         = 40;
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

        public ScoponeCardStack()
        {
            random = new Random((int)DateTime.Now.Ticks);

            cardsList = new List<ScoponeCard>(CARDSTACK_NUMBER);

            // Suits 0–3 times values 1–10 gives 40 cards.
            for (int suit = 0; suit < 4; suit++)
            {
                for (int val = 1; val < 11; val++)
                {
                    cardsList.Add(new ScoponeCard(suit, val));
                }
            }
        }

        /// <summary>
        /// When NotCreate is true, cardsList and random stay null. cardsList must then be assigned
        /// before any other member is used, since even Deserialize calls Clear on it.
        /// </summary>
        public ScoponeCardStack(bool NotCreate)
        {
            if (!NotCreate)
            {
                random = new Random((int)DateTime.Now.Ticks);

                cardsList = new List<ScoponeCard>(CARDSTACK_NUMBER);

                for (int suit = 0; suit < 4; suit++)
                {
                    for (int val = 1; val < 11; val++)
                    {
                        cardsList.Add(new ScoponeCard(suit, val));
                    }
                }
            }
        }
        #endregion

        #region Public Methods

        public void Shuffle()
        {
            int i = 0;
            ScoponeCard swap;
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
        /// Both piles come from the end of the list, the top pile first. For example, with 40 cards
        /// and two of each, top gets old indices 39 and 38 and bottom gets 37 and 36. Asking for
        /// more cards than remain throws ArgumentOutOfRangeException.
        /// </summary>
        public void GetPozzetti(out ScoponeCard[] topPozzetto, int numTopPozzetto, out ScoponeCard[] bottomPozzetto, int numBottomPozzetto)
        {
            topPozzetto = new ScoponeCard[numTopPozzetto];
            bottomPozzetto = new ScoponeCard[numBottomPozzetto];

            int cardsCount = cardsList.Count;
            int i;

            for (i = 0; i < numTopPozzetto; i++)
            {
                int index = cardsList.Count - 1;

                topPozzetto[i] = cardsList[index];

                cardsList.RemoveAt(index);
            }

            for (i = 0; i < numBottomPozzetto; i++)
            {
                int index = cardsList.Count - 1;

                bottomPozzetto[i] = cardsList[index];

                cardsList.RemoveAt(index);
            }
        }

        /// <summary>
        /// Deals alternately, one card at a time. With numOfCards 3, the first set gets front cards
        /// 0, 2 and 4 and the second gets 1, 3 and 5. If the deck runs out, GetCard throws
        /// ApplicationException partway through.
        /// </summary>
        public void GetCardSets(out ScoponeCard[] firstCardSet, out ScoponeCard[] secondCardSet, int numOfCards)
        {
            firstCardSet = new ScoponeCard[numOfCards];
            secondCardSet = new ScoponeCard[numOfCards];

            for (int i = 0; i < numOfCards; i++)
            {
                firstCardSet[i] = GetCard();
                secondCardSet[i] = GetCard();
            }
        }

        /// <summary>
        /// Deals round-robin to four sets. With numOfCards 10, all 40 cards are dealt, and the
        /// first set receives the original positions 0, 4, 8 and so on.
        /// </summary>
        public void GetCardSets(out ScoponeCard[] firstCardSet, out ScoponeCard[] secondCardSet, out ScoponeCard[] thirdCardSet, out ScoponeCard[] fourthCardSet, int numOfCards)
        {
            firstCardSet = new ScoponeCard[numOfCards];
            secondCardSet = new ScoponeCard[numOfCards];
            thirdCardSet = new ScoponeCard[numOfCards];
            fourthCardSet = new ScoponeCard[numOfCards];

            for (int i = 0; i < numOfCards; i++)
            {
                firstCardSet[i] = GetCard();
                secondCardSet[i] = GetCard();
                thirdCardSet[i] = GetCard();
                fourthCardSet[i] = GetCard();
            }
        }

        /// <summary>
        /// Moves the first cut cards to the end in order. For example, with 40 cards and cut 15,
        /// old index 15 becomes the top card. cut lies in [0, Count), so it can be 0, which leaves
        /// the deck unchanged.
        /// </summary>
        public void Cut()
        {
            int cut = NextRandom(0, cardsList.Count);

            for (int i = 0; i < cut; i++)
            {
                ScoponeCard swap = cardsList[i];
                cardsList.Add(swap);
            }

            cardsList.RemoveRange(0, cut);
        }

        public bool HasNext()
        {
            return (cardsList.Count > 0);
        }

        /// <summary>
        /// Returns a uniform value in [minValue, maxValue) by rejection sampling. For range 40,
        /// uint.MaxValue % 40 is 15, so limit is 4294967280, an exact multiple of 40. Draws at or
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
        public ScoponeCard GetCard()
        {
            ScoponeCard retCard = null;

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
            foreach (ScoponeCard card in cardsList)
                buffer.Append(card.Serialize());
            buffer.Append("</csk>");

            return buffer.ToString();
        }

        /// <summary>
        /// The list is cleared before matching, so a string without a `&lt;csk&gt;` element leaves
        /// the deck empty. Cards are parsed in document order with ScoponeCard.Deserialize.
        /// </summary>
        public void Deserialize(string modelData)
        {
            Match m = reCardStack.Match(modelData);

            cardsList.Clear();

            if (m.Success)
            {
                MatchCollection mCards = ScoponeCard.RegularExpression.Matches(m.Groups["cards"].Value);
                ScoponeCard card;
                foreach (Match mCard in mCards)
                {
                    card = new ScoponeCard();
                    card.Deserialize(mCard.Value);
                    cardsList.Add(card);
                }
            }
        }

        #endregion
    }
}
