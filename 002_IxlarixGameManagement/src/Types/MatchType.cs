/*
 * Each value equals its player count, 2 to 4; NotSpecified is 0.
 */
namespace Ixlarix.GameManagement.Types
{
	public enum MatchType : int
	{
		NotSpecified = 0,
		TwoPlayer = 2,
		ThreePlayer = 3,
		FourPlayer = 4
	}
}
