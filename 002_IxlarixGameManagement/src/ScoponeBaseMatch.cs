using System;
using System.Runtime.CompilerServices;

using Ixlarix.GameManagement.Types;
using Ixlarix.GameManagement.Scopone.Types;

using Ixlarix.CommunicationLayer;
using System.Collections.Generic;

namespace Ixlarix.GameManagement
{
	/// <summary>
	/// Base class for scopone matches.
	/// </summary>
	public abstract class ScoponeBaseMatch : ScoponeIMatch
	{

		#region Private Fields
		//
		// private fields
		//		

		//
		// represents the match identifier
		//
		private Guid matchId;

		//
		// represents the human readable name of the match
		//
		private string matchName;

		//
		// indicate the maching type (5Stelle, Prova, Torneo, etc)
		//
		private MatchType matchType;

		//
		// indicate the set type ( 16, 24 carte ecc...)
		//
		private MatchSetType matchSetType;
		

		#endregion


		//
		// match events handlers
		//
		private MatchEventHandler MatchStartedEvent;		
		private MatchEventHandler MatchCompletedEvent;
		private MatchEventHandler MatchSuspendedEvent;
		private SetEventHandler SetStartedEvent;		
		private SetEventHandler SetCompletedEvent;
		private PlayerEventHandler PlayerJoinedEvent;
		private PlayerEventHandler PlayerLeavedEvent;
		private PlayerEventHandler PlayerChangedStatusEvent;
		private PlayerEventHandler PlayerObservingEvent;
		private PlayerEventHandler PlayerSetPodioEvent;
		private PlayerEventHandler PlayerTurnedForEvent;
		private PlayerEventHandler PlayerReadyToPlayEvent;
		private ChatMessageHandler ChatMessageReceivedEvent;
		private CardStackEventHandler CardTakenFromStackEvent;
		private CardEventHandler CardDiscardedEvent;
		private CardSetEventHandler PozzettoTakenEvent;
		private CardSetEventHandler DiscardSetTakedEvent;
		private CardStackEventHandler CardStackCuttedEvent;
		private CardSetEventHandler CardSetPulledDownEvent;
		private CardStackEventHandler CardStackShuffledEvent;
		private CardStackEventHandler CardStackDistributedEvent;
		private CardStackEventHandler PozzettiMakedEvent;

		#region Protected Fields
		//
		// protected fields
		//
		// represents GameProtocolMessageFactory object
		// used to allow player-match communication.
		//
		protected GameProtocolMessageFactory messageFactory;
		
		//
		// container for player ids
		//
		protected List<Guid> players;
		
		//
		// indicates the max number of players that can participate at the match
		//
		protected int numOfUsers;

		//
		// indicates the max number of players that can join the match
		//
		protected int numOfPlayers;

		//
		// represents the number of observers of the match
		//
		protected int numOfObservers;

		//
		// number of sets for the match
		//
		protected int numberOfSets;

		//
		// indicates the current set played
		//
		public int currentSet;
		
		//
		// indicate if observers are allowed to join the match
		//
		protected bool allowObservers;

		//
		// represents the match channel to which belongs this match
		//
		protected BaseMatchChannel parentMatchChannel;
		#endregion

		#region Public Methods
		/// <summary>
		/// This methods is called after the match obejct
		/// is created. It initializes all requred objects
		/// like players, cards, numerical fields and others...
		/// </summary>
		public abstract void Initialize();

		/// <summary>
		/// Destroy releases the match.
		/// </summary>
		public abstract void Destroy();

		/// <summary>
		/// JoinMatch allows a player to join a match,
		/// number of players must be little or equal
		/// to the "size" of the match.
		/// </summary>
		public abstract void JoinMatch( Guid playerId, string username );

		/// <summary>
		/// LeaveMatch allows a player to leave the match.
		/// </summary>
		public abstract void LeaveMatch( Guid playerId );

		/// <summary>
		/// Shuffle randomly reorders cards in stack
		/// </summary>
		public abstract void Shuffle(Guid playerId);

		/// <summary>
		/// CutCardStack cuts the card stack, that is
		/// the top half is moved down.
		/// The playerId identifies the player that
		/// cuts the cardstack.
		/// </summary>
		public abstract ScoponeCard[] CutCardStack(Guid playerId);

		/// <summary>
		/// DistributesCards distributes a certain number
		/// of cards in the card stack. Cards are distributed
		/// by game rules and not matter of players choice.
		/// </summary>
		public abstract void DistributesCards(Guid playerId, int numOfCardsToDistribute);		

		/// <summary>
		/// CreatesPozzetti create pozzetti or piles of card
		/// onto desk
		/// </summary>
		public abstract void CreatesPozzetti(Guid playerId);

		/// <summary>
		/// TakeACardFromStack takes a card from the stack for the player
		/// represented by the given playerId.
		/// The card is removed from stack and so it is assigned
		/// to the given player.
		/// </summary>
		public abstract Card TakeACardFromStack(Guid playerId);

		/// <summary>
		/// DiscardCard allows the player to discard a card on the 
		/// discard card stack.
		/// </summary>
		public abstract ScoponeCard DiscardCard(Guid playerId, ScoponeCard card);

		/// <summary>
		/// TakeDiscardCardSet allows the player to take the discard card set.
		/// </summary>
		public abstract void TakeDiscardCardSet(Guid playerId);

		/// <summary>
		/// TakePozzetto allows a player to take his pozzetto.
		/// </summary>
		public abstract void TakePozzetto(Guid playerId);

		/// <summary>
		/// TurnFor allows the players to pass the turn
		/// to the next player.
		/// </summary>
		public abstract void TurnFor(Guid playerId);

		/// <summary>
		/// ReadyToPlay indicates that the player
		/// is ready to start the match
		/// </summary>
		public abstract void ReadyToPlay( Guid playerId );

		/// <summary>
		/// GetPlayers gets the PlayersCollection object.
		/// </summary>
		public abstract PlayersCollection GetPlayers();


		/// <summary>
		/// GetPlayerById gets the player with the given id.
		/// </summary>
		public abstract IPlayer GetPlayerById(Guid playerId);

		/// <summary>
		/// GetPlayerId gets the player id for the given
		/// userName.
		/// </summary>
		public abstract Guid GetPlayerId(string username);

		/// <summary>
		/// IsPlayerInMatch indicates if a player is a match
		/// participant
		/// </summary>
		public abstract bool IsPlayerInMatch( Guid playerId );

		/// <summary>
		/// HasStarted indicates if a match has started
		/// In a match indicate that at least 1 set have started.
		/// </summary>
		public abstract bool HasStarted();

		/// <summary>
		/// IsCompleted indicates if a match is completed
		/// A match is completed only when there isn't any
		/// other set to play.
		/// </summary>
		public abstract bool IsCompleted();

		/// <summary>
		/// IsAborted indicates if a match has been aborted.
		/// </summary>
		public abstract bool IsAborted();

		/// <summary>
		/// IsSuspended indicates if a match has been suspendeds.
		/// </summary>
		public abstract bool IsSuspended();

		/// <summary>
		/// SaveMatchModel save match in a serialized
		/// format to have pause/resume features.
		/// </summary>
		public abstract void SaveMatchModel();

		/// <summary>
		/// RetrieveMatchModel retrieves data model from
		/// a file and load it in memory match.
		/// </summary>
		public abstract void RetrieveMatchModel();

		/// <summary>
		/// SendChatMessage sends a message to all players
		/// in match or to observers.
		/// </summary>
		public abstract void SendChatMessage(string message);

		/// <summary>
		/// ChangeStatus allows a player to change
		/// his status.
		/// </summary>
		public abstract void ChangeStatus(Guid playerId, PlayerPersonalStatus status);

		/// <summary>
		/// ObserveMatch allows a player to obsve
		/// a match without playing it.
		/// </summary>
		public abstract void ObserveMatch(Guid playerId);

		/// <summary>
		/// SetPlayerPosition allows a player to change his
		/// posizione on the table.
		/// </summary>
		public abstract void SetPlayerPosition(Guid playerId, OnTablePosition position);
		#endregion
		
		#region Protected methods

		/// <summary>
		/// ProcessEventMessage processes an
		/// event type message handing to the
		/// appropriate event.
		/// </summary>
		protected abstract void ProcessEventMessage( IMessage eventMessage );

		/// <summary>
		/// ProcessCommandMessage processes a
		/// command type message.
		/// </summary>
		protected abstract void ProcessCommandMessage( IMessage commandMessage );

		/// <summary>
		/// ProcessDocumentMessage processes a
		/// document type message.
		/// </summary>
		protected abstract void ProcessDocumentMessage( IMessage documentMessage );

		#endregion

		#region Public properties

		/// <summary>
		/// MatchId property gets/sets the match
		/// id.
		/// </summary>
		public Guid MatchId
		{
			get
			{
				// The getter returns the id generated at construction unless the setter has
				// replaced it since.
				return this.matchId;
			}
			set
			{
				this.matchId = value;
			}

		}

		/// <summary>
		/// MatchName property gets/sets the match
		/// name.
		/// </summary>
		public string MatchName
		{
			get
			{
				return this.matchName;
			}
			set
			{
				this.matchName = value;
			}

		}

		/// <summary>
		/// MatchType property gets/sets the type of the 
		/// match.
		/// </summary>
		public MatchType MatchType
		{
			get
			{
				// The MatchType value is stored and returned unchanged; this class applies no
				// rules based on it.
				return this.matchType;
			}
			set
			{
				this.matchType = value;
			}

		}

		/// <summary>
		/// MatchSetType property gets/sets the type of the 
		/// match Set.
		/// </summary>
		public MatchSetType MatchSetType
		{
			get
			{
				// The set type is stored unchanged; how many cards it implies is left to
				// subclasses.
				return this.matchSetType;
			}
			set
			{
				this.matchSetType = value;
			}

		}

		/// <summary>
		/// NumberOfUsers gets the number of players in the match.
		/// read only property.
		/// </summary>
		public int NumberOfUsers
		{
			get
			{
				// This counts the ids currently held in the players list, not the numOfUsers
				// field. It is 0 right after construction and rises only as subclasses add ids.
				return this.players.Count;
			}
		}

		/// <summary>
		/// NumberOfPlayers gets the max number of players that
		/// can join the match.
		/// </summary>
		public virtual int NumberOfPlayers
		{
			get
			{
				// This stays 0 until a subclass assigns numOfPlayers, for example in Initialize.
				// Subclasses may also override the property instead.
				return this.numOfPlayers;
			}
		}

		/// <summary>
		/// NumberOfObservers gets the number of current 
		/// subscribed observers for the match.
		/// </summary>
		public int NumberOfObservers
		{
			get
			{
				// This returns the stored counter, which no code in this class changes, so it
				// stays 0 unless a subclass updates it.
				return this.numOfObservers;
			}
		}

		/// <summary>
		/// NumberOfSets gets the match number
		/// of sets to be played.
		/// </summary>
		public int NumberOfSets
		{
			get
			{
				// This is 0 until a subclass sets numberOfSets. Completion checks that compare it
				// with currentSet must run only after that assignment.
				return this.numberOfSets;
			}
		}
		
		/// <summary>
		/// CurrentSet gets the current set.
		/// read only property.
		/// </summary>
		public int CurrentSet
		{
			get
			{
				// Both this property and currentSet start at 0 after construction.
				return this.currentSet;
			}
		}

		/// <summary>
		/// AllowObservers gets/sets a flag that indicates
		/// if observers are allowed to join the match.
		/// </summary>
		public bool AllowObservers
		{
			get
			{
				// This flag is only stored here. Any check against it when someone observes the
				// match has to be made by the subclass.
				return this.allowObservers;
			}
			set
			{
				this.allowObservers = value;
			}
		}
		
		#endregion

		#region Constructors
		/// <summary>
		/// Default ScoponeBaseMatch constructor.
		/// </summary>
		protected ScoponeBaseMatch()
		{
			//
			// Initialize Fields
			//
			MatchId = Guid.NewGuid();
			// Each match gets its own message factory, so the factory is never shared between
			// matches.
			this.messageFactory = new GameProtocolMessageFactory();
			// The list starts empty rather than null, so NumberOfUsers works on a freshly built
			// match.
			this.players = new List<Guid>();
			// This constructor attaches no channel, so code that reaches parentMatchChannel must
			// handle null.
			this.parentMatchChannel = null;
			// Observers are allowed by default. The AllowObservers setter can turn this off later.
			this.allowObservers = true;
		}


		/// <summary>
		/// ScoponeBaseMatch constructor.
		/// </summary>
		protected ScoponeBaseMatch( string matchName )
		{			
			//
			// Initialize Fields
			//
			MatchId = Guid.NewGuid();
			// This constructor initializes the same fields as the default constructor and also
			// stores the name. Keep the three constructors in step when adding a field.
			this.messageFactory = new GameProtocolMessageFactory();
			this.players = new List<Guid>();
			// No channel is attached here either, so parentMatchChannel remains null.
			this.parentMatchChannel = null;
			// The name is stored as given, so a null or empty name is kept unchanged.
			this.matchName = matchName;
			this.allowObservers = true;
		}

		/// <summary>
		/// ScoponeBaseMatch constructor.
		/// </summary>
		protected ScoponeBaseMatch( string matchName, BaseMatchChannel parentMatchChannel )
		{			
			//
			// Initialize Fields
			//
			MatchId = Guid.NewGuid();
			// Every constructor assigns a fresh MatchId, so two matches built with the same name
			// still have distinct ids. The MatchId setter can still replace the id afterwards, for
			// example when a match is restored.
			this.messageFactory = new GameProtocolMessageFactory();
			this.players = new List<Guid>();			
			// Only this constructor links the match to a channel. Any value passed in, null
			// included, is stored unchanged.
			this.parentMatchChannel = parentMatchChannel;
			this.matchName = matchName;
			this.allowObservers = true;
		}
		#endregion

		#region events firing methods
		/// <summary>
		/// Player has joined the match
		/// </summary>
		protected virtual void OnPlayerJoinedMatch( PlayerEventArgs e)
		{
			// Handlers run one after another on the caller's thread before this returns. An
			// exception thrown by one handler propagates to the caller and skips the handlers
			// after it. The same holds for every On... method below.
			if ( this.PlayerJoinedEvent != null )
			{
				PlayerJoinedEvent(this, e);
			}	
		}
		
		/// <summary>
		/// Player has left the match
		/// </summary>
		protected virtual void OnPlayerLeavedMatch( PlayerEventArgs e)
		{
			if ( this.PlayerLeavedEvent != null )
			{
				PlayerLeavedEvent(this, e);
			}	
		}

		/// <summary>
		/// Card stack has been shuffled
		/// </summary>
		protected virtual void OnCardStackShuffled( CardStackEventArgs e)
		{
			if ( this.CardStackShuffledEvent != null )
			{
				CardStackShuffledEvent(this, e);
			}	
		}

		/// <summary>
		/// CardStackCutted fires the CardStackCutted event.
		/// </summary>
		protected virtual void OnCardStackCutted( CardStackEventArgs e)
		{
			// The cut event is raised separately from CutCardStack, which returns the cut cards. A
			// subclass must call this itself if listeners are to be told.
			if ( this.CardStackCuttedEvent != null )
			{
				CardStackCuttedEvent(this, e);
			}	
		}

		/// <summary>
		/// Card stack has been distributed
		/// </summary>
		protected virtual void OnCardStackDistributed( CardStackEventArgs e)
		{
			if ( this.CardStackDistributedEvent != null )
			{
				CardStackDistributedEvent(this, e);
			}			
		}

		/// <summary>
		/// CreatesPozzetti has been called.
		/// </summary>
		protected virtual void OnPozzettiMaked( CardStackEventArgs e)
		{
			// The PozzettiMaked event is raised only when a subclass calls this method, typically
			// from its CreatesPozzetti implementation.
			if ( this.PozzettiMakedEvent != null )
			{
				PozzettiMakedEvent(this, e);
			}			
		}

		/// <summary>
		/// OnCardTakenFromStack fires the CardTakenFromStack event.
		/// </summary>
		protected virtual void OnCardTakenFromStack( CardStackEventArgs e)
		{
			if ( this.CardTakenFromStackEvent != null )
			{
				CardTakenFromStackEvent(this, e);
			}			
		}

		/// <summary>
		/// OnCardDiscarded fires the CardDiscarded event.
		/// </summary>
		protected virtual void OnCardDiscarded(CardEventArgs e)
		{
			if ( this.CardDiscardedEvent != null )
			{
				CardDiscardedEvent(this, e);
			}			
		}

		/// <summary>
		/// OnCardSetPulledDown fires the CardSetPulledDown event.
		/// </summary>
		protected virtual void OnCardSetPulledDown(CardSetEventArgs e)
		{
			if ( this.CardSetPulledDownEvent != null )
			{
				CardSetPulledDownEvent(this, e);
			}			
		}

		/// <summary>
		/// OnDiscardSetTaken fires the DiscardSetTaken event.
		/// </summary>
		protected virtual void OnDiscardSetTaken(CardSetEventArgs e)
		{
			// The DiscardSetTaken event is backed by the DiscardSetTakedEvent field.
			if ( this.DiscardSetTakedEvent != null )
			{
				DiscardSetTakedEvent(this, e);
			}			
		}

		/// <summary>
		/// OnPozzettoTaken fires the PozzettoTaken event.
		/// </summary>
		protected virtual void OnPozzettoTaken(CardSetEventArgs e)
		{			
			if ( this.PozzettoTakenEvent != null )
			{
				PozzettoTakenEvent(this, e);
			}			
		}

		/// <summary>
		/// OnPlayerTurnedFor fires the PlayerTurnedFor event.
		/// </summary>
		protected virtual void OnPlayerTurnedFor(PlayerEventArgs e)
		{
			if ( this.PlayerTurnedForEvent != null )
			{
				PlayerTurnedForEvent(this, e);
			}			
		}

		/// <summary>
		/// OnPlayerReadyToPlay fires the PlayerReadyToPlay event.
		/// </summary>
		protected virtual void OnPlayerReadyToPlay(PlayerEventArgs e)
		{
			if ( this.PlayerReadyToPlayEvent != null )
			{
				PlayerReadyToPlayEvent(this, e);
			}
		}

		/// <summary>
		/// OnPlayerChangedStatus fires the PlayerChangedStatus event.
		/// </summary>
		protected virtual void OnPlayerChangedStatus(PlayerEventArgs e)
		{
			if ( this.PlayerChangedStatusEvent != null )
			{
				PlayerChangedStatusEvent(this, e);
			}			
		}

		/// <summary>
		/// OnPlayerObservingMatch fires the PlayerObservingMatch event.
		/// </summary>
		protected virtual void OnPlayerObservingMatch(PlayerEventArgs e)
		{
			if ( this.PlayerObservingEvent != null )
			{
				PlayerObservingEvent(this, e);
			}			
		}

		/// <summary>
		/// OnPlayerSetPosition fires the PlayerSetPosition event.
		/// </summary>
		protected virtual void OnPlayerSetPosition(PlayerEventArgs e)
		{
			// The PlayerSetPosition event is backed by PlayerSetPodioEvent. The field and the
			// event carry different names, so rename them together.
			if ( this.PlayerSetPodioEvent != null )
			{
				PlayerSetPodioEvent(this, e);
			}			
		}
		
		/// <summary>
		/// OnChatMessageReceived fires the ChatMessageReceived event.
		/// </summary>
		protected virtual void OnChatMessageReceived(ChatMessageEventArgs e)
		{
			if ( this.ChatMessageReceivedEvent != null )
			{
				ChatMessageReceivedEvent(this, e);
			}			
		}

		/// <summary>
		/// Match has been started
		/// </summary>
		protected virtual void OnMatchStarted( MatchEventArgs e)
		{
			if ( this.MatchStartedEvent != null )
			{
				MatchStartedEvent(this, e);
			}			
		}

		/// <summary>
		/// Match has been completed
		/// </summary>
		protected virtual void OnMatchCompleted( MatchEventArgs e)
		{
			if ( this.MatchCompletedEvent != null )
			{
				MatchCompletedEvent(this, e);
			}			
		}

		/// <summary>
		/// Match has been suspended
		/// </summary>
		protected virtual void OnMatchSuspended( MatchEventArgs e)
		{
			if ( this.MatchSuspendedEvent != null )
			{
				MatchSuspendedEvent(this, e);
			}			
		}

		/// <summary>
		/// Set has been started
		/// </summary>
		protected virtual void OnSetStarted( SetEventArgs e)
		{
			if ( this.SetStartedEvent != null )
			{
				SetStartedEvent(this, e);
			}			
		}

		/// <summary>
		/// Set has been completed
		/// </summary>
		protected virtual void OnSetSetCompleted( SetEventArgs e)
		{
			if ( this.SetCompletedEvent != null )
			{
				SetCompletedEvent(this, e);
			}			
		}
		#endregion

		#region events definitions
		/// <summary>
		/// Match events definition.
		/// </summary>
		public event MatchEventHandler MatchStarted
		{
			// Synchronized on an instance accessor takes a lock on this match object, so any
			// outside code that locks the match also blocks subscribing and unsubscribing here.
			// The same applies to every add and remove accessor below.
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				this.MatchStartedEvent += value;
			}
			
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				this.MatchStartedEvent -= value;
			}
		}

		/// <summary>
		/// MatchCompleted event definition.
		/// </summary>
		public event MatchEventHandler MatchCompleted
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				this.MatchCompletedEvent += value;
			}
			
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				this.MatchCompletedEvent -= value;
			}
		}

		/// <summary>
		/// MatchSuspended event definition.
		/// </summary>
		public event MatchEventHandler MatchSuspended
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				this.MatchSuspendedEvent += value;
			}
			
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				this.MatchSuspendedEvent -= value;
			}
		}

		/// <summary>
		/// SetStarted event definition.
		/// </summary>
		public event SetEventHandler SetStarted
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				this.SetStartedEvent += value;
			}
			
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				this.SetStartedEvent -= value;
			}
		}

		/// <summary>
		/// SetCompleted event definition.
		/// </summary>
		public event SetEventHandler SetCompleted
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				this.SetCompletedEvent += value;
			}
			
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				this.SetCompletedEvent -= value;
			}
		}
		
		/// <summary>
		/// PlayerJoinedMatch event definition.
		/// </summary>
		public event PlayerEventHandler PlayerJoinedMatch
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				this.PlayerJoinedEvent += value;
			}
			
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				this.PlayerJoinedEvent -= value;
			}
		}
		
		/// <summary>
		/// PlayerLeavedMatch event definition.
		/// </summary>
		public event PlayerEventHandler PlayerLeavedMatch
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				this.PlayerLeavedEvent += value;
			}
			
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				this.PlayerLeavedEvent -= value;
			}
		}

		/// <summary>
		/// PlayerChangedStatus event definition.
		/// </summary>
		public event PlayerEventHandler PlayerChangedStatus
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				this.PlayerChangedStatusEvent += value;
			}
			
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				this.PlayerChangedStatusEvent -= value;
			}
		}

		/// <summary>
		/// PlayerObservingMatch event definition.
		/// </summary>
		public event PlayerEventHandler PlayerObservingMatch
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				this.PlayerObservingEvent += value;
			}
			
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				this.PlayerObservingEvent -= value;
			}
		}

		/// <summary>
		/// PlayerSetPosition event definition.
		/// </summary>
		public event PlayerEventHandler PlayerSetPosition
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				this.PlayerSetPodioEvent += value;
			}
			
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				this.PlayerSetPodioEvent -= value;
			}
		}

		/// <summary>
		/// PlayerTurnedFor event definition.
		/// </summary>
		public event PlayerEventHandler PlayerTurnedFor
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				this.PlayerTurnedForEvent += value;
			}
			
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				this.PlayerTurnedForEvent -= value;
			}
		}

		/// <summary>
		/// PlayerReadyToPlay event definition.
		/// </summary>
		public event PlayerEventHandler PlayerReadyToPlay
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				this.PlayerReadyToPlayEvent += value;
			}
			
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				this.PlayerReadyToPlayEvent -= value;
			}
		}

		/// <summary>
		/// ChatMessageReceived event definition.
		/// </summary>
		public event ChatMessageHandler ChatMessageReceived
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				this.ChatMessageReceivedEvent += value;
			}
			
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				this.ChatMessageReceivedEvent -= value;
			}
		}

		/// <summary>
		/// CardTakenFromStack event definition.
		/// </summary>
		public event CardStackEventHandler CardTakenFromStack
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				this.CardTakenFromStackEvent += value;
			}
			
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				this.CardTakenFromStackEvent -= value;
			}
		}
	
		/// <summary>
		/// CardDiscarded event definition.
		/// </summary>
		public event CardEventHandler CardDiscarded
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				this.CardDiscardedEvent += value;
			}
			
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				this.CardDiscardedEvent -= value;
			}
		}

		/// <summary>
		/// PozzettoTaken event is fired when a player has been taken
		/// his pozzetto.
		/// </summary>
		public event CardSetEventHandler PozzettoTaken
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				this.PozzettoTakenEvent += value;
			}
			
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				this.PozzettoTakenEvent -= value;
			}
		}

		/// <summary>
		/// DiscardSetTaken event is fired when a player has taken the discard CardSet.
		/// </summary>
		public event CardSetEventHandler DiscardSetTaken
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				this.DiscardSetTakedEvent += value;
			}
			
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				this.DiscardSetTakedEvent -= value;
			}
		}

		/// <summary>
		/// CardStackCutted event is fired when a player has cut the card stack
		/// </summary>
		public event CardStackEventHandler CardStackCutted
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				this.CardStackCuttedEvent += value;
			}
			
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				this.CardStackCuttedEvent -= value;
			}
		}


		/// <summary>
		/// CardSetPulledDown event is fired when a player capture one ore more
		/// cardsets for himself.
		/// </summary>
		public event CardSetEventHandler CardSetPulledDown
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				this.CardSetPulledDownEvent += value;
			}
			
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				this.CardSetPulledDownEvent -= value;
			}
		}

		/// <summary>
		/// CardStackShuffled event is fired when a player has shuffled 
		/// the cardstack
		/// </summary>
		public event CardStackEventHandler CardStackShuffled
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				this.CardStackShuffledEvent += value;
			}
			
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				this.CardStackShuffledEvent -= value;
			}
		}

		/// <summary>
		/// CardStackDistributed event is fired when the card stack
		/// is distributed to all players.
		/// </summary>
		public event CardStackEventHandler CardStackDistributed
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				this.CardStackDistributedEvent += value;
			}
			
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				this.CardStackDistributedEvent -= value;
			}
		}

		/// <summary>
		/// PozzettiMaked event is fired when at the first turn there are pozzetti created.
		/// </summary>
		public event CardStackEventHandler PozzettiMaked
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				this.PozzettiMakedEvent += value;
			}
			
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				this.PozzettiMakedEvent -= value;
			}
		}

		#endregion
	}

}
