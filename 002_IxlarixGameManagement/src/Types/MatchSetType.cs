/*
 * UnSet to CinqueSet are 1 to 5; To21, To31 and To41 equal their suffixes.
 */
namespace Ixlarix.GameManagement.Types
{
	public enum MatchSetType : int
	{
		NotSpecified = 0,
		UnSet = 1,
		DueSet = 2,
		TreSet = 3,
		QuattroSet = 4,
		CinqueSet = 5,
		Libera = 2005,
		To31 = 31,
		To41 = 41,
		To21 = 21
	}
}
