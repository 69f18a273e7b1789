/*
 * No explicit values: Burraco is 0, Tressette 1 and Scopone 2.
 */
namespace Ixlarix.GameManagement.Types
{
	public enum GameIdType : int
	{
		Burraco,
		Tressette,
		Scopone
	}
}
