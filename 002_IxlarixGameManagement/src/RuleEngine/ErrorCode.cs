/*
 * Result codes for combination checks; UNDEFINED is -1, so NO_ERROR takes 0 and each later code
 * counts up by one.
 */
namespace Ixlarix.GameManagement.RuleEngine
{
	/// <summary>
	/// Return value after validating a combination
	/// </summary>
	public enum ErrorCode : int
	{
		UNDEFINED = -1,
		NO_ERROR,
		FEW_CARDS,
		NO_COMBINATION,
		TRIS_ALREADY_PRESENT,
		TOO_MANY_CARDS,
		SUIT_ERROR,
		NO_CARDS_IN_HAND,
		NO_BURRACO,
		NOT_POSSIBLE_DISCARD,
		ONLY_PINELLA_IN_HAND,
		TOO_MANY_PINELLE,
		INSERTION_NOT_POSSIBLE,
		PINELLE_IN_TRIS,
		DIFFERENT_FROM_TRIS,
		ACE_ALREADY_PRESENT
	};
}
