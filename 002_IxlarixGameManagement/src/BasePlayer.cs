namespace Ixlarix.GameManagement
{
	using System;

	using Ixlarix.GameManagement.Types;
	using Ixlarix.CommunicationLayer;

	/// <summary>
	/// Base for a table participant: holds identity, seat, pozzetto flag, profile and role, and
	/// raises chat and card events. Game rules and transport live in the subclasses, which
	/// implement the abstract members.
	/// </summary>
	public abstract class BasePlayer : IPlayer
	{
         #region Private members

         /// <summary>
         /// Each constructor creates its own factory, so a subclass can use it at once without a
         /// null check.
         /// </summary>
         protected GameProtocolMessageFactory messageFactory;
         protected OnTablePosition tablePosition;
         private Guid playerId;
         private string username;
         /// <summary>
         /// Starts false in every constructor. TakePozzetto in a subclass may set it, and nothing
         /// here clears it between hands.
         /// </summary>
         private bool pozzettoTaken;
         private IPlayerProfile profile;
         private bool isAdmin;
         private bool isHiddenObserver;
         private UserRole role;

         #endregion Private members

         #region Protected events members

         #region ChatMessageReceived event

         /// <summary>
         /// Copying the delegate into a local before the null test would stop a concurrent remove
         /// from nulling it between the test and the call. As written, the field is read twice.
         /// </summary>
         protected virtual void OnChatMessageReceived(ChatMessageEventArgs e) 
         {
             if(ChatMessageReceivedEvent != null) 
                 ChatMessageReceivedEvent(this, e);
         }

         /// <summary>
         /// The handlers are stored in a private delegate, and custom add/remove accessors change
         /// it under a lock. This keeps subscription thread-safe when several connections subscribe
         /// at once.
         /// </summary>
         private ChatMessageHandler ChatMessageReceivedEvent;

         public event ChatMessageHandler ChatMessageReceived 
         {
             add 
             {
                 // Locks on the instance itself. Any outside code that locks the same player
                 // object contends with subscription.
                 lock(this) 
                 {
                     ChatMessageReceivedEvent += value;
                 }
             }

             remove 
             {
                 lock(this) 
                 {
                     ChatMessageReceivedEvent -= value;
                 }
             }
         }

         #endregion ChatMessageReceived event

         #region TrillMessageReceived event

         /// <summary>
         /// Raised for messages on the trill channel. Follows the same null-checked pattern as the
         /// chat event.
         /// </summary>
         protected virtual void OnTrillMessageReceived(ChatMessageEventArgs e) 
         {
             if(TrillMessageReceivedEvent != null) 
                 TrillMessageReceivedEvent(this, e);
         }

         private ChatMessageHandler TrillMessageReceivedEvent;

         public event ChatMessageHandler TrillMessageReceived 
         {
             add 
             {
                 lock(this) 
                 {
                     TrillMessageReceivedEvent += value;
                 }
             }

             remove 
             {
                 lock(this) 
                 {
                     TrillMessageReceivedEvent -= value;
                 }
             }
         }

         #endregion TrillMessageReceived event
		
         #region UserPrivateMessageReceived event

         /// <summary>
         /// Raised for private messages. The sender's id and username are carried in the event
         /// args.
         /// </summary>
         protected virtual void OnUserPrivateMessageReceived(ChatMessageEventArgs e) 
         {
             if(UserPrivateMessageReceivedEvent != null) 
                 UserPrivateMessageReceivedEvent(this, e);
         }

         private ChatMessageHandler UserPrivateMessageReceivedEvent;

         public event ChatMessageHandler UserPrivateMessageReceived 
         {
             add 
             {
                 lock(this) 
                 {
                     UserPrivateMessageReceivedEvent += value;
                 }
             }

             remove 
             {
                 lock(this) 
                 {
                     UserPrivateMessageReceivedEvent -= value;
                 }
             }
         }

         #endregion UserPrivateMessageReceived event

         #region CardsReceivedFromStack event

         /// <summary>
         /// Raised when a set of cards arrives. The region label says stack, but the event is named
         /// CardsReceived.
         /// </summary>
         protected virtual void OnCardsReceived(CardSetEventArgs e) 
         {
             if(CardsReceivedEvent != null) 
                 CardsReceivedEvent(this, e);
         }

         private CardSetEventHandler CardsReceivedEvent;

         public event CardSetEventHandler CardsReceived 
         {
             add 
             {
                 lock(this) 
                 {
                     CardsReceivedEvent += value;
                 }
             }

             remove 
             {
                 lock(this) 
                 {
                     CardsReceivedEvent -= value;
                 }
             }
         }

         #endregion CardsReceivedFromStack event

         #region CardReceivedFromStack event

         /// <summary>
         /// Raised when a single card has been drawn from the stack.
         /// </summary>
         protected virtual void OnCardReceivedFromStack(CardEventArgs e) 
         {
             if(CardReceivedFromStackEvent != null) 
                 CardReceivedFromStackEvent(this, e);
         }

         private CardEventHandler CardReceivedFromStackEvent;

         public event CardEventHandler CardReceivedFromStack 
         {
             add 
             {
                 lock(this) 
                 {
                     CardReceivedFromStackEvent += value;
                 }
             }

             remove 
             {
                 lock(this) 
                 {
                     CardReceivedFromStackEvent -= value;
                 }
             }
         }

         #endregion CardReceivedFromStack event

         #region DiscardSetReceived event

         /// <summary>
         /// Raised when a discarded set is collected by this player.
         /// </summary>
         protected virtual void OnDiscardSetReceived(CardSetEventArgs e) 
         {
             if(DiscardSetReceivedEvent != null) 
                 DiscardSetReceivedEvent(this, e);
         }

         private CardSetEventHandler DiscardSetReceivedEvent;

         public event CardSetEventHandler DiscardSetReceived 
         {
             add 
             {
                 lock(this) 
                 {
                     DiscardSetReceivedEvent += value;
                 }
             }

             remove 
             {
                 lock(this) 
                 {
                     DiscardSetReceivedEvent -= value;
                 }
             }
         }

         #endregion DiscardSetReceived event

         #region PozzettoReceived event

         /// <summary>
         /// Raised when a pozzetto set is handed to this player.
         /// </summary>
         protected virtual void OnPozzettoReceived(CardSetEventArgs e) 
         {
             if(PozzettoReceivedEvent != null) 
                 PozzettoReceivedEvent(this, e);
         }

         private CardSetEventHandler PozzettoReceivedEvent;

         public event CardSetEventHandler PozzettoReceived 
         {
             add 
             {
                 lock(this) 
                 {
                     PozzettoReceivedEvent += value;
                 }
             }

             remove 
             {
                 lock(this) 
                 {
                     PozzettoReceivedEvent -= value;
                 }
             }
         }

         #endregion PozzettoReceived event

         #endregion Protected events members

         #region Constructors

         /// <summary>
         /// Constructor. Sets num of pozzetti taken to zero.
         /// </summary>
         protected BasePlayer() : this(Guid.Empty, String.Empty) 
         {
            // Chains to the two-argument constructor, which already sets these fields. The
            // repeated assignments leave the same values.
            messageFactory    = new GameProtocolMessageFactory();
            pozzettoTaken  = false;
         }

         /// <summary>
         /// Constructor. Sets num of pozzetti taken to zero.
         /// </summary>
         /// <param name="playerId">The player's id.</param>
         protected BasePlayer(Guid playerId) : this(playerId, String.Empty) 
         {
             // The chained constructor has already set playerId to the same value. Username stays
             // the empty string.
             this.playerId     = playerId;
             messageFactory    = new GameProtocolMessageFactory();
             pozzettoTaken  = false;
         }

         /// <summary>
         /// Constructor. Sets num of pozzetti taken to zero.
         /// </summary>
         /// <param name="playerId">The player's id.</param>
         /// <param name="username">The player's username.</param>
         protected BasePlayer(Guid playerId, String username) 
		{
            // This is the constructor every other overload here reaches. An empty Guid or an empty
            // username is stored without any check.
            this.playerId     = playerId;
            this.username     = username;
            messageFactory    = new GameProtocolMessageFactory();
            pozzettoTaken  = false;
		}

		#endregion Constructors		

		#region Abstract methods

		/// <summary>
		/// Initializes the connection with the server.
		/// </summary>
		public abstract void Initialize();

		/// <summary>
		/// Destroys the connection with the server.
		/// </summary>
		public abstract void Destroy();

		/// <summary>
		/// Shuffles the received card stack.
		/// </summary>
		/// <param name="cardStack">The stack to shuffle.</param>
		public abstract void Shuffle(CardStack cardStack);

		/// <summary>
		/// Cuts the received card stack.
		/// </summary>
		/// <param name="cardStack">The stack to cut.</param>
		/// <param name="firstCardSet">The first set of cards.</param>
		/// <param name="secondCardSet">The second set of cards.</param>
		/// <param name="numOfCards">The index of cutting equals to the num of cards.</param>
		public abstract void CutCardStack(CardStack cardStack, out Card[] firstCardSet, out Card[] secondCardSet, int numOfCards);

		/// <summary>
        /// Distributes cards to the 2 fixed player
		/// </summary>
		/// <param name="cardStack">The stack to distribute.</param>
		/// <param name="firstCardSet">The first set of cards.</param>
		/// <param name="secondCardSet">The second set of cards.</param>
		/// <param name="numOfCards">The index of distribution.</param>
		public abstract void DistributesCards(CardStack cardStack, out Card[] firstCardSet, out Card[] secondCardSet, int numOfCards);

		/// <summary>
		/// Distributes cards to the 4 players
		/// </summary>
		/// <param name="cardStack">The stack to distribute.</param>
        /// <param name="firstCardSet">The first set of cards.</param>
        /// <param name="secondCardSet">The second set of cards.</param>
        /// <param name="thirdCardSet">The third set of cards.</param>
        /// <param name="fourthCardSet">The fourth set of cards.</param>
        /// <param name="numOfCards">The index of distribution.</param>
        public abstract void DistributesCards(CardStack cardStack, out Card[] firstCardSet, out Card[] secondCardSet, out Card[] thirdCardSet, out Card[] fourthCardSet, int numOfCards);

		/// <summary>
		/// Makes the pozzetti (Beccate).
		/// </summary>
		/// <param name="cardStack">The stack of cards.</param>
		/// <param name="currentCards">The cards already taken.</param>
		/// <param name="topPozzetto">The top pozzetto.</param>
		/// <param name="numTopPozzetto">Index of the cut for the top pozzetto.</param>
		/// <param name="bottomPozzetto">The bottom pozzetto.</param>
		/// <param name="numBottomPozzetto">Index of the cut for the bottom pozzetto.</param>
		public abstract void MakePozzetti(CardStack cardStack, Card[] currentCards, out Card[] topPozzetto, int numTopPozzetto, out Card[] bottomPozzetto, int numBottomPozzetto);

		/// <summary>
		/// Take a card from stack.
		/// </summary>
		/// <param name="cardStack">The stack of cards.</param>
		/// <returns>Taken card.</returns>
		public abstract Card TakeACardFromStack(CardStack cardStack);

        /// <summary>
        /// Discards a card withing the formal rules.
        /// </summary>
        /// <param name="card">The discarded card.</param>
        /// <returns>Card</returns>
        public abstract Tressette.Types.TressetteCard	DiscardCard(Tressette.Types.TressetteCard card);

        /// <summary>
        /// Discards a card withing the formal rules.
        /// </summary>
        /// <param name="card">The discarded card.</param>
        /// <returns>Card</returns>
        public abstract Scopone.Types.ScoponeCard DiscardCard(Scopone.Types.ScoponeCard card);

        /// <summary>
		/// Discards a card withing the formal rules.
		/// </summary>
		/// <param name="card">The discarded card.</param>
		/// <returns>Card</returns>
		public abstract Card			DiscardCard(Card card);
        
        /// <summary>
        /// Collects a discarded card set
        /// </summary>
        public abstract void      TakeDiscardCardSet(CardSet discardSet);

        /// <summary>
        /// Collects a card set mazzetta.
        /// </summary>
        /// <param name="cardSet">Mazzetta</param>
        public abstract void PullDownCardSet(CardSet cardSet);

        /// <summary>
        /// Takes a pozzetto.
        /// </summary>
        /// <param name="pozzetto">Pozzetto</param>
        public abstract void TakePozzetto(CardSet pozzetto);

        /// <summary>
        /// Turns for a game action.
        /// </summary>
        public abstract void            TurnFor();

        /// <summary>
        /// Marks the player as ready to play.
        /// </summary>
        public abstract void            ReadyToPlay();

        /// <summary>
        /// Return the score of the current user.
        /// </summary>
        /// <returns>int</returns>
        public abstract int             GetUserScore();

		/// <summary>
		/// Returns the last card taken from stack.
		/// </summary>
		/// <returns>Card</returns>
		public abstract Card		GetLastCardTaken();

        /// <summary>
        /// Sends a public message.
        /// </summary>
        /// <param name="message">The message to send.</param>
        public abstract void SendChatMessage(String message);
        
        /// <summary>
        /// Sends a message in trill channel.
        /// </summary>
        /// <param name="message">The message to send.</param>
        public abstract void SendTrillMessage(String message);
        
        /// <summary>
        /// Sends a private message to a specific user.
        /// </summary>
        /// <param name="message">The message to send.</param>
        public abstract void SendUserPrivateMessage(String message);
        
		/// <summary>
		/// Sends a message.
		/// </summary>
		/// <param name="message">The message to send.</param>
		public abstract void SendMessage(IMessage message);

		/// <summary>
		/// Subclasses route incoming protocol messages to one of these by message category:
		/// command, event or document.
		/// </summary>
		protected abstract void ProcessCommandMessage(IMessage commandMessage);
		protected abstract void ProcessEventMessage(IMessage eventMessage);
		protected abstract void ProcessDocumentMessage(IMessage documentMessage);

		/// <summary>
		/// Changes the personal status of the player.
		/// </summary>
		/// <param name="status">The new status to set.</param>
		public abstract void ChangeStatus(PlayerPersonalStatus status);

		/// <summary>
		/// Changes the match status.
		/// </summary>
		/// <param name="matchStatus">The new match status.</param>
		public abstract void ChangeMatchStatus(PlayerMatchStatus matchStatus);

		/// <summary>
		/// Subclasses are expected to store the seat in the protected tablePosition field, which
		/// TablePosition reads.
		/// </summary>
		public abstract void SetPosition(OnTablePosition position);

        /// <summary>
        /// Returns the player's profile.
        /// </summary>
        /// <returns>PlayerProfile</returns>
        public abstract IPlayerProfile GetProfile();        
		#endregion Abstract methods	

		#region Public properties
 
        public Guid PlayerId 
		{
            get 
			{
                return playerId;
            }
            set 
			{
                playerId = value;
            }
        }

		/// <summary>
		/// The setter writes the same field as SetPosition, so either path changes the seat.
		/// </summary>
		public OnTablePosition TablePosition
		{
			get
			{
				return tablePosition;
			}
            set
            {
                tablePosition = value;
            }
		}

        /// <summary>
        /// Reports whether a pozzetto has been taken in this player's lifetime, unless it is reset
        /// from outside.
        /// </summary>
        public bool HasPozzetto 
		{
			get 
			{
                return pozzettoTaken;
			}
			set 
			{
                pozzettoTaken = value;
			}
		}

		public IPlayerProfile Profile
		{
			get
			{
				return profile;
			}
			set
			{
				profile = value;
			}
		}

        public string Username 
        {
            get { return username; }
            set { username = value; }
        }

        /// <summary>
        /// Always Guid.Empty at this level. Subclasses may override it to expose a real object id.
        /// </summary>
        public virtual Guid ObjectId
        {
            get { return Guid.Empty; }
        }

        public bool IsAdmin
        {
            get { return isAdmin; }
            set { isAdmin = value; }
        }

        /// <summary>
        /// Set from the connected user. It separates observers who are hidden from those listed at
        /// the table.
        /// </summary>
        public bool IsHiddenObserver {
            get { return isHiddenObserver; }
            set { isHiddenObserver = value; }
        }

        public UserRole Role
        {
            get { return role; }
            set { role = value; }
        }

        #endregion Public properties
	}
}
