/*
 * ReadyToPlay is 0, so it is the default value, not NotSet.
 */
namespace Ixlarix.GameManagement.Types
{
	public enum PlayerMatchStatus : int
	{
		ReadyToPlay = 0,
		IsPlaying = 1,
		IsObserving = 2,
		IsPlayingInTurn = 3,
		NotSet = 4,
		Abandoned = 5,
		HasSetPosition = 6,
		Blacked  = 7
	}
}
