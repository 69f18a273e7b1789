/*
 * Abstract base for a card match: it holds the match identity, counters, the list of player Guids,
 * an optional parent channel and a message factory. It declares the game actions and queries that
 * subclasses must implement, such as joining, shuffling, cutting, dealing, drawing, discarding,
 * turns and status checks. It also declares the handlers for event, command and document messages.
 * Subclasses report progress by calling the protected On... methods, which raise the matching
 * public events with this match as sender. All three constructors give the match a new Guid, a
 * fresh message factory, an empty player list and observers allowed; they differ only in name and
 * parent channel.
 */
using System;
using System.Collections.Generic;
using Ixlarix.CommunicationLayer;
using log4net;
using Ixlarix.GameManagement.Types;

namespace Ixlarix.GameManagement {
	public abstract class BaseMatch : IMatch {
		protected GameProtocolMessageFactory messageFactory;
		/// <summary>
		/// Guids of the users in the match; NumberOfUsers returns this list's Count, so the count
		/// changes only when subclass code adds or removes entries.
		/// </summary>
		protected List<Guid> players;

		protected int numOfUsers;
		/// <summary>
		/// These counters start at zero in every constructor and are set only by subclasses, so
		/// NumberOfPlayers, NumberOfObservers and NumberOfSets return 0 until then.
		/// </summary>
		protected int numOfPlayers;
		protected int numOfObservers;
		protected int numberOfSets;

		/// <summary>
		/// Public field behind the read-only CurrentSet property; no code here assigns it, so it
		/// stays 0 until a subclass does.
		/// </summary>
		public int currentSet;

		protected bool allowObservers;

		/// <summary>
		/// Stays null unless the two-argument constructor is used, so subclass code reading it must
		/// allow for null.
		/// </summary>
		protected BaseMatchChannel parentMatchChannel;

		/// <summary>
		/// Set to a new Guid by every constructor through the MatchId setter; the setter is public,
		/// so callers can replace the generated id later.
		/// </summary>
		private Guid matchId;
		private string matchName;
		private MatchType matchType;
		private MatchSetType matchSetType;

		public abstract void Initialize();
		public abstract void Destroy();
		/// <summary>
		/// Every game action takes the acting player's Guid, which lets a subclass check the
		/// player's membership or turn before it acts.
		/// </summary>
		public abstract void JoinMatch( Guid playerId, string username );
		public abstract void LeaveMatch( Guid playerId );
		public abstract void Shuffle( Guid playerId );
		public abstract Card[] CutCardStack( Guid playerId );
		public abstract void DistributesCards( Guid playerId, int numOfCardsToDistribute );
		public abstract void CreatesPozzetti( Guid playerId );
		public abstract Card TakeACardFromStack( Guid playerId );
		public abstract Card DiscardCard( Guid playerId, Card card );
		public abstract void TakeDiscardCardSet( Guid playerId );
		public abstract void PullDownCardSet( Guid playerId, CardSet cardSet );
		public abstract void TakePozzetto( Guid playerId );
		public abstract void TurnFor( Guid playerId );
		public abstract void ReadyToPlay( Guid playerId );
		public abstract PlayersCollection GetPlayers();
		public abstract IPlayer GetPlayerById( Guid playerId );
		public abstract Guid GetPlayerId( string username );
		public abstract bool IsPlayerInMatch( Guid playerId );
		public abstract bool HasStarted();
		public abstract bool IsCompleted();
		public abstract bool IsAborted();
		public abstract bool IsSuspended();
		public abstract void SaveMatchModel();
		public abstract void RetrieveMatchModel();
		public abstract void SendChatMessage( string message );
		public abstract void ChangeStatus( Guid playerId, PlayerPersonalStatus status );
		public abstract void ObserveMatch( Guid playerId );
		public abstract void SetPlayerPosition( Guid playerId, OnTablePosition position );

		public Guid MatchId {
			get { return matchId; }
			set { matchId = value; }
		}

		public string MatchName {
			get { return matchName; }
			set { matchName = value; }
		}

		public MatchType MatchType {
			get { return matchType; }
			set { matchType = value; }
		}

		public MatchSetType MatchSetType {
			get { return matchSetType; }
			set { matchSetType = value; }
		}

		public int NumberOfUsers {
			// Counts entries in players rather than returning numOfUsers, so it includes whatever
			// Guids subclasses have stored there.
			get { return this.players.Count; }
		}

		/// <summary>
		/// Virtual, unlike the other counters, so a subclass can compute the player count instead
		/// of returning the stored field.
		/// </summary>
		public virtual int NumberOfPlayers {
			get { return this.numOfPlayers; }
		}

		public int NumberOfObservers {
			get { return this.numOfObservers; }
		}

		public int NumberOfSets {
			get { return this.numberOfSets; }
		}

		public int CurrentSet {
			get { return this.currentSet; }
		}

		public bool AllowObservers {
			get { return allowObservers; }
			set { allowObservers = value; }
		}

		/// <summary>
		/// These handlers have no caller here; a subclass or its channel decides which one receives
		/// an incoming message.
		/// </summary>
		protected abstract void ProcessEventMessage( IMessage eventMessage );
		protected abstract void ProcessCommandMessage( IMessage commandMessage );
		protected abstract void ProcessDocumentMessage( IMessage documentMessage );

		/// <summary>
		/// Leaves MatchName null and parentMatchChannel null.
		/// </summary>
		protected BaseMatch() {
			this.MatchId = Guid.NewGuid();
			this.messageFactory = new GameProtocolMessageFactory();
			this.players = new List<Guid>();
			this.parentMatchChannel = null;
			this.allowObservers = true;
		}

		/// <summary>
		/// Same setup as the default constructor, plus a name; the parent channel is still null.
		/// </summary>
		protected BaseMatch( string matchName ) {
			this.MatchId = Guid.NewGuid();
			this.messageFactory = new GameProtocolMessageFactory();
			this.players = new List<Guid>();
			this.parentMatchChannel = null;
			this.MatchName = matchName;
			this.allowObservers = true;
		}

		/// <summary>
		/// The only constructor that links the match to a parent channel; whatever is passed,
		/// including null, is stored as is.
		/// </summary>
		protected BaseMatch( string matchName, BaseMatchChannel parentMatchChannel ) {
			this.MatchId = Guid.NewGuid();
			this.messageFactory = new GameProtocolMessageFactory();
			this.players = new List<Guid>();
			this.parentMatchChannel = parentMatchChannel;
			this.MatchName = matchName;
			this.allowObservers = true;
		}

		/// <summary>
		/// Each On... method tests the event for subscribers before invoking it, so raising an
		/// event with no subscribers does nothing instead of throwing NullReferenceException. A
		/// subclass override that skips the base call stops the event from reaching subscribers.
		/// </summary>
		protected virtual void OnPlayerJoinedMatch( PlayerEventArgs e ) { if( this.PlayerJoinedMatch != null ) this.PlayerJoinedMatch( this, e ); }
		protected virtual void OnPlayerLeavedMatch( PlayerEventArgs e ) { if( this.PlayerLeavedMatch != null ) this.PlayerLeavedMatch( this, e ); }
		protected virtual void OnCardStackShuffled(CardStackEventArgs e) { if (this.CardStackShuffled != null) this.CardStackShuffled(this, e); }
		protected virtual void OnCardStackCutted(CardStackEventArgs e) { if (this.CardStackCutted != null) this.CardStackCutted(this, e); }
		protected virtual void OnCardStackDistributed(CardStackEventArgs e) { if (this.CardStackDistributed != null) this.CardStackDistributed(this, e); }
		protected virtual void OnPozzettiMaked(CardStackEventArgs e) { if (this.PozzettiMaked != null) this.PozzettiMaked(this, e); }
		protected virtual void OnCardTakenFromStack(CardStackEventArgs e) { if( this.CardTakenFromStack != null ) this.CardTakenFromStack( this, e ); }
		protected virtual void OnCardDiscarded(CardEventArgs e) { if (this.CardDiscarded != null) this.CardDiscarded(this, e); }
		protected virtual void OnDiscardSetTaken(CardSetEventArgs e) { if (this.DiscardSetTaken != null) this.DiscardSetTaken(this, e); }
		protected virtual void OnCardSetPulledDown(CardSetEventArgs e) { if (this.CardSetPulledDown != null) this.CardSetPulledDown(this, e); }
		protected virtual void OnPozzettoTaken(CardSetEventArgs e) { if (this.PozzettoTaken != null) this.PozzettoTaken(this, e); }
		protected virtual void OnPlayerTurnedFor( PlayerEventArgs e ) { if( this.PlayerTurnedFor != null ) this.PlayerTurnedFor( this, e ); }
		/// <summary>
		/// Raises PlayerWhoStartTurn, which is separate from PlayerTurnedFor, so subscribers to one
		/// do not receive the other.
		/// </summary>
		protected virtual void OnPlayerWhoStartTurn( PlayerEventArgs e ) { if( this.PlayerWhoStartTurn != null ) this.PlayerWhoStartTurn( this, e ); }
		protected virtual void OnPlayerReadyToPlay( PlayerEventArgs e ) { if( this.PlayerReadyToPlay != null ) this.PlayerReadyToPlay( this, e ); }
		protected virtual void OnPlayerChangedStatus( PlayerEventArgs e ) { if( this.PlayerChangedStatus != null ) this.PlayerChangedStatus( this, e ); }
		protected virtual void OnPlayerObservingMatch(PlayerEventArgs e) { if (this.PlayerObservingMatch != null) this.PlayerObservingMatch(this, e); }
		protected virtual void OnPlayerSetPosition(PlayerEventArgs e) { if (this.PlayerSetPosition != null) this.PlayerSetPosition(this, e); }
		protected virtual void OnChatMessageReceived(ChatMessageEventArgs e) { if( this.ChatMessageReceived != null ) this.ChatMessageReceived( this, e ); }
		protected virtual void OnMatchStarted( MatchEventArgs e ) { if( this.MatchStarted != null ) this.MatchStarted( this, e ); }
		protected virtual void OnMatchCompleted( MatchEventArgs e ) { if( this.MatchCompleted != null ) this.MatchCompleted( this, e ); }
		protected virtual void OnMatchSuspended( MatchEventArgs e ) { if( this.MatchSuspended != null ) this.MatchSuspended( this, e ); }
		protected virtual void OnSetStarted( SetEventArgs e ) { if( this.SetStarted != null ) this.SetStarted( this, e ); }
		/// <summary>
		/// Despite its doubled name, this raises SetCompleted, the counterpart of OnSetStarted.
		/// </summary>
		protected virtual void OnSetSetCompleted( SetEventArgs e ) { if( this.SetCompleted != null ) this.SetCompleted( this, e ); }

		/// <summary>
		/// Field-like events; each On... method above raises one of them with this match as sender
		/// and the given event arguments.
		/// </summary>
		public event MatchEventHandler MatchStarted;
		public event MatchEventHandler MatchCompleted;
		public event MatchEventHandler MatchSuspended;
		public event SetEventHandler SetStarted;
		public event SetEventHandler SetCompleted;
		public event PlayerEventHandler PlayerJoinedMatch;
		public event PlayerEventHandler PlayerLeavedMatch;
		public event PlayerEventHandler PlayerChangedStatus;
		public event PlayerEventHandler PlayerObservingMatch;
		public event PlayerEventHandler PlayerSetPosition;
		public event PlayerEventHandler PlayerTurnedFor;
		public event PlayerEventHandler PlayerWhoStartTurn;
		public event PlayerEventHandler PlayerReadyToPlay;
		public event ChatMessageHandler ChatMessageReceived;
		public event CardStackEventHandler CardTakenFromStack;
		public event CardEventHandler CardDiscarded;
		public event CardSetEventHandler PozzettoTaken;
		public event CardSetEventHandler CardSetPulledDown;
		public event CardSetEventHandler DiscardSetTaken;
		public event CardStackEventHandler CardStackCutted;
		public event CardStackEventHandler CardStackShuffled;
		public event CardStackEventHandler CardStackDistributed;
		/// <summary>
		/// PozzettiMaked is raised only through OnPozzettiMaked, which subclasses call after
		/// creating the pozzetti.
		/// </summary>
		public event CardStackEventHandler PozzettiMaked;
	}
}
