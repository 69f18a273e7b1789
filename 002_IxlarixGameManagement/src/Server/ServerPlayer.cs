namespace Ixlarix.GameManagement.Server
{
    using System;
    using System.Web.Profile;
    using System.Web.Security;

    using log4net;
    
    using Ixlarix.CommunicationLayer;
    using Ixlarix.CommunicationLayer.Server;
    using Ixlarix.GameManagement.Types;
    using Ixlarix.GameManagement.Tressette.Types;
    using Ixlarix.GameManagement.Scopone.Types;

    /// <summary>
    /// Implements every abstract member of BasePlayer; outbound traffic always goes through the
    /// wrapped ServerUser, never directly to a socket.
    /// </summary>
    public class ServerPlayer : BasePlayer
    {
        #region Protected members

        /// <summary>
        /// Connection object for this player; every Send method and the echo of incoming chat
        /// documents call its SendMessage, and Initialize attaches to its four message events.
        /// </summary>
        protected ServerUser user;

        #endregion Protected members

        #region Private members

        private ILog logger;

        /// <summary>
        /// Integer id separate from the Guid PlayerId in the base class; among the constructors
        /// only the free-user branch of the role constructor assigns it, copying it from the free
        /// user's record.
        /// </summary>
        private int playerID;
        /// <summary>
        /// Generic hand used by TakeACardFromStack, the collect and pull-down methods,
        /// GetLastCardTaken and GetUserScore; the Tressette and Scopone sets are filled only
        /// through their properties and emptied only by the matching DiscardCard overload.
        /// </summary>
        private CardSet playingCardSet;
        private PlayerPersonalStatus    status;
        private PlayerMatchStatus       matchStatus;

        /// <summary>
        /// Not read by any method here; it changes only through the CanDiscard property.
        /// </summary>
        private bool canDiscard = false;

        private TressetteCardSet tressettePlayingCardSet;
        private ScoponeCardSet scoponePlayingCardSet;

        #endregion

        #region Properties

        public int PlayerID
        {
            get { return playerID; }
            set { playerID = value; }
        }


        public CardSet PlayingCardSet
        {
            get { return playingCardSet; }
            set { playingCardSet = value; }
        }

        public TressetteCardSet TressettePlayingCardSet
        {
            get { return tressettePlayingCardSet; }
            set { tressettePlayingCardSet = value; }
        }

        public ScoponeCardSet ScoponePlayingCardSet
        {
            get { return scoponePlayingCardSet; }
            set { scoponePlayingCardSet = value; }
        }

        /// <summary>
        /// Personal status, also written by ChangeStatus; it is independent of the match status
        /// below.
        /// </summary>
        public PlayerPersonalStatus PlayerStatus
        {
            get { return status; }
            set { status = value; }
        }

        public PlayerMatchStatus PlayerMatchStatus
        {
            get { return matchStatus; }
            set { matchStatus = value; }
        }

        /// <summary>
        /// The four Is* properties derive from the single matchStatus field, so ChangeMatchStatus,
        /// TurnFor and ReadyToPlay change all of them at once.
        /// </summary>
        public bool IsObserver
        {
            get
            {
                return PlayerMatchStatus == PlayerMatchStatus.IsObserving;
            }
        }

        public bool IsInTurn
        {
            get
            {
                return PlayerMatchStatus == PlayerMatchStatus.IsPlayingInTurn;
            }
        }

        public bool IsReadyToPlay
        {
            get
            {
                return PlayerMatchStatus == PlayerMatchStatus.ReadyToPlay;
            }
        }

        /// <summary>
        /// True for both IsPlaying and IsPlayingInTurn, so a player in turn counts as playing too.
        /// </summary>
        public bool IsPlaying
        {
            get
            {
                return PlayerMatchStatus == PlayerMatchStatus.IsPlaying || 
                    PlayerMatchStatus == PlayerMatchStatus.IsPlayingInTurn;
            }
        }

        public bool CanDiscard
        {
            get { return canDiscard; }
            set { canDiscard = value; }
        }

        /// <summary>
        /// Hardware serial.
        /// </summary>
        public String HdSerial
        {
            get { return hdSerial; }
            set { hdSerial = value; }
        }
        private String hdSerial = "";

        #endregion Properties

        #region Constructors

        /// <summary>
        /// Builds a standalone player that creates its own ServerUser from the given id and name
        /// with role Player; no profile is loaded and the admin and hidden-observer flags are
        /// forced to false.
        /// </summary>
        public ServerPlayer(Guid playerId, String username) : base(playerId, username)
        {
            Username = username;
            TablePosition = OnTablePosition.None;

            PlayerStatus = PlayerPersonalStatus.NotSet;
            PlayerMatchStatus = PlayerMatchStatus.NotSet;
            
            playingCardSet = new CardSet();
            tressettePlayingCardSet = new TressetteCardSet();
            scoponePlayingCardSet = new ScoponeCardSet();
            canDiscard = false;

            user = new ServerUser(playerId, username, false, false, UserRole.Player);
            logger = LogManager.GetLogger(this.GetType());

            IsAdmin = false;
            IsHiddenObserver = false;
        }

        /// <summary>
        /// Chains to the parameterless base constructor, which leaves the Guid and username empty,
        /// so both are copied from the user afterwards; no profile is loaded here.
        /// </summary>
        public ServerPlayer(ServerUser user)
        {
            TablePosition = OnTablePosition.None;

            PlayerStatus = PlayerPersonalStatus.NotSet;
            PlayerMatchStatus = PlayerMatchStatus.NotSet;

            playingCardSet = new CardSet();
            tressettePlayingCardSet = new TressetteCardSet();
            scoponePlayingCardSet = new ScoponeCardSet();
            canDiscard = false;

            this.user = user;
            base.PlayerId = user.UserId;
            base.Username = user.Username;
            logger = LogManager.GetLogger(this.GetType());
            
            IsAdmin = user.IsAdmin;
            IsHiddenObserver = user.IsHiddenObserver;
        }

        /// <summary>
        /// The logger is created first, before any profile load. With readProfile true the
        /// Membership-based profile is read; otherwise only observers get a minimal profile, and
        /// any other role leaves Profile null.
        /// </summary>
        public ServerPlayer(ServerUser user, bool readProfile)
        {
            logger = LogManager.GetLogger(this.GetType());
            TablePosition = OnTablePosition.None;
            
            PlayerStatus = PlayerPersonalStatus.NotSet;
            PlayerMatchStatus = PlayerMatchStatus.NotSet;
            
            playingCardSet = new CardSet();
            tressettePlayingCardSet = new TressetteCardSet();
            scoponePlayingCardSet = new ScoponeCardSet();
            canDiscard = false;

            this.user = user;
            base.PlayerId = user.UserId;
            base.Username = user.Username;
            // GetProfile needs base.PlayerId and base.Username, so it must run after the two
            // assignments above.
            if (readProfile)
            {
                Profile = (ServerPlayerProfile)GetProfile();
            }
            else if (user.Role == UserRole.Observer)
            {
                Profile = new ServerPlayerProfile(user.Role);
            }

            IsAdmin = user.IsAdmin;
            IsHiddenObserver = user.IsHiddenObserver;
            this.Role = user.Role;
        }

        /// <summary>
        /// The role argument only selects where the profile comes from; the Role property is still
        /// copied from user.Role at the end.
        /// </summary>
        public ServerPlayer(ServerUser user, UserRole role)
        {
            logger = LogManager.GetLogger(this.GetType());
            TablePosition = OnTablePosition.None;

            PlayerStatus = PlayerPersonalStatus.NotSet;
            PlayerMatchStatus = PlayerMatchStatus.NotSet;

            playingCardSet = new CardSet();
            tressettePlayingCardSet = new TressetteCardSet();
            scoponePlayingCardSet = new ScoponeCardSet();
            canDiscard = false;

            this.user = user;
            base.PlayerId = user.UserId;
            base.Username = user.Username;

            // Free and Tressette players are looked up by username in the free-user store, which
            // also supplies the integer PlayerID; observers get a minimal profile built from the
            // user's role; every other role goes through Membership and the stats gateway.
            if (role == UserRole.FreeUserPlayer || role == UserRole.TresettePlayer)
            {
                DataGateway.User freeUser = DataGateway.User.GetUserByUsername(user.Username);
                Profile = (ServerPlayerProfile)GetFreeProfile(base.PlayerId, freeUser);
                PlayerID = freeUser.UserId;
            }
            else if (role == UserRole.Observer)
            {
                Profile = new ServerPlayerProfile(user.Role);
            }
            else
            {
                Profile = (ServerPlayerProfile)GetProfile();
            }

            IsAdmin = user.IsAdmin;
            IsHiddenObserver = user.IsHiddenObserver;
            this.Role = user.Role;
        }
        #endregion Constructors

        #region User related methods

        #region user signal handling

        /// <summary>
        /// Handlers for the ServerUser events; they only forward the message to the matching
        /// Process method and take effect only after Initialize has subscribed them.
        /// </summary>
        protected void user_CommandMessageReceived(object sender, MessageEventArgs e)
        {
            IMessage message = e.Message;
            ProcessCommandMessage(message);
        }

        protected void user_DocumentMessageReceived(object sender, MessageEventArgs e)
        {
            IMessage message = e.Message;
            ProcessDocumentMessage(message);
        }

        protected void user_EventMessageReceived(object sender, MessageEventArgs e)
        {
            IMessage message = e.Message;
            ProcessEventMessage(message);
        } 

        protected void user_ErrorMessageReceived(object sender, MessageEventArgs e)
        {
            IMessage message = e.Message;
        }
        #endregion user signal handling

        #region message processing

        protected override void ProcessEventMessage(IMessage eventMessage)
        {
            int code = eventMessage.Code;
        }

        /// <summary>
        /// Dispatches a command on its Code; codes not listed fall through the switch and produce
        /// no reply.
        /// </summary>
        protected override void ProcessCommandMessage(IMessage commandMessage)
        {
            Guid playerId = Guid.Empty;
            String playerUsername = String.Empty;
            int code = commandMessage.Code;
            IMessage message = null;

            switch (code)
            {
                // The parsed player id is only echoed in the reply; the profile sent is this
                // player's own, rebuilt by GetProfile, which also replaces the stored Profile,
                // together with the current match status.
                case 2024:

                    ServerPlayerProfile profile = null;
                    GameProtocolMessageInterpreter.ParseCommandMessageReadProfile(commandMessage, out playerId);
                    profile = (ServerPlayerProfile)GetProfile();
                    message = messageFactory.CreateResponseMessageReadProfile(commandMessage, playerId, profile, PlayerMatchStatus);
                    user.SendMessage(message);

                    break;

                // The body carries a username. Lower-casing happens only for the IsBanned test,
                // while the banned record is fetched with the name as received. Any exception, for
                // example from a null body, is swallowed and no reply is sent.
                case 2042:

                    playerUsername = commandMessage.Body;
                    try
                    {
                        DateTime banData;
                        if (BannedPlayersDirectory.IsBanned(playerUsername.ToLower()))
                        {
                            BannedPlayer banned = BannedPlayersDirectory.GetPlayerByUsername(playerUsername);
                            banData = banned.BanData;
                        }
                        else
                        {
                            // A not-banned player is answered with a date one year in the past, so
                            // the reply always carries a date: on a call at noon of some day, the
                            // date sent is noon of the same day one year earlier.
                            banData = DateTime.Now.AddYears(-1);
                        }
                        message = messageFactory.CreateResponseMessageIsPlayerBanned(
                            commandMessage,
                            banData
                            );
                        user.SendMessage(message);
                    }
                    catch
                    {
                    }
                    break;

            }
        }

        protected override void ProcessDocumentMessage(IMessage documentMessage)
        {
            Guid playerId = Guid.Empty;
            String playerUsername = String.Empty;
            ChatMessageEventArgs args;

            int code = documentMessage.Code;

            switch (code)
            {
                // Chat, trill and private documents are handled the same way: the unchanged
                // message is sent back through this player's user, then the matching base event is
                // raised with this player's own id and name, not with any sender named in the
                // body. Other codes are ignored.
                case 3008:

                    playerId = this.PlayerId;
                    playerUsername = this.Username;
                    this.user.SendMessage(documentMessage);
                    args = new ChatMessageEventArgs(playerId, playerUsername, documentMessage.Body);
                    OnChatMessageReceived(args);
                    break;

                case 3009:

                    playerId = this.PlayerId;
                    playerUsername = this.Username;
                    this.user.SendMessage(documentMessage);
                    args = new ChatMessageEventArgs(playerId, playerUsername, documentMessage.Body);
                    OnTrillMessageReceived(args);
                    break;

                case 3013:

                    playerId = this.PlayerId;
                    playerUsername = this.Username;
                    this.user.SendMessage(documentMessage);
                    args = new ChatMessageEventArgs(playerId, playerUsername, documentMessage.Body);
                    OnUserPrivateMessageReceived(args);
                    break;
            }
        }
        #endregion message processing

        #endregion User related methods

        #region Base class implementation

        #region Initialization / Deinitialization

        /// <summary>
        /// Must be called before the player reacts to any incoming message; calling it twice adds
        /// every handler twice, so each message would then be processed twice.
        /// </summary>
        public override void Initialize()
        {
            this.user.CommandMessageReceived += new MessageEventHandler(user_CommandMessageReceived);
            this.user.DocumentMessageReceived += new MessageEventHandler(user_DocumentMessageReceived);
            this.user.EventMessageReceived += new MessageEventHandler(user_EventMessageReceived);
            this.user.ErrorMessageReceived += new MessageEventHandler(user_ErrorMessageReceived);
        }
        public override void Destroy() { }

        #endregion  Initialization / Deinitialization

        #region Game actions related methods

        /// <summary>
        /// Changes the personal status of the player.
        /// </summary>
        /// <param name="status">The new status to set.</param>
        public override void ChangeStatus(PlayerPersonalStatus status)
        {
            this.status = status;
        }

		/// <summary>
		/// Changes the match status.
		/// </summary>
		/// <param name="matchStatus">The new match status.</param>
		public override void ChangeMatchStatus(PlayerMatchStatus matchStatus)
		{
			this.matchStatus = matchStatus;
		}

        public override void SetPosition(OnTablePosition position)
        {
            this.tablePosition = position;
        }
        
        /// <summary>
        /// The cut happens inside the stack; both out arrays come back null whatever numOfCards is,
        /// so callers must read the result from the stack itself.
        /// </summary>
        public override void CutCardStack(CardStack cardStack, out Card[] firstCardSet, out Card[] secondCardSet, int numOfCards)
        {
            firstCardSet = null;
            secondCardSet = null;
            cardStack.Cut();
        }

        /// <summary>
        /// Each overload removes the card from its own set and returns the same instance; a card
        /// taken with TakeACardFromStack sits only in the generic set, so it is removed only by
        /// this Card overload.
        /// </summary>
        public override Card DiscardCard(Card card)
        {
            playingCardSet.RemoveCard(card);
            return card;
        }

        public override TressetteCard DiscardCard(TressetteCard card)
        {
            tressettePlayingCardSet.RemoveCard(card);
            return card;
        }

        public override ScoponeCard DiscardCard(ScoponeCard card)
        {
            scoponePlayingCardSet.RemoveCard(card);
            return card;
        }

        public override void DistributesCards(CardStack cardStack, out Card[] firstCardSet, out Card[] secondCardSet, int numOfCards)
        {
            cardStack.GetCardSets(out firstCardSet, out secondCardSet, numOfCards);
        }

        public override void DistributesCards(CardStack cardStack, out Card[] firstCardSet, out Card[] secondCardSet, out Card[] thirdCardSet, out Card[] fourthCardSet, int numOfCards)
        {
            cardStack.GetCardSets(out firstCardSet, out secondCardSet, out thirdCardSet, out fourthCardSet, numOfCards);
        }
        /// <summary>
        /// The score comes from the generic hand alone; cards held in the Tressette or Scopone sets
        /// do not count.
        /// </summary>
        public override int GetUserScore()
        {
            return PlayingCardSet.GetScore();
        }

        public override void MakePozzetti(CardStack cardStack, Card[] currentCards, out Card[] topPozzetto, int numTopPozzetto, out Card[] bottomPozzetto, int numBottomPozzetto)
        {
            cardStack.GetPozzetti(out topPozzetto, numTopPozzetto, out bottomPozzetto, numBottomPozzetto);
        }

        /// <summary>
        /// Removes each card of the given set from the hand, the reverse of TakeDiscardCardSet.
        /// </summary>
        public override void PullDownCardSet(CardSet cardSet)
        {
            foreach (Card card in cardSet.ListOfPlayingCards)
            {
                playingCardSet.RemoveCard(card);
            }
        }

        public override void Shuffle(CardStack cardStack)
        {
            cardStack.Shuffle();
        }

        /// <summary>
        /// The card taken from the stack is appended to the end of the generic hand, which is where
        /// GetLastCardTaken looks.
        /// </summary>
        public override Card TakeACardFromStack(CardStack cardStack)
        {
            Card card = cardStack.GetCard();
            playingCardSet.AddCard(card);
            return card;
        }

        public override void TakeDiscardCardSet(CardSet discardSet)
        {
            foreach (Card card in discardSet.ListOfPlayingCards)
            {
                playingCardSet.AddCard(card);
            }
        }
        /// <summary>
        /// Same collection as TakeDiscardCardSet, plus setting HasPozzetto; nothing here resets the
        /// flag.
        /// </summary>
        public override void TakePozzetto(CardSet pozzetto)
        {
            foreach (Card card in pozzetto.ListOfPlayingCards)
            {
                playingCardSet.AddCard(card);
            }
            HasPozzetto = true;
        }

        /// <summary>
        /// Sets IsPlaying, not IsPlayingInTurn, so afterwards IsPlaying is true and IsInTurn is
        /// false.
        /// </summary>
        public override void TurnFor()
        {
            matchStatus = PlayerMatchStatus.IsPlaying;
        }

        public override void ReadyToPlay()
        {
            matchStatus = PlayerMatchStatus.ReadyToPlay;
        }

        #endregion Game actions related methods

        #region Information related methods

        public override Card GetLastCardTaken()
        {
            // Reads the last position of the hand: with 5 cards it fetches index 4; with an empty
            // hand the index passed is -1.
            return playingCardSet.GetCard(playingCardSet.NumberOfCards - 1);
        }

        /// <summary>
        /// Returns the player's profile.
        /// </summary>
        /// <returns>PlayerProfile</returns>
        public override IPlayerProfile GetProfile()
        {
            // Rebuilds the profile and stores it in Profile as a side effect, so every call
            // refreshes the player's stored profile as well as returning it.
            Profile = (ServerPlayerProfile)ServerPlayerProfile.Create(Username); ;
            Profile.UserId = base.PlayerId;
            Profile.Username = base.Username;
            // Membership.GetUser returns null for an unknown name, so a username missing from
            // Membership fails here before any statistics are read.
            Profile.ProviderUserKey = Convert.ToInt32(Membership.GetUser(base.Username).ProviderUserKey);
            bool bExists = false;
            Gateways.PlayerDataGateway gateway = new Ixlarix.GameManagement.Gateways.PlayerDataGateway();
            Gateways.UserStats stats = gateway.GetUserScore(Username, out bExists);
            ((ServerPlayerProfile)Profile).MatchPlayedCount = stats.MatchPlayedCount;
            ((ServerPlayerProfile)Profile).WonMatchCount = stats.WonMatchCount;
            ((ServerPlayerProfile)Profile).LostMatchCount = stats.LostMatchCount;
            ((ServerPlayerProfile)Profile).AbandonCount = stats.AbandonCount;
            ((ServerPlayerProfile)Profile).FidelityIndex = stats.FidelityIndex;
            ((ServerPlayerProfile)Profile).Score = Convert.ToInt32(stats.Score);
            ((ServerPlayerProfile)Profile).PlayerLevel = LevelCollection.GetLevelByScore(Profile.Score);
            return Profile;
        }

        /// <summary>
        /// Same steps as the instance GetProfile, but for any id and name and without touching an
        /// instance's Profile.
        /// </summary>
        public static IPlayerProfile GetProfile(Guid playerId, String username)
        {
            ServerPlayerProfile profile = null;
            profile = (ServerPlayerProfile)ServerPlayerProfile.Create(username);
            profile.UserId = playerId;
            profile.Username = username;
            profile.ProviderUserKey = Convert.ToInt32(Membership.GetUser(username).ProviderUserKey);
            bool bExists = false;

            Gateways.PlayerDataGateway gateway = new Ixlarix.GameManagement.Gateways.PlayerDataGateway();
            Gateways.UserStats stats = gateway.GetUserScore(username, out bExists);
            profile.MatchPlayedCount = stats.MatchPlayedCount;
            profile.WonMatchCount = stats.WonMatchCount;
            profile.LostMatchCount = stats.LostMatchCount;
            profile.AbandonCount = stats.AbandonCount;
            profile.FidelityIndex = stats.FidelityIndex;
            profile.Score = Convert.ToInt32(stats.Score);
            profile.PlayerLevel = LevelCollection.GetLevelByScore(stats.Score);

            return profile;
        }

        /// <summary>
        /// Profile for free-user players: statistics come from the Tressette stats gateway instead
        /// of the general one, and avatar and gender come from the free-user store.
        /// </summary>
        public static IPlayerProfile GetFreeProfile(Guid playerId, DataGateway.User freeUser)
        {
            ServerPlayerProfile profile = null;
            string username = freeUser.Username;
            profile = (ServerPlayerProfile)ServerPlayerProfile.Create(username);
            profile.UserId = playerId;
            profile.Username = freeUser.Username;
            // The provider key is the free user's integer id from the data gateway, not a
            // Membership key.
            profile.ProviderUserKey = freeUser.UserId;

            bool bExists = false;

            Gateways.TresettePlayerDataGateway gateway = new Ixlarix.GameManagement.Gateways.TresettePlayerDataGateway();
            Gateways.UserStats stats = gateway.GetUserScore(freeUser.Username, out bExists);
            profile.MatchPlayedCount = stats.MatchPlayedCount;
            profile.WonMatchCount = stats.WonMatchCount;
            profile.LostMatchCount = stats.LostMatchCount;
            profile.AbandonCount = stats.AbandonCount;
            profile.FidelityIndex = stats.FidelityIndex;
            profile.Score = Convert.ToInt32(stats.Score);
            profile.PlayerLevel = LevelCollection.GetLevelByScore(stats.Score);
            profile.AvatarUrl = freeUser.AvatarURL;

            // Gender is read through a second lookup by the same user id and cast straight to the
            // Gender enum.
            DataGateway.UserProfile freeUserProfile = DataGateway.UserProfile.GetProfileByUserId(freeUser.UserId);
            profile.Gender = (Gender)freeUserProfile.Gender;

            return profile;
        }

        /// <summary>
        /// Sends a public message.
        /// </summary>
        /// <param name="message">The message to send.</param>
        public override void SendChatMessage(String message)
        {
            // Uses the same Document code that ProcessDocumentMessage handles as public chat, so
            // the message is addressed to the chat case of that switch; the trill and private
            // senders below pair with their cases in the same way.
            IMessage chatMessage = new Message(MessageTypes.Document, 3008);
            chatMessage.Body = message;
            this.user.SendMessage(chatMessage);
        }

        /// <summary>
        /// Sends a message in trill channel.
        /// </summary>
        /// <param name="message">The message to send.</param>
        public override void SendTrillMessage(String message)
        {
            IMessage trillMessage = new Message(MessageTypes.Document, 3009);
            trillMessage.Body = message;
            this.user.SendMessage(trillMessage);
        }

        /// <summary>
        /// Sends a private message to a specific user.
        /// </summary>
        /// <param name="message">The message to send.</param>
        public override void SendUserPrivateMessage(String message)
        {
            IMessage userPrivateMessage = new Message(MessageTypes.Document, 3013);
            userPrivateMessage.Body = message;
            this.user.SendMessage(userPrivateMessage);
        }

		/// <summary>
		/// Sends a message.
		/// </summary>
		/// <param name="message">The message to send.</param>
		public override void SendMessage(IMessage message)
		{
			this.user.SendMessage(message);
		}

        #endregion Information related methods
        #endregion Base class implementation
    }
}
