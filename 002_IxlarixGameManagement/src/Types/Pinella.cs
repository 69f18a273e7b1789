/*
 * A Card that also records the suit and value it stands in for. Both extra fields are plain
 * read/write properties with no checks, and they hold the enums' zero values until someone assigns
 * them.
 */
namespace Ixlarix.GameManagement.Types
{
	/// <summary>
	/// Classe rappresentante una pinella.
	/// </summary>
	public class Pinella : Card
	{
		#region Campi privati
		private Suit representedSuit;
		private CardValue representedValue;
		#endregion

		#region Costruttori
		public Pinella()
		{
		}

		public Pinella( int suit, int value, CardColor color ) : base( suit, value, color )
		{
		}
		#endregion
	
		#region Proprietą pubbliche
		public Suit RepresentedSuit
		{
			get { return representedSuit; }
			set { representedSuit = value; }
		}

		public CardValue RepresentedValue
		{
			get { return representedValue; }
			set { representedValue = value; }
		}
		#endregion
	}
}
