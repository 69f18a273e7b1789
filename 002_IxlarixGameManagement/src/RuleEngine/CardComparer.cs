/*
 * Orders Card objects by ascending CardValue, for use by sorts and collections that accept a
 * non-generic IComparer.
 */
using System.Collections;
using System.Xml.XPath;
using System.Configuration.Provider;
using Ixlarix.GameManagement;
using Ixlarix.GameManagement.Tressette.Types;
using VelveMex;
using Ixlarix.GameManagement.Types;
using Ixlarix.GameManagement.RuleEngine;

namespace Ixlarix.GameManagement.RuleEngine
{
    /// <summary>
    /// Summary description for CardComparer
    /// </summary>
    class CardComparer : IComparer
    {
        #region IComparer Members

        /// Compare method
        int IComparer.Compare(object x, object y)
        { 
            ///Cast on cards
            Ixlarix.GameManagement.Types.Card cardOne = (Ixlarix.GameManagement.Types.Card) x;
            Ixlarix.GameManagement.Types.Card cardTwo = (Ixlarix.GameManagement.Types.Card) y;
            
            // Subtracting the numeric enum values gives a negative result when x is lower and zero
            // when they are equal. A non-Card argument makes the casts above throw
            // InvalidCastException.
            return (int)cardOne.CardValue - (int)cardTwo.CardValue;
        }
        #endregion
    }
}
