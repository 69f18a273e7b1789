/*
 * Seat request outcomes; Occupato is 0, so it is the default value.
 */
namespace Ixlarix.GameManagement.Types
{
	public enum MatchSetPositionResult : int
	{
		Occupato = 0,
		Libero = 1,
		Blacked = 2,
		Banned = 3
	}
}
