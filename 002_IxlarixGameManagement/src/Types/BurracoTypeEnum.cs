using System;

namespace Ixlarix.GameManagement.Types
{
	/// <summary>
	/// Type of combination: sporco or puro
	/// </summary>
	public enum BurracoTypeEnum : int
	{
		/// <summary>
		/// Implicit values 0 to 2 from declaration order.
		/// </summary>
		none,
		sporco,
		puro
	}
}
