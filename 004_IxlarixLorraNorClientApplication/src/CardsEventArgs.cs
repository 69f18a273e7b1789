/*
 * Carries a set of cards, the Guid of the card set they belong to and a declaration value as event
 * data. Every constructor that takes a card list stores its own copy of that list. Any part that
 * is not given is filled with Guid.Empty, an empty list or DeclarationType.Nessuna.
 */
using System;
using Ixlarix.GameManagement.Types;
using Ixlarix.GameManagement.Tressette.Types;

namespace Ixlarix.LorraNor.ClientApplication
{
	public class CardsEventArgs:EventArgs
	{
		private System.Collections.ArrayList cards;
		private Guid cardSetId;
		private DeclarationType declarationValue;
		
		public int Count
		{
			get
			{
				return Cards.Count;
			}
		}
		
		public System.Collections.ArrayList Cards
		{
			get
			{
				return cards;
			}
		}
		
		public Guid CardSetId
		{
			get
			{
				return cardSetId;
			}
		}
		
		public DeclarationType DeclarationValue
		{
			get
			{
				return declarationValue;
			}
		}
		
		#region costruttori
			
		public CardsEventArgs()
		{
			cardSetId = Guid.Empty;
			cards = new System.Collections.ArrayList();
			declarationValue = DeclarationType.Nessuna;
		}

		public CardsEventArgs(System.Collections.ArrayList cards):
			this(Guid.Empty, cards,	DeclarationType.Nessuna)
		{
		}
		
		public CardsEventArgs(DeclarationType declarationValue):
			this(Guid.Empty, new System.Collections.ArrayList(), declarationValue)
		{
		}
		
		public CardsEventArgs(System.Collections.ArrayList cards,
			DeclarationType declarationValue):
			this(Guid.Empty, cards, declarationValue)
		{
		}
 		
		public CardsEventArgs(Guid cardSetId, 
			System.Collections.ArrayList cards)
		{
			this.cardSetId = cardSetId;
			// Copying the list means later Add or Remove calls on the caller's list do not change
			// this event's Cards, though the card objects themselves are shared. A null list
			// throws ArgumentNullException.
			this.cards = new System.Collections.ArrayList(cards);
			declarationValue = DeclarationType.Nessuna;
		}
		
		public CardsEventArgs(Guid cardSetId,
			System.Collections.ArrayList cards,
			DeclarationType declarationValue)
		{
			this.cardSetId = cardSetId;
			this.cards = new System.Collections.ArrayList(cards);
			this.declarationValue = declarationValue;
		}
		#endregion
	}
}
