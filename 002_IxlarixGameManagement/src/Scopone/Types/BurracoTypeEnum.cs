using System;

namespace Ixlarix.GameManagement.Scopone.Types
{
	/// <summary>
	/// Type of combination: sporco or puro
	/// </summary>
	public enum BurracoTypeEnum : int
	{
		/// <summary>
		/// none is 0, the default for an unset field.
		/// </summary>
		none,
		sporco,
		puro
	}
}
