/*
 * Match states; Created, at 0, is the default and ArbitrationRequired is last at 6.
 */
namespace Ixlarix.GameManagement.Types
{
	public enum MatchStatus : int
	{
		Created = 0,
		WaitForStart = 1,
		Started = 2,
		Completed = 3,
		Suspended = 4,
		Aborted = 5,
		ArbitrationRequired = 6
	}
}
