/*
 * Ranks Asso to Dieci take the values 1 to 10; Undefined sits just above them at 11.
 */
namespace Ixlarix.GameManagement.Scopone.Types
{
	/// <summary>
	/// Card's value
	/// </summary>
	public enum CardValue : int
	{
		Asso = 1,
		Due = 2,
		Tre = 3,
		Quattro = 4,
		Cinque = 5,
		Sei = 6,
		Sette = 7,
		Otto = 8,
		Nove = 9,
		Dieci = 10,
		Undefined = 11
	}
}
