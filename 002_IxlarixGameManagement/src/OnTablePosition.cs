/*
 * Four compass seats numbered 1 to 4; None is 0, the enum default.
 */
namespace Ixlarix.GameManagement
{
	public enum OnTablePosition : int
	{
		Nord = 1,
		Est = 2,
		Sud = 3,
		Ovest = 4,
		None = 0
	};
}
