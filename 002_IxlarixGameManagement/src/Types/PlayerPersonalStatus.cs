/*
 * Presence states; Online is 0, the default, and NotSet is 7.
 */
namespace Ixlarix.GameManagement.Types
{
	public enum PlayerPersonalStatus : int
	{
		Online = 0,
		Offline = 1,
		Away = 2,
		Busy = 3,
		BeRightBack = 4,
		OnThePhone = 5,
		OutToLunch = 6,
		NotSet = 7
	}
}
