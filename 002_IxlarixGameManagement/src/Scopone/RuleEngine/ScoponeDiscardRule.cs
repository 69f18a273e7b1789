/*
 * Finds which table cards a played card can take in Scopone: any card of equal value on its own,
 * otherwise every group of two or more lower cards whose values add up to the played value.
 * CheckDiscard sorts and prunes the set it is given, then hands the remaining lower cards to
 * checkForCombination for the sum search.
 */
using System;
using System.Collections.Generic;
using Ixlarix.GameManagement.Types;

using log4net;
using Ixlarix.GameManagement.Scopone.Types;

namespace Ixlarix.GameManagement.Scopone.RuleEngine
{
    public class ScoponeDiscardRule
    {
        public static List<ScoponeCardSet> CheckDiscard(ScoponeCard discardCard, ScoponeCardSet discardedCardSet)
        {
            ILog log = log4net.LogManager.GetLogger("DiscardRule");

            List<ScoponeCardSet> discardCombinationList = 
                    new List<ScoponeCardSet>();
            
            ScoponeCardSet retCardSet = new ScoponeCardSet();



            bool dirctBestCombinatioFounded = false;

            if (discardedCardSet.NumberOfCards == 0)
                return discardCombinationList;

            discardedCardSet.SortByValue();

            // Walking downward by index, every card of equal or higher value is taken out of the
            // set, so only lower cards are left for the sum search; each equal card becomes its
            // own single-card result.
            for (int i = discardedCardSet.NumberOfCards; i > 0; i--)
            {
                ScoponeCard card = discardedCardSet.GetCard(i - 1);
                if (card.CardValue == discardCard.CardValue)
                {
                    retCardSet.AddCard(card);
                    discardCombinationList.Add(retCardSet);
                    retCardSet = new ScoponeCardSet();

                    dirctBestCombinatioFounded = true; // In questo caso è possibile scartare solo la carta di valore uguale

                    discardedCardSet.RemoveCard(card);

                }
                else if ((int)card.CardValue > (int)discardCard.CardValue)
                {
                    discardedCardSet.RemoveCard(card);

                }


                

            }



            List<ScoponeCardSet> discardCombinationListTemp = new List<ScoponeCardSet>();
            // The sum search runs only when no equal card was found, e.g. a played 7 on a table of
            // 2, 3, 4, 5, 9: the 9 is removed and the result is {2,5} and {3,4}; with a 7 on the
            // table, only {7} is returned.
            if (dirctBestCombinatioFounded == false)
            {
                discardCombinationListTemp = checkForCombination((int)discardCard.CardValue, 0, discardedCardSet);
                for (int j = 0; j < discardCombinationListTemp.Count; j++)
                    discardCombinationList.Add(discardCombinationListTemp[j]);

            }

            return discardCombinationList;
        }

        private static List<ScoponeCardSet> checkForCombination(int valueToDiscard, int valueToCompare, ScoponeCardSet cs)
        {

            List<ScoponeCardSet> discardCombinationList = new List<ScoponeCardSet>();


            // Group sizes run from 2 up to the number of cards, since single equal cards were
            // already handled; a set of one card yields nothing.
            for (int i = 1; i < cs.NumberOfCards; i++)
            {
                Combinations permute = new Combinations(cs.ListOfPlayingCards.GetEnumerator(), i + 1);

                while (permute.MoveNext())
                {
                    Array combination = (Array)permute.Current;
                    int cardBalance = 0;

                    ScoponeCardSet combinedCardSet = new ScoponeCardSet();
                    for (int c = 0; c < combination.Length; c++)
                    {
                        combinedCardSet.AddCard(((ScoponeCard)combination.GetValue(c)));
                        cardBalance += (int)(((ScoponeCard)combination.GetValue(c))).CardValue;
                    }
                    if (cardBalance == valueToDiscard)
                    {
                        discardCombinationList.Add(combinedCardSet);

                    }
                }
            }

            return discardCombinationList;
        }
    }
}
