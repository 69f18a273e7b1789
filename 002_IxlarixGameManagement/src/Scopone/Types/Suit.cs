namespace Ixlarix.GameManagement.Scopone.Types
{
	/// <summary>
	/// Card's suit
	/// </summary>
	public enum Suit : int
	{
		/// <summary>
		/// None is 4, so a default-initialised Suit reads as Denari, not None.
		/// </summary>
		Denari = 0,
		Spade = 1,
		Coppe = 2,
		Bastoni = 3,
		None = 4
	}
}
