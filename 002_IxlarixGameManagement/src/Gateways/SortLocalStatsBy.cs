namespace Ixlarix.GameManagement.Gateways
{
	/// <summary>
	/// Values are non-contiguous (2 and 3 unused); keep the numbers fixed if they are stored or
	/// sent.
	/// </summary>
	public enum SortLocalStatsBy : int
	{
		Score = 0,
		FidelityIndex = 1,
		MatchPlayedCount = 4,
		StatsDate = 5
	}
}
