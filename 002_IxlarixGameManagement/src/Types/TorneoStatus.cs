/*
 * Values run from Inesistente at -1 to Completo at 5; Aperto, at 0, is the default.
 */
namespace Ixlarix.GameManagement.Types
{
	public enum TorneoStatus : int
	{
		Inesistente = -1,
		Aperto = 0,
		Svolgimento = 1,
		TurnoInCorso = 2,
		NessunTurnoDefinito = 3,
		AlcuniUtentiAssenti = 4,
		Completo = 5
	}
}
