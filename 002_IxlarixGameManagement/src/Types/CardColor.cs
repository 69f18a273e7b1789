namespace Ixlarix.GameManagement.Types
{
	/// <summary>
	/// Card's color
	/// </summary>
	public enum CardColor : int
	{
		/// <summary>
		/// No zero member, so a default CardColor matches neither name.
		/// </summary>
		Red = 1,
		Blue = 2
	}
}
