namespace Ixlarix.GameManagement.Types
{
	/// <summary>
	/// Card's suit
	/// </summary>
	public enum Suit : int
	{
		/// <summary>
		/// Nero and Rosso are colour groupings alongside the four suits; None is 6.
		/// </summary>
		Cuori = 0,
		Quadri = 1,
		Fiori = 2,
		Picche = 3,
		Nero = 4,
		Rosso = 5,
		None = 6
	}
}
