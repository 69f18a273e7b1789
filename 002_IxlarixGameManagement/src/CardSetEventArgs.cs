/*
 * Carries a player's identity and a hand of cards to event handlers, in one of three card-set
 * forms: a plain CardSet, a Tressette set or a Scopone set. Each constructor fills at most one of
 * the three sets and leaves the others null. A handler therefore checks which property is non-null
 * to know which kind of hand it received. Constructors without a player fall back to Guid.Empty
 * and an empty username.
 */
using System;
using Ixlarix.GameManagement.Types;
using Ixlarix.GameManagement.Tressette.Types;
using Ixlarix.GameManagement.Scopone.Types;

namespace Ixlarix.GameManagement
{
	/// <summary>
	/// Summary description for CardSetEventArgs.
	/// </summary>
	public class CardSetEventArgs: EventArgs 
	{
		#region private fields
		/// <summary>
		/// At most one of these three card-set fields is non-null for any instance; fields a
		/// constructor does not assign keep the default null.
		/// </summary>
		private CardSet		cardSet;
		private System.Guid	playerId;
		private string		username;
		private TressetteCardSet tressetteCardSet;
		private ScoponeCardSet scoponeCardSet;
		#endregion

		#region public properties
		public System.Guid PlayerId
		{
			get{return this.playerId;}
		}

		public string Username
		{
			get{return this.username;}
		}

		public CardSet CardSet
		{
			get{ return this.cardSet; }
		}

		public TressetteCardSet TressetteCardSet
		{
			get{ return this.tressetteCardSet; }
		}

		public ScoponeCardSet ScoponeCardSet
		{
			get{ return this.scoponeCardSet; }
		}
		#endregion

		#region constructors
		/// <summary>
		/// Empty arguments: no player (Guid.Empty, empty username) and no card set of any kind.
		/// </summary>
		public CardSetEventArgs(): base()
		{
			this.playerId = System.Guid.Empty;
			this.username = string.Empty;
			this.cardSet = null;
			this.tressetteCardSet = null;
		}

		public CardSetEventArgs(System.Guid playerId, string username) 
		{
			this.playerId = playerId;
			this.username = username;
			this.cardSet = null;
			this.tressetteCardSet = null;
		}

		public CardSetEventArgs(System.Guid playerId, string username, CardSet cardSet) 
		{
			this.playerId = playerId;
			this.username = username;
			this.cardSet = cardSet;
			this.tressetteCardSet = null;
		}

		/// <summary>
		/// Hand-only form for a plain set; the player is left as Guid.Empty with an empty username.
		/// </summary>
		public CardSetEventArgs(CardSet cardSet)
		{
			this.playerId = System.Guid.Empty;
			this.username = string.Empty;
			this.cardSet = cardSet;
			this.tressetteCardSet = null;
		}

		public CardSetEventArgs(System.Guid playerId, string username, TressetteCardSet tressetteCardSet) 
		{
			this.playerId = playerId;
			this.username = username;
			this.cardSet = null;
			this.tressetteCardSet = tressetteCardSet;
		}
		
		/// <summary>
		/// Scopone form; the Tressette field is not assigned here and so stays at its default null.
		/// </summary>
		public CardSetEventArgs(System.Guid playerId, string username, ScoponeCardSet scoponeCardSet) 
		{
			this.playerId = playerId;
			this.username = username;
			this.cardSet = null;
			this.scoponeCardSet = scoponeCardSet;
		}

		public CardSetEventArgs(TressetteCardSet tressetteCardSet)
		{
			this.playerId = System.Guid.Empty;
			this.username = string.Empty;
			this.cardSet = null;
			this.tressetteCardSet = tressetteCardSet;
		}

		public CardSetEventArgs(ScoponeCardSet scoponeCardSet)
		{
			this.playerId = System.Guid.Empty;
			this.username = string.Empty;
			this.cardSet = null;
			this.scoponeCardSet = scoponeCardSet;
		}
		#endregion
	}
}
