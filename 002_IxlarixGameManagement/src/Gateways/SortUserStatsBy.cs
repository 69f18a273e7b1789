namespace Ixlarix.GameManagement.Gateways
{
	/// <summary>
	/// Shares numbers with SortLocalStatsBy but has no StatsDate.
	/// </summary>
	public enum SortUserStatsBy : int
	{
		Score = 0,
		FidelityIndex = 1,
		MatchPlayedCount = 4
	}
}
