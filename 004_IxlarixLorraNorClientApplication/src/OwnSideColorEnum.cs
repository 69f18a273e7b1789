namespace Ixlarix.LorraNor.ClientApplication
{
	/// <summary>
	/// Colore del mio lato (LorraNorConfiguration.OwnSideColor); read back from the registry with
	/// 0 as its default, the value of Green
	/// </summary>
	public enum OwnSideColorEnum : int
	{
		Green
	}
}
