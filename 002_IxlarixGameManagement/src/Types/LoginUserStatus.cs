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
		/// <summary>
		/// Valid credentials of an account that is not (or no longer) approved.
		/// </summary>
		ProfileNotApproved = 4,
		UnknownError = 100
	}
}
