/*
 * Defines the shared base for a Tressette match: its identity, name, type and settings, the list
 * of player ids, and a set of match, set, player, chat and card events. Each constructor creates a
 * new match id, a message factory and an empty player list, and turns observers on. The game
 * actions, state queries and message handling are all abstract, so a subclass supplies the rules.
 * After a subclass carries out an action it calls the matching protected On* method, which runs
 * that event's subscribers at once on the calling thread. Subscribing and unsubscribing go through
 * custom accessors that lock on the match instance.
 */
using System;
using System.Collections.Generic;

using Ixlarix.GameManagement.Types;
using Ixlarix.CommunicationLayer;


namespace Ixlarix.GameManagement
{
    /// <summary>
    /// TressetteBaseMatch
    /// </summary>
    public abstract class TressetteBaseMatch : TressetteIMatch
    {
        #region data members

        /// <summary>
        /// Each match gets its own GameProtocolMessageFactory from whichever constructor runs.
        /// Subclasses reach it only through this protected field.
        /// </summary>
        protected GameProtocolMessageFactory messageFactory;
        /// <summary>
        /// Player ids start as an empty list in every constructor. NumberOfUsers reads this list's
        /// Count, so adding or removing a Guid here is what changes that property. List&lt;Guid&gt;
        /// does not reject duplicates, so an id added twice counts twice.
        /// </summary>
        protected List<Guid> players;
        protected int numOfUsers;
        /// <summary>
        /// numOfPlayers, numOfObservers and numberOfSets are never assigned in this class, so they
        /// stay 0 until a subclass sets them. NumberOfPlayers, NumberOfObservers and NumberOfSets
        /// only report them.
        /// </summary>
        protected int numOfPlayers;
        protected int numOfObservers;
        protected int numberOfSets;
        /// <summary>
        /// Unlike the other counters this field is public, so outside code can write it directly,
        /// while the CurrentSet property below only reads it. It starts at 0.
        /// </summary>
        public int currentSet;
        /// <summary>
        /// Every constructor sets this to true, so a new match accepts observers unless
        /// AllowObservers is later set to false.
        /// </summary>
        protected bool allowObservers;
        /// <summary>
        /// Only the two-argument constructor assigns this. The other constructors leave it null, so
        /// subclass code that uses it must allow for null.
        /// </summary>
        protected BaseMatchChannel parentMatchChannel;
        /// <summary>
        /// Each constructor fills this with a new Guid.NewGuid() through the MatchId property.
        /// Because the setter is public, the id can be replaced after construction.
        /// </summary>
        private Guid matchId;
        private String matchName;
        private MatchType matchType;
        private MatchSetType matchSetType;
        
        #region event's handlers
        /// <summary>
        /// These private multicast delegates back the custom event accessors at the end of the
        /// class, one field per event. Each stays null until its first subscriber is added, and
        /// becomes null again once the last one is removed. That is why every On* raiser checks for
        /// null before invoking.
        /// </summary>
        private MatchEventHandler MatchStartedHandler;
        private MatchEventHandler MatchCompletedHandler;
        private MatchEventHandler MatchSuspendedHandler;
        private SetEventHandler SetStartedHandler;
        private SetEventHandler SetCompletedHandler;
        private PlayerEventHandler PlayerJoinedMatchHandler;
        private PlayerEventHandler PlayerLeavedMatchHandler;
        private PlayerEventHandler PlayerChangedStatusHandler;
        private PlayerEventHandler PlayerObservingMatchHandler;
        private PlayerEventHandler PlayerSetPositionHandler;
        private PlayerEventHandler PlayerTurnedForHandler;
        private PlayerEventHandler PlayerReadyToPlayHandler;
        private ChatMessageHandler ChatMessageReceivedHandler;
        private CardStackEventHandler CardTakenFromStackHandler;
        private CardEventHandler CardDiscardedHandler;
        private CardSetEventHandler PozzettoTakenHandler;
        private CardSetEventHandler DiscardSetTakenHandler;
        private CardStackEventHandler CardStackCuttedHandler;
        private CardSetEventHandler CardSetPulledDownHandler;
        private CardStackEventHandler CardStackShuffledHandler;
        private CardStackEventHandler CardStackDistributedHandler;
        private CardStackEventHandler PozzettiMakedHandler;
        
        #endregion
        #endregion


        #region data members properties
        /// <summary>
        /// Plain read/write wrapper around matchId. The constructors write it through this setter
        /// rather than the field.
        /// </summary>
        public Guid MatchId
        {
            get { return this.matchId; }
            set { this.matchId = value; }
        }

        public String MatchName
        {
            get { return this.matchName; }
            set { this.matchName = value; }
        }

        /// <summary>
        /// MatchType and MatchSetType are never set in this class, so they hold their types'
        /// default values until a caller assigns them.
        /// </summary>
        public MatchType MatchType
        {
            get { return this.matchType; }
            set { this.matchType = value; }
        }

        public MatchSetType MatchSetType
        {
            get { return this.matchSetType; }
            set { this.matchSetType = value; }
        }
        
        /// <summary>
        /// Derived, not stored: with two ids in players this returns 2, whatever value numOfUsers
        /// holds.
        /// </summary>
        public int NumberOfUsers
        {
            get { return this.players.Count; }
        }
        
        /// <summary>
        /// Declared virtual so a subclass can compute the player count from its own player model
        /// instead of the numOfPlayers field.
        /// </summary>
        public virtual int NumberOfPlayers
        {
            get { return this.numOfPlayers; }
        }

        public int NumberOfObservers
        {
            get { return this.numOfObservers; }
        }

        public int NumberOfSets
        {
            get { return this.numberOfSets; }
        }

        public int CurrentSet
        {
            get { return this.currentSet; }
        }

        public bool AllowObservers
        {
            get { return this.allowObservers; }
            set { this.allowObservers = value; }
        }

        #endregion

        #region ctor
        /// <summary>
        /// Leaves matchName null and parentMatchChannel null. Callers that need a name must set
        /// MatchName afterwards.
        /// </summary>
        protected TressetteBaseMatch()
        {
            Guid id = Guid.NewGuid();
            this.MatchId = id;

            this.messageFactory = new GameProtocolMessageFactory();
            this.players = new List<Guid>();
            this.parentMatchChannel = null;
            this.allowObservers = true;
        }

        /// <summary>
        /// Same setup as the parameterless constructor, plus the match name. The parent channel
        /// stays null.
        /// </summary>
        protected TressetteBaseMatch(String matchName)
        {
            Guid id = Guid.NewGuid();
            this.MatchId = id;

            this.messageFactory = new GameProtocolMessageFactory();
            this.players = new List<Guid>();
            this.parentMatchChannel = null;
            this.matchName = matchName;

            this.allowObservers = true;
        }

        /// <summary>
        /// The only constructor that links the match to a BaseMatchChannel. The reference is stored
        /// as given, including null.
        /// </summary>
        protected TressetteBaseMatch(String matchName, BaseMatchChannel parentMatchChannel)
        {
            Guid id = Guid.NewGuid();
            this.MatchId = id;

            this.messageFactory = new GameProtocolMessageFactory();
            this.players = new List<Guid>();
            this.parentMatchChannel = parentMatchChannel;
            this.matchName = matchName;

            this.allowObservers = true;
        }
        #endregion

        #region abstract methods
        /// <summary>
        /// Lifecycle hooks for subclasses to prepare and release their own match state. This class
        /// calls neither of them.
        /// </summary>
        public abstract void Initialize();
        public abstract void Destroy();
        
        /// <summary>
        /// Each game action names the acting player by id, so a subclass can check membership and
        /// turn order against its own state before acting and then raise the matching event.
        /// </summary>
        public abstract void JoinMatch(Guid playerId, String username);
        public abstract void LeaveMatch(Guid playerId);
        public abstract void Shuffle(Guid playerId);
        /// <summary>
        /// Cutting returns the cards as Tressette.Types.TressetteCard[], so the caller receives the
        /// cut portion directly as well as through CardStackCutted.
        /// </summary>
        public abstract Tressette.Types.TressetteCard[] CutCardStack(Guid playerId);
        /// <summary>
        /// numOfCardsToDistribute is passed through unchecked here. Any range rules for it belong
        /// to the subclass.
        /// </summary>
        public abstract void DistributesCards(Guid playerId, int numOfCardsToDistribute);
        public abstract void CreatesPozzetti(Guid playerId);
        /// <summary>
        /// Drawing returns the general Card type, while DiscardCard below takes and returns
        /// Tressette.Types.TressetteCard together with a declaration value.
        /// </summary>
        public abstract Card TakeACardFromStack(Guid playerId);
        public abstract Tressette.Types.TressetteCard DiscardCard(Guid playerId,
            Tressette.Types.TressetteCard card, Tressette.Types.DeclarationType declarationValue);
        public abstract void TakeDiscardCardSet(Guid playerId);
        public abstract void TakePozzetto(Guid playerId);
        public abstract void TurnFor(Guid playerId);
        public abstract void ReadyToPlay(Guid playerId);

        /// <summary>
        /// Player lookups are left to the subclass, which keeps its own player model alongside the
        /// plain id list above.
        /// </summary>
        public abstract PlayersCollection GetPlayers();
        public abstract IPlayer GetPlayerById(Guid playerId);
        public abstract Guid GetPlayerId(String username);

        /// <summary>
        /// State queries a subclass answers from its own state. None of them read any field of this
        /// class.
        /// </summary>
        public abstract bool IsPlayerInMatch(Guid playerId);
        public abstract bool HasStarted();
        public abstract bool IsCompleted();
        public abstract bool IsAborted();
        public abstract bool IsSuspended();
        /// <summary>
        /// Saving and restoring the match model are both left entirely to the subclass.
        /// </summary>
        public abstract void SaveMatchModel();
        public abstract void RetrieveMatchModel();

        /// <summary>
        /// Chat sending takes only the text, with no sender id, unlike the player actions above.
        /// </summary>
        public abstract void SendChatMessage(String message);

        public abstract void ChangeStatus(Guid playerId, PlayerPersonalStatus status);
        public abstract void ObserveMatch(Guid playerId);
        public abstract void SetPlayerPosition(Guid playerId, OnTablePosition position);

        /// <summary>
        /// Incoming IMessage objects are split into three kinds, events, commands and documents,
        /// each handled by its own protected override.
        /// </summary>
        protected abstract void ProcessEventMessage(IMessage eventMessage);
        protected abstract void ProcessCommandMessage(IMessage commandMessage);
        protected abstract void ProcessDocumentMessage(IMessage documentMessage);
        #endregion

        #region events raising
        /// <summary>
        /// Reading the field into a local first means the null check and the call use the same
        /// delegate. A subscriber removed on another thread after the read still runs this time,
        /// but the call can no longer hit a null. Handlers run synchronously, and an exception from
        /// one stops later ones and reaches whoever raised the event.
        /// </summary>
        protected virtual void OnPlayerJoinedMatch(PlayerEventArgs e)
        {
            PlayerEventHandler temp = PlayerJoinedMatchHandler;
            if (temp != null)
            {
                temp(this, e);
            }
        }

        /// <summary>
        /// Raises PlayerLeavedMatch with the same snapshot-then-invoke steps, passing this match as
        /// sender.
        /// </summary>
        protected virtual void OnPlayerLeavedMatch(PlayerEventArgs e)
        {
            PlayerEventHandler temp = PlayerLeavedMatchHandler;
            if (temp != null)
            {
                temp(this, e);
            }
        }

        /// <summary>
        /// Raises CardStackShuffled. Shuffle, CutCardStack, DistributesCards and CreatesPozzetti
        /// each have a CardStackEventArgs raiser in this group.
        /// </summary>
        protected virtual void OnCardStackShuffled(CardStackEventArgs e)
        {
            CardStackEventHandler temp = CardStackShuffledHandler;
            if (temp != null)
            {
                temp(this, e);
            }
        }

        protected virtual void OnCardStackCutted(CardStackEventArgs e)
        {
            CardStackEventHandler temp = CardStackCuttedHandler;
            if (temp != null)
            {
                temp(this, e);
            }
        }
        
        protected virtual void OnCardStackDistributed(CardStackEventArgs e)
        {
            CardStackEventHandler temp = CardStackDistributedHandler;
            if (temp != null)
            {
                temp(this, e);
            }
        }

        protected virtual void OnPozzettiMaked(CardStackEventArgs e)
        {
            CardStackEventHandler temp = PozzettiMakedHandler;
            if (temp != null)
            {
                temp(this, e);
            }
        }
        
        /// <summary>
        /// Drawing from the stack also uses CardStackEventArgs, whereas discarding below uses
        /// CardEventArgs.
        /// </summary>
        protected virtual void OnCardTakenFromStack(CardStackEventArgs e)
        {
            CardStackEventHandler temp = CardTakenFromStackHandler;
            if (temp != null)
            {
                temp(this, e);
            }
        }

        protected virtual void OnCardDiscarded(CardEventArgs e)
        {
            CardEventHandler temp = CardDiscardedHandler;
            if (temp != null)
            {
                temp(this, e);
            }
        }

        /// <summary>
        /// The three CardSetEventArgs raisers cover pulling down a set, taking the discard set and
        /// taking a pozzetto.
        /// </summary>
        protected virtual void OnCardSetPulledDown(CardSetEventArgs e)
        {
            CardSetEventHandler temp = CardSetPulledDownHandler;
            if (temp != null)
            {
                temp(this, e);
            }
        }

        protected virtual void OnDiscardSetTaken(CardSetEventArgs e)
        {
            CardSetEventHandler temp = DiscardSetTakenHandler;
            if (temp != null)
            {
                temp(this, e);
            }
        }
        
        protected virtual void OnPozzettoTaken(CardSetEventArgs e)
        {
            CardSetEventHandler temp = PozzettoTakenHandler;
            if (temp != null)
            {
                temp(this, e);
            }
        }
        
        /// <summary>
        /// Signals whose turn it is. The subclass decides when to call it, for example from its
        /// TurnFor override.
        /// </summary>
        protected virtual void OnPlayerTurnedFor(PlayerEventArgs e)
        {
            PlayerEventHandler temp = PlayerTurnedForHandler;
            if (temp != null)
            {
                temp(this, e);
            }
        }
        
        protected virtual void OnPlayerReadyToPlay(PlayerEventArgs e)
        {
            PlayerEventHandler temp = PlayerReadyToPlayHandler;
            if (temp != null)
            {
                temp(this, e);
            }
        }
        
        protected virtual void OnPlayerChangedStatus(PlayerEventArgs e)
        {
            PlayerEventHandler temp = PlayerChangedStatusHandler;
            if (temp != null)
            {
                temp(this, e);
            }
        }

        protected virtual void OnPlayerObservingMatch(PlayerEventArgs e)
        {
            PlayerEventHandler temp = PlayerObservingMatchHandler;
            if (temp != null)
            {
                temp(this, e);
            }
        }
        
        protected virtual void OnPlayerSetPosition(PlayerEventArgs e)
        {
            PlayerEventHandler temp = PlayerSetPositionHandler;
            if (temp != null)
            {
                temp(this, e);
            }
        }
       
        /// <summary>
        /// Chat raiser. Its args type is ChatMessageEventArgs rather than a player or card type.
        /// </summary>
        protected virtual void OnChatMessageReceived(ChatMessageEventArgs e)
        {
            ChatMessageHandler temp = ChatMessageReceivedHandler;
            if (temp != null)
            {
                temp(this, e);
            }
        }
        
        /// <summary>
        /// Match-level raisers take MatchEventArgs, while set-level ones take SetEventArgs.
        /// </summary>
        protected virtual void OnMatchStarted(MatchEventArgs e)
        {
            MatchEventHandler temp = MatchStartedHandler;
            if (temp != null)
            {
                temp(this, e);
            }
        }
        
        protected virtual void OnMatchCompleted(MatchEventArgs e)
        {
            MatchEventHandler temp = MatchCompletedHandler;
            if (temp != null)
            {
                temp(this, e);
            }
        }
        
        protected virtual void OnMatchSuspended(MatchEventArgs e)
        {
            MatchEventHandler temp = MatchSuspendedHandler;
            if (temp != null)
            {
                temp(this, e);
            }
        }
        
        protected virtual void OnSetStarted(SetEventArgs e)
        {
            SetEventHandler temp = SetStartedHandler;
            if (temp != null)
            {
                temp(this, e);
            }
        }
        
        /// <summary>
        /// Raises the SetCompleted event even though its name repeats "Set". Overrides must keep
        /// this name.
        /// </summary>
        protected virtual void OnSetSetCompleted(SetEventArgs e)
        {
            SetEventHandler temp = SetCompletedHandler;
            if (temp != null)
            {
                temp(this, e);
            }
        }
        #endregion

        #region events registering

        /// <summary>
        /// occurs when a new game is started
        /// </summary>
        public event MatchEventHandler MatchStarted
        {
            // Adding a delegate builds a new combined delegate and writes it back to the field.
            // Taking the instance lock here and in remove serializes concurrent subscribe and
            // unsubscribe calls, so neither change is lost. Outside code that locks on this same
            // match object will contend with these accessors.
            add
            {
                lock (this)
                {
                    MatchStartedHandler += value;
                }
            }
            remove
            {
                lock (this)
                {
                    MatchStartedHandler -= value;
                }
            }
        }
        
        /// <summary>
        /// occurs when a game is completed
        /// </summary>
        public event MatchEventHandler MatchCompleted
        {
            // Same locked pattern. Subscribers are run by OnMatchCompleted.
            add
            {
                lock (this)
                {
                    MatchCompletedHandler += value;
                }
            }
            remove
            {
                lock (this)
                {
                    MatchCompletedHandler -= value;
                }
            }
        }
        
        /// <summary>
        /// occurs when a game is suspended
        /// </summary>
        public event MatchEventHandler MatchSuspended
        {
            // Subscribers are run by OnMatchSuspended.
            add
            {
                lock (this)
                {
                    MatchSuspendedHandler += value;
                }
            }
            remove
            {
                lock (this)
                {
                    MatchSuspendedHandler -= value;
                }
            }
        }
        
        /// <summary>
        /// occurs when a set is started
        /// </summary>
        public event SetEventHandler SetStarted
        {
            // Subscribers are run by OnSetStarted.
            add
            {
                lock (this)
                {
                    SetStartedHandler += value;
                }
            }
            remove
            {
                lock (this)
                {
                    SetStartedHandler -= value;
                }
            }
        }
        
        /// <summary>
        /// occurs when a set is completed
        /// </summary>
        public event SetEventHandler SetCompleted
        {
            // Subscribers are run by OnSetSetCompleted, whose name differs from this event's.
            add
            {
                lock (this)
                {
                    SetCompletedHandler += value;
                }
            }
            remove
            {
                lock (this)
                {
                    SetCompletedHandler -= value;
                }
            }
        }
        
        /// <summary>
        /// occurs when a player join a game's players
        /// </summary>
        public event PlayerEventHandler PlayerJoinedMatch
        {
            // Subscribers are run by OnPlayerJoinedMatch, which a subclass would call from its
            // JoinMatch override.
            add
            {
                lock (this)
                {
                    PlayerJoinedMatchHandler += value;
                }
            }
            remove
            {
                lock (this)
                {
                    PlayerJoinedMatchHandler -= value;
                }
            }
        }
        
        /// <summary>
        /// occurs when a player leaves a game's players
        /// </summary>
        public event PlayerEventHandler PlayerLeavedMatch
        {
            // Subscribers are run by OnPlayerLeavedMatch.
            add
            {
                lock (this)
                {
                    PlayerLeavedMatchHandler += value;
                }
            }
            remove
            {
                lock (this)
                {
                    PlayerLeavedMatchHandler -= value;
                }
            }
        }
        
        /// <summary>
        /// occurs when a player changes his status
        /// </summary>
        public event PlayerEventHandler PlayerChangedStatus
        {
            // Subscribers are run by OnPlayerChangedStatus.
            add
            {
                lock (this)
                {
                    PlayerChangedStatusHandler += value;
                }
            }
            remove
            {
                lock (this)
                {
                    PlayerChangedStatusHandler -= value;
                }
            }
        }

        /// <summary>
        /// occurs when a player starts observing a game
        /// </summary>
        public event PlayerEventHandler PlayerObservingMatch
        {
            // Subscribers are run by OnPlayerObservingMatch.
            add
            {
                lock (this)
                {
                    PlayerObservingMatchHandler += value;
                }
            }
            remove
            {
                lock (this)
                {
                    PlayerObservingMatchHandler -= value;
                }
            }
        }

        /// <summary>
        /// occurs when a player sets his position on the game's table
        /// </summary>
        public event PlayerEventHandler PlayerSetPosition
        {
            // Subscribers are run by OnPlayerSetPosition.
            add
            {
                lock (this)
                {
                    PlayerSetPositionHandler += value;
                }
            }
            remove
            {
                lock (this)
                {
                    PlayerSetPositionHandler -= value;
                }
            }
        }

        /// <summary>
        /// occurs when it is a player's turn to play
        /// </summary>
        public event PlayerEventHandler PlayerTurnedFor
        {
            // Subscribers are run by OnPlayerTurnedFor.
            add
            {
                lock (this)
                {
                    PlayerTurnedForHandler += value;
                }
            }
            remove
            {
                lock (this)
                {
                    PlayerTurnedForHandler -= value;
                }
            }
        }
        
        /// <summary>
        /// occurs when a player is ready to play
        /// </summary>
        public event PlayerEventHandler PlayerReadyToPlay
        {
            // Subscribers are run by OnPlayerReadyToPlay.
            add
            {
                lock (this)
                {
                    PlayerReadyToPlayHandler += value;
                }
            }
            remove
            {
                lock (this)
                {
                    PlayerReadyToPlayHandler -= value;
                }
            }
        }

        /// <summary>
        /// occurs when a chat message is received
        /// </summary>
        public event ChatMessageHandler ChatMessageReceived
        {
            // Subscribers are run by OnChatMessageReceived.
            add
            {
                lock (this)
                {
                    ChatMessageReceivedHandler += value;
                }
            }
            remove
            {
                lock (this)
                {
                    ChatMessageReceivedHandler -= value;
                }
            }
        }
        
        /// <summary>
        /// occurs when a player takes a card from the stack of cards
        /// </summary>
        public event CardStackEventHandler CardTakenFromStack
        {
            // Subscribers are run by OnCardTakenFromStack.
            add
            {
                lock (this)
                {
                    CardTakenFromStackHandler += value;
                }
            }
            remove
            {
                lock (this)
                {
                    CardTakenFromStackHandler -= value;
                }
            }
        }

        /// <summary>
        /// occurs when a player discards a card
        /// </summary>
        public event CardEventHandler CardDiscarded
        {
            // Subscribers are run by OnCardDiscarded.
            add
            {
                lock (this)
                {
                    CardDiscardedHandler += value;
                }
            }
            remove
            {
                lock (this)
                {
                    CardDiscardedHandler -= value;
                }
            }
        }
        
        /// <summary>
        /// occurs when a player takes a pozzetto
        /// </summary>
        public event CardSetEventHandler PozzettoTaken
        {
            // Subscribers are run by OnPozzettoTaken.
            add
            {
                lock (this)
                {
                    PozzettoTakenHandler += value;
                }
            }
            remove
            {
                lock (this)
                {
                    PozzettoTakenHandler -= value;
                }
            }
        }
        
        /// <summary>
        /// occurs when a player takes the discarded card set
        /// </summary>
        public event CardSetEventHandler DiscardSetTaken
        {
            // Subscribers are run by OnDiscardSetTaken.
            add
            {
                lock (this)
                {
                    DiscardSetTakenHandler += value;
                }
            }
            remove
            {
                lock (this)
                {
                    DiscardSetTakenHandler -= value;
                }
            }
        }

        /// <summary>
        /// occurs when a player cuts the stack of cards
        /// </summary>
        public event CardStackEventHandler CardStackCutted
        {
            // Subscribers are run by OnCardStackCutted.
            add
            {
                lock (this)
                {
                    CardStackCuttedHandler += value;
                }
            }
            remove
            {
                lock (this)
                {
                    CardStackCuttedHandler -= value;
                }
            }
        }

        /// <summary>
        /// occurs when a player pull down a card sets
        /// </summary>
        public event CardSetEventHandler CardSetPulledDown
        {
            // Subscribers are run by OnCardSetPulledDown.
            add
            {
                lock (this)
                {
                    CardSetPulledDownHandler += value;
                }
            }
            remove
            {
                lock (this)
                {
                    CardSetPulledDownHandler -= value;
                }
            }
        }

        /// <summary>
        /// occurs when a player shufflethe stack of cards
        /// </summary>
        public event CardStackEventHandler CardStackShuffled
        {
            // Subscribers are run by OnCardStackShuffled.
            add
            {
                lock (this)
                {
                    CardStackShuffledHandler += value;
                }
            }
            remove
            {
                lock (this)
                {
                    CardStackShuffledHandler -= value;
                }
            }
        }

        /// <summary>
        /// occurs when a player distributes the stack of cards
        /// </summary>
        public event CardStackEventHandler CardStackDistributed
        {
            // Subscribers are run by OnCardStackDistributed.
            add
            {
                lock (this)
                {
                    CardStackDistributedHandler += value;
                }
            }
            remove
            {
                lock (this)
                {
                    CardStackDistributedHandler -= value;
                }
            }
        }

        /// <summary>
        /// occurs when a player create pozzetti using the distributed stack of cards
        /// </summary>
        public event CardStackEventHandler PozzettiMaked
        {
            // Subscribers are run by OnPozzettiMaked. Removing a delegate that was never added
            // leaves the field unchanged.
            add
            {
                lock (this)
                {
                    PozzettiMakedHandler += value;
                }
            }
            remove
            {
                lock (this)
                {
                    PozzettiMakedHandler -= value;
                }
            }
        }
        #endregion
    }
}
