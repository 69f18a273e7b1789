/*
 * Extends the GamesCreateStatus numbering with AlreadyExists at 3 and Suspended at 4.
 */
namespace Ixlarix.GameManagement.Types
{
	public enum MatchCreateStatus : int
	{
		Created = 0,
		ProviderError = 1,
		Success = 2,
		AlreadyExists = 3,
		Suspended = 4
	}
}
