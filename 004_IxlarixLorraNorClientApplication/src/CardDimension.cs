namespace Ixlarix.LorraNor.ClientApplication
{
	/// <summary>
	/// Dimensione carte da visualizzare (LorraNorConfiguration.DefaultCardDimension)
	/// </summary>
	public enum CardDimension : int
	{
		Small
	}
}
