namespace Ixlarix.GameManagement.Tressette.Types
{
	/// <summary>
	/// Card's suit
	/// </summary>
	public enum Suit : int
	{
		/// <summary>
		/// Same numbers as the Scopone Suit; a default value is Denari.
		/// </summary>
		Denari = 0,
		Spade = 1,
		Coppe = 2,
		Bastoni = 3,
		None = 4
	}
}
