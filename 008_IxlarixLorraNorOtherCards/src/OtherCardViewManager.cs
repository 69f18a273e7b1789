/*
 * Loads card images from the assembly's embedded resources, building each resource key from a
 * card's value and suit, an optional deck prefix and an optional "small" suffix. Tressette and
 * Scopone enums get separate overloads, but all build keys the same way. Each casts the
 * ResourceManager.GetObject result to Bitmap, so a key with no resource gives null.
 */
using System.Drawing;

using Ixlarix.GameManagement.Tressette.Types;

namespace Ixlarix.LorraNor.OtherCards
{
	public class OtherCardViewManager
	{
		
		#region Tressette

		public static Bitmap GetCard(CardValue value, Suit suit)
		{
			Bitmap image = null;
			// Enum values are formatted by their member names, giving keys of the form value_suit.
			string name = string.Format("{0}_{1}", value, suit);
			image = (Bitmap) Resources.ResourceManager.GetObject(name);
			return image;
		}		
		
		public static Bitmap GetCard(CardValue value, Suit suit, OtherCardsType cardsType)
		{
			// Any cardsType other than Piacentine or Francesi leaves the prefix empty, so the key
			// matches the one the two-argument overload builds.
			string cardsTypefolder = "";
			if (cardsType==OtherCardsType.Piacentine)
			{
				cardsTypefolder = "P_";
			}
			else if (cardsType==OtherCardsType.Francesi)
			{
				cardsTypefolder = "F_";
			}
			Bitmap image = null;
			// The prefix is joined to the value before formatting, so Francesi yields "F_" + value
			// + "_" + suit.
			string name = string.Format("{0}_{1}", cardsTypefolder +
				value, suit);
			image = (Bitmap) Resources.ResourceManager.GetObject(name);
			return image;
		}

		#endregion


		#region Scopone

		public static Bitmap GetCard(Ixlarix.GameManagement.Scopone.Types.CardValue value, Ixlarix.GameManagement.Scopone.Types.Suit suit)
		{
			Bitmap image = null;
			string name = string.Format("{0}_{1}", value, suit);
			image = (Bitmap) Resources.ResourceManager.GetObject(name);
			return image;
		}		
		
		public static Bitmap GetCard(Ixlarix.GameManagement.Scopone.Types.CardValue value, Ixlarix.GameManagement.Scopone.Types.Suit suit, OtherCardsType cardsType)
		{
			string cardsTypefolder = "";
			if (cardsType==OtherCardsType.Piacentine)
			{
				cardsTypefolder = "P_";
			}
			else if (cardsType==OtherCardsType.Francesi)
			{
				cardsTypefolder = "F_";
			}
			Bitmap image = null;
			string name = string.Format("{0}_{1}", cardsTypefolder +
				value, suit);
			image = (Bitmap) Resources.ResourceManager.GetObject(name);
			return image;
		}		
		

		#region extrascopone

		public static Bitmap GetSmallCard(Ixlarix.GameManagement.Scopone.Types.CardValue value, Ixlarix.GameManagement.Scopone.Types.Suit suit, OtherCardsType cardsType)
		{
			string cardsTypefolder = "";
			if (cardsType==OtherCardsType.Piacentine)
			{
				cardsTypefolder = "P_";
			}
			else if (cardsType==OtherCardsType.Francesi)
			{
				cardsTypefolder = "F_";
			}
			Bitmap image = null;
			// Adds "small" as a third underscore-separated part, so each small image needs its own
			// resource for each deck prefix.
			string name = string.Format("{0}_{1}_{2}", cardsTypefolder +
				value, suit, "small");
			image = (Bitmap) Resources.ResourceManager.GetObject(name);
			return image;
		}		

		#endregion extrascopone


		#endregion Scopone


		#region Generici

		public static Bitmap GetGhostCard()
		{
			Bitmap image = null;
			image = Resources.Back;
			return image;
		}

		public static Bitmap GetGhostCard(OtherCardsType cardsType)
		{
			string cardsTypefolder = "";
			if (cardsType==OtherCardsType.Piacentine)
			{
				cardsTypefolder = "P_";
			}
			else if (cardsType==OtherCardsType.Francesi)
			{
				cardsTypefolder = "F_";
			}
			Bitmap image = null;
			// No underscore is added after the prefix, so Francesi gives "F_Back" and an unmatched
			// type gives "Back".
			string name = string.Format("{0}Back", cardsTypefolder);
			image = (Bitmap) Resources.ResourceManager.GetObject(name);
			return image;
		}

		#endregion Generici

	}
}
