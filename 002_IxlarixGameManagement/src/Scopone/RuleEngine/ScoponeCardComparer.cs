/*
 * Non-generic comparer that sorts cards by ascending CardValue. Objects that are not Card throw
 * InvalidCastException.
 */
using System.Collections;

using Ixlarix.GameManagement.Types;
using Ixlarix.GameManagement.Scopone.Types;

namespace Ixlarix.GameManagement.Scopone.RuleEngine
{
    internal class ScoponeCardComparer : IComparer
    {
        #region IComparer Members

        int IComparer.Compare(object x, object y)
        {
            Card leftCard = (Card)x;
            Card rightCard = (Card)y;

            // For example, values 3 and 7 give -4, so the 3 sorts first.
            return ((int)leftCard.CardValue - (int)rightCard.CardValue);
        }

        #endregion
    }
}
