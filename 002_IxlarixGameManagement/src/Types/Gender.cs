namespace Ixlarix.GameManagement.Types
{
	/// <summary>
	/// User's gender
	/// </summary>
	public enum Gender : int
	{
		/// <summary>
		/// NotSet is 0, the default for a new profile.
		/// </summary>
		NotSet = 0,
		Male = 1,
		Female = 2
	}
}
