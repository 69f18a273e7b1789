namespace Ixlarix.GameManagement.Types
{
	public enum LoginUserStatus : int
	{
		/// <summary>
		/// InvalidCredentials is 0, so an unset result reads as a failed login.
		/// </summary>
		InvalidCredentials = 0,
		Success = 1,
		Expired = 2,
		Banned = 3,
		UnknownError = 100
	}
}
