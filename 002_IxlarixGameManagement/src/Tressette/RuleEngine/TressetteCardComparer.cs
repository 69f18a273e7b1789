/*
 * Orders Card objects by ascending CardValue for non-generic sorts; any non-Card argument makes
 * the casts throw InvalidCastException.
 */
using Ixlarix.GameManagement.Types;
namespace Ixlarix.GameManagement.Tressette.RuleEngine
{
	internal class TressetteCardComparer : System.Collections.IComparer
	{
        int System.Collections.IComparer.Compare(object x, object y)
        {
            Card cardX = (Card)x;
            Card cardY = (Card)y;
            return (int)cardX.CardValue - (int)cardY.CardValue;
        }
	}
}
