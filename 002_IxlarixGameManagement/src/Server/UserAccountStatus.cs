/*
 * Expired is 5, not 4; ApprovalPending, at 0, is the default value.
 */
namespace Ixlarix.GameManagement.Server
{
	public enum UserAccountStatus : int
	{
		ApprovalPending = 0,
		Approved = 1,
		Banned = 2,
		Disapproved = 3,
		Expired = 5
	}
}
