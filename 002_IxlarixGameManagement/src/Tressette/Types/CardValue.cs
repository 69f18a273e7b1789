/*
 * Values start at Quattro, 4; Asso, Due and Tre come after Dieci at 11 to 13, so they compare
 * highest.
 */
namespace Ixlarix.GameManagement.Tressette.Types
{
	/// <summary>
	/// Card's value
	/// </summary>
	public enum CardValue : int
	{
		Quattro = 4,
		Cinque = 5,
		Sei = 6,
		Sette = 7,
		Otto = 8,
		Nove = 9,
		Dieci = 10,
		Asso = 11,
		Due = 12,
		Tre = 13,
		Undefined = 14
	}
}
