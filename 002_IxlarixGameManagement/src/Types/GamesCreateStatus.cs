/*
 * Success is 2, not 0; Created, at 0, is the default value.
 */
namespace Ixlarix.GameManagement.Types
{
	public enum GamesCreateStatus : int
	{
		Created = 0,
		ProviderError = 1,
		Success = 2
	}
}
