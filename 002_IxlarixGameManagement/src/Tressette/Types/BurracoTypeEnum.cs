using System;

namespace Ixlarix.GameManagement.Tressette.Types
{
	/// <summary>
	/// Type of combination: sporco or puro
	/// </summary>
	public enum BurracoTypeEnum : int
	{
		/// <summary>
		/// Declaration order sets values: none 0, sporco 1, puro 2.
		/// </summary>
		none,
		sporco,
		puro
	}
}
