/*
 * Moderation settings; Moderated is 0, so a fresh value is moderated.
 */
namespace Ixlarix.GameManagement.Server
{
	public enum ModerationLevel : int
	{
		Moderated = 0,
		Unmoderated = 1,
		AutoUnmoderate = 2,
		CannotBeUnmoderated = 3,
		RequireGlobalModeratorApproval = 4,
		RequireAdminApproval = 5
	}
}
