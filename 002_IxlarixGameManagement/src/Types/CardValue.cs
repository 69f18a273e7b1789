/*
 * Two to Ace keep face order at 2 to 14, so Ace compares highest; Jolly is 15 and Undefined is 16.
 */
namespace Ixlarix.GameManagement.Types
{
	/// <summary>
	/// Card's value
	/// </summary>
	public enum CardValue : int
	{
		Two = 2,
		Three = 3,
		Four = 4,
		Five = 5,
		Six = 6,
		Seven = 7,
		Eight = 8,
		Nine = 9,
		Ten = 10,
		Jack = 11,
		Queen = 12,
		King = 13,
		Ace = 14,
		Jolly = 15,
		Undefined = 16
	}
}
