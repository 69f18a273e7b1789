/*
 * Models a 40-card deck as an ordered list whose front is the next card dealt. The deck is built
 * in suit order, then shuffled and cut using a rejection-sampled cryptographic random source. It
 * is consumed from the back for the pozzetti and from the front, card by card, for the players'
 * hands. Serialize and Deserialize turn the remaining cards into a csk element of per-card tags
 * and back, relying on TressetteCard's own format and pattern.
 */
using System;
using System.Text;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.Text.RegularExpressions;

namespace Ixlarix.GameManagement.Tressette.Types
{
    public class TressetteCardStack
    {
        #region Variables

        /// <summary>
        /// Public and mutable, with index 0 dealt next by GetCard. It is null when the stack is
        /// built with NotCreate true, until something assigns it.
        /// </summary>
        public List<TressetteCard> cardsList;
        private static readonly RNGCryptoServiceProvider rng = new RNGCryptoServiceProvider();

        /// <summary>
        /// Used only as the list's starting capacity. The actual card count comes from the loops: 4
        /// suits times numbers 4 to 13.
        /// </summary>
        private static int CARDSTACK_NUMBER = 40;
        private static int NUMBER_OF_SHUFFLES = 5;

        #endregion

        #region Properties

        public int RemainingCardsCount
        {
            get
            {
                return cardsList.Count;
            }
        }

        #endregion

        #region Regular Expression

        /// <summary>
        /// Captures the run of self-closing c tags between csk and /csk. A tag may contain no slash
        /// before its closing /&gt;.
        /// </summary>
        private static Regex reCardStack = new Regex("<csk>(?<cards>(<c[^/]*/>)*)</csk>"
                                    , RegexOptions.Compiled | RegexOptions.IgnoreCase);

        public static Regex RegularExpression
        {
            get
            {
                return reCardStack;
            }
        }

        #endregion

        #region Constructor

        /// <summary>
        /// Builds suits 0 to 3, each holding card numbers 4 through 13, for 40 cards in suit order.
        /// </summary>
        public TressetteCardStack()
        {
            cardsList = new List<TressetteCard>(CARDSTACK_NUMBER);

            int semeNumber, cardNumber;
            for (semeNumber = 0; semeNumber < 4; semeNumber++)
            {
                for (cardNumber = 4; cardNumber < 14; cardNumber++)
                {
                    cardsList.Add(new TressetteCard(semeNumber, cardNumber));
                }
            }
        }

        /// <summary>
        /// With NotCreate true, building is skipped and cardsList stays null, so Deserialize,
        /// RemainingCardsCount and every dealing method throw until cardsList is set. With false it
        /// behaves like the parameterless constructor.
        /// </summary>
        public TressetteCardStack(bool NotCreate)
        {
            if (!NotCreate)
            {
                cardsList = new List<TressetteCard>(CARDSTACK_NUMBER);

                int semeNumber, cardNumber;
                for (semeNumber = 0; semeNumber < 4; semeNumber++)
                {
                    for (cardNumber = 4; cardNumber < 14; cardNumber++)
                    {
                        cardsList.Add(new TressetteCard(semeNumber, cardNumber));
                    }
                }
            }
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Each inner pass is a Fisher-Yates shuffle: position n swaps with a random position in
        /// [n, count). With 40 cards, n=0 picks from 0..39, while n=39 can only swap with itself.
        /// </summary>
        public void Shuffle()
        {
            int i = 0;
            TressetteCard card;

            int maxIndex = cardsList.Count;

            // ripeto il mescolamento per poche volte dovrebbero bastare

            for (int j = 0; j < NUMBER_OF_SHUFFLES; j++)
            {
                for (int n = 0; n < maxIndex; n++)
                {
                    i = NextRandom(n, maxIndex);

                    card = cardsList[i];

                    cardsList[i] = cardsList[n];
                    cardsList[n] = card;
                }
            }
        }
        /// <summary>
        /// Removes cards from the end of the list, top pozzetto first. From 40 cards with 4 and 4,
        /// top gets former indices 39 to 36 and bottom gets 35 to 32, leaving 32 at the front. Too
        /// few cards raises ArgumentOutOfRangeException partway, after earlier cards are already
        /// removed.
        /// </summary>
        public void GetPozzetti(out TressetteCard[] topPozzetto, int numTopPozzetto, out TressetteCard[] bottomPozzetto, int numBottomPozzetto)
        {
            {
                topPozzetto = new TressetteCard[numTopPozzetto];
                bottomPozzetto = new TressetteCard[numBottomPozzetto];                

                for (int i = 0; i < numTopPozzetto; i++)
                {
                    int number = cardsList.Count - 1;
                    topPozzetto[i] = cardsList[number];
                    cardsList.RemoveAt(number);
                }
                for (int i = 0; i < numBottomPozzetto; i++)
                {
                    int number = cardsList.Count - 1;
                    bottomPozzetto[i] = cardsList[number];
                    cardsList.RemoveAt(number);
                }
            }
        }

        /// <summary>
        /// Deals round-robin from the front, one card to each set per round, so the first set gets
        /// deck positions 0, 2, 4 and so on. GetCard throws when the deck runs out, and the partly
        /// filled arrays are lost.
        /// </summary>
        public void GetCardSets(out TressetteCard[] firstCardSet, out TressetteCard[] secondCardSet, int numOfCards)
        {
            firstCardSet = new TressetteCard[numOfCards];
            secondCardSet = new TressetteCard[numOfCards];

            for (int i = 0; i < numOfCards; i++)
            {
                firstCardSet[i] = GetCard();
                secondCardSet[i] = GetCard();
            }
        }

        /// <summary>
        /// Four-way version of the same round-robin, so the first set gets positions 0, 4, 8 and so
        /// on.
        /// </summary>
        public void GetCardSets(out TressetteCard[] firstCardSet, out TressetteCard[] secondCardSet, out TressetteCard[] thirdCardSet, out TressetteCard[] fourthCardSet, int numOfCards)
        {
            firstCardSet = new TressetteCard[numOfCards];
            secondCardSet = new TressetteCard[numOfCards];
            thirdCardSet = new TressetteCard[numOfCards];
            fourthCardSet = new TressetteCard[numOfCards];

            for (int i = 0; i < numOfCards; i++)
            {
                firstCardSet[i] = GetCard();
                secondCardSet[i] = GetCard();
                thirdCardSet[i] = GetCard();
                fourthCardSet[i] = GetCard();
            }
        }

        /// <summary>
        /// Moves the first num cards to the end in their original order, with num random in [0,
        /// count). With 40 cards and num 15, old card 15 becomes first. A num of 0, or an empty
        /// deck, leaves the order unchanged.
        /// </summary>
        public void Cut()
        {
            int num = NextRandom(0, cardsList.Count);

            for (int i = 0; i < num; i++)
            {
                TressetteCard card = (TressetteCard)cardsList[i];
                cardsList.Add(card);
            }
            cardsList.RemoveRange(0, num);
        }
        public bool HasNext()
        {
            return (cardsList.Count > 0);
        }

        public TressetteCard GetCard()
        {
            TressetteCard card = null;

            if (cardsList.Count > 0)
            {
                card = cardsList[0];
                cardsList.RemoveAt(0);
            }
            else
            {
                throw new ApplicationException("Non ci sono più carte nel tallone");
            }

            return card;
        }

        public string Serialize()
        {
            StringBuilder strBuild = new StringBuilder();
            strBuild.Append("<csk>");

            foreach (TressetteCard card in cardsList)
            {
                strBuild.Append(card.Serialize());
            }

            strBuild.Append("</csk>");

            return strBuild.ToString();
        }

        /// <summary>
        /// The list is cleared before matching, so input without a csk element leaves the stack
        /// empty. Card order follows the order of the tags.
        /// </summary>
        public void Deserialize(string modelData)
        {
            Match m;
            m = reCardStack.Match(modelData);

            cardsList.Clear();

            if (m.Success)
            {
                MatchCollection mc = TressetteCard.RegularExpression.Matches(m.Groups["cards"].Value);

                foreach (Match m2 in mc)
                {
                    TressetteCard card = new TressetteCard();
                    card.Deserialize(m2.Value);

                    cardsList.Add(card);
                }
            }
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Returns a uniform int in [minValue, maxValue), or minValue when the range is empty.
        /// Draws above limit are rejected so the modulo is unbiased. For a range of 40, 2^32 mod 40
        /// is 16, so limit is 4294967279, and the 4294967280 accepted values split evenly into 40
        /// residues.
        /// </summary>
        private static int NextRandom(int minValue, int maxValue)
        {
            if (maxValue <= minValue)
                return minValue;

            long range = (long)maxValue - minValue;
            uint limit = uint.MaxValue - (uint)(((long)uint.MaxValue + 1) % range);
            byte[] buffer = new byte[4];
            uint value;

            do
            {
                // The generator is static and shared by all stacks, so calls to it are serialized.
                lock (rng)
                {
                    rng.GetBytes(buffer);
                }
                value = BitConverter.ToUInt32(buffer, 0);
            }
            while (value > limit);

            return (int)(minValue + (value % range));
        }

        #endregion
    }
}
