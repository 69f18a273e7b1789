/*
 * Keeps a client-side copy of one Tressette table and sends the local user's actions to the server
 * through a ClientSession. Initialize subscribes to the session, and incoming event, command and
 * document messages are routed by code to the three Process methods. Those methods update seats,
 * per-seat card counts, pozzetto flags, table card sets and score tables, then raise the matching
 * events. Most outgoing actions send a messageFactory command and return at once. A few, such as
 * TakePozzetto, UpdateMatch and SetAsSubstitute, block on ReceiveMessageByCorrelationId for the
 * reply. Seat data lives in five-slot arrays indexed by the integer value of OnTablePosition.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using Ixlarix.CommunicationLayer;
using Ixlarix.CommunicationLayer.Client;
using Ixlarix.GameManagement.Tressette.Types;
using Ixlarix.GameManagement.Types;
using System.Text.RegularExpressions;


namespace Ixlarix.GameManagement.Client
{
	#region TressetteClientMatch Class
	
	/// <summary>
	/// Classe che opera come interfaccia locale per la gestione lato client di un tavolo di gioco.
	/// </summary>
	public class TressetteClientMatch : TressetteBaseMatch
	{
        #region Fields
        /// <summary>
        /// Logs a warning when UpdateMatch with explicit arguments meets a seated user id that
        /// PlayersDirectory cannot resolve.
        /// </summary>
        private log4net.ILog logger;
        private TressetteCardStack playingCardStack = new TressetteCardStack(true);
        /// <summary>
        /// These hold the discard pile and the two teams' on-table sets. Discards are added by
        /// Card_Discarded. Set_Started replaces all three with empty sets, CardSet_PulledDown
        /// replaces one team's set, and UpdateMatchForObserver overwrites all three from the server
        /// snapshot.
        /// </summary>
        public TressetteCardSet discardCardSet;
        public TressetteCardSet nsCardSetOnTable;
        public TressetteCardSet eoCardSetOnTable;

        /// <summary>
        /// firstPozzettoTaken and secondPozzettoTaken decide whether TakePozzetto waits for the
        /// server's pozzetto reply. The two team flags are set by Pozzetto_Taken events according
        /// to the taker's seat. RecreateMatchStructures resets all four at every set start and set
        /// end.
        /// </summary>
        public bool firstPozzettoTaken;
        public bool nordSudPozzettoTaken;
        public bool secondPozzettoTaken;
        public bool estOvestPozzettoTaken;

        private ClientPlayer nordPlayer;
        private ClientPlayer ovestPlayer;
        private ClientPlayer sudPlayer;
        private ClientPlayer estPlayer;
        /// <summary>
        /// Set only by the parameterless UpdateMatch, from the server's start-hand reply. It stays
        /// null when that reply is empty or not a valid Guid.
        /// </summary>
        private ClientPlayer playerWhoStartHand;

        /// <summary>
        /// Both score tables are replaced as whole objects when Set_Completed or Match_Completed is
        /// parsed and when UpdateMatchForObserver runs. A reference taken earlier by a caller keeps
        /// pointing at the old table.
        /// </summary>
        private TressetteScoreTable nordSudScoreTable;
        public TressetteScoreTable estOvestScoreTable;

        private ArrayList matchSteps = new ArrayList();

        /// <summary>
        /// True from Set_Started until Set_Completed. UpdateMatchForObserver also overwrites it
        /// from the snapshot.
        /// </summary>
        public bool currentSetStarted;

        /// <summary>
        /// Stays None until a Player_TurnedFor event or an observer snapshot reports whose turn it
        /// is.
        /// </summary>
        private OnTablePosition currentPlayerPosition;
        
        /// <summary>
        /// Per-seat hand counts indexed by (int)TablePosition. A value remains after its player
        /// leaves, so Player_Setted_Position can restore it to whoever takes that seat next.
        /// </summary>
        private int[] playersNumberOfCards;
        /// <summary>
        /// True means the seat is vacant. The constructors and UpdateMatch set every slot to true,
        /// SetPlayerInMatch clears a slot, and a non-observer leaving sets it again.
        /// NumberOfPlayers and IsMatchSuspended are computed from these flags.
        /// </summary>
        private bool[] leavedUsers;
        /// <summary>
        /// Per-seat pozzetto ownership. It is written by Pozzetto_Taken, TakePozzetto,
        /// RecreateMatchStructures and UpdateMatchForObserver, and read back when a player takes a
        /// seat.
        /// </summary>
        private bool[] playersPozzettoTaken;
        /// <summary>
        /// Ids the server has allowed to abandon, normally or for technical reasons. Ids are added
        /// by the matching event messages, the list is emptied only by Destroy, and IsAllowedToExit
        /// queries it.
        /// </summary>
        private List<Guid> playersAllowedToAbandon;
        protected ClientSession session;
        private int matchID;
        private MatchStatus matchStatus;

        /// <summary>
        /// Starts at CARDSTACK_NUMBER and is recomputed by RecreateMatchStructures at each set
        /// boundary. Each card taken from the stack lowers it by one, and the observer snapshot
        /// overwrites it.
        /// </summary>
        private int playingCardStackNumber;	// Numero di carte nel banco


        /// <summary>
        /// The full stack holds 40 cards. A taken pozzetto adds 10 cards to a hand in a two- or
        /// four-player match and 18 in a ThreePlayer match. NUMBER_OF_CARDS is multiplied by
        /// (int)MatchType when the stack size is recomputed.
        /// </summary>
        private const int CARDSTACK_NUMBER = 40;
        private const int POZZETTO_TWO_FOUR_PLAYER = 10;
        private const int POZZETTO_THREE_PLAYER = 18;
        private const int NUMBER_OF_CARDS = 10;


        private TressetteCardSet topPozzetto;
        private TressetteCardSet bottomPozzetto;

        private int torneoID;
        private int sfidaID;

        /// <summary>
        /// All four timer values default to 120 and are overwritten by either UpdateMatch. This
        /// class only stores them.
        /// </summary>
        private int durataTurno = 120;
        private int timeLessFourCards = 120;
        private int timeLessTenCards = 120;
        private int timeMoreTenCards = 120;
        
        #endregion

        #region Properties

        public TressetteCardSet TopPozzetto
        {
            get { return topPozzetto; }
            set { topPozzetto = value; }
        }
        public TressetteCardSet BottomPozzetto
        {
            get { return bottomPozzetto; }
            set { bottomPozzetto = value; }
        }
        public int MatchID
        {
            get { return matchID; }
            set { matchID = value; }
        }
        public MatchStatus MatchStatus
        {
            get { return matchStatus; }
            set { matchStatus = value; }
        }
   
       /// <summary>
        /// Numero di carte nel banco
        /// </summary>
        public int PlayingCardStackNumber
        {
            get { return playingCardStackNumber; }
        }
   
        public TressetteCardSet DiscardCardSet
        {
            get { return discardCardSet; }
            set { discardCardSet = value; }
        }
        
        /// <summary>
        /// Insieme delle carte in tavola tra Nord e Sud
        /// </summary>
        public TressetteCardSet NSCardSetOnTable
        {
            get { return nsCardSetOnTable; }
            set { nsCardSetOnTable = value; }
        }
        /// <summary>
        /// Insieme delle carte in tavola tra Est e Ovest
        /// </summary>
        public TressetteCardSet EOCardSetOnTable
        {
            get { return eoCardSetOnTable; }
            set { eoCardSetOnTable = value; }
        }
        /// <summary>
        /// True se lo primo pizzeto è stato raccolto da un giocatore di una delle due squadre
        /// </summary>
        public bool FirstPozzettoTaken
        {
            get { return firstPozzettoTaken; }
            set { firstPozzettoTaken = value; }
        }
        /// <summary>
        /// True se lo secondo pizzeto è stato raccolto da un giocatore di una delle due squadre
        /// </summary>
        public bool SecondPozzettoTaken
        {
            get { return secondPozzettoTaken; }
            set { secondPozzettoTaken = value; }
        }
        /// <summary>
        /// True se un pozzetto è stato raccolto da un giocatore Nord o Sud
        /// </summary>
        public bool NordSudPozzettoTaken
        {
            get
            {
                return nordSudPozzettoTaken;
            }
            set
            {
                nordSudPozzettoTaken = value;
            }
        }
        /// <summary>
        /// True se un pozzetto è stato raccolto da un giocatore Est o Ovest
        /// </summary>
        public bool EstOvestPozzettoTaken
        {
            get
            {
                return estOvestPozzettoTaken;
            }
            set
            {
                estOvestPozzettoTaken = value;
            }
        }
        /// <summary>
        /// True se Nord ha preso il pozzetto
        /// </summary>
        public bool NordPozzettoTaken
        {
            // The four per-seat getters read slots 1 to 4 of playersPozzettoTaken rather than the
            // player objects. A getter therefore reflects the seat even while nobody is sitting
            // there.
            get { return playersPozzettoTaken[1]; }
        }
        /// <summary>
        /// True se Est ha preso il pozzetto
        /// </summary>
        public bool EstPozzettoTaken
        {
            get { return playersPozzettoTaken[2]; }
        }
        /// <summary>
        /// True se Sud ha preso il pozzetto
        /// </summary>
        public bool SudPozzettoTaken
        {
            get { return playersPozzettoTaken[3]; }
        }
        /// <summary>
        /// True se Ovest ha preso il pozzetto
        /// </summary>
        public bool OvestPozzettoTaken
        {
            get { return playersPozzettoTaken[4]; }
        }

        /// <summary>
        /// Riferimento al giocatore seduto a Nord
        /// </summary>
        public ClientPlayer NordPlayer
        {
            get { return nordPlayer; }
            set { nordPlayer = value; }
        }
        /// <summary>
        /// Riferimento al giocatore seduto a Ovest
        /// </summary>
        public ClientPlayer OvestPlayer
        {
            get { return ovestPlayer; }
            set { ovestPlayer = value; }
        }
        /// <summary>
        /// Riferimento al giocatore seduto a Sud
        /// </summary>
        public ClientPlayer SudPlayer
        {
            get { return sudPlayer; }
            set { sudPlayer = value; }
        }
        /// <summary>
        /// Riferimento al giocatore seduto a Est
        /// </summary>
        public ClientPlayer EstPlayer
        {
            get { return estPlayer; }
            set { estPlayer = value; }
        }
        /// <summary>
        /// Riferimento al giocatore di turno.
        /// </summary>
        public ClientPlayer PlayerInTurn
        {
            get
            {
                // Checks seats in the fixed order Nord, Est, Ovest, Sud and returns the first
                // seated player whose IsInTurn is true. It returns null when no seat is filled or
                // nobody is in turn.
                ClientPlayer player = null;
                if (NordPlayer != null && NordPlayer.IsInTurn)
                {
                    player = NordPlayer;
                }
                else if (EstPlayer != null && EstPlayer.IsInTurn)
                {
                    player = EstPlayer;
                }
                else if (OvestPlayer != null && OvestPlayer.IsInTurn)
                {
                    player = OvestPlayer;
                }
                else if (SudPlayer != null && SudPlayer.IsInTurn)
                {
                    player = SudPlayer;
                }

                return player;
            }
        }
        public int NordSudScore
        {
            get
            {
                // Reads GrandTotal from whichever table is current. That table is replaced on set
                // and match completion and by the observer snapshot, so the value follows the
                // latest server data.
                return this.nordSudScoreTable.GrandTotal;
            }
        }

        public TressetteScoreTable NordSudScoreTable
        {
            get { return nordSudScoreTable; }
            set { nordSudScoreTable = value; }
        }

        public int EstOvestScore
        {
            get
            {
                return this.estOvestScoreTable.GrandTotal;
            }
        }

        public TressetteScoreTable EstOvestScoreTable
        {
            get
            {
                return estOvestScoreTable;
            }
        }

        public bool CurrentSetStarted
        {
            get
            {
                return currentSetStarted;
            }
        }
        /// <summary>
        /// Riferimento al canale del tavolo di gioco.
        /// </summary>
        public ClientMatchChannel ParentMatchChannel
        {
            get { return (ClientMatchChannel)this.parentMatchChannel; }
        }

                
        public OnTablePosition CurrentPlayerPosition
        {
            get { return currentPlayerPosition; }
        }



        public override int NumberOfPlayers
        {
            get
            {
                // Counts occupied seats from leavedUsers, not from numOfPlayers. Convert.ToInt32
                // turns each occupied flag into 1 or 0, so with only Nord and Sud seated the
                // result is 2.
                int cnt = 0;
                cnt += Convert.ToInt32(this.IsPositionOccupied(OnTablePosition.Nord));
                cnt += Convert.ToInt32(this.IsPositionOccupied(OnTablePosition.Est));
                cnt += Convert.ToInt32(this.IsPositionOccupied(OnTablePosition.Ovest));
                cnt += Convert.ToInt32(this.IsPositionOccupied(OnTablePosition.Sud));
                return cnt;
            }
        }



        public bool IsMatchSuspended
        {
            get
            {
                // Compares the number of occupied seats with the integer value of MatchType. For
                // example, with (int)MatchType equal to 4 and three seats filled, the result is
                // true.
                bool res = (this.NumberOfPlayers < (int)this.MatchType);
                return res;
            }
        }
	
        public TressetteCardStack PlayingCardStack
        {
            get { return playingCardStack; }
            set { playingCardStack = value; }
        }
	
        public ArrayList MatchSteps
        {
            get { return matchSteps; }
        }
	
        public ClientPlayer PlayerWhoStartHand
        {
            get { return playerWhoStartHand; }
        }

        public int TorneoID
        {
            get { return torneoID; }
            set { torneoID = value; }
        }
        public int SfidaID
        {
            get { return sfidaID; }
            set { sfidaID = value; }
        }

        public int DurataTurno
        {
            get { return durataTurno; }
            set { durataTurno = value; }
        }
        public int TimeLessFourCards
        {
            get { return timeLessFourCards; }
            set { timeLessFourCards = value; }
        }

        public int TimeLessTenCards
        {
            get { return timeLessTenCards; }
            set { timeLessTenCards = value; }
        }

        public int TimeMoreTenCards
        {
            get { return timeMoreTenCards; }
            set { timeMoreTenCards = value; }
        }
        #endregion

        #region Events

        /// <summary>
        /// Each raiser in this region checks the delegate for null and invokes it synchronously.
        /// Handlers therefore run inside whichever message-processing call raised them, before that
        /// call returns.
        /// </summary>
        public event PollEventHandler PollRequested;
        protected void OnPollRequested(PollEventArgs e)
        {
            if (PollRequested != null)
            {
                PollRequested(this, e);
            }
        }
        public event PollEventHandler PollCompleted;
        protected void OnPollCompleted(PollEventArgs e)
        {
            if (PollCompleted != null)
            {
                PollCompleted(this, e);
            }
        }

        public event EventHandler AbandonRequestAllowed;
        protected void OnAbandonRequestAllowed()
        {
            if (AbandonRequestAllowed != null)
            {
                AbandonRequestAllowed(this, EventArgs.Empty);
            }
        }
        public event EventHandler AbandonRequestRefused;
        protected void OnAbandonRequestRefused()
        {
            if (AbandonRequestRefused != null)
            {
                AbandonRequestRefused(this, EventArgs.Empty);
            }

        }
        public event EventHandler TechnicalAbandonRequestAllowed;
        protected void OnTechnicalAbandonRequestAllowed()
        {
            if (TechnicalAbandonRequestAllowed != null)
            {
                TechnicalAbandonRequestAllowed(this, EventArgs.Empty);
            }
        }
        public event EventHandler TechnicalAbandonRequestRefused;
        protected void OnTechnicalAbandonRequestRefused()
        {
            if (TechnicalAbandonRequestRefused != null)
            {
                TechnicalAbandonRequestRefused(this, EventArgs.Empty);
            }

        }
        public event EventHandler SuspensionRequestAllowed;
        protected void OnSuspensionRequestAllowed()
        {
            if (SuspensionRequestAllowed != null)
            {
                SuspensionRequestAllowed(this, EventArgs.Empty);
            }
        }
        public event EventHandler SuspensionRequestRefused;
        protected void OnSuspensionRequestRefused()
        {
            if (SuspensionRequestRefused != null)
            {
                SuspensionRequestRefused(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// methods to be override by derived class to raise the PlayerJoinedMatch event
        /// </summary>
        /// <param name="e"></param>
        protected override void OnPlayerJoinedMatch(PlayerEventArgs e)
        {
            // The user is added only once, so a repeated join for the same id does not raise
            // numOfUsers again. The base event is raised in both cases.
            if (!this.players.Contains(e.UserId))
            {
                this.players.Add(e.UserId);
                this.numOfUsers++;
            }
            base.OnPlayerJoinedMatch(e);
        }

        /// <summary>
        /// methods to be override by derived class to raise the PlayerLeavedMatch event
        /// </summary>
        /// <param name="e"></param>
        protected override void OnPlayerLeavedMatch(PlayerEventArgs e)
        {
            if (this.players.Contains(e.UserId))
            {
                // The leaving user is looked up in PlayersDirectory. A non-observer frees its seat
                // in leavedUsers, which lowers NumberOfPlayers, while an observer only lowers the
                // observer count.
                ClientPlayer lpv_Player = (ClientPlayer)PlayersDirectory.GetPlayerById(e.UserId);

                if (!lpv_Player.IsObserver)
                {
                    leavedUsers[(int)lpv_Player.TablePosition] = true;

                    this.numOfUsers--;
                    this.numOfPlayers--;

                }
                else
                {
                    this.numOfUsers--;
                    this.numOfObservers--;

                }

                this.players.Remove(e.UserId);
                // The player's match status is copied into the event args before the base event,
                // so handlers see the status the player had when leaving.
                e.MatchStatus = lpv_Player.PlayerMatchStatus;

            }
            // Raised even when the id was not in players; in that case no counter or seat changes.
            base.OnPlayerLeavedMatch(e);
        }



        #endregion

        #region Constructors
        /// <summary>
        /// Inizializza una nuova istanza della classe.
        /// </summary>
        public TressetteClientMatch(ClientSession session)
        {
            // Starts with an unspecified match type, WaitForStart status, a full 40-card stack
            // count, empty table sets and score tables, and no current player.
            firstPozzettoTaken = false;
            secondPozzettoTaken = false;
            nordSudPozzettoTaken = false;
            estOvestPozzettoTaken = false;

            this.session = session;
            this.MatchId = session.SessionId;
            MatchName = session.SessionName;

            MatchType = Ixlarix.GameManagement.Types.MatchType.NotSpecified;
            this.matchStatus = Ixlarix.GameManagement.Types.MatchStatus.WaitForStart;

            this.numOfPlayers = 0;
            this.numOfObservers = 0;
            this.playingCardStackNumber = CARDSTACK_NUMBER;

            logger = log4net.LogManager.GetLogger(this.GetType());

            this.discardCardSet = new TressetteCardSet();
            this.nsCardSetOnTable = new TressetteCardSet();
            this.eoCardSetOnTable = new TressetteCardSet();
            this.nordSudScoreTable = new TressetteScoreTable();
            this.estOvestScoreTable = new TressetteScoreTable();

            this.currentPlayerPosition = OnTablePosition.None;

            this.playersNumberOfCards = new int[5];

            this.playersPozzettoTaken = new bool[5];
            this.leavedUsers = new bool[5];
            this.playersAllowedToAbandon = new List<Guid>();

            // Every seat starts vacant. A seat becomes occupied only through SetPlayerInMatch.
            for (int i = 0; i < 5; i++)
                leavedUsers[i] = true;
        }
        public TressetteClientMatch(ClientSession session, ClientMatchChannel parentMatchChannel)
        {
            // Same initialization as the one-argument constructor, plus the parent channel that
            // ParentMatchChannel casts back.
            firstPozzettoTaken = false;
            secondPozzettoTaken = false;
            nordSudPozzettoTaken = false;
            estOvestPozzettoTaken = false;

            this.session = session;
            this.MatchId = session.SessionId;
            MatchName = session.SessionName;

            MatchType = Ixlarix.GameManagement.Types.MatchType.NotSpecified;
            this.matchStatus = Ixlarix.GameManagement.Types.MatchStatus.WaitForStart;

            this.numOfPlayers = 0;
            this.numOfObservers = 0;
            this.playingCardStackNumber = CARDSTACK_NUMBER;

            logger = log4net.LogManager.GetLogger(this.GetType());

            this.discardCardSet = new TressetteCardSet();
            this.nsCardSetOnTable = new TressetteCardSet();
            this.eoCardSetOnTable = new TressetteCardSet();
            this.nordSudScoreTable = new TressetteScoreTable();
            this.estOvestScoreTable = new TressetteScoreTable();

            this.parentMatchChannel = parentMatchChannel;

            this.currentPlayerPosition = OnTablePosition.None;

            this.playersNumberOfCards = new int[5];
            this.playersPozzettoTaken = new bool[5];
            this.leavedUsers = new bool[5];
            this.playersAllowedToAbandon = new List<Guid>();

            for (int i = 0; i < 5; i++)
                leavedUsers[i] = true;
        }
        #endregion

        #region BaseMatch Overrides
        /// <summary>
        /// Inizializza ed avvia il tavolo.
        /// </summary>
        public override void Initialize()
        {
            // No message is handled until this runs. Each message kind is forwarded to its Process
            // method, and user join and leave notifications become PlayerJoinedMatch and
            // PlayerLeavedMatch.
            this.session.CommandMessageReceived += new MessageEventHandler(session_CommandMessageReceived);
            this.session.DocumentMessageReceived += new MessageEventHandler(session_DocumentMessageReceived);
            this.session.EventMessageReceived += new MessageEventHandler(session_EventMessageReceived);
            this.session.ErrorMessageReceived += new MessageEventHandler(session_ErrorMessageReceived);
            this.session.UserJoinedSession += new UserEventHandler(session_UserJoinedSession);
            this.session.UserLeavedSession += new UserEventHandler(session_UserLeavedSession);
        }

        /// <summary>
        /// Destroy the the current instance.
        /// </summary>
        public override void Destroy()
        {
            // Empties the local roster and the abandonment list, and destroys the session this
            // match sends and receives through.
            this.players.Clear();
            this.session.Destroy();
            playersAllowedToAbandon.Clear();
        }

        protected void session_UserJoinedSession(object sender, UserEventArgs e)
        {
            // Session user events are turned into PlayerEventArgs. The leave path also copies the
            // user's role.
            PlayerEventArgs playerEvent = new PlayerEventArgs(e.UserId, e.Username, e.IsAdmin, e.IsHiddenObserver);
            OnPlayerJoinedMatch(playerEvent);
        }
        protected void session_UserLeavedSession(object sender, UserEventArgs e)
        {
            PlayerEventArgs playerEvent = new PlayerEventArgs(e.UserId, e.Username, e.IsAdmin, e.IsHiddenObserver);
            playerEvent.Role = e.Role;
            OnPlayerLeavedMatch(playerEvent);
        }

        protected void session_CommandMessageReceived(object sender, MessageEventArgs e)
        {
            // These handlers only unwrap the message and pass it to the matching Process method.
            IMessage message = e.Message;
            this.ProcessCommandMessage(message);
        }
        protected void session_DocumentMessageReceived(object sender, MessageEventArgs e)
        {
            IMessage message = e.Message;
            this.ProcessDocumentMessage(message);

        }
        protected void session_EventMessageReceived(object sender, MessageEventArgs e)
        {
            IMessage message = e.Message;
            this.ProcessEventMessage(message);
        }
        protected void session_ErrorMessageReceived(object sender, MessageEventArgs e)
        {
            IMessage message = e.Message;
        }

       
        protected override void ProcessEventMessage(IMessage eventMessage)
        {
            // Dispatches on the message code. Each case parses its own fields with
            // GameProtocolMessageInterpreter, updates local state and raises one event. matchId
            // and matchName stay empty, so match events built here carry Guid.Empty and an empty
            // name.
            Guid playerId;
            Guid matchId = Guid.Empty;
            string matchName = string.Empty;
            string cardValue = string.Empty;
		
		

            int cardStackNumber;
            int cardsOnTheTable = 0;
            int tablePosition = 0;
            int numberOfCards = 0;
            int setID;
            TressetteCard card = null;
            DeclarationType declarationValue;
            MatchStatus forcedMatchStatus = MatchStatus.ArbitrationRequired;

            CardEventArgs cardEvent = null;
            CardStackEventArgs cardStackEvent = null;
            CardSetEventArgs cardSetEvent = null;
            PlayerEventArgs playerEvent = null;
            MatchEventArgs matchEvent = null;
            SetEventArgs setEvent = null;

            IPlayer player = null;

            int pollResponse = -1;

            int eventCode = eventMessage.Code;

            switch (eventCode)
            {
                case GameProtocolMessageCodes.EVENT_Player_Changed_Status:

                    // The status arrives in the cardsOnTheTable out variable and is cast to
                    // PlayerPersonalStatus. The player must be known to PlayersDirectory, because
                    // the result is used without a null check.
                    GameProtocolMessageInterpreter.ParseEventMessagePlayerChangedStatus(eventMessage, out playerId, out cardsOnTheTable);
                    PlayerPersonalStatus playerStatus = PlayerPersonalStatus.Online;
                    playerStatus = (PlayerPersonalStatus)cardsOnTheTable;
                    player = GetPlayerById(playerId);
                    player.ChangeStatus(playerStatus);
                    playerEvent = new PlayerEventArgs(playerId, player.Username);
                    this.OnPlayerChangedStatus(playerEvent);

                    break;
                case GameProtocolMessageCodes.EVENT_Player_Setted_Position:

                    GameProtocolMessageInterpreter.ParseEventMessagePlayerPositionSet(eventMessage, out playerId, out tablePosition);
                    OnTablePosition tablePos = OnTablePosition.None;
                    // After seating, the player's card count and pozzetto flag are restored from
                    // the per-seat arrays. Someone taking a seat mid-hand therefore shows the
                    // cards and pozzetto already recorded for that seat. numOfPlayers also goes up
                    // by one.
                    tablePos = (OnTablePosition)tablePosition;
                    player = GetPlayerById(playerId);
                    player.SetPosition(tablePos);
                    SetPlayerInMatch(player, tablePos);
                    ((ClientPlayer)player).NumberOfCards = this.playersNumberOfCards[(int)tablePos];
                    ((ClientPlayer)player).HasPozzetto = this.playersPozzettoTaken[(int)tablePos];
                    this.numOfPlayers++;
                    playerEvent = new PlayerEventArgs(playerId, player.Username);
                    this.OnPlayerSetPosition(playerEvent);

                    break;
                case GameProtocolMessageCodes.EVENT_CardStack_Shuffled:

                    GameProtocolMessageInterpreter.ParseEventMessageCardStackShuffled(eventMessage, out playerId);
                    cardStackEvent = new CardStackEventArgs(playerId, string.Empty);
                    this.OnCardStackShuffled(cardStackEvent);
				
                    break;
                case GameProtocolMessageCodes.EVENT_CardStack_Cutted:

                    GameProtocolMessageInterpreter.ParseEventMessageCardStackCutted(eventMessage, out playerId);
                    cardStackEvent = new CardStackEventArgs(playerId, string.Empty);
                    this.OnCardStackCutted(cardStackEvent);
				
                    break;
                case GameProtocolMessageCodes.EVENT_Cards_Distributed:

                    GameProtocolMessageInterpreter.ParseEventMessageCardsDistributed(eventMessage, out playerId, out numberOfCards);
                    // GetPlayers first rebuilds the roster from the session. Every non-observer
                    // then gets the distributed count on both the player object and the seat
                    // array; a message carrying 10 gives each seated player 10.
                    PlayersCollection players_dis = this.GetPlayers();
                    foreach (ClientPlayer play in players_dis)
                    {
                        if (!play.IsObserver)
                        {
                            play.NumberOfCards = numberOfCards;
                            this.playersNumberOfCards[(int)play.TablePosition] = numberOfCards;
                        }
                    }

                    cardStackEvent = new CardStackEventArgs(playerId, string.Empty);
                    this.OnCardStackDistributed(cardStackEvent);
				
                    break;
                case GameProtocolMessageCodes.EVENT_DiscardSet_Taken:

                    GameProtocolMessageInterpreter.ParseEventMessageDiscardSetTaken(eventMessage, out playerId);
                    player = GetPlayerById(playerId);

                    // Taking the discard pile empties the local copy of it. The taker's hand count
                    // is not changed here.
                    this.DiscardCardSet.ListOfPlayingCards.Clear();

                    cardSetEvent = new CardSetEventArgs(playerId, player.Username);
                    this.OnDiscardSetTaken(cardSetEvent);
				
                    break;
                case GameProtocolMessageCodes.EVENT_Pozzetti_Created:

                    GameProtocolMessageInterpreter.ParseEventMessagePozzettiMaked(eventMessage, out playerId, out numberOfCards);
                    cardStackEvent = new CardStackEventArgs(playerId, string.Empty);
                    // Raises PozzettiMaked for the player who made the pozzetti; no local state
                    // changes.
                    this.OnPozzettiMaked(cardStackEvent);
				
                    break;
                case (GameProtocolMessageCodes.EVENT_Pozzetto_Taken):

                    GameProtocolMessageInterpreter.ParseEventMessagePozzettoTaken(eventMessage, out playerId);
                    player = GetPlayerById(playerId);

                    // The taker's count grows by the pozzetto size: 18 in a ThreePlayer match, 10
                    // otherwise. A player holding 0 cards in a four-player match goes to 10. The
                    // player object and the seat array are updated, then the seat and its team are
                    // marked.
                    if (this.MatchType != MatchType.ThreePlayer)
                    {
                        ((ClientPlayer)player).NumberOfCards = ((ClientPlayer)player).NumberOfCards + POZZETTO_TWO_FOUR_PLAYER;
                        this.playersNumberOfCards[(int)player.TablePosition] = this.playersNumberOfCards[(int)player.TablePosition] + POZZETTO_TWO_FOUR_PLAYER;
                    }
                    else
                    {
                        ((ClientPlayer)player).NumberOfCards = ((ClientPlayer)player).NumberOfCards + POZZETTO_THREE_PLAYER;
                        this.playersNumberOfCards[(int)player.TablePosition] = this.playersNumberOfCards[(int)player.TablePosition] + POZZETTO_THREE_PLAYER;
                    }

                    this.playersPozzettoTaken[(int)player.TablePosition] = true;

                    // Nord with Sud and Est with Ovest form the two teams. A team flag stays set
                    // until RecreateMatchStructures clears it at the next set boundary.
                    if (player.TablePosition == OnTablePosition.Nord ||
                        player.TablePosition == OnTablePosition.Sud)
                    {
                        this.nordSudPozzettoTaken = true;
                    }
                    if (player.TablePosition == OnTablePosition.Est ||
                        player.TablePosition == OnTablePosition.Ovest)
                    {
                        this.estOvestPozzettoTaken = true;
                    }

                    cardSetEvent = new CardSetEventArgs(playerId, player.Username);
                    this.OnPozzettoTaken(cardSetEvent);
				

                    break;
                case GameProtocolMessageCodes.EVENT_Card_Taken_From_CardStack:

                    GameProtocolMessageInterpreter.ParseEventMessageCardTakenFromStack(eventMessage, out playerId);

                    // One card leaves the stack and joins the taker's count on both the player
                    // object and the seat array. A stack count of 12 becomes 11.
                    this.playingCardStackNumber--;
                    player = GetPlayerById(playerId);
                    ((ClientPlayer)player).NumberOfCards = ((ClientPlayer)player).NumberOfCards + 1;
                    this.playersNumberOfCards[(int)player.TablePosition] = this.playersNumberOfCards[(int)player.TablePosition] + 1;

                    cardStackEvent = new CardStackEventArgs(playerId, player.Username);
                    this.OnCardTakenFromStack(cardStackEvent);
				
                    break;
                case GameProtocolMessageCodes.EVENT_Card_Discarded:

                    GameProtocolMessageInterpreter.ParseEventMessageTressetteCardDiscarded(eventMessage, out playerId, out card, out declarationValue);
                    // The card joins the local discard pile before any player lookup, so it is
                    // recorded even when the sender is empty or unknown.
                    this.DiscardCardSet.AddCard(card);
				
                    // With a known sender, the hand count drops by one, the card is removed from
                    // that player and CanDiscard is cleared. An empty sender yields an event with
                    // a single-space name and no declaration. A non-empty id that cannot be
                    // resolved raises no event.
                    if (playerId != Guid.Empty)
                    {
                        player = GetPlayerById(playerId);
                        if (player != null)
                        {
                            ((ClientPlayer)player).NumberOfCards = ((ClientPlayer)player).NumberOfCards - 1;
                            this.playersNumberOfCards[(int)player.TablePosition] = this.playersNumberOfCards[(int)player.TablePosition] - 1;
                            player.DiscardCard(card);
                            ((ClientPlayer)player).CanDiscard = false;

                            cardEvent = new CardEventArgs(playerId, player.Username, card, declarationValue);
                            this.OnCardDiscarded(cardEvent);
                        }
                    }
                    else
                    {
                        cardEvent = new CardEventArgs(playerId, " ", card);
                        this.OnCardDiscarded(cardEvent);
                    }

                    break;
                case GameProtocolMessageCodes.EVENT_Player_ReadyToPlay:

                    GameProtocolMessageInterpreter.ParseEventMessagePlayerReadyToPlay(eventMessage, out playerId);
                    player = GetPlayerById(playerId);
                    // The player is marked ReadyToPlay locally before handlers are notified.
                    player.ChangeMatchStatus(PlayerMatchStatus.ReadyToPlay);

                    playerEvent = new PlayerEventArgs(playerId, player.Username);
                    OnPlayerReadyToPlay(playerEvent);

                    break;
                case GameProtocolMessageCodes.EVENT_Player_ObservingMatch:

                    GameProtocolMessageInterpreter.ParseEventMessagePlayerObservingMatch(eventMessage, out playerId);
                    player = GetPlayerById(playerId);
                    player.ChangeMatchStatus(PlayerMatchStatus.IsObserving);
                    // Observers are counted here and uncounted in OnPlayerLeavedMatch.
                    this.numOfObservers++;

                    playerEvent = new PlayerEventArgs(playerId, player.Username, player.IsAdmin, player.IsHiddenObserver);
                    OnPlayerObservingMatch(playerEvent);

                    break;
                case GameProtocolMessageCodes.EVENT_Match_Started:

                    // Sets the status that HasStarted checks.
                    this.MatchStatus = MatchStatus.Started;
                    matchEvent = new MatchEventArgs(matchId, matchName, this.MatchType, this.MatchSetType);
                    this.OnMatchStarted(matchEvent);

                    break;
                case GameProtocolMessageCodes.EVENT_Match_Completed:

                    // Viene inviato il punteggio complessivo per squadra (nord/sud - est/ovest)
                    GameProtocolMessageInterpreter.ParseEventMessageTressetteMatchFinished(eventMessage, out this.nordSudScoreTable, out this.estOvestScoreTable);
                    // The score tables were replaced by the parsed ones on the line above.
                    // OnMatchCompleted handlers can therefore read the final totals.
                    this.MatchStatus = MatchStatus.Completed;
                    matchEvent = new MatchEventArgs(matchId, matchName);
                    this.OnMatchCompleted(matchEvent);

                    break;
                case GameProtocolMessageCodes.EVENT_Match_Suspended:

                    GameProtocolMessageInterpreter.ParseEventMessageMatchSuspended(eventMessage, out forcedMatchStatus);

                    break;
                case GameProtocolMessageCodes.EVENT_Set_Started:

                    GameProtocolMessageInterpreter.ParseEventMessageSetStarted(eventMessage, out setID);

                    // A new set keeps players' hand cards but empties the discard pile and both
                    // table sets, resets pozzetto state and recomputes the stack count.
                    // currentSetStarted becomes true only after OnSetStarted returns, so its
                    // handlers still see the previous value.
                    this.currentSet = setID;
                    RecreateMatchStructures(false, true);

                    setEvent = new SetEventArgs(this.MatchId, this.MatchName, this.MatchSetType, this.CurrentSet);
                    this.OnSetStarted(setEvent);

                    this.currentSetStarted = true;

                    break;
                case GameProtocolMessageCodes.EVENT_Set_Completed:

                    // Set end replaces both score tables with the server's and clears every seated
                    // player's hand. The table sets are kept so they can still be shown.
                    // currentSetStarted becomes false after the event.
                    GameProtocolMessageInterpreter.ParseEventMessageTressetteSetCompleted(eventMessage, out this.nordSudScoreTable, out this.estOvestScoreTable);
                    RecreateMatchStructures(true, false);

                    setEvent = new SetEventArgs(this.MatchId, this.MatchName, this.MatchSetType, this.CurrentSet);
                    this.OnSetSetCompleted(setEvent);

                    this.currentSetStarted = false;

                    break;
                case GameProtocolMessageCodes.EVENT_Player_TurnedFor:

                    GameProtocolMessageInterpreter.ParseEventMessagePlayerTurnedFor(eventMessage, out playerId);

                    // The player currently in turn, if any, is demoted to IsPlaying before the
                    // named player becomes IsPlayingInTurn. currentPlayerPosition then follows the
                    // new player.
                    if (PlayerInTurn != null)
                    {
                        PlayerInTurn.ChangeMatchStatus(PlayerMatchStatus.IsPlaying);
                    }

                    player = GetPlayerById(playerId);
                    player.ChangeMatchStatus(PlayerMatchStatus.IsPlayingInTurn);
                    this.currentPlayerPosition = player.TablePosition;

                    playerEvent = new PlayerEventArgs(playerId, player.Username);
                    this.OnPlayerTurnedFor(playerEvent);
			
                    break;
                case GameProtocolMessageCodes.EVENT_Poll_Completed:

                    GameProtocolMessageInterpreter.ParseEventMessagePollCompleted(eventMessage, out pollResponse);
                    PollEventArgs pollEvent = null;
                    // Maps the poll outcome to an Italian message for the user. Every NOT_PLAY
                    // variant also marks the match Completed, and an unknown code produces empty
                    // text.
                    switch (pollResponse)
                    {
                        case PollAnswers.RESPONSE_POLL_PLVT:
                            pollEvent = new PollEventArgs(pollResponse, "Si è deciso di consentire il subentro di un altro giocatore.");
                            break;
                        case PollAnswers.RESPONSE_POLL_WAIT_USER_IN_MATCH:
                            pollEvent = new PollEventArgs(pollResponse, "Si è deciso di attendere ancora il subentro di un altro giocatore.");
                            break;
                        case PollAnswers.RESPONSE_POLL_WAIT_FOR_SUBSTITUTION:
                            pollEvent = new PollEventArgs(pollResponse, "Si è deciso di attendere ancora il giocatore che ha abbandonato il tavolo.");
                            break;
                        case PollAnswers.RESPONSE_POLL_COMPLETED_NOT_PLAY:
                        case PollAnswers.RESPONSE_POLL_COMPLETED_NOT_PLAY_NORD_HASNT_TIMOUT:
                        case PollAnswers.RESPONSE_POLL_COMPLETED_NOT_PLAY_EST_HASNT_TIMOUT:
                        case PollAnswers.RESPONSE_POLL_COMPLETED_NOT_PLAY_SUD_HASNT_TIMOUT:
                        case PollAnswers.RESPONSE_POLL_COMPLETED_NOT_PLAY_OVEST_HASNT_TIMOUT:
                        case PollAnswers.RESPONSE_POLL_COMPLETED_NOT_PLAY_NORD_HAS_TIMEOUT:
                        case PollAnswers.RESPONSE_POLL_COMPLETED_NOT_PLAY_EST_HAS_TIMEOUT:
                        case PollAnswers.RESPONSE_POLL_COMPLETED_NOT_PLAY_SUD_HAS_TIMEOUT:
                        case PollAnswers.RESPONSE_POLL_COMPLETED_NOT_PLAY_OVEST_HAS_TIMEOUT:
                            this.MatchStatus = MatchStatus.Completed;
                            pollEvent = new PollEventArgs(pollResponse, "Si è deciso di chiudere anticipatamente la partita. E' possibile chiudere il tavolo.");
                            break;
                        case PollAnswers.RESPONSE_POLL_REFUSED_NOT_AID:
                            pollEvent = new PollEventArgs(pollResponse, "Si è deciso di rifiutare l'abbandono anticipato.");
                            break;
                        case PollAnswers.RESPONSE_POLL_REFUSED_NOT_SUSPENSION:
                            pollEvent = new PollEventArgs(pollResponse, "Si è deciso di rifiutare la sospensione della partita.");
                            break;
                        case PollAnswers.RESPONSE_POLL_REFUSED_NOT_TECNICAL_AID:
                            pollEvent = new PollEventArgs(pollResponse, "Si è deciso di rifiutare l'abbandono anticipato per motivi tecnici.");
                            break;
                        default:
                            pollEvent = new PollEventArgs(pollResponse, string.Empty);
                            break;
                    }

                    OnPollCompleted(pollEvent);
			

                    break;
                case GameProtocolMessageCodes.EVENT_Abandon_Request_Allowed:
                    GameProtocolMessageInterpreter.ParseEventMessageAbandonRequestAllowed(eventMessage, out playerId);
                    player = GetPlayerById(playerId);

                    // The id is recorded for IsAllowedToExit even when the player can no longer be
                    // resolved; only the notification needs the player. pollResponse is still -1
                    // here, so the PollCompleted event carries that code with the text.
                    this.playersAllowedToAbandon.Add(playerId);
                    if (player != null)
                    {
                        pollEvent = new PollEventArgs(pollResponse, "Si è deciso di consentire l'abbandono anticipato di " + player.Username);
                        OnPollCompleted(pollEvent);
                    }
                    break;
                case GameProtocolMessageCodes.EVENT_Technical_Abandon_Request_Allowed:
                    GameProtocolMessageInterpreter.ParseEventMessageTechnicalAbandonRequestAllowed(eventMessage, out playerId);
                    player = GetPlayerById(playerId);

                    this.playersAllowedToAbandon.Add(playerId);
                    if (player != null)
                    {
                        pollEvent = new PollEventArgs(pollResponse, "Si è deciso di acconsetire l'abbandono per motivi tecnici di " + player.Username + ". Il giocatore non verrà penalizzato.");
                        OnPollCompleted(pollEvent);
                    }
                    break;
                case GameProtocolMessageCodes.EVENT_Match_Suspended_Accepted:
                    // An accepted suspension is stored as Completed, which IsCompleted and
                    // IsSuspended both check, and then MatchSuspended is raised.
                    this.MatchStatus = MatchStatus.Completed;
                    matchEvent = new MatchEventArgs(matchId, matchName);

                    this.OnMatchSuspended(matchEvent);

                    break;
                case GameProtocolMessageCodes.EVENT_LastTurnRound:
                    {

                        Guid match_guid = Guid.Empty;
                        // Both values are pulled from the raw body with regular expressions.
                        // IgnoreCase lets the differently cased matchguid tags match. A missing
                        // tag leaves Guid.Empty or an empty position string.
                        Regex rx_matchId = new Regex("<matchguid>(?<MatchGuid>.+)</matchGuid>", RegexOptions.Compiled | RegexOptions.IgnoreCase);
                        Regex rx_position = new Regex("<position>(?<Position>.+)</position>", RegexOptions.Compiled | RegexOptions.IgnoreCase);
                        Match match = rx_matchId.Match(eventMessage.Body);
                        if (match.Success)
                        {
                            match_guid = new Guid(match.Groups["MatchGuid"].Value);
                        }
                        string position_ = "";
                        match = rx_position.Match(eventMessage.Body);
                        if (match.Success)
                        {
                            position_ = match.Groups["Position"].Value;
                        }

                        // Position text maps 1 to Est, 2 to Sud, 3 to Ovest and 4 to Nord. Any
                        // other text, including an empty one from a missing tag, gives None, which
                        // is then cast to int for the event.
                        switch (position_)
                        {
                            case "1":
                                tablePos = OnTablePosition.Est;
                                break;
                            case "2":
                                tablePos = OnTablePosition.Sud;
                                break;
                            case "3":
                                tablePos = OnTablePosition.Ovest;
                                break;
                            case "4":
                                tablePos = OnTablePosition.Nord;
                                break;
                            default:
                                tablePos = OnTablePosition.None;
                                break;
                        }

                        // The communication-layer event args carry the parsed match guid and the
                        // position as an int to TurnLastRound handlers.
                        Ixlarix.CommunicationLayer.LeavedMatchEventArgs leaveEvent = new Ixlarix.CommunicationLayer.LeavedMatchEventArgs();
                        leaveEvent.MatchGuid = match_guid;
                        leaveEvent.Position = (int)tablePos;
                        this.OnTurnLastRound(leaveEvent);
                        break;
                    }
                case 1032:
                    // The raw body is passed unparsed as the text of a ChatMessageEventArgs with
                    // an empty sender id and an empty third argument.
                    string info = eventMessage.Body;
                    OnBlackListDenied(new ChatMessageEventArgs(Guid.Empty, info, ""));
                    break;
                default:
                    break;
            }
        }
        protected override void ProcessCommandMessage(IMessage commandMessage)
        {
            Guid recipientPlayerId = Guid.Empty;
            string username = string.Empty;
            SortedList<int, string> answers;
		
            int messageCode = commandMessage.Code;
            switch(messageCode)
            {
                case GameProtocolMessageCodes.COMMAND_Poll_Request:

                    // Copies the allowed answers into the event in the SortedList's key order.
                    // Other command codes are ignored.
                    GameProtocolMessageInterpreter.ParseCommandMessagePollRequest(commandMessage, out username, out answers);
                    PollEventArgs pollEvent = new PollEventArgs(username);
                    foreach(KeyValuePair<int, string> kv in answers)
                    {
                        pollEvent.AllowedResponses.Add(kv.Key, kv.Value);
                    }
                    this.OnPollRequested(pollEvent);
                    break;
                default:
                    break;
            }


        }
        protected override void ProcessDocumentMessage(IMessage documentMessage)
        {
            Guid playerId = Guid.Empty;
            string username = string.Empty;
            TressetteCardSet remainingCardSet = null;
            CardSetEventArgs cardSetEvent;
            IPlayer player = null;
            bool requestResult = false;
            bool suspensionRequestResult = false;

            int documentCode = documentMessage.Code;
            ChatMessageEventArgs chatEvent;
            switch (documentCode)
            {
                case GameProtocolMessageCodes.RESPONSE_AbandonRequest:

                    // Each request response raises exactly one event of its allowed/refused pair,
                    // chosen by the parsed boolean.
                    GameProtocolMessageInterpreter.ParseResponseMessageAbandonRequest(documentMessage, out requestResult);
                    if (requestResult)
                        OnAbandonRequestAllowed();
                    else
                        OnAbandonRequestRefused();
				
                    break;
                case GameProtocolMessageCodes.RESPONSE_TechnicalAbandonRequest:

                    GameProtocolMessageInterpreter.ParseResponseMessageTechnicalAbandonRequest(documentMessage, out requestResult);
                    if (requestResult)
                        OnTechnicalAbandonRequestAllowed();
                    else
                        OnTechnicalAbandonRequestRefused();
				
                    break;
                case GameProtocolMessageCodes.RESPONSE_SuspensionRequest:

                    GameProtocolMessageInterpreter.ParseResponseMessageSuspensionRequest(documentMessage, out suspensionRequestResult);
                    if (suspensionRequestResult)
                        OnSuspensionRequestAllowed();
                    else
                        OnSuspensionRequestRefused();
				
                    break;
                case GameProtocolMessageCodes.Chat_Message:

                    // A sender unknown to PlayersDirectory is reported with an empty name.
                    player = GetPlayerById(documentMessage.SenderId);
                    chatEvent = new ChatMessageEventArgs(documentMessage.SenderId, player != null ? player.Username : String.Empty, documentMessage.Body);
                    this.OnChatMessageReceived(chatEvent);

                    break;
                case GameProtocolMessageCodes.RESPONSE_Tressette_CardSet_PulledDown:

                    // The sender's seat decides which team's table set is replaced by the returned
                    // set. A player at neither pair of seats updates no set, but the event is
                    // still raised. The player must be resolvable, because Username is read
                    // without a check.
                    GameProtocolMessageInterpreter.ParseResponseMessageTressetteCardSetPulledDown(documentMessage, out playerId, out remainingCardSet);
                    player = GetPlayerById(playerId);
                    if (((ClientPlayer)player).TablePosition == OnTablePosition.Nord ||
                        ((ClientPlayer)player).TablePosition == OnTablePosition.Sud)
                    {
                        this.nsCardSetOnTable = (TressetteCardSet)remainingCardSet;
                    }
                    else if (((ClientPlayer)player).TablePosition == OnTablePosition.Est ||
                        ((ClientPlayer)player).TablePosition == OnTablePosition.Ovest)
                    {
                        this.eoCardSetOnTable = (TressetteCardSet)remainingCardSet;
                    }
                    cardSetEvent = new CardSetEventArgs(playerId, player.Username, remainingCardSet);
                    OnCardSetPulledDown(cardSetEvent);
                    break;
                default:
                    break;
            }
		
		

        }
        #endregion

        #region IMatch Members

        /// <summary>
        /// Gestisce l'entrata di un giocatore al tavolo.
        /// </summary>
        /// <param name="playerId">Guid identificativo del giocatore.</param>
        public override void JoinMatch(Guid playerId, string username)
        {
            // Only forwards to the session. The roster changes when the session reports the join
            // back through UserJoinedSession.
            this.session.JoinSession(playerId, username);
        }
        /// <summary>
        /// Gestisce l'uscita di un giocatore dal tavolo.
        /// </summary>
        /// <param name="playerId">Guid identificativo del giocatore.</param>
        public override void LeaveMatch(Guid playerId)
        {
            this.session.LeaveSession(playerId);
        }
        /// <summary>
        /// Gestisce l'azione di mescolamento del mazzo di carte per conto di un giocatore.
        /// </summary>
        /// <param name="playerId">Guid del giocatore che ha inviato il comando.</param>
        public override void Shuffle(Guid playerId)
        {
            IPlayer player = this.GetPlayerById(playerId);

            // This and the other action methods below send a command and return at once. The
            // server's outcome arrives later as an event message handled in ProcessEventMessage.
            IMessage request = this.messageFactory.CreateCommandMessageShuffling(playerId);
            this.session.SendMessage(request);
        }
        /// <summary>
        /// Gestisce l'azione di taglio del mazzo di carte per conto di un giocatore.
        /// </summary>
        /// <param name="playerId">Guid del giocatore che ha inviato il comando.</param>
        /// <returns>Sequenza di carte risultante dopo il taglio.</returns>
        public override TressetteCard[] CutCardStack(Guid playerId)
        {
            IPlayer player = this.GetPlayerById(playerId);

            IMessage request = this.messageFactory.CreateCommandMessageCutCardStack(playerId);
            this.session.SendMessage(request);

            TressetteCard[] cardsResult = null;
            return cardsResult;
        }

        /// <summary>
        /// Gestisce l'azione di distribuzione del mazzo di carte per conto di un giocatore.
        /// </summary>
        /// <param name="playerId">Guid del giocatore che ha inviato il comando.</param>
        /// <param name="numOfCardsToDistribute">Numero di carte da distribuire. -1 per distribuire tutto il mazzo.</param>
        public override void DistributesCards(Guid playerId, int numOfCardsToDistribute)
        {
            IPlayer player = this.GetPlayerById(playerId);

            IMessage request = this.messageFactory.CreateCommandMessageDistributeCards(playerId);
            this.session.SendMessage(request);
        }
        /// <summary>
        /// Gestisce l'azione di creazione dei pozzetti per conto di un giocatore.
        /// </summary>
        /// <param name="playerId">Guid del giocatore che ha inviato il comando.</param>
        public override void CreatesPozzetti(Guid playerId)
        {
            IPlayer player = this.GetPlayerById(playerId);

            IMessage request = this.messageFactory.CreateCommandMessageMakePozzetti(playerId);
            this.session.SendMessage(request);
        }
        /// <summary>
        /// Gestisce l'azione di presa della carta dal banco per conto di un giocatore.
        /// </summary>
        /// <param name="playerId">Guid del giocatore che ha inviato il comando.</param>
        public override Card TakeACardFromStack(Guid playerId)
        {
            Card cardResult = null;
            string cardValue = string.Empty;

            IPlayer player = this.GetPlayerById(playerId);

            IMessage request = this.messageFactory.CreateCommandMessageTakeCardFromStack(playerId);
            this.session.SendMessage(request);

            return cardResult;
        }

        /// <summary>
        /// Gestisce l'azione di scarto della carta per conto di un giocatore.
        /// </summary>
        /// <param name="playerId">Guid del giocatore che ha inviato il comando.</param>
        /// <param name="card">Carta che si desidera scartare.</param>
        public override TressetteCard DiscardCard(Guid playerId, TressetteCard card, DeclarationType declarationValue)
        {
            TressetteCard cardResult = null;
            Guid recipientPlayerId = Guid.Empty;
            string result = string.Empty;

            IPlayer player = this.GetPlayerById(playerId);

            IMessage request = this.messageFactory.CreateCommandMessageTressetteDiscardCard(playerId, card, declarationValue);
            this.session.SendMessage(request);

            return cardResult;
        }
        /// <summary>
        /// Gestisce l'azione di presa del mazzo degli scarti per conto di un giocatore.
        /// </summary>
        /// <param name="playerId">Guid del giocatore che ha inviato il comando.</param>
        public override void TakeDiscardCardSet(Guid playerId)
        {
            IPlayer player = this.GetPlayerById(playerId);

            IMessage request = this.messageFactory.CreateCommandMessageTakeDiscardSet(playerId);
            this.session.SendMessage(request);
        }
        /// <summary>
        /// Gestisce l'azione di presa del pozzetto per conto di un giocatore.
        /// </summary>
        /// <param name="playerId">Guid del giocatore che ha inviato il comando.</param>
        public override void TakePozzetto(Guid playerId)
        {
            IPlayer player = this.GetPlayerById(playerId);

            IMessage takePozzettoRequest = this.messageFactory.CreateCommandMessageTakePozzetto(playerId);
            this.session.SendMessage(takePozzettoRequest);

            // The reply is awaited only when the player has no pozzetto yet and the first or
            // second pozzetto is still marked untaken. The call then blocks for the correlated
            // reply, gives the parsed pozzetto to the player and marks the seat. Otherwise it
            // returns right after sending.
            if (!player.HasPozzetto)
            {
                if (!this.FirstPozzettoTaken)
                {
                    IMessage result = this.session.ReceiveMessageByCorrelationId(takePozzettoRequest.MessageId);
                    CardSet pozzetto = null;
                    GameProtocolMessageInterpreter.ParseCommandMessageTakePozzetto(result, out pozzetto);
                    player.TakePozzetto(pozzetto);

                    this.playersPozzettoTaken[(int)player.TablePosition] = true;

                }
                else if (!this.SecondPozzettoTaken)
                {

                    IMessage result = this.session.ReceiveMessageByCorrelationId(takePozzettoRequest.MessageId);
                    CardSet pozzetto = null;
                    GameProtocolMessageInterpreter.ParseCommandMessageTakePozzetto(result, out pozzetto);
                    player.TakePozzetto(pozzetto);

                    this.playersPozzettoTaken[(int)player.TablePosition] = true;
                }
            }
        }
        /// <summary>
        /// Gestisce l'azione di passaggio del turno al giocatore successivo per conto di un giocatore.
        /// </summary>
        /// <param name="playerId">Guid del giocatore che ha inviato il comando.</param>
        public override void TurnFor(Guid playerId)
        {
            IPlayer player = this.GetPlayerById(playerId);

            IMessage request = this.messageFactory.CreateCommandMessageTurnFor(playerId);
            this.session.SendMessage(request);

            // The local player is moved on with TurnFor immediately after sending, without waiting
            // for the server's Player_TurnedFor event.
            player.TurnFor();
        }
        /// <summary>
        /// Segnala che il giocatore è pronto a giocare.
        /// </summary>
        /// <param name="playerId">Guid del giocatore che ha inviato il comando.</param>
		public override void ReadyToPlay(Guid playerId)
        {
            IPlayer player = this.GetPlayerById(playerId);
            IMessage request = this.messageFactory.CreateCommandMessageReadyToPlay(playerId);
            this.session.SendMessage(request);

        }
        public override void ChangeStatus(Guid playerId, PlayerPersonalStatus status)
        {
            IPlayer player = this.GetPlayerById(playerId);

            // The status is sent as its integer value, which the Player_Changed_Status case casts
            // back to PlayerPersonalStatus.
            IMessage request = this.messageFactory.CreateCommandMessagePlayerChangeStatus(playerId, Convert.ToInt32(status));
            this.session.SendMessage(request);
        }

        public override void ObserveMatch(Guid playerId)
        {
            IPlayer player = this.GetPlayerById(playerId);

            IMessage request = this.messageFactory.CreateCommandMessagePlayerObserveMatch(playerId);
            this.session.SendMessage(request);
        }

        public override void SetPlayerPosition(Guid playerId, OnTablePosition position)
        {
            IPlayer player = this.GetPlayerById(playerId);

            IMessage request = this.messageFactory.CreateCommandMessageSetMatchPosition(playerId, Convert.ToInt32(position));
            this.session.SendMessage(request);
        }
        public void SetPlayerPosition(Guid playerId, OnTablePosition position, out MatchSetPositionResult result)
        {
            IPlayer player = this.GetPlayerById(playerId);

            IMessage request = this.messageFactory.CreateCommandMessageSetMatchPosition(playerId, Convert.ToInt32(position));
            this.session.SendMessage(request);

            // Blocks for the correlated reply, whose body is read as an integer
            // MatchSetPositionResult. A body that fails to convert is treated as Occupato. Only
            // Libero seats the player locally.
            IMessage resultMessage = this.session.ReceiveMessageByCorrelationId(request.MessageId);
            try
            {
                result = (MatchSetPositionResult)Convert.ToInt32(resultMessage.Body);
            }
            catch
            {
                result = MatchSetPositionResult.Occupato;
            }

            if (result == MatchSetPositionResult.Libero)
            {
                SetPlayerInMatch(player, position);
            }
        }

        public void SendResponseToPoll(int responseCode)
        {
            // Poll answers go out as a document message. The abandonment and suspension requests
            // below are commands whose outcome returns through ProcessDocumentMessage.
            IMessage message = this.messageFactory.CreateDocumentMessageResponseToPoll(responseCode);
            this.session.SendMessage(message);
        }

        public void RequestToAbandon(Guid playerId)
        {
            IMessage message = this.messageFactory.CreateCommandMessageAbandonRequest(playerId);
            this.session.SendMessage(message);
        }

        public void RequestTechnicalAbandon(Guid playerId)
        {
            IMessage message = this.messageFactory.CreateCommandMessageTechnicalAbandonRequest(playerId);
            this.session.SendMessage(message);
        }

        public void NoReasonAbandon(Guid playerId)
        {
            IMessage message = this.messageFactory.CreateCommandMessageNoReasonAbandon(playerId);
            this.session.SendMessage(message);
        }

        public void RequestToSuspend(Guid playerId)
        {
            IMessage message = this.messageFactory.CreateCommandMessageSuspensionRequest(playerId);
            this.session.SendMessage(message);
        }

        private void SetPlayerInMatch(IPlayer player, OnTablePosition position)
        {
            // Marks the position's slot occupied, then stores the player in the matching seat
            // field and sets its position. A position other than the four seats changes only the
            // slot.
            this.leavedUsers[(int)position] = false;

            switch (position)
            {
                case OnTablePosition.Nord:
                    NordPlayer = (ClientPlayer)player;
                    NordPlayer.SetPosition(position);
                    break;
                case OnTablePosition.Ovest:
                    OvestPlayer = (ClientPlayer)player;
                    OvestPlayer.SetPosition(position);
                    break;
                case OnTablePosition.Sud:
                    SudPlayer = (ClientPlayer)player;
                    SudPlayer.SetPosition(position);
                    break;
                case OnTablePosition.Est:
                    EstPlayer = (ClientPlayer)player;
                    EstPlayer.SetPosition(position);
                    break;
            }
        }

        private void RecreateMatchStructures(bool clearPlayerCards, bool clearCardsetOnTable)
        {
            // Runs at each set start and set end. It resets the pozzetto flags, recomputes the
            // stack count, and returns every seated player to NotSet with no pozzetto.
            this.firstPozzettoTaken = false;
            this.secondPozzettoTaken = false;
            this.nordSudPozzettoTaken = false;
            this.estOvestPozzettoTaken = false;


            // From the 40-card stack it subtracts NUMBER_OF_CARDS once per unit of (int)MatchType,
            // then the pozzetti (18 plus 10 in a ThreePlayer match, twice 10 otherwise), then one
            // more card.
            if (this.MatchType == Types.MatchType.ThreePlayer)
            {
                this.playingCardStackNumber = CARDSTACK_NUMBER - ((int)this.MatchType * NUMBER_OF_CARDS + POZZETTO_TWO_FOUR_PLAYER + POZZETTO_THREE_PLAYER + 1);
            }
            else
            {
                this.playingCardStackNumber = CARDSTACK_NUMBER - ((int)this.MatchType * NUMBER_OF_CARDS + POZZETTO_TWO_FOUR_PLAYER * 2 + 1);
            }

            // The sets are replaced with new empty ones rather than cleared, so references held
            // elsewhere keep the old cards.
            if (clearCardsetOnTable)
            {
                this.discardCardSet = new TressetteCardSet();
                this.nsCardSetOnTable = new TressetteCardSet();
                this.eoCardSetOnTable = new TressetteCardSet();
            }
            if (this.NordPlayer != null)
            {
                // clearPlayerCards empties each seated player's hand. The per-seat card-count
                // array is not touched here.
                if (clearPlayerCards)
                {
                    this.NordPlayer.TressettePlayingCardSet.ListOfPlayingCards.Clear();
                }
                this.NordPlayer.ChangeMatchStatus(PlayerMatchStatus.NotSet);
                this.NordPlayer.HasPozzetto = false;
                this.playersPozzettoTaken[(int)OnTablePosition.Nord] = false;
            }
            if (this.OvestPlayer != null)
            {
                if (clearPlayerCards)
                {
                    this.OvestPlayer.TressettePlayingCardSet.ListOfPlayingCards.Clear();
                }
                this.OvestPlayer.ChangeMatchStatus(PlayerMatchStatus.NotSet);
                this.OvestPlayer.HasPozzetto = false;
                this.playersPozzettoTaken[(int)OnTablePosition.Ovest] = false;
            }
            if (this.SudPlayer != null)
            {
                if (clearPlayerCards)
                {
                    this.SudPlayer.TressettePlayingCardSet.ListOfPlayingCards.Clear();
                }
                this.SudPlayer.ChangeMatchStatus(PlayerMatchStatus.NotSet);
                this.SudPlayer.HasPozzetto = false;
                this.playersPozzettoTaken[(int)OnTablePosition.Sud] = false;
            }
            if (this.EstPlayer != null)
            {
                if (clearPlayerCards)
                {
                    this.EstPlayer.TressettePlayingCardSet.ListOfPlayingCards.Clear();
                }
                this.EstPlayer.ChangeMatchStatus(PlayerMatchStatus.NotSet);
                this.EstPlayer.HasPozzetto = false;
                this.playersPozzettoTaken[(int)OnTablePosition.Est] = false;
            }
        }

        /// <summary>
        /// Indica se la partita è già stata iniziata.
        /// </summary>
        /// <returns>True se la partita è iniziata.</returns>
        public override bool HasStarted()
        {
            return this.MatchStatus == MatchStatus.Started;
        }
        /// <summary>
        /// Indica se la partita è stata abortita.
        /// </summary>
        /// <returns>True se la partita è stata abortita.</returns>
        public override bool IsAborted()
        {
            return this.MatchStatus == MatchStatus.Aborted;
        }
        /// <summary>
        /// Indica se la partita è già stata completata.
        /// </summary>
        /// <returns>True se la partita è completata.</returns>
        public override bool IsCompleted()
        {
            return this.MatchStatus == MatchStatus.Completed;
        }
        public override bool IsSuspended()
        {
            return this.MatchStatus == MatchStatus.Completed;
        }

        /// <summary>
        /// Salva il modello logico del tavolo.
        /// </summary>
        public override void SaveMatchModel()
        {
            throw new Exception("The method or operation is not implemented.");
        }

        /// <summary>
        /// Ricarica il modello logico del tavolo.
        /// </summary>
        public override void RetrieveMatchModel()
        {
            throw new Exception("The method or operation is not implemented.");
        }


        /// <summary>
        /// Restituisce il giocatore corrente a partire dal suo identificativo.
        /// </summary>
        /// <param name="playerId"></param>
        /// <returns></returns>
        public override IPlayer GetPlayerById(Guid playerId)
        {
            // Resolves through PlayersDirectory rather than through this match's players list.
            return PlayersDirectory.GetPlayerById(playerId);
        }
        /// <summary>
        /// Restituisce l'identificato di un giocatore a partire dal suo username.
        /// </summary>
        /// <param name="username">Username del giocatore.</param>
        /// <returns>Guid corrispondente.</returns>
        public override Guid GetPlayerId(string username)
        {
            return PlayersDirectory.GetPlayerId(username);
        }


        public override PlayersCollection GetPlayers()
        {
            // Rebuilds players from the session's current users, skipping duplicates, which also
            // refreshes what IsPlayerInMatch answers. PlayersDirectory then maps those ids to
            // player objects.
            this.players.Clear();
            UserCollection usersInSession = session.GetUsers();
            foreach (IUser user in usersInSession)
            {
                if (!this.players.Contains(user.UserId))
                {
                    this.players.Add(user.UserId);
                }
            }

            return PlayersDirectory.GetPlayers(this.players);
        }

        public override bool IsPlayerInMatch(Guid playerId)
        {
            // Reflects the join and leave events and the last GetPlayers call.
            return this.players.Contains(playerId);
        }
        public void UpdateMatch()
        {
            SortedList<Guid, OnTablePosition> usersOnTable;

            // Resynchronises the table with two blocking round trips. The first fetches the match
            // details, parsed straight into the tournament id and timer fields; the second fetches
            // the player who starts the hand.
            IMessage request = this.messageFactory.CreateCommandMessageUpdateMatch();
            this.session.SendMessage(request);

            IMessage result = this.session.ReceiveMessageByCorrelationId(request.MessageId);

            MatchType readMatchType = MatchType.NotSpecified;
            MatchSetType readMatchSetType = MatchSetType.NotSpecified;
            MatchStatus status = MatchStatus.Created;

            int numberOfSets = -1;
            int currentSet = -1;
            int numberOfPlayers = 0;
            int numberOfObservers = 0;
            bool allowObservers = true;
            GameProtocolMessageInterpreter.ParseResponseMessageGetMatchDetails(result,
                out readMatchType, out readMatchSetType, out status,
                out allowObservers, out numberOfSets, out currentSet,
                out numberOfPlayers, out numberOfObservers, out usersOnTable,
                out this.torneoID, out this.durataTurno, out this.timeLessFourCards, out this.timeLessTenCards, out this.timeMoreTenCards);

            // Seats are cleared and every slot marked vacant before reseating, so only users
            // listed in the reply stay seated. Ids that PlayersDirectory cannot resolve are
            // skipped and their seats stay vacant; both lookup branches go through
            // PlayersDirectory.
            this.NordPlayer = null;
            this.EstPlayer = null;
            this.SudPlayer = null;
            this.OvestPlayer = null;

            for (int i = 0; i < 5; i++)
                leavedUsers[i] = true;

            IPlayer player;
            foreach (KeyValuePair<Guid, OnTablePosition> kv in usersOnTable)
            {
                player = null;
                if (!this.players.Contains(kv.Key))
                {
                    player = PlayersDirectory.GetPlayerById(kv.Key);
                }
                else
                {
                    player = GetPlayerById(kv.Key);
                }
                if (player != null)
                    SetPlayerInMatch(player, kv.Value);
            }
            {
                request = this.messageFactory.CreateCommandMessageGetPlayerStartHandID();
                this.session.SendMessage(request);
                result = this.session.ReceiveMessageByCorrelationId(request.MessageId);
                string temp = result.Body;
                Guid startHandId = Guid.Empty;
                // A body that is not a valid Guid is treated as Guid.Empty, and Guid.Empty leaves
                // playerWhoStartHand null.
                try
                {
                    startHandId = new Guid(temp);
                }
                catch
                {
                    startHandId = Guid.Empty;
                }
                if (startHandId != Guid.Empty)
                {
                    this.playerWhoStartHand = (ClientPlayer)GetPlayerById(startHandId);
                }
                else
                {

                    this.playerWhoStartHand = null;
                }
            }
            // Match-level values are applied after the seats are rebuilt. numOfPlayers takes the
            // server's count, which is kept apart from the seat-based NumberOfPlayers.
            MatchType = readMatchType;
            MatchSetType = readMatchSetType;
            MatchStatus = status;
            AllowObservers = allowObservers;
            this.numberOfSets = numberOfSets;
            this.currentSet = currentSet;
            this.numOfPlayers = numberOfPlayers;
            this.numOfObservers = numberOfObservers;
        }
        public void UpdateMatch(MatchType readMatchType, MatchSetType readMatchSetType, MatchStatus status,
            bool allowObservers, int numberOfSets, int currentSet,
            int numberOfPlayers, int numberOfObservers, SortedList<Guid, OnTablePosition> usersOnTable, int torneoID,
            int durataTurno, int timeLessFourCards, int timeLessTenCards, int timeMoreTenCards)
        {
            // Applies details passed in instead of fetching them. Unlike the parameterless
            // version, it logs a warning for unresolved ids and does not ask for the hand starter.
            this.NordPlayer = null;
            this.EstPlayer = null;
            this.SudPlayer = null;
            this.OvestPlayer = null;

            int i;
            for (i = 0; i < 5; i++)
                leavedUsers[i] = true;

            IPlayer player;
            foreach (KeyValuePair<Guid, OnTablePosition> kv in usersOnTable)
            {
                player = null;

                if (!this.players.Contains(kv.Key))
                {
                    player = PlayersDirectory.GetPlayerById(kv.Key);
                }
                else
                {
                    player = GetPlayerById(kv.Key);
                }
                if (player != null)
                    SetPlayerInMatch(player, kv.Value);
                else
                {
                    logger.WarnFormat("{2} - User {0} in position {1} not found", kv.Key, kv.Value, this.MatchName);
                }
            }
            this.MatchType = readMatchType;
            this.MatchSetType = readMatchSetType;
            this.MatchStatus = status;
            this.AllowObservers = allowObservers;
            this.numberOfSets = numberOfSets;
            this.currentSet = currentSet;
            this.numOfPlayers = numberOfPlayers;
            this.numOfObservers = numberOfObservers;
            this.torneoID = torneoID;


            this.durataTurno = durataTurno;
            this.timeLessFourCards = timeLessFourCards;
            this.timeLessTenCards = timeLessTenCards;
            this.timeMoreTenCards = timeMoreTenCards;
        }
        public void UpdateMatchForObserver()
        {
            IMessage request = this.messageFactory.CreateCommandMessageUpdateMatchForObserver();
            this.session.SendMessage(request);

            // Blocks for a snapshot of the running hand. The parser writes the discard pile, both
            // table sets, the stack count and currentSetStarted straight into fields. It also
            // returns per-seat counts, discard rights, pozzetto ownership, team flags, the current
            // seat and team totals.
            IMessage result = this.session.ReceiveMessageByCorrelationId(request.MessageId);

            int nordSudScore = 0;
            int estOvestScore = 0;
            bool nordSudPozzettoTaken = false;
            bool estOvestPozzettoTaken = false;
            int playingCardStackNumber;
            int numberOfNordCards;
            int numberOfSudCards;
            int numberOfEstCards;
            int numberOfOvestCards;
            OnTablePosition currentPlayerPosition = OnTablePosition.None;
            bool nordCanDiscard;
            bool sudCanDiscard;
            bool estCanDiscard;
            bool ovestCanDiscard;
            bool nordHasPozzetto;
            bool sudHasPozzetto;
            bool estHasPozzetto;
            bool ovestHasPozzetto;

            GameProtocolMessageInterpreter.ParseTressetteDiscardCardSetData(result.Body, out this.discardCardSet, out nordSudScore, out this.nsCardSetOnTable, out estOvestScore, out this.eoCardSetOnTable, out this.playingCardStackNumber, this.MatchType, 
                out numberOfNordCards, out numberOfSudCards, out numberOfEstCards, out numberOfOvestCards, out nordSudPozzettoTaken, out estOvestPozzettoTaken, out currentPlayerPosition, out nordCanDiscard, out sudCanDiscard, out estCanDiscard, out ovestCanDiscard, out nordHasPozzetto, out sudHasPozzetto, out estHasPozzetto, out ovestHasPozzetto, out currentSetStarted);

            //change status
            
            if (currentPlayerPosition == OnTablePosition.Nord && this.nordPlayer != null)
                this.nordPlayer.ChangeMatchStatus(PlayerMatchStatus.IsPlayingInTurn);
            // Only the player at the reported current seat is promoted to IsPlayingInTurn; the
            // other players' statuses are left as they were.
            if (currentPlayerPosition == OnTablePosition.Sud && this.sudPlayer != null)
                this.sudPlayer.ChangeMatchStatus(PlayerMatchStatus.IsPlayingInTurn);
            if (currentPlayerPosition == OnTablePosition.Ovest && this.ovestPlayer != null)
                this.ovestPlayer.ChangeMatchStatus(PlayerMatchStatus.IsPlayingInTurn);
            if (currentPlayerPosition == OnTablePosition.Est && this.estPlayer != null)
                this.estPlayer.ChangeMatchStatus(PlayerMatchStatus.IsPlayingInTurn);

            this.currentPlayerPosition = currentPlayerPosition;


            this.NordSudPozzettoTaken = nordSudPozzettoTaken;
            this.EstOvestPozzettoTaken = estOvestPozzettoTaken;

            // Player objects are updated only for Nord and Est in a TwoPlayer match and for all
            // four seats in a FourPlayer match. The seat arrays below are written for all four
            // seats whatever the match type.
            if (MatchType == Types.MatchType.TwoPlayer)
            {
                if (this.nordPlayer != null)
                {
                    this.nordPlayer.NumberOfCards = numberOfNordCards;
                    this.nordPlayer.CanDiscard = nordCanDiscard;
                    this.nordPlayer.HasPozzetto = nordHasPozzetto;
                }
                if (this.estPlayer != null)
                {
                    this.estPlayer.NumberOfCards = numberOfEstCards;
                    this.estPlayer.CanDiscard = estCanDiscard;
                    this.estPlayer.HasPozzetto = estHasPozzetto;
                }
            }
            else if (MatchType == Types.MatchType.FourPlayer)
            {
                if (this.nordPlayer != null)
                {
                    this.nordPlayer.NumberOfCards = numberOfNordCards;
                    this.nordPlayer.CanDiscard = nordCanDiscard;
                    this.nordPlayer.HasPozzetto = nordHasPozzetto;
                }
                if (this.estPlayer != null)
                {
                    this.estPlayer.NumberOfCards = numberOfEstCards;
                    this.estPlayer.CanDiscard = estCanDiscard;
                    this.estPlayer.HasPozzetto = estHasPozzetto;
                }
                if (this.sudPlayer != null)
                {
                    this.sudPlayer.NumberOfCards = numberOfSudCards;
                    this.sudPlayer.CanDiscard = sudCanDiscard;
                    this.sudPlayer.HasPozzetto = sudHasPozzetto;
                }
                if (this.ovestPlayer != null)
                {
                    this.ovestPlayer.NumberOfCards = numberOfOvestCards;
                    this.ovestPlayer.CanDiscard = ovestCanDiscard;
                    this.ovestPlayer.HasPozzetto = ovestHasPozzetto;
                }
            }
            this.playersNumberOfCards[(int)OnTablePosition.Nord] = numberOfNordCards;
            this.playersNumberOfCards[(int)OnTablePosition.Est] = numberOfEstCards;
            this.playersNumberOfCards[(int)OnTablePosition.Sud] = numberOfSudCards;
            this.playersNumberOfCards[(int)OnTablePosition.Ovest] = numberOfOvestCards;
            this.playersPozzettoTaken[(int)OnTablePosition.Nord] = nordHasPozzetto;
            this.playersPozzettoTaken[(int)OnTablePosition.Est] = estHasPozzetto;
            this.playersPozzettoTaken[(int)OnTablePosition.Sud] = sudHasPozzetto;
            this.playersPozzettoTaken[(int)OnTablePosition.Ovest] = ovestHasPozzetto;

            // Both score tables are rebuilt from the team totals, then each team's on-table set
            // score is added to CardsOnTableScore. An on-table set scoring 3 raises that field by
            // 3.
            this.nordSudScoreTable = new TressetteScoreTable(nordSudScore);
            this.estOvestScoreTable = new TressetteScoreTable(estOvestScore);

            this.nordSudScoreTable.CardsOnTableScore = this.nordSudScoreTable.CardsOnTableScore + this.NSCardSetOnTable.Score;
            this.estOvestScoreTable.CardsOnTableScore = this.estOvestScoreTable.CardsOnTableScore + this.EOCardSetOnTable.Score;

        }
        public void GetAllCardStack()
        {
        }
        public string GetMatchSteps()
        {
            IMessage request = this.messageFactory.CreateCommandMessageGetMatchSteps();
            this.session.SendMessage(request);

            // Blocks for the correlated reply and returns its body after passing it through
            // pelvibex.ZipLib.GetDecompressedString.
            IMessage result = this.session.ReceiveMessageByCorrelationId(request.MessageId);

            //Viene decompresso il body
            return pelvibex.ZipLib.GetDecompressedString(result.Body.ToString());
        }

        public void SetAsSubstitute(OnTablePosition position)
        {
            IMessage request = this.messageFactory.CreateCommandMessageForSubstitution(position);
            this.session.SendMessage(request);

            // Blocks for the reply carrying the hand at the given seat. The seat array gets the
            // card count, and the seated player gets the set and count, so the seat field must
            // already hold a player, for example one placed by SetPlayerInMatch.
            IMessage result = this.session.ReceiveMessageByCorrelationId(request.MessageId);

            TressetteCardSet cardSet = new TressetteCardSet();
            GameProtocolMessageInterpreter.ParseMessageForTressetteSubstitution(result.Body, out cardSet);

            this.playersNumberOfCards[(int)position] = cardSet.ListOfPlayingCards.Count;

            if (position == OnTablePosition.Nord)
            {
                this.nordPlayer.TressettePlayingCardSet = cardSet;
                this.nordPlayer.NumberOfCards = cardSet.ListOfPlayingCards.Count;
            }
            if (position == OnTablePosition.Est)
            {
                this.estPlayer.TressettePlayingCardSet = cardSet;
                this.estPlayer.NumberOfCards = cardSet.ListOfPlayingCards.Count;
            }
            if (position == OnTablePosition.Sud)
            {
                this.sudPlayer.TressettePlayingCardSet = cardSet;
                this.sudPlayer.NumberOfCards = cardSet.ListOfPlayingCards.Count;
            }
            if (position == OnTablePosition.Ovest)
            {
                this.ovestPlayer.TressettePlayingCardSet = cardSet;
                this.ovestPlayer.NumberOfCards = cardSet.ListOfPlayingCards.Count;
            }
        }

        public override void SendChatMessage(string message)
        {
            // The text goes as the body of a document message built directly rather than through
            // messageFactory.
            Message msg = new Message(MessageTypes.MessageKind_Document, 3008);
            msg.Body = message;
            this.session.SendMessage(msg);
        }

        public void SetMatchSetType(MatchSetType matchSetType)
        {
            // Stores the set type and derives numberOfSets from it; TreSet gives 3, and any
            // unlisted value gives 0.
            MatchSetType = matchSetType;
            switch (MatchSetType)
            {
                case MatchSetType.UnSet:
                    this.numberOfSets = 1;
                    break;
                case MatchSetType.DueSet:
                    this.numberOfSets = 2;
                    break;
                case MatchSetType.TreSet:
                    this.numberOfSets = 3;
                    break;
                case MatchSetType.QuattroSet:
                    this.numberOfSets = 4;
                    break;
                case MatchSetType.CinqueSet:
                    this.numberOfSets = 5;
                    break;
                default:
                    this.numberOfSets = 0;
                    break;
            }
        }
        #endregion
		public bool IsAllowedToExit(Guid playerId)
		{
			// True once the server has allowed an abandonment or technical abandonment for this
			// id; the list is emptied only by Destroy.
			bool res = this.playersAllowedToAbandon.Contains(playerId);
			return res;
		}
        #region Private Methods
        private bool IsPositionOccupied(OnTablePosition position)
        {
            // A seat counts as occupied when its vacancy flag is false.
            bool res = !this.leavedUsers[(int)position];
            return res;
        }
        public event LastTurnRoundEventHandler TurnLastRound;
        /// <summary>
        /// Raised for LastTurnRound messages with the parsed match guid and mapped position.
        /// </summary>
        protected void OnTurnLastRound(LeavedMatchEventArgs e)
        {
            if (TurnLastRound != null)
            {
                TurnLastRound(this, e);
            }
        }
        #endregion
        public delegate void LastTurnRoundEventHandler(object sender, LeavedMatchEventArgs e);
        public event BlackListDeniedEventHandler BlackListDenied;
        /// <summary>
        /// Raised for message code 1032, with the raw body as the chat text.
        /// </summary>
        protected void OnBlackListDenied(ChatMessageEventArgs e)
        {
            if (BlackListDenied != null)
            {
                BlackListDenied(this, e);
            }
        }
        public delegate void BlackListDeniedEventHandler(object sender, ChatMessageEventArgs e);
    }
	#endregion

}
