/*
 * Carries the data of a card event: the acting player's id and username plus at most one card,
 * held as a plain Card, a TressetteCard or a ScoponeCard. Every field is read-only after
 * construction, so the constructor chosen fixes which card property is non-null, and handlers must
 * test those properties to learn the card kind.
 */
using System;
using Ixlarix.GameManagement.Types;
using Ixlarix.GameManagement.Tressette.Types;
using Ixlarix.GameManagement.Scopone.Types;

namespace Ixlarix.GameManagement
{
	/// <summary>
	/// Descrizione di riepilogo per CardEventArgs.
	/// </summary>
	public class CardEventArgs : EventArgs
	{
		private Card card;
		private Guid playerId;
		private string username;
		private TressetteCard tressetteCard;
		private ScoponeCard scoponeCard;
		/// <summary>
		/// Only the two TressetteCard constructors set this; every other constructor leaves it at
		/// the enum's default value.
		/// </summary>
		private DeclarationType declarationValue;

		public Guid PlayerId
		{
			get { return playerId; }
		}

		public string Username
		{
			get { return username; }
		}

		public Card Card
		{
			get { return card; }
		}

		public TressetteCard TressetteCard
		{
			get { return tressetteCard; }
		}

		public ScoponeCard ScoponeCard
		{
			get { return scoponeCard; }
		}
	
		public DeclarationType DeclarationValue
		{
			get { return declarationValue; }
		}

		public CardEventArgs()
		{
			playerId = Guid.Empty;
			username = string.Empty;
			card = null;
		}

		public CardEventArgs(Guid playerId, string username)
		{
			this.playerId = playerId;
			this.username = username;
			card = null;
		}
	
		public CardEventArgs(Guid playerId, string username, Card card)
		{
			this.playerId = playerId;
			this.username = username;
			this.card = card;
		}

		public CardEventArgs(Guid playerId, string username, TressetteCard card)
		{
			this.playerId = playerId;
			this.username = username;
			tressetteCard = card;
			declarationValue = DeclarationType.Nessuna;
		}

		public CardEventArgs(Guid playerId, string username, ScoponeCard card)
		{
			this.playerId = playerId;
			this.username = username;
			scoponeCard = card;
		}

		public CardEventArgs(Guid playerId, string username, TressetteCard card, DeclarationType declarationValue)
		{
			this.playerId = playerId;
			this.username = username;
			tressetteCard = card;
			this.declarationValue = declarationValue;
		}

		/// <summary>
		/// Event with a card but no player: the id is Guid.Empty and the username is empty, as in
		/// the parameterless constructor.
		/// </summary>
		public CardEventArgs(Card card)
		{
			playerId = Guid.Empty;
			username = string.Empty;
			this.card = card;
		}

	}
}
