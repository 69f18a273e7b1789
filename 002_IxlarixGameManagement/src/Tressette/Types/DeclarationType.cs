/*
 * Values run 0 to 12, with Undefined at 13; Busso, Ribusso and BussoLiscio each come in plain,
 * Lungo and Lunghissimo forms.
 */
namespace Ixlarix.GameManagement.Tressette.Types
{
	public enum DeclarationType : int
	{
		Nessuna = 0,
		Busso = 1,
		BussoLungo = 2,
		BussoLunghissimo = 3,
		Ribusso = 4,
		RibussoLungo = 5,
		RibussoLunghissimo = 6,
		BussoLiscio = 7,
		BussoLiscioLungo = 8,
		BussoLiscioLunghissimo = 9,
		Piombo = 10,
		LaMigliore = 11,
		Liscio = 12,
		Undefined = 13
	}
}
