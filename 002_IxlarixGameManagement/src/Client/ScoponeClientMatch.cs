/*
 * Mirrors a server-run Scopone match on the client. Player actions become command messages built
 * by messageFactory and sent on the ClientSession. Incoming event, command and document messages
 * are decoded by GameProtocolMessageInterpreter and applied to local state before the matching
 * event is raised. Initialize must run first, because it is what attaches the session handlers
 * that feed ProcessEventMessage, ProcessCommandMessage and ProcessDocumentMessage. Seat occupancy,
 * per-seat card counts and per-seat pozzetto flags live in five-slot arrays indexed by the integer
 * value of OnTablePosition, while four seat fields hold the ClientPlayer objects; UpdateMatch and
 * UpdateMatchForObserver rebuild this state through blocking request/reply round trips, and
 * RecreateMatchStructures resets it at set boundaries.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.IO;
using log4net;
using Ixlarix.CommunicationLayer;
using Ixlarix.CommunicationLayer.Client;
using Ixlarix.GameManagement;
using Ixlarix.GameManagement.Scopone;
using Ixlarix.GameManagement.Scopone.Types;
using Ixlarix.GameManagement.Types;

using ICSharpCode.SharpZipLib;


namespace Ixlarix.GameManagement.Client
{
	/// <summary>
	/// Summary description for ScoponeMatch.
	/// </summary>
	public class ScoponeClientMatch : ScoponeBaseMatch
	{

		#region Class Field members
		
		/// <summary>
		/// Starting value of playingCardStackNumber, and the base from which
		/// RecreateMatchStructures subtracts the dealt cards at each set start. The field is static
		/// but not readonly, so assigning it would change the result for every match instance in
		/// the process.
		/// </summary>
		private static int CARDSTACK_NUMBER = 40;
		/// <summary>
		/// Added to a seat's card count when event 1022 reports a pozzetto taken in a match that is
		/// not ThreePlayer, and subtracted from the stack count in RecreateMatchStructures; with
		/// the value 0 both the additions and the subtraction leave the counts unchanged.
		/// </summary>
		private static int POZZETTO_TWO_FOUR_PLAYER = 0;
		/// <summary>
		/// ThreePlayer counterpart of the constant above, used by event 1022 and by the ThreePlayer
		/// branch of the stack-count formula in RecreateMatchStructures.
		/// </summary>
		private static int POZZETTO_THREE_PLAYER = 0;
		/// <summary>
		/// Cards per player in the stack-count formula of RecreateMatchStructures, where it is
		/// multiplied by the integer value of MatchType.
		/// </summary>
		private static int NUMBER_OF_CARDS = 10;
        /// <summary>
        /// 
        /// </summary>
        protected ClientSession session;

		#endregion

		#region Class Fields

		private ScoponeCardStack playingCardStack = new ScoponeCardStack(true);
		private ArrayList matchSteps = new ArrayList();

		#endregion

		#region Instance Fields

        private ILog logger;
        /// <summary>
        /// Backs the MatchID property only; the constructors store the session id through the
        /// inherited MatchId, which is a separate member, so the two can differ.
        /// </summary>
        private int matchID;
        /// <summary>
        /// Local copy of the match status, starting at WaitForStart. Events 1003, 1004, 1028 and
        /// poll result 3 change it, and UpdateMatch overwrites it; HasStarted, IsAborted,
        /// IsCompleted and IsSuspended all read it through the MatchStatus property.
        /// </summary>
        private MatchStatus matchStatus;
        private ScoponeCardSet topPozzetto;
        private ScoponeCardSet bottomPozzetto;
		/// <summary>
		/// Count of cards taken to be left in the stack: CARDSTACK_NUMBER at construction,
		/// recomputed at each set start by RecreateMatchStructures, lowered by one per event 1007
		/// and overwritten by the parser in UpdateMatchForObserver.
		/// </summary>
		private int playingCardStackNumber;
		/// <summary>
		/// Cards in the shared discard area. Event 1008 appends, event 1009 clears the list in
		/// place, and a set start or an observer refresh replaces the whole object, so a reference
		/// held from before a replacement stops tracking later changes.
		/// </summary>
		public ScoponeCardSet discardCardSet;
		/// <summary>
		/// Cards the Nord/Sud team has laid down, replaced wholesale by document 3004 when the
		/// sender sits at Nord or Sud; its Score is added to the Nord/Sud score table by
		/// UpdateMatchForObserver.
		/// </summary>
		public ScoponeCardSet nsCardSetOnTable;
		/// <summary>
		/// Est/Ovest counterpart of nsCardSetOnTable, replaced by document 3004 from an Est or
		/// Ovest sender and scored into the Est/Ovest table on an observer refresh.
		/// </summary>
		public ScoponeCardSet eoCardSetOnTable;
		/// <summary>
		/// Together with secondPozzettoTaken, decides in TakePozzetto whether the call blocks for a
		/// pozzetto reply; RecreateMatchStructures resets both at each set start.
		/// </summary>
		public bool firstPozzettoTaken;
		/// <summary>
		/// Team-level flags: event 1022 sets the Nord/Sud one when Nord or Sud takes a pozzetto and
		/// the Est/Ovest one for Est or Ovest; UpdateMatchForObserver overwrites them and
		/// RecreateMatchStructures clears them.
		/// </summary>
		public bool nordSudPozzettoTaken;
		public bool secondPozzettoTaken;
		public bool estOvestPozzettoTaken;
        /// <summary>
        /// The four seat fields are null while a seat is empty. SetPlayerInMatch fills them and
        /// both UpdateMatch overloads null all four before repopulating, so code reading them has
        /// to allow for null.
        /// </summary>
        private ClientPlayer nordPlayer;
        private ClientPlayer ovestPlayer;
        private ClientPlayer sudPlayer;
        private ClientPlayer estPlayer;
        /// <summary>
        /// Set only by the parameterless UpdateMatch from its second round trip, and null when the
        /// server reports no starting player.
        /// </summary>
        private ClientPlayer playerWhoStartHand;
        /// <summary>
        /// Replaced rather than updated in place: events 1004 and 1020 parse straight into this
        /// field and its Est/Ovest twin, and UpdateMatchForObserver constructs new tables.
        /// NordSudScore and EstOvestScore read GrandTotal from whichever object is current.
        /// </summary>
        private ScoponeScoreTable nordSudScoreTable;
        public ScoponeScoreTable estOvestScoreTable;
        /// <summary>
        /// Set true only after the SetStarted handlers of event 1019 have run and false after the
        /// 1020 handlers, so those handlers still see the previous value; UpdateMatchForObserver
        /// overwrites it from the server reply.
        /// </summary>
        public bool currentSetStarted = false;
		/// <summary>
		/// Seat of the player in turn; None until event 1016 or an observer refresh assigns it.
		/// </summary>
		private OnTablePosition currentPlayerPosition;
        /// <summary>
        /// Per-seat card counts indexed by (int)OnTablePosition, kept alongside each
        /// ClientPlayer.NumberOfCards so a player who takes a seat through event 1015 inherits the
        /// count recorded for that seat.
        /// </summary>
        private int[] playersNumberOfCards;
        /// <summary>
        /// True means the seat is free. Every slot starts true, SetPlayerInMatch clears it and a
        /// departing non-observer sets it again; IsPositionOccupied, and through it
        /// NumberOfPlayers, read only this array, never the seat fields.
        /// </summary>
        private bool[] leavedUsers;
        /// <summary>
        /// Per-seat pozzetto flags, set by event 1022 and by TakePozzetto, cleared for each seated
        /// player by RecreateMatchStructures, overwritten by UpdateMatchForObserver and copied into
        /// a newly seated player by event 1015.
        /// </summary>
        private bool[] playersPozzettoTaken;
        /// <summary>
        /// Ids granted leave by events 1027 and 2040. Entries are appended without a duplicate
        /// check, which does not affect IsAllowedToExit, and are removed only when Destroy clears
        /// the list.
        /// </summary>
        private List<Guid> playersAllowedToAbandon;
        /// <summary>
        /// torneoID is filled directly by an out argument of ParseResponseMessageGetMatchDetails in
        /// UpdateMatch, or by the other UpdateMatch overload; sfidaID changes only through the
        /// SfidaID property.
        /// </summary>
        int torneoID, sfidaID;
        /// <summary>
        /// The four timing fields keep their 120 defaults until either UpdateMatch overload
        /// overwrites them from the server reply or from its parameters.
        /// </summary>
        private int durataTurno = 120; //secondi
        private int timeLessFourCards = 120; //secondi
        private int timeLessTenCards = 120; //secondi
        private int timeMoreTenCards = 120; //secondi
        #endregion

		#region Class Events
		
		/// <summary>
		/// Handler type for BlackListDenied, which event 1032 raises with the raw message body as
		/// the chat text.
		/// </summary>
		public delegate void BlackListDeniedEventHandler(object sender, ChatMessageEventArgs e);

		/// <summary>
		/// Declared new, these hide the base class events of the same name. OnPollRequested and
		/// OnPollCompleted raise only these, so a handler attached through a base-typed reference
		/// subscribes to the base events and is not called from here.
		/// </summary>
		public new event PollEventHandler PollRequested;
		public new event PollEventHandler PollCompleted;
		/// <summary>
		/// These pairs are raised from document replies 2034 (abandon), 2039 (technical abandon)
		/// and 2036 (suspension), with the parsed flag choosing between the allowed and the refused
		/// event.
		/// </summary>
		public event EventHandler AbandonRequestAllowed;
		public event EventHandler AbandonRequestRefused;

		public event EventHandler TechnicalAbandonRequestAllowed;
		public event EventHandler TechnicalAbandonRequestRefused;

		public event EventHandler SuspensionRequestAllowed;
		public event EventHandler SuspensionRequestRefused;
		public event BlackListDeniedEventHandler BlackListDenied;

        #endregion

		#region Event handling methods
		
		protected void OnBlackListDenied(ChatMessageEventArgs e)
		{
			if(BlackListDenied != null)
				BlackListDenied(this, e);
		}
		#endregion

		#region Class Methods

		#endregion

		#region Class Constructors

		#endregion

		#region Instance Constructors

        /// <summary>
        /// Seeds the match from the session: MatchId and MatchName come from it, MatchType is
        /// NotSpecified, status is WaitForStart and the counters are zero. No session handlers are
        /// attached here, so Initialize must be called before any message reaches this object.
        /// </summary>
        public ScoponeClientMatch(ClientSession session)
		{
			#region Default Init
			firstPozzettoTaken = false;
			secondPozzettoTaken = false;
			nordSudPozzettoTaken = false;
			estOvestPozzettoTaken = false;
			#endregion

            this.session = session;
            this.MatchId = session.SessionId;
            this.MatchName = session.SessionName;
            this.MatchType = Types.MatchType.NotSpecified;
            this.matchStatus = Types.MatchStatus.WaitForStart;
            this.numOfPlayers = 0;
            this.numOfObservers = 0;
            playingCardStackNumber = CARDSTACK_NUMBER;

			// get logger for this type
			logger = LogManager.GetLogger(this.GetType());

			// initialization of card sets on table
			this.discardCardSet = new ScoponeCardSet();
			this.nsCardSetOnTable = new ScoponeCardSet();
			this.eoCardSetOnTable = new ScoponeCardSet();

			// initialization of score tables
			this.nordSudScoreTable = new ScoponeScoreTable();
			this.estOvestScoreTable = new ScoponeScoreTable();

			// initialization of position
			currentPlayerPosition = OnTablePosition.None;

            playersNumberOfCards = new int[5];
            playersPozzettoTaken = new bool[5];
            leavedUsers = new bool[5];
            this.playersAllowedToAbandon = new List<Guid>();
            // Every slot starts free, so NumberOfPlayers is 0 until a seat is assigned.
            for (int i = 0; i < 5; i++)
            {
                leavedUsers[i] = true;
            }
        }


		/// <summary>
		/// Same setup as the single-argument constructor, plus the parent channel that
		/// ParentMatchChannel later casts back to ClientMatchChannel.
		/// </summary>
		public ScoponeClientMatch(ClientSession session,  ClientMatchChannel parentMatchChannel)
		{
			#region Default Init
			firstPozzettoTaken = false;
			secondPozzettoTaken = false;
			nordSudPozzettoTaken = false;
			estOvestPozzettoTaken = false;
			#endregion

            this.session = session;
            this.MatchId = session.SessionId;
            this.MatchName = session.SessionName;
            this.MatchType = Types.MatchType.NotSpecified;
            this.matchStatus = Types.MatchStatus.WaitForStart;
            this.numOfPlayers = 0;
            this.numOfObservers = 0;
            playingCardStackNumber = CARDSTACK_NUMBER;

			// get logger for this type
			logger = LogManager.GetLogger(this.GetType());

			// initialization of card sets on table
            this.discardCardSet = new ScoponeCardSet();
            this.nsCardSetOnTable = new ScoponeCardSet();
            this.eoCardSetOnTable = new ScoponeCardSet();

			// initialization of score tables
            this.nordSudScoreTable = new ScoponeScoreTable();
            this.estOvestScoreTable = new ScoponeScoreTable();

			// match parent
            this.parentMatchChannel = parentMatchChannel;

			// initialization of position
			currentPlayerPosition = OnTablePosition.None;

            playersNumberOfCards = new int[5];
            playersPozzettoTaken = new bool[5];
            leavedUsers = new bool[5];
            this.playersAllowedToAbandon = new List<Guid>();
            for (int i = 0; i < 5; i++)
            {
                leavedUsers[i] = true;
            }
        }

		#endregion

		#region Instance Properties

		#region Scopone Properties
        /// <summary>
        /// 
        /// </summary>
        public ScoponeCardSet TopPozzetto
        {
            get { return topPozzetto; }
            set { topPozzetto = value; }
        }
        /// <summary>
        /// 
        /// </summary>
        public ScoponeCardSet BottomPozzetto
        {
            get { return bottomPozzetto; }
            set { bottomPozzetto = value; }
        }

        /// <summary>
        /// 
        /// </summary>
        public int MatchID
        {
            get { return matchID; }
            set { matchID = value; }
        }
        /// <summary>
        /// 
        /// </summary>
        public MatchStatus MatchStatus
        {
            get { return matchStatus; }
            set { matchStatus = value; }
        }
        /// <summary>
        /// 
        /// </summary>
        public int PlayingCardStackNumber
        {
			get { return playingCardStackNumber; }
        }

		public ScoponeCardSet DiscardCardSet
		{
			get { return discardCardSet; }
			set { discardCardSet = value; }
		}
		public ScoponeCardSet NSCardSetOnTable
		{
			get { return nsCardSetOnTable; }
			set { nsCardSetOnTable = value; }
		}
		public ScoponeCardSet EOCardSetOnTable
		{
			get { return eoCardSetOnTable; }
			set { eoCardSetOnTable = value; }
		}

		public bool FirstPozzettoTaken
		{
			get { return firstPozzettoTaken; }
			set { firstPozzettoTaken = value; }
		}
		public bool SecondPozzettoTaken
		{
			get { return secondPozzettoTaken; }
			set { secondPozzettoTaken = value; }
		}
		public bool NordSudPozzettoTaken
		{
			get { return nordSudPozzettoTaken; }
			set { nordSudPozzettoTaken = value; }
		}
		public bool EstOvestPozzettoTaken
		{
			get { return estOvestPozzettoTaken; }
			set { estOvestPozzettoTaken = value; }
		}
        /// <summary>
        /// 
        /// </summary>
        public bool NordPozzettoTaken
        {
            // These per-seat properties read playersPozzettoTaken, which belongs to the seat and
            // survives a change of occupant, rather than the HasPozzetto flag of the seated
            // ClientPlayer.
            get { return playersPozzettoTaken[(int)OnTablePosition.Nord]; }
        }
        /// <summary>
        /// 
        /// </summary>
        public bool EstPozzettoTaken
        {
            get { return playersPozzettoTaken[(int)OnTablePosition.Est]; }
        }
        /// <summary>
        /// 
        /// </summary>
        public bool SudPozzettoTaken
        {
            get { return playersPozzettoTaken[(int)OnTablePosition.Sud]; }
        }
        /// <summary>
        /// 
        /// </summary>
        public bool OvestPozzettoTaken
        {
            get { return playersPozzettoTaken[(int)OnTablePosition.Ovest]; }
        }
        /// <summary>
        /// 
        /// </summary>
        public ClientPlayer NordPlayer
        {
            get { return nordPlayer; }
            set { nordPlayer = value; }
        }
        /// <summary>
        /// 
        /// </summary>
        public ClientPlayer OvestPlayer
        {
            get { return ovestPlayer; }
            set { ovestPlayer = value; }
        }
        /// <summary>
        /// 
        /// </summary>
        public ClientPlayer SudPlayer
        {
            get { return sudPlayer; }
            set { sudPlayer = value; }
        }
        /// <summary>
        /// 
        /// </summary>
        public ClientPlayer EstPlayer
        {
            get { return estPlayer; }
            set { estPlayer = value; }
        }
        /// <summary>
        /// 
        /// </summary>
        public ClientPlayer PlayerInTurn
        {
            // Checks the seats in the order Nord, Est, Ovest, Sud and returns the first seated
            // player whose IsInTurn is true, or null when none is. Event 1016 demotes this player
            // before promoting the next, which keeps at most one player in turn along that path.
            get
            {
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
        /// <summary>
        /// 
        /// </summary>
        public int NordSudScore
        {
            // Reads GrandTotal from the current table object; events 1004 and 1020 and
            // UpdateMatchForObserver replace that object, so the value reflects the latest
            // replacement.
            get { return nordSudScoreTable.GrandTotal; }
        }
        /// <summary>
        /// 
        /// </summary>
        public ScoponeScoreTable NordSudScoreTable
        {
            get { return nordSudScoreTable; }
            set { nordSudScoreTable = value; }
        }
        /// <summary>
        /// 
        /// </summary>
        public int EstOvestScore
        {
            get { return estOvestScoreTable.GrandTotal; }
        }
        /// <summary>
        /// 
        /// </summary>
        public ScoponeScoreTable EstOvestScoreTable
        {
            get { return this.estOvestScoreTable; }
        }

        /// <summary>
        /// Indicates whether the current set of the match is started or not. It is used to correctly restore all vscopone match elements
        /// </summary>
        public bool CurrentSetStarted
        {
            get { return currentSetStarted; }
        }

		/// <summary>
		/// Parent InMemoryMatchChannel reference
		/// </summary>
		public ClientMatchChannel ParentMatchChannel
		{
			// Casts the inherited parentMatchChannel, which within this class only the
			// two-argument constructor assigns.
			get { return (ClientMatchChannel)parentMatchChannel; }
		}

		/// <summary>
		/// Current player position on the table
		/// </summary>
		public OnTablePosition CurrentPlayerPosition
		{
			get { return currentPlayerPosition; }
		}
		#endregion

		#region IMatch generic Properties
		
        /// <summary>
        /// 
        /// </summary>
        public override int NumberOfPlayers
		{
			// Counts occupied seats from leavedUsers, turning each bool into 0 or 1. With Nord and
			// Sud seated and Est and Ovest free the sum is 1 + 0 + 0 + 1 = 2. It does not read the
			// numOfPlayers counter that events and UpdateMatch maintain.
			get 
			{ 
				int numberOfPlayers = 0;
                numberOfPlayers += Convert.ToInt32(IsPositionOccupied(OnTablePosition.Nord));
                numberOfPlayers += Convert.ToInt32(IsPositionOccupied(OnTablePosition.Est));
                numberOfPlayers += Convert.ToInt32(IsPositionOccupied(OnTablePosition.Ovest));
                numberOfPlayers += Convert.ToInt32(IsPositionOccupied(OnTablePosition.Sud));

				return numberOfPlayers;
			}
		}
        /// <summary>
        /// Check if match is suspended
        /// </summary>
        public bool IsMatchSuspended
        {
            get
            {
                // Compares occupied seats with the integer value of MatchType: if that value is 4
                // and three seats are occupied, 3 < 4 yields true; with all four seated it yields
                // false.
                bool suspended = (this.NumberOfPlayers < (int)this.MatchType);
                return suspended;
            }
        }
		#endregion

		#region ICardGame Properties

		public ScoponeCardStack PlayingCardStack
		{
			get { return this.playingCardStack; }
			set { this.playingCardStack = value; }
		}


        public ArrayList MatchSteps
		{
			get { return this.matchSteps; }
		}

        /// <summary>
        /// 
        /// </summary>
        public ClientPlayer PlayerWhoStartHand
        {
            get { return playerWhoStartHand; }
        }

		/// <summary>
		/// 
		/// </summary>
		public int TorneoID
		{
			get { return torneoID; }
			set { torneoID = value; }
		}
		/// <summary>
		/// 
		/// </summary>
		public int SfidaID
		{
			get { return sfidaID; }
			set { sfidaID = value; }
		}

        public int DurataTurno
        {
            get { return this.durataTurno; }
            set { this.durataTurno = value; }
        }
        public int TimeLessFourCards
        {
            get { return this.timeLessFourCards; }
            set { this.timeLessFourCards = value; }
        }
        public int TimeLessTenCards
        {
            get { return this.timeLessTenCards; }
            set { this.timeLessTenCards = value; }
        }
        public int TimeMoreTenCards
        {
            get { return this.timeMoreTenCards; }
            set { this.timeMoreTenCards = value; }
        }
		#endregion
		#endregion

		#region Instance Events

		#region Scopone events
		/// <summary>
		/// Handler type for TurnLastRound, which event 1031 raises with the Guid and seat parsed
		/// from the message body.
		/// </summary>
		public delegate void LastTurnRoundEventHandler(object sender, LeavedMatchEventArgs e);
		public event LastTurnRoundEventHandler TurnLastRound;
		#endregion
		#region Scopone events control methods
		protected void OnTurnLastRound(LeavedMatchEventArgs pea)
		{
			if(TurnLastRound != null)
				TurnLastRound(this, pea);
		}
		#endregion
		#endregion

		#region Event handling methods
		
		/// <summary>
		/// 
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
        protected void session_UserJoinedSession(object sender, UserEventArgs e)
        {
            // Turns a session-level user join into a match-level player join, carrying the admin
            // and hidden-observer flags, so OnPlayerJoinedMatch can record the id before the base
            // event fires.
            PlayerEventArgs evt = new PlayerEventArgs(e.UserId, e.Username, e.IsAdmin, e.IsHiddenObserver);
            OnPlayerJoinedMatch(evt);
        }


		/// <summary>
		/// 
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
        protected void session_UserLeavedSession(object sender, UserEventArgs e)
        {
            // Also carries the user's role, then OnPlayerLeavedMatch frees the seat and adjusts
            // the counters before the base event is raised.
            PlayerEventArgs evt = new PlayerEventArgs(e.UserId, e.Username, e.IsAdmin, e.IsHiddenObserver);
            evt.Role = e.Role;
            OnPlayerLeavedMatch(evt);
        }

		#region Scopone events

		#region Scopone event triggers, handlers and raising of the related events
		
		protected void OnPollRequested(PollEventArgs e)
		{
			if(PollRequested != null)
				PollRequested(this, e);
		}

		protected void OnPollCompleted(PollEventArgs e)
		{
			if(PollCompleted != null)
				PollCompleted(this, e);
		}

		protected void OnTechnicalAbandonRequestAllowed()
		{
			if(TechnicalAbandonRequestAllowed  != null )
				TechnicalAbandonRequestAllowed(this, EventArgs.Empty);
		}

		protected void OnTechnicalAbandonRequestRefused()
		{
			if(TechnicalAbandonRequestRefused != null )
				TechnicalAbandonRequestRefused(this, EventArgs.Empty);
		}

		protected void OnAbandonRequestAllowed()
		{
			if(AbandonRequestAllowed  != null )
				AbandonRequestAllowed(this, EventArgs.Empty);
		}

		protected void OnAbandonRequestRefused()
		{
			if(AbandonRequestRefused != null )
				AbandonRequestRefused(this, EventArgs.Empty);
		}

		protected void OnSuspensionRequestAllowed()
		{
			if(SuspensionRequestAllowed  != null )
				SuspensionRequestAllowed(this, EventArgs.Empty);
		}

		protected void OnSuspensionRequestRefused()
		{
			if(SuspensionRequestRefused != null )
				SuspensionRequestRefused(this, EventArgs.Empty);
		}
		#endregion
		#endregion

		#region ICardGame events

		/// <summary>
		/// Overrides the OnPlayerJoinedMatch to keep up-to-date the players reference array
		/// </summary>
		/// <param name="e"></param>
		protected override void OnPlayerJoinedMatch(PlayerEventArgs e)
		{
			// An id already in players is not added or counted again, so numOfUsers rises once per
			// distinct user; the base event still fires on every call, duplicates included.
			if(!players.Contains(e.UserId))
			{
				players.Add(e.UserId);

				numOfUsers++;
			}

			// trigger the event
			base.OnPlayerJoinedMatch(e);		
		}
		
		/// <summary>
		/// Overrides the OnPlayerLeavedMatch to keep up-to-date the players reference array
		/// </summary>
		/// <param name="e"></param>
		protected override void OnPlayerLeavedMatch(PlayerEventArgs e)
		{
			// Only ids present in players are processed. A seated player frees their seat in
			// leavedUsers and lowers the user and player counters; an observer lowers the user and
			// observer counters instead. The player's match status is copied onto the event args
			// before the base event fires.
			if(players.Contains(e.UserId))
			{
				// The lookup goes through PlayersDirectory and its result is used without a null
				// check, so the leaving player has to still be registered there when the
				// notification arrives.
				ClientPlayer player = (ClientPlayer)PlayersDirectory.GetPlayerById(e.UserId);
                
                if (!player.IsObserver)
                {
                    leavedUsers[(int)player.TablePosition] = true;
                    numOfUsers--;
                    numOfPlayers--;
                }
                else
                {
                    numOfUsers--;
                    numOfObservers--;
                }
                players.Remove(e.UserId);
				e.MatchStatus = player.PlayerMatchStatus;
			}

			// trigger the event
			base.OnPlayerLeavedMatch(e);
		}

		/// <summary>
		/// 
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
        protected void session_CommandMessageReceived(object sender, MessageEventArgs e)
        {
            IMessage commandMessage = e.Message;
            ProcessCommandMessage(commandMessage);
        }

		/// <summary>
		/// 
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
        protected void session_DocumentMessageReceived(object sender, MessageEventArgs e)
        {
            IMessage documentMessage = e.Message;
            ProcessDocumentMessage(documentMessage);                            
        }

		/// <summary>
		/// 
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
        protected void session_EventMessageReceived(object sender, MessageEventArgs e)
        {
            IMessage eventMessage = e.Message;
            ProcessEventMessage(eventMessage);
        }

		/// <summary>
		/// 
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
        protected void session_ErrorMessageReceived(object sender, MessageEventArgs e)
        {
            IMessage errorMessage = e.Message;
        }
		#endregion

		#endregion

		#region Instance Methods ** Overriding **

		#region ICardGame Initialization and message processing

		/// <summary>
		/// Initializes the Client Match
		/// </summary>
		public override void Initialize()
		{
			#region Initialize Session structures
            // Attaches the four message handlers and the two user handlers. Because these are
            // event subscriptions, calling Initialize twice attaches each handler twice and every
            // incoming message would be processed twice.
            session.CommandMessageReceived += new MessageEventHandler(session_CommandMessageReceived);
            session.DocumentMessageReceived += new MessageEventHandler(session_DocumentMessageReceived);
            session.EventMessageReceived += new MessageEventHandler(session_EventMessageReceived);
            session.ErrorMessageReceived += new MessageEventHandler(session_ErrorMessageReceived);

			// Subscribe session events for lobby users
            session.UserJoinedSession += new UserEventHandler(session_UserJoinedSession);
            session.UserLeavedSession += new UserEventHandler(session_UserLeavedSession);
			#endregion
		}

		/// <summary>
		/// Clears the local id list, destroys the session and empties the abandon list; after this
		/// the session can no longer be used for commands.
		/// </summary>
		public override void Destroy()
		{
			// clear players collection
			players.Clear();

			// Destroy session object
            session.Destroy();
            playersAllowedToAbandon.Clear();
        }

		/// <summary>
		/// Processes a event-type message coming from the MatchChannel
		/// </summary>
		/// <param name="eventMessage">Message to be processed</param>
		protected override void ProcessEventMessage(IMessage eventMessage)
		{
            Guid playerID = Guid.Empty, matchGuid = Guid.Empty;
			string matchName = string.Empty;
            string answer = string.Empty;
            int int32ParamValue = 0;
            int position = 0;
            int readCardSetSize;
            ScoponeCard scoponeCard = null;

			// This local shadows the matchStatus field; in the switch below only case 1005 writes
			// it.
			MatchStatus matchStatus = MatchStatus.ArbitrationRequired;
            
            // Event arguments for all events
			CardEventArgs ce = null;
			CardStackEventArgs cse = null;
			CardSetEventArgs cSetEArgs = null;
			PlayerEventArgs playerArgs = null;
			MatchEventArgs matchArgs = null;
			SetEventArgs setArgs = null;		
			PollEventArgs ve = null;

			// generic Player
			IPlayer player = null;
            int pollId = -1;

			// Dispatches on the numeric event code. Each case parses its fields with
			// GameProtocolMessageInterpreter, updates the local mirror (seat arrays, card counts,
			// card sets, score tables) and then raises the matching event, so handlers see the
			// state already updated. Codes that are not listed fall through with no effect.
			int messageCode = eventMessage.Code;
			switch(messageCode)
			{					
				#region 1002 - Player status changed
				case 1002:
				{
					// The parsed int is cast to PlayerPersonalStatus and applied to the player;
					// the lookup result is used without a null check, so the player must be known
					// to PlayersDirectory.
					GameProtocolMessageInterpreter.ParseEventMessagePlayerChangedStatus(eventMessage, out playerID, out int32ParamValue);
                
					PlayerPersonalStatus personalStatus = PlayerPersonalStatus.Online;
					personalStatus = (PlayerPersonalStatus)int32ParamValue;

					player = this.GetPlayerById(playerID);
					player.ChangeStatus(personalStatus);

					// Create event arguments object
					playerArgs = new PlayerEventArgs(playerID, player.Username);
					this.OnPlayerChangedStatus(playerArgs);
					return;
				}
				#endregion

				#region 1015 - Player position set
				case 1015:
				{
					// After seating the player, the counters recorded for that seat are copied
					// onto the player object, so someone who takes over a seat mid-set shows that
					// seat's card count and pozzetto state. numOfPlayers is incremented on every
					// such event, with no check for a seat the player already held.
					GameProtocolMessageInterpreter.ParseEventMessagePlayerPositionSet(eventMessage, out playerID, out position);

					OnTablePosition positionOnTable = OnTablePosition.None;
					positionOnTable = (OnTablePosition)position;

					player = this.GetPlayerById(playerID);
					player.SetPosition(positionOnTable);

                    this.SetPlayerInMatch((ClientPlayer)player, positionOnTable);
                    ((ClientPlayer)player).NumberOfCards = this.playersNumberOfCards[(int)positionOnTable];
                    ((ClientPlayer)player).HasPozzetto = this.playersPozzettoTaken[(int)positionOnTable];
                    numOfPlayers++;

                    // Create event arguments object
					playerArgs = new PlayerEventArgs(playerID, player.Username);
					this.OnPlayerSetPosition(playerArgs);

					break;
				}
				#endregion

				#region 1010 - Card stack shuffled
				// Shuffle and cut events change no local state; they only forward the acting
				// player's id, with an empty name, to the handlers.
				case 1010:
				{
					GameProtocolMessageInterpreter.ParseEventMessageCardStackShuffled(eventMessage, out playerID);

					cse = new CardStackEventArgs(playerID, string.Empty);
					this.OnCardStackShuffled(cse);
                    break;
				}
				#endregion

				#region 1011 - Card stack cutted
                case 1011:
                {
                    GameProtocolMessageInterpreter.ParseEventMessageCardStackCutted(eventMessage, out playerID);

                    cse = new CardStackEventArgs(playerID, string.Empty);
                    this.OnCardStackCutted(cse);
                    break;
                }
				#endregion

				#region 1012 - All cards distributed to each client player
                case 1012:
                {
                    // Every non-observer in the refreshed list receives the same dealt count, on
                    // both the player object and the seat array. GetPlayers also rebuilds the
                    // players id list from the session's users as a side effect.
                    GameProtocolMessageInterpreter.ParseEventMessageCardsDistributed(eventMessage, out playerID, out readCardSetSize);
                    PlayersCollection players = this.GetPlayers();
                    foreach (ClientPlayer p in players)
                    {
                        if (!p.IsObserver)
                        {
                            p.NumberOfCards = readCardSetSize;
                            this.playersNumberOfCards[(int)p.TablePosition] = readCardSetSize;
                        }
                    }
                    cse = new CardStackEventArgs(playerID, string.Empty);
                    this.OnCardStackDistributed(cse);
					break;
				}
				#endregion

				#region 1009 - Discard card set taken
                case 1009:
                {
                    GameProtocolMessageInterpreter.ParseEventMessageDiscardSetTaken(eventMessage, out playerID);
                    player = this.GetPlayerById(playerID);
                    // Clearing the list in place keeps the same discard set object, so references
                    // held by the display see the empty set.
                    DiscardCardSet.ListOfPlayingCards.Clear();
                    cSetEArgs = new CardSetEventArgs(playerID, player.Username);
                    this.OnDiscardSetTaken(cSetEArgs);
                
					break;
				}
				#endregion

				#region 1013 - Pozzetti maked
                case 1013:
                {
                    // Only the acting player's id goes into the event args; the parsed int is not
                    // passed on.
                    GameProtocolMessageInterpreter.ParseEventMessagePozzettiMaked(eventMessage, out playerID, out int32ParamValue);
                    cse = new CardStackEventArgs(playerID, string.Empty);
                    this.OnPozzettiMaked(cse);
                   
					break;
				}
				#endregion

				#region 1022 - Player taken pozzetto
                case 1022:
                {
                    GameProtocolMessageInterpreter.ParseEventMessagePozzettoTaken(eventMessage, out playerID);
                    player = this.GetPlayerById(playerID);
                    // The seat's card count grows by the pozzetto constant for the match type, the
                    // seat flag is set, and the team flag for Nord/Sud or Est/Ovest is raised;
                    // firstPozzettoTaken and secondPozzettoTaken are left as they are.
                    if (MatchType != MatchType.ThreePlayer)
                    {
                        ((ClientPlayer)player).NumberOfCards += POZZETTO_TWO_FOUR_PLAYER;
                        playersNumberOfCards[(int)player.TablePosition] += POZZETTO_TWO_FOUR_PLAYER;
                    }
                    else
                    {
                        ((ClientPlayer)player).NumberOfCards += POZZETTO_THREE_PLAYER;
                        playersNumberOfCards[(int)player.TablePosition] += POZZETTO_THREE_PLAYER;

                    }
                    playersPozzettoTaken[(int)player.TablePosition] = true;

                    if (player.TablePosition == OnTablePosition.Nord || player.TablePosition == OnTablePosition.Sud)
                    {
                        this.nordSudPozzettoTaken = true;
                    }
                    if (player.TablePosition == OnTablePosition.Est || player.TablePosition == OnTablePosition.Ovest)
                    {
                        this.estOvestPozzettoTaken = true;
                    }
                    cSetEArgs = new CardSetEventArgs(playerID, player.Username);
                    this.OnPozzettoTaken(cSetEArgs);
                    
					break;
				}
				#endregion

				#region 1007 - Card taken from stack
                case 1007:
                {
                    GameProtocolMessageInterpreter.ParseEventMessageCardTakenFromStack(eventMessage, out playerID);

                    // One card leaves the stack and joins the taker's count on both the player
                    // object and the seat array; a stack of 10 becomes 9 and a hand of 3 becomes
                    // 4.
                    this.playingCardStackNumber--;
                    player = this.GetPlayerById(playerID);
                    ((ClientPlayer)player).NumberOfCards += 1;
                    playersNumberOfCards[(int)player.TablePosition]++;
                    cse = new CardStackEventArgs(playerID, player.Username);
                    this.OnCardTakenFromStack(cse);
                    
					break;
				}
				#endregion

				#region 1008 - Card discarded
                case 1008:
                {
                    GameProtocolMessageInterpreter.ParseEventMessageScoponeCardDiscarded(eventMessage, out playerID, out scoponeCard);
                    logger.Warn("---------------->Card DIscard:" + eventMessage.Body);
                    // The discard card has been taken by a player, so add it to the discard cardset and then send event
                    this.discardCardSet.AddCard(scoponeCard);

                    // The card was added to the discard set before this check, so it lands there
                    // even when the sender is empty or unknown. A known sender loses one card in
                    // both counts, the card leaves their hand and CanDiscard becomes false; an
                    // unknown non-empty sender raises no event, while an empty sender raises one
                    // whose username is a single space.
                    if (playerID != Guid.Empty)
                    {
                        player = this.GetPlayerById(playerID);

                        if (player != null)
                        {
                            ((ClientPlayer)player).NumberOfCards -= 1;
                            playersNumberOfCards[(int)player.TablePosition]--;

                            // Discard the card from the player's collection
                            player.DiscardCard(scoponeCard);
                            ((ClientPlayer)player).CanDiscard = false;

                            // Create Argument Event
                            ce = new CardEventArgs(playerID, player.Username, scoponeCard);
                            this.OnCardDiscarded(ce);
                        }
                    }
                    else
                    {
                        // Create Argument Event
                        ce = new CardEventArgs(playerID, " ", scoponeCard);
                        this.OnCardDiscarded(ce);
                    }
          
					break;
				}

				#endregion

				#region 1017 - Player ready to play
                case 1017:
                {
                    // Only the player's match status changes; the event args carry the id and
                    // username.
                    GameProtocolMessageInterpreter.ParseEventMessagePlayerReadyToPlay(eventMessage, out playerID);
                    player = this.GetPlayerById(playerID);
                    player.ChangeMatchStatus(PlayerMatchStatus.ReadyToPlay);

                    playerArgs = new PlayerEventArgs(playerID, player.Username);
                    this.OnPlayerReadyToPlay(playerArgs);
                   
					break;
				}
				#endregion

				#region 1018 - Player observing match
                case 1018:
                {
                    // Observers are counted here; OnPlayerLeavedMatch lowers the counter again
                    // when an observer leaves.
                    GameProtocolMessageInterpreter.ParseEventMessagePlayerObservingMatch(eventMessage, out playerID);
                    player = this.GetPlayerById(playerID);
                    player.ChangeMatchStatus(PlayerMatchStatus.IsObserving);

                    this.numOfObservers++;

                    playerArgs = new PlayerEventArgs(playerID, player.Username, player.IsAdmin, player.IsHiddenObserver);
                    this.OnPlayerObservingMatch(playerArgs);

					break;
				}
				#endregion

				#region 1003 - Match started
                case 1003:
                {
                    // matchGuid and matchName are still the unset locals declared at the top of
                    // the method, so the started event carries those together with the local
                    // MatchType and MatchSetType.
                    this.MatchStatus = MatchStatus.Started;
                    matchArgs = new MatchEventArgs(matchGuid, matchName, this.MatchType, MatchSetType);
                    this.OnMatchStarted(matchArgs);
                    break;
                
				}
				#endregion

				#region 1004 - Match completed
                case 1004:
                {
                    // The final score tables are parsed straight into both fields, replacing the
                    // table objects before the status becomes Completed and the event fires.
                    GameProtocolMessageInterpreter.ParseEventMessageScoponeMatchFinished(eventMessage, out nordSudScoreTable, out estOvestScoreTable);
                    this.MatchStatus = MatchStatus.Completed;
                    matchArgs = new MatchEventArgs(matchGuid, matchName);
                    this.OnMatchCompleted(matchArgs);
               
					break;
				}
				#endregion

				#region 1005 - Match Aborted
                case 1005:
                {
                    GameProtocolMessageInterpreter.ParseEventMessageMatchSuspended(eventMessage, out matchStatus);
               
					break;
				}
				#endregion

				#region 1019 - Set started
                case 1019:
                {
                    // RecreateMatchStructures(false, true) keeps the players' hands but replaces
                    // the discard and team table sets, resets the pozzetto flags and recomputes
                    // the stack count before SetStarted is raised.
                    GameProtocolMessageInterpreter.ParseEventMessageSetStarted(eventMessage, out int32ParamValue);
                    this.currentSet = int32ParamValue;
                    this.RecreateMatchStructures(false, true);

                    setArgs = new SetEventArgs(this.MatchId, this.MatchName, this.MatchSetType, this.CurrentSet);
                    this.OnSetStarted(setArgs);

                    this.currentSetStarted = true;
                
                    break;
				}
				#endregion

				#region 1020 - Set completed
                case 1020:
                {
                    // The flags are reversed here: hands are cleared while the table sets stay, so
                    // the cards laid down during the set remain visible after it ends.
                    GameProtocolMessageInterpreter.ParseEventMessageScoponeSetCompleted(eventMessage, out nordSudScoreTable, out estOvestScoreTable);
                    this.RecreateMatchStructures(true, false);

                    setArgs = new SetEventArgs(this.MatchId, this.MatchName, this.MatchSetType, this.CurrentSet);
                    this.OnSetSetCompleted(setArgs);

                    this.currentSetStarted = false;
                    break;
                }
				#endregion

				#region 1016 - Player turned for
				case 1016:
				{
					// The current in-turn player, found by PlayerInTurn, is demoted to IsPlaying
					// before the new one is promoted; without this step PlayerInTurn, which
					// returns the first match in seat order, could keep returning the previous
					// player.
					GameProtocolMessageInterpreter.ParseEventMessagePlayerTurnedFor(eventMessage, out playerID);
					
					if(PlayerInTurn != null)
						PlayerInTurn.ChangeMatchStatus(PlayerMatchStatus.IsPlaying);

					player = this.GetPlayerById(playerID);
					player.ChangeMatchStatus(PlayerMatchStatus.IsPlayingInTurn);
					this.currentPlayerPosition = player.TablePosition;

					// Create event arguments object
					playerArgs = new PlayerEventArgs(playerID, player.Username);
					this.OnPlayerTurnedFor(playerArgs);
					break;
				}
				#endregion

				#region 1026 - Poll completed
				case 1026:
				{
					// Known poll ids are paired with a fixed user-facing message; id 3 also marks
					// the match Completed, and any other id gets an empty message. PollCompleted
					// fires in every case.
					GameProtocolMessageInterpreter.ParseEventMessagePollCompleted(eventMessage, out pollId);						
					ve = null;

                    switch (pollId)
                    {
                        case 1:
                            ve = new PollEventArgs(pollId, "Si è deciso di consentire il subentro di un altro giocatore.");
                            break;
                        case 2:
                            ve = new PollEventArgs(pollId, "Si è deciso di attendere ancora il subentro di un altro giocatore.");
                            break;
                        case 0:
                            ve = new PollEventArgs(pollId, "Si è deciso di attendere ancora il giocatore che ha abbandonato il tavolo.");
                            break;
                        case 3:
                            this.MatchStatus = MatchStatus.Completed;
                            ve = new PollEventArgs(pollId, "Si è deciso di chiudere anticipatamente la partita. E' possibile chiudere il tavolo.");
                            break;
                        case 5:
                            ve = new PollEventArgs(pollId, "Si è deciso di rifiutare l'abbandono anticipato.");
                            break;
                        case 7:
                            ve = new PollEventArgs(pollId, "Si è deciso di rifiutare la sospensione della partita.");
                            break;
                        case 9:
                            ve = new PollEventArgs(pollId, "Si è deciso di rifiutare l'abbandono anticipato per motivi tecnici.");
                            break;
                        default:
                            ve = new PollEventArgs(pollId, string.Empty);
                            break;
                    }

					this.OnPollCompleted(ve);
					break;
				}
				#endregion

				#region 1027 - Abandon request allowed
				case 1027:
				{
					// The id is recorded as allowed to exit even when the player is not found. The
					// poll-completed notice is raised only for a known player and carries the
					// pollId local, still -1 because nothing in this case parses a poll id.
					GameProtocolMessageInterpreter.ParseEventMessageAbandonRequestAllowed(eventMessage, out playerID);
                    player = this.GetPlayerById(playerID);
                    this.playersAllowedToAbandon.Add(playerID);

                    if (player != null)
                    {
                        ve = new PollEventArgs(pollId, "Si è deciso di consentire l'abbandono anticipato di " + player.Username);
                        this.OnPollCompleted(ve);
                        break;
                    }

                    break;
				}
				#endregion

				#region 2040 - Technical abandon request allowed
				case 2040:
				{
					// Handled like 1027 but with the technical-abandon message; IsAllowedToExit
					// treats both kinds of grant alike.
					GameProtocolMessageInterpreter.ParseEventMessageTechnicalAbandonRequestAllowed(eventMessage, out playerID);
                    player = this.GetPlayerById(playerID);
                    this.playersAllowedToAbandon.Add(playerID);

                    if (player != null)
                    {
                        ve = new PollEventArgs(pollId, "Si è deciso di acconsetire l'abbandono per motivi tecnici di " + player.Username + ". Il giocatore non verrà penalizzato.");
                        this.OnPollCompleted(ve);
                        break;
                    }

                    break;
				}
				#endregion

				#region 1028 - Match suspended
				case 1028:
				{
					// A suspension is recorded locally with the Completed status, so IsCompleted
					// returns true afterwards and HasStarted returns false.
					this.MatchStatus = MatchStatus.Completed;
					matchArgs = new MatchEventArgs(matchGuid, matchName);
					this.OnMatchSuspended(matchArgs);
					break;
				}
				#endregion
                #region 1031 - Generic Black List Denied
                case 1031:
                {
                    Guid denyBlackUserId = Guid.Empty;
                    // Both values are pulled from the body with case-insensitive regexes, so the
                    // closing tag matches whatever its case. The greedy .+ extends to the last
                    // closing tag on the same line, and a captured value that is not a valid Guid
                    // makes the Guid constructor throw.
                    Regex grx = new Regex("<matchguid>(?<MatchGuid>.+)</matchGuid>", RegexOptions.Compiled | RegexOptions.IgnoreCase);
                    Regex prx = new Regex("<position>(?<Position>.+)</position>", RegexOptions.Compiled | RegexOptions.IgnoreCase);
                    Match mat = grx.Match(eventMessage.Body);
                    if (mat.Success)
                    {
                        denyBlackUserId = new Guid(mat.Groups["MatchGuid"].Value);
                    }
                    string pos = "";
                    mat = prx.Match(eventMessage.Body);
                    if (mat.Success)
                    {
                        pos = mat.Groups["Position"].Value;
                    }
                    // Seat digits map 1 to Est, 2 to Sud, 3 to Ovest and 4 to Nord; a missing or
                    // other value gives None. The result only travels out through TurnLastRound;
                    // no seat state changes here.
                    switch (pos)
                    {
                        case "1":
                            position = (int)OnTablePosition.Est;
                            break;
                        case "2":
                            position = (int)OnTablePosition.Sud;
                            break;
                        case "3":
                            position = (int)OnTablePosition.Ovest;
                            break;
                        case "4":
                            position = (int)OnTablePosition.Nord;
                            break;
                        default:
                            position = (int)OnTablePosition.None;
                            break;
                    }
                    LeavedMatchEventArgs tevent = new LeavedMatchEventArgs();
                    tevent.MatchGuid = denyBlackUserId;
                    tevent.Position = position;
                    this.OnTurnLastRound(tevent);
                    break;
                }
                #endregion


                #region 1032 - BlackListDenied
                case 1032:
                {
                    // The raw body becomes the chat text of the BlackListDenied args, with an
                    // empty third argument.
                    String msg = eventMessage.Body;
                    this.OnBlackListDenied(new ChatMessageEventArgs(new Guid(), msg, ""));
                    break;
                }
                #endregion
            }
		}
		
		/// <summary>
		/// Handles only code 2033: the poll's offered responses, keyed by response value, are
		/// copied into the event args before PollRequested fires. Any other command code is
		/// ignored.
		/// </summary>
		protected override void ProcessCommandMessage(IMessage commandMessage)
		{
            Guid matchGuid = Guid.Empty;
			string matchName = string.Empty;
            PollEventArgs pollEventArgs = null;


            //Responses allowed for communication:
            //key = value of response associated to the response, may be -1 if no response is allowed
            //value = string to be displayed in formupo
            SortedList<int, string> responses;

			int messageCode = commandMessage.Code;
			switch(messageCode)
			{
				#region 2033 - Poll request
				case 2033:
					GameProtocolMessageInterpreter.ParseCommandMessagePollRequest(commandMessage, out matchName, out responses);
					pollEventArgs = new PollEventArgs(matchName);
					
                    foreach (KeyValuePair<int, string> item in responses)
                    {
                        pollEventArgs.AllowedResponses.Add(item.Key, item.Value);
                    }

                    OnPollRequested(pollEventArgs);
				    break;
				#endregion
			}
		}

		protected override void ProcessDocumentMessage(IMessage documentMessage)
		{
            Guid senderId = Guid.Empty;
            string senderName = string.Empty;
            ScoponeCardSet scCSet = null;

            CardSetEventArgs cardSetEvArgs;
            IPlayer player = null;
            
            bool askAllowed = false;
            bool abandon = false;
            bool suspension = false;
            int position;

			// Handles server replies carried as document messages. The three request replies
			// become allowed or refused events according to their parsed flag, 2035 is accepted
			// without action, 3008 carries chat and 3004 a team's laid-down card set; other codes
			// are ignored.
			int messageCode = documentMessage.Code;
			switch(messageCode)
			{
				#region 2034 - Abandon request
				case 2034:
                    GameProtocolMessageInterpreter.ParseResponseMessageAbandonRequest(documentMessage, out askAllowed);
                    if (askAllowed)
                    {
                        this.OnAbandonRequestAllowed();
                    }
                    else
                    {
                        this.OnAbandonRequestRefused();
                    }
                    break;                    
                #endregion

                #region 2039 - Technical Abandon request
				case 2039:
                    GameProtocolMessageInterpreter.ParseResponseMessageTechnicalAbandonRequest(documentMessage, out askAllowed);
					if(askAllowed)
					{
						this.OnTechnicalAbandonRequestAllowed();
					}
					else
					{
						this.OnTechnicalAbandonRequestRefused();
					}
					break;
				#endregion

                #region 2036 - Suspension request
				case 2036:
                    // The suspension reply is parsed into the abandon local, and that value alone
                    // picks SuspensionRequestAllowed or SuspensionRequestRefused.
                    GameProtocolMessageInterpreter.ParseResponseMessageSuspensionRequest(documentMessage, out abandon);
                    if (abandon)
                    {
                        this.OnSuspensionRequestAllowed();
                    }
                    else
                    {
                        this.OnSuspensionRequestRefused();
                    }
                    break;
                #endregion

                #region 2035
				case 2035:
					break;
				#endregion
                #region 3008 - ChatMessage
                case 3008:
                    player = this.GetPlayerById(documentMessage.SenderId);
                    // A sender unknown to PlayersDirectory is reported with an empty name.
                    ChatMessageEventArgs mex = new ChatMessageEventArgs(documentMessage.SenderId, player != null ? player.Username : String.Empty, documentMessage.Body);
                    this.OnChatMessageReceived(mex);
                    break;
                #endregion

                #region 3004 - Cardset pulled down of a player
                case 3004:
                    GameProtocolMessageInterpreter.ParseResponseMessageScoponeCardSetPulledDown(documentMessage, out senderId, out scCSet);
                    player = (ClientPlayer)this.GetPlayerById(senderId);

                    // The sender's seat decides which team set is replaced: Nord or Sud replaces
                    // nsCardSetOnTable, Est or Ovest replaces eoCardSetOnTable, and any other
                    // position changes neither, though the event still fires with the parsed set.
                    if(player.TablePosition == OnTablePosition.Nord || player.TablePosition == OnTablePosition.Sud)
					{
						this.nsCardSetOnTable = scCSet;
					}
					else if(player.TablePosition == OnTablePosition.Est || player.TablePosition == OnTablePosition.Ovest)
					{
						this.eoCardSetOnTable = scCSet;
					}

					cardSetEvArgs = new CardSetEventArgs(senderId, player.Username, scCSet);
					this.OnCardSetPulledDown(cardSetEvArgs);
					break;
				#endregion
			}
		}

		#endregion

		#region ICardGame Connection methods

		/// <summary>
		/// 
		/// </summary>
		/// <param name="playerId"></param>
		/// <param name="username"></param>
		public override void JoinMatch(Guid playerId, string username)
		{
			// Joining and leaving go straight to the session; players and the counters change only
			// when the resulting UserJoinedSession or UserLeavedSession notification reaches the
			// handlers attached in Initialize.
			ISession session = (ISession)this.session;
			session.JoinSession(playerId, username);
            
		}

		/// <summary>
		/// 
		/// </summary>
		/// <param name="playerId"></param>
		public override void LeaveMatch(Guid playerId)
		{
			ISession session = (ISession)this.session;
			session.LeaveSession(playerId);
		}
		#endregion

		#region ICardGame Commands

		/// <summary>
		/// 
		/// </summary>
		/// <param name="playerId"></param>
		public override void Shuffle(Guid playerId)
		{
			// The command methods from here on build a message with messageFactory and send it
			// without waiting for a reply, so local state changes only when the server's event
			// comes back through ProcessEventMessage. The GetPlayerById result is discarded.
			GetPlayerById(playerId);

			IMessage commandMessage = this.messageFactory.CreateCommandMessageShuffling(playerId); 

			session.SendMessage(commandMessage);
		}

        /// <summary>
        /// Returns null; the method only sends the cut command and reads nothing back.
        /// </summary>
        public override ScoponeCard[] CutCardStack(Guid playerId)
        {
			GetPlayerById(playerId);

			IMessage commandMessage = this.messageFactory.CreateCommandMessageCutCardStack(playerId);

			session.SendMessage(commandMessage);

            ScoponeCard[] scCardSet = null;

			return scCardSet;
        }

		/// <summary>
		/// 
		/// </summary>
		/// <param name="playerId"></param>
		/// <param name="numOfCardsToDistribute"></param>
		public override void DistributesCards(Guid playerId, int numOfCardsToDistribute)
		{
			GetPlayerById(playerId);

			IMessage commandMessage = this.messageFactory.CreateCommandMessageDistributeCards(playerId);

			session.SendMessage(commandMessage);
		}

		/// <summary>
		/// 
		/// </summary>
		/// <param name="playerId"></param>
		public override void CreatesPozzetti(Guid playerId)
		{
			GetPlayerById(playerId);

			IMessage commandMessage = this.messageFactory.CreateCommandMessageMakePozzetti(playerId);

			session.SendMessage(commandMessage);
		}

		/// <summary>
		/// 
		/// </summary>
		/// <param name="playerId"></param>
		public override Card TakeACardFromStack(Guid playerId)
		{
			// Returns null; this method sends the command and does not wait for a reply.
			Card card = null;

			string message = string.Empty;
			GetPlayerById(playerId);

			IMessage commandMessage = this.messageFactory.CreateCommandMessageTakeCardFromStack(playerId);

			session.SendMessage(commandMessage);

			return card;
		}

		/// <summary>
		/// 
		/// </summary>
		/// <param name="playerId"></param>
		/// <param name="card"></param>
		public override ScoponeCard DiscardCard(Guid playerId, ScoponeCard card)
		{
			// Returns null after sending; the discard shows up locally only through the 1008
			// handler.
			ScoponeCard cardDiscarded = null;
			Guid matchGuid = Guid.Empty;
			string matchName = string.Empty;

			// Command Logic: Player is in turn and wants to discard a card
			GetPlayerById(playerId);

			IMessage commandMessage = this.messageFactory.CreateCommandMessageScoponeDiscardCard(playerId, card);

			session.SendMessage(commandMessage);


			return cardDiscarded;
		}

		/// <summary>
		/// 
		/// </summary>
		/// <param name="playerId"></param>
		public override void TakeDiscardCardSet(Guid playerId)
		{
			GetPlayerById(playerId);

			IMessage commandMessage = this.messageFactory.CreateCommandMessageTakeDiscardSet(playerId);

			session.SendMessage(commandMessage);
		}

		/// <summary>
		/// 
		/// </summary>
		/// <param name="playerId"></param>
		public override void TakePozzetto(Guid playerId)
		{
			// Unlike the other commands this one may block. When the player has no pozzetto yet
			// and the first or the second flag is still false, it waits on
			// ReceiveMessageByCorrelationId for the reply to this very command, parses the card
			// set, gives it to the player and marks the seat flag; both branches perform the same
			// steps.
			IPlayer player = this.GetPlayerById(playerId);

			IMessage commandMessage = this.messageFactory.CreateCommandMessageTakePozzetto(playerId);

			session.SendMessage(commandMessage);

			

			if(!player.HasPozzetto)
			{
				if(!this.FirstPozzettoTaken)
				{
					IMessage replyCommandMessage;

					// Blocks until has received a reply for the command message
					replyCommandMessage = session.ReceiveMessageByCorrelationId(commandMessage.MessageId);
					
					// Get single card set
					Ixlarix.GameManagement.Types.CardSet cardSet = null;
					GameProtocolMessageInterpreter.ParseCommandMessageTakePozzetto(replyCommandMessage, out cardSet);
					
					player.TakePozzetto(cardSet);
					this.playersPozzettoTaken[(int)player.TablePosition] = true;
				}
				else if(!this.SecondPozzettoTaken)
				{
					IMessage replyCommandMessage;

					// Blocks until has received a reply for the command message
					replyCommandMessage = session.ReceiveMessageByCorrelationId(commandMessage.MessageId);
					
					// Get single card set
					Ixlarix.GameManagement.Types.CardSet cardSet = null;
					GameProtocolMessageInterpreter.ParseCommandMessageTakePozzetto(replyCommandMessage, out cardSet);
					
					player.TakePozzetto(cardSet);
                    this.playersPozzettoTaken[(int)player.TablePosition] = true;
				}
			}
		}

		/// <summary>
		/// 
		/// </summary>
		/// <param name="playerId"></param>
		public override void TurnFor(Guid playerId)
		{
			// Besides sending the command, updates the player object at once through its own
			// TurnFor, without waiting for any reply.
			IPlayer player = this.GetPlayerById(playerId);

			IMessage commandMessage = this.messageFactory.CreateCommandMessageTurnFor(playerId);

			session.SendMessage(commandMessage);

			player.TurnFor();
		}
		#endregion

		#region IGame Commands

		/// <summary>
		/// 
		/// </summary>
		/// <param name="playerId"></param>
		public override void ReadyToPlay(Guid playerId)
		{
			GetPlayerById(playerId);
            IMessage commandMessage = this.messageFactory.CreateCommandMessageReadyToPlay(playerId);

			session.SendMessage(commandMessage);
		}

		/// <summary>
		/// 
		/// </summary>
		/// <param name="playerId"></param>
		/// <param name="status"></param>
		public override void ChangeStatus(Guid playerId, Ixlarix.GameManagement.Types.PlayerPersonalStatus status)
		{
			GetPlayerById(playerId);

            // The enum goes out as its integer value; event 1002 casts the same kind of integer
            // back to PlayerPersonalStatus.
            IMessage commandMessage = this.messageFactory.CreateCommandMessagePlayerChangeStatus(playerId, Convert.ToInt32(status));

			session.SendMessage(commandMessage);
		}

		/// <summary>
		/// 
		/// </summary>
		/// <param name="playerId"></param>
		public override void ObserveMatch(Guid playerId)
		{
			GetPlayerById(playerId);

            IMessage commandMessage = this.messageFactory.CreateCommandMessagePlayerObserveMatch(playerId);

            session.SendMessage(commandMessage);
		}

		/// <summary>
		/// 
		/// </summary>
		/// <param name="playerId"></param>
		/// <param name="position"></param>
		public override void SetPlayerPosition(Guid playerId, OnTablePosition position)
		{
			GetPlayerById(playerId);

            // This overload does not seat the player locally; that happens in the 1015 handler, in
            // UpdateMatch or in the blocking overload below.
            IMessage commandMessage = this.messageFactory.CreateCommandMessageSetMatchPosition(playerId, Convert.ToInt32(position));

			session.SendMessage(commandMessage);
		}
        /// <summary>
        /// Blocking form: waits for the correlated reply and reads its body as the integer value of
        /// MatchSetPositionResult.
        /// </summary>
        public void SetPlayerPosition(Guid playerId, OnTablePosition position, out MatchSetPositionResult result)
        {
            IPlayer player = this.GetPlayerById(playerId);

            IMessage commandMessage = this.messageFactory.CreateCommandMessageSetMatchPosition(playerId, Convert.ToInt32(position));
            session.SendMessage(commandMessage);

            IMessage replyCommandMessage = session.ReceiveMessageByCorrelationId(commandMessage.MessageId);

            try
            {
                // Any conversion failure, such as a non-numeric body, is reported as Occupato; a
                // number outside the enum's defined values is cast unchanged. Only Libero seats
                // the player locally through SetPlayerInMatch.
                result = (MatchSetPositionResult)Convert.ToInt32(replyCommandMessage.Body);
            }
            catch
            {
                result = MatchSetPositionResult.Occupato;
            }

            if (result == MatchSetPositionResult.Libero)
            {
                // Player can take the requested position
                this.SetPlayerInMatch(player, position);
            }

        }

        public void SendResponseToPoll(int responseCode)
        {
            // Sent as a document message rather than a command, and no reply is awaited.
            IMessage documentMessage = this.messageFactory.CreateDocumentMessageResponseToPoll(responseCode);
            session.SendMessage(documentMessage);
        }

        public void RequestToAbandon(Guid playerId)
        {
            // No reply is awaited here; the server's answers are handled in ProcessDocumentMessage
            // as codes 2034 and 2039, which raise the allowed or refused events.
            IMessage commandMessage = this.messageFactory.CreateCommandMessageAbandonRequest(playerId);
            session.SendMessage(commandMessage);
        }
        public void RequestTechnicalAbandon(Guid playerId)
		{
			IMessage commandMessage = this.messageFactory.CreateCommandMessageTechnicalAbandonRequest(playerId);
			session.SendMessage(commandMessage);
		}

		/// <summary>
		/// 
		/// </summary>
		/// <param name="playerId"></param>
		public void NoReasonAbandon(Guid playerId)
		{
			IMessage commandMessage = this.messageFactory.CreateCommandMessageNoReasonAbandon(playerId);
			session.SendMessage(commandMessage);
		}

		/// <summary>
		/// 
		/// </summary>
		/// <param name="playerId"></param>
		public void RequestToSuspend(Guid playerId)
		{
			// The answer arrives as document code 2036, which raises SuspensionRequestAllowed or
			// SuspensionRequestRefused.
			IMessage commandMessage = this.messageFactory.CreateCommandMessageSuspensionRequest(playerId);
			session.SendMessage(commandMessage);
		}

		// Private utility method setting the given player on the given position
        private void SetPlayerInMatch(IPlayer player, OnTablePosition position)
        {
            // Marks the seat occupied first, then stores the player in the matching seat field and
            // sets its position; a position outside the four seats only flips its slot in
            // leavedUsers. A previous occupant of the seat is overwritten without any
            // notification.
            this.leavedUsers[(int)position] = false;
            switch (position)
            {
                case OnTablePosition.Nord:
                    this.NordPlayer = (ClientPlayer)player;
                    this.NordPlayer.SetPosition(position);
                    break;
                case OnTablePosition.Ovest:
                    this.OvestPlayer = (ClientPlayer)player;
                    this.OvestPlayer.SetPosition(position);
                    break;
                case OnTablePosition.Sud:
                    this.SudPlayer = (ClientPlayer)player;
                    this.SudPlayer.SetPosition(position);
                    break;
                case OnTablePosition.Est:
                    this.EstPlayer = (ClientPlayer)player;
                    this.EstPlayer.SetPosition(position);
                    break;
            }
        }
        /// <summary>
        /// Resets per-set state: the four pozzetto flags, the stack count, optionally the three
        /// table sets, and for each seated player optionally the hand, then status NotSet and no
        /// pozzetto. The per-seat card counts in playersNumberOfCards are left untouched.
        /// </summary>
        void RecreateMatchStructures(bool clearPlayerCards, bool clearCardsetOnTable)
        {
					#region Default Init
					firstPozzettoTaken = false;
					secondPozzettoTaken = false;
					nordSudPozzettoTaken = false;
					estOvestPozzettoTaken = false;
					#endregion
            // refresh the PlayingCardsStack's card number available
            if (MatchType == MatchType.ThreePlayer)
            {
                // For a MatchType whose integer value is m, with both pozzetto constants at 0 this
                // gives 40 - (10m + 1); if m were 3 the result would be 40 - 31 = 9.
                playingCardStackNumber = CARDSTACK_NUMBER - ((int)MatchType * NUMBER_OF_CARDS + POZZETTO_TWO_FOUR_PLAYER + POZZETTO_THREE_PLAYER + 1);
            }
            else
            {
                // Here the count is 40 - (10m + 0) with the constant at 0: m = 4 gives 0 and m = 2
                // gives 20.
                playingCardStackNumber = CARDSTACK_NUMBER - ((int)MatchType * NUMBER_OF_CARDS + POZZETTO_TWO_FOUR_PLAYER * 2);
            }

            // Clear each player personal collection of cards
            // Clear the two-handed discardcardset and reset the two pozzetti
            // Clear match starter and set Match status to wait for start
            if (clearCardsetOnTable)
            {
                // New objects rather than cleared lists, so a reference to an old set keeps its
                // old cards while this class moves on to the fresh ones.
                discardCardSet = new ScoponeCardSet();
                nsCardSetOnTable = new ScoponeCardSet();
                eoCardSetOnTable = new ScoponeCardSet();
            }
            // Each seat is handled only when a player is seated there; an empty seat keeps its
            // playersPozzettoTaken slot as it was.
            if (NordPlayer != null)
            {
                if (clearPlayerCards)
                {
                    NordPlayer.ScoponePlayingCardSet.ListOfPlayingCards.Clear();
                }
                NordPlayer.ChangeMatchStatus(PlayerMatchStatus.NotSet);
                NordPlayer.HasPozzetto = false;
                this.playersPozzettoTaken[(int)OnTablePosition.Nord] = false;
            }
            if (OvestPlayer != null)
            {
                if (clearPlayerCards)
                {
                    OvestPlayer.ScoponePlayingCardSet.ListOfPlayingCards.Clear();
                }
                OvestPlayer.ChangeMatchStatus(PlayerMatchStatus.NotSet);
                OvestPlayer.HasPozzetto = false;
                this.playersPozzettoTaken[(int)OnTablePosition.Ovest] = false;
            }
            if (SudPlayer != null)
            {
                if (clearPlayerCards)
                {
                    SudPlayer.ScoponePlayingCardSet.ListOfPlayingCards.Clear();
                }
                SudPlayer.ChangeMatchStatus(PlayerMatchStatus.NotSet);
                SudPlayer.HasPozzetto = false;
                this.playersPozzettoTaken[(int)OnTablePosition.Sud] = false;
            }
            if (EstPlayer != null)
            {
                if (clearPlayerCards)
                {
                    EstPlayer.ScoponePlayingCardSet.ListOfPlayingCards.Clear();
                }
                EstPlayer.ChangeMatchStatus(PlayerMatchStatus.NotSet);
                EstPlayer.HasPozzetto = false;
                this.playersPozzettoTaken[(int)OnTablePosition.Est] = false;
            }
        }

		/// <summary>
		/// Returns True if the match has started, False otherwise
		/// </summary>
		/// <returns>Match started flag</returns>
		public override bool HasStarted()
		{
			return (MatchStatus == MatchStatus.Started);
		}

		/// <summary>
		/// Returns True if the match has been cancelled/aborted, False otherwise
		/// </summary>
		/// <returns>Match aborted flag</returns>
		public override bool IsAborted()
		{
			return (MatchStatus == MatchStatus.Aborted);
		}

		/// <summary>
		/// Returns True if the match has been completed, False otherwise
		/// </summary>
		/// <returns>Match completed flag</returns>
		public override bool IsCompleted()
		{
			return (MatchStatus == MatchStatus.Completed);
		}

		/// <summary>
		/// Returns True if the match is suspended, False otherwise
		/// </summary>
		/// <returns>Match suspended flag</returns>
		public override bool IsSuspended()
		{
			return (MatchStatus == MatchStatus.Completed);
		}

		/// <summary>
		/// Saves the current model using Data Access Layer Business Objects
		/// </summary>
		public override void SaveMatchModel()
		{
			throw new Exception("The method or operation is not implemented.");
		}

		/// <summary>
		/// Retrieves the model using Data Access Layer Business Objects
		/// </summary>
		public override void RetrieveMatchModel()
		{
			throw new Exception("The method or operation is not implemented.");
		}
		
		/// <summary>
		/// 
		/// </summary>
		/// <param name="playerId"></param>
		/// <returns></returns>
		public override IPlayer GetPlayerById(Guid playerId)
		{
			// Resolves through the shared PlayersDirectory, not the local players list, so
			// membership in this match is not checked.
			return PlayersDirectory.GetPlayerById(playerId);
		}
		
		/// <summary>
		/// 
		/// </summary>
		/// <param name="username"></param>
		/// <returns></returns>
		public override Guid GetPlayerId(string username)
		{
			return PlayersDirectory.GetPlayerId(username);
		}
		
		/// <summary>
		/// 
		/// </summary>
		/// <returns></returns>
		public override PlayersCollection GetPlayers()
		{
            // Rebuilds players from the session's current users, dropping ids the session no
            // longer lists; numOfUsers is not recalculated. The resulting ids are then resolved
            // through PlayersDirectory.
            this.players.Clear();
            UserCollection users = this.session.GetUsers();
            foreach (IUser usr in users)
            {
                if (!(this.players.Contains(usr.UserId)))
                {
                    this.players.Add(usr.UserId);
                }
            }
			return PlayersDirectory.GetPlayers(this.players);
		}

		/// <summary>
		/// 
		/// </summary>
		/// <param name="playerId"></param>
		/// <returns></returns>
		public override bool IsPlayerInMatch(Guid playerId)
		{
			// Reads the local id list, which also holds observers, so true does not mean the user
			// has a seat.
			return this.players.Contains(playerId);
		}

		/// <summary>
		/// 
		/// </summary>
		public void UpdateMatch()
		{

			// Two blocking round trips: first the match details, then the id of the player who
			// starts the hand. Seat state is rebuilt from scratch before the scalar fields are
			// copied, and the tournament and timing fields are written directly by the parser's
			// out arguments.
			IMessage commandMessage = this.messageFactory.CreateCommandMessageUpdateMatch();
			session.SendMessage(commandMessage);

            IMessage replyCommandMessage = session.ReceiveMessageByCorrelationId(commandMessage.MessageId);

			MatchType matchType = MatchType.NotSpecified;
			MatchSetType matchSet = MatchSetType.NotSpecified;
			MatchStatus matchStatus = MatchStatus.Created;
			int numberOfSets = -1;
			int currentSet = -1;
			int numberOfPlayers = 0;
			int numberOfObservers = 0;
			bool allowObservers = true;
			SortedList<Guid, OnTablePosition> usersOnTable;

			GameProtocolMessageInterpreter.ParseResponseMessageGetMatchDetails(
                replyCommandMessage,
				out matchType,
				out matchSet,
				out matchStatus,
				out allowObservers,
				out numberOfSets,
				out currentSet,
				out numberOfPlayers,
				out numberOfObservers,
				out usersOnTable,
                out this.torneoID,
                out this.durataTurno,
                out this.timeLessFourCards,
                out this.timeLessTenCards,
                out this.timeMoreTenCards);
            // All seats are emptied and every slot marked free, so a seat missing from
            // usersOnTable ends up empty instead of keeping its previous occupant.
            this.NordPlayer = null;
            this.EstPlayer = null;
            this.SudPlayer = null;
            this.OvestPlayer = null;
            for (int i = 0; i < 5; i++)
            {
                this.leavedUsers[i] = true;
            }
            IPlayer player;
            foreach (KeyValuePair<Guid, OnTablePosition> user in usersOnTable)
            {
                player = null; ;
                // Both branches end in a PlayersDirectory lookup; ids the directory cannot resolve
                // are skipped without a log entry.
                if (this.players.Contains(user.Key))
                {
                    player = (ClientPlayer)this.GetPlayerById(user.Key);
                }
                else
                {
                    player = (ClientPlayer)PlayersDirectory.GetPlayerById(user.Key);
                }
                if (player != null)
                {
                    this.SetPlayerInMatch((ClientPlayer)player, user.Value);
                }
            }
            commandMessage = this.messageFactory.CreateCommandMessageGetPlayerStartHandID();
            session.SendMessage(commandMessage);

            replyCommandMessage = session.ReceiveMessageByCorrelationId(commandMessage.MessageId);
            // A body equal to the string form of Guid.Empty means no starting player; any other
            // body is parsed as a Guid, and a malformed one makes the constructor throw.
            if (replyCommandMessage.Body != Guid.Empty.ToString())
            {
                this.playerWhoStartHand = (ClientPlayer)this.GetPlayerById(new Guid(replyCommandMessage.Body));
            }
            else
            {
                this.playerWhoStartHand = null;
            }

            // These assignments follow the seating. The MatchType stored here is what
            // UpdateMatchForObserver later hands to its parser, so UpdateMatch has to run before
            // an observer refresh.
            this.MatchType = matchType;
            this.MatchSetType = matchSet;
            this.MatchStatus = matchStatus;
            this.AllowObservers = allowObservers;
            this.numberOfSets = numberOfSets;
            this.currentSet = currentSet;
            this.numOfPlayers = numberOfPlayers;
            this.numOfObservers = numberOfObservers;
        }
        /// <summary>
        /// Applies details already parsed elsewhere, with the same seat rebuild as the
        /// parameterless form, but logs a warning for each seated id the directory cannot resolve
        /// and leaves playerWhoStartHand unchanged.
        /// </summary>
        public void UpdateMatch(MatchType readMatchType, MatchSetType readMatchSetType, MatchStatus status, bool allowObservers, int numberOfSets, int currentSet, int numberOfPlayers, int numberOfObservers, SortedList<Guid, OnTablePosition> usersOnTable, int torneoID, int durataTurno, int timeLessFourCards, int timeLessTenCards, int timeMoreTenCards)
        {
            this.NordPlayer = null;
            this.EstPlayer = null;
            this.SudPlayer = null;
            this.OvestPlayer = null;
            
            for (int i = 0; i < 5; i++)
            {
                this.leavedUsers[i] = true;
            }

            IPlayer player;
            foreach (KeyValuePair<Guid, OnTablePosition> user in usersOnTable)
            {
                player = null;
                if (players.Contains(user.Key))
                {
                    player = (ClientPlayer)GetPlayerById(user.Key);
                }
                else
                {
                    player = (ClientPlayer)PlayersDirectory.GetPlayerById(user.Key);
                }
                if (player != null)
                {
                    SetPlayerInMatch((ClientPlayer)player, user.Value);
                }
                else
                {
                    logger.WarnFormat("{2} - User {0} in position {1} not found", user.Key, user.Value, MatchName);
                }
            }
            MatchType = readMatchType;
            MatchSetType = readMatchSetType;
            MatchStatus = status;
            AllowObservers = allowObservers;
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
		/// <summary>
		/// Restores the live table for a client arriving mid-set with one blocking round trip. The
		/// parser writes the discard set, both team sets, the stack count and currentSetStarted
		/// straight into fields, and it takes this.MatchType as input, so the type must already be
		/// known.
		/// </summary>
		public void UpdateMatchForObserver()
		{
			IMessage commandMessage = messageFactory.CreateCommandMessageUpdateMatchForObserver();
			session.SendMessage(commandMessage);
            IMessage replyCommandMessage = session.ReceiveMessageByCorrelationId(commandMessage.MessageId);

			int ntPosPunti = 0, esPosPunti = 0;
			int nsOnTable = 0, esOnTable = 0;
			int numCards = 0, numCardsNord = 0, numCardsEst = 0, numCardsSud = 0, numCardsOvest = 0;
			bool takenPozNordSud = false, takenPozEstOvest = false;
			bool nordPozzettoTaken, estPozzettoTaken, sudPozzettoTaken, ovestPozzettoTaken;
			bool canDiscardNord, canDiscardEst, canDiscardSud, canDiscardOvest;
			OnTablePosition playerInTurn = OnTablePosition.None;

			GameProtocolMessageInterpreter.ParseScoponeDiscardCardSetData(
				replyCommandMessage.Body,
				out this.discardCardSet,
				out ntPosPunti,
				out this.nsCardSetOnTable,
				out esPosPunti,
				out this.eoCardSetOnTable,
				out this.playingCardStackNumber,
				this.MatchType,
				out numCardsNord,
				out numCardsSud,
				out numCardsEst,
				out numCardsOvest,
				out takenPozNordSud,
				out takenPozEstOvest,
				out playerInTurn,
				out canDiscardNord,
				out canDiscardSud,
				out canDiscardEst,
				out canDiscardOvest,
				out nordPozzettoTaken,
				out sudPozzettoTaken,
				out estPozzettoTaken,
				out ovestPozzettoTaken,
				out currentSetStarted);

            // Only the seat in turn is promoted; other players' statuses are not reset here, and
            // an empty seat in turn leaves no one marked.
            if (playerInTurn == OnTablePosition.Nord && nordPlayer != null)
            {
                nordPlayer.ChangeMatchStatus(PlayerMatchStatus.IsPlayingInTurn);
            }
            if (playerInTurn == OnTablePosition.Sud && sudPlayer != null)
            {
                sudPlayer.ChangeMatchStatus(PlayerMatchStatus.IsPlayingInTurn);
            }
            if (playerInTurn == OnTablePosition.Ovest && ovestPlayer != null)
            {
                ovestPlayer.ChangeMatchStatus(PlayerMatchStatus.IsPlayingInTurn);
            }
            if (playerInTurn == OnTablePosition.Est && estPlayer != null)
            {
                estPlayer.ChangeMatchStatus(PlayerMatchStatus.IsPlayingInTurn);
            }
			this.currentPlayerPosition = playerInTurn;

			// Set taken pozzetti
			this.NordSudPozzettoTaken = takenPozNordSud;
			this.EstOvestPozzettoTaken = takenPozEstOvest;

			// Card counts, discard permission and pozzetto state are copied onto player objects
			// only for TwoPlayer (Nord and Est) and FourPlayer (all four seats); other match types
			// update only the seat arrays below.
			switch(this.MatchType)
			{
				case MatchType.TwoPlayer:
					{
						if(nordPlayer != null)
						{
							nordPlayer.NumberOfCards = numCardsNord;
							nordPlayer.CanDiscard = canDiscardNord;
							nordPlayer.HasPozzetto = nordPozzettoTaken;
						}
						if(estPlayer != null)
						{
							estPlayer.NumberOfCards = numCardsEst;
							estPlayer.CanDiscard = canDiscardEst;
							estPlayer.HasPozzetto = estPozzettoTaken;
						}
						break;
					}
				case MatchType.FourPlayer:
					{
						if(nordPlayer != null)
						{
							nordPlayer.NumberOfCards = numCardsNord;
							nordPlayer.CanDiscard = canDiscardNord;
							nordPlayer.HasPozzetto = nordPozzettoTaken;
						}
						if(estPlayer != null)
						{
							estPlayer.NumberOfCards = numCardsEst;
							estPlayer.CanDiscard = canDiscardEst;
							estPlayer.HasPozzetto = estPozzettoTaken;
						}
						if(sudPlayer != null)
						{
							sudPlayer.NumberOfCards = numCardsSud;
							sudPlayer.CanDiscard = canDiscardSud;
							sudPlayer.HasPozzetto = sudPozzettoTaken;
						}
						if(ovestPlayer != null)
						{
							ovestPlayer.NumberOfCards = numCardsOvest;
							ovestPlayer.CanDiscard = canDiscardOvest;
							ovestPlayer.HasPozzetto = ovestPozzettoTaken;
						}
						break;
					}
			}
            // The seat arrays are written for all four seats whatever the match type, so a player
            // seated later through event 1015 picks up these values.
            playersNumberOfCards[(int)OnTablePosition.Nord] = numCardsNord;
            playersNumberOfCards[(int)OnTablePosition.Est] = numCardsEst;
            playersNumberOfCards[(int)OnTablePosition.Sud] = numCardsSud;
            playersNumberOfCards[(int)OnTablePosition.Ovest] = numCardsOvest;
            playersPozzettoTaken[(int)OnTablePosition.Nord] = nordPozzettoTaken;
            playersPozzettoTaken[(int)OnTablePosition.Est] = estPozzettoTaken;
            playersPozzettoTaken[(int)OnTablePosition.Sud] = sudPozzettoTaken;
            playersPozzettoTaken[(int)OnTablePosition.Ovest] = ovestPozzettoTaken;

			// Create the two new score table, and add the cards on table score in order to get the 
			// score table updated even while partial score tables are empty
			this.nordSudScoreTable = new ScoponeScoreTable(ntPosPunti);
			this.estOvestScoreTable = new ScoponeScoreTable(esPosPunti);
			this.nordSudScoreTable.CardsOnTableScore += this.NSCardSetOnTable.Score;
			this.estOvestScoreTable.CardsOnTableScore += this.EOCardSetOnTable.Score;
		}

		public void GetAllCardStack()
		{
		}

		/// <summary>
		/// Retrieves the match steps of this match from the ILocalServer node
		/// </summary>
		/// <returns></returns>
		public string GetMatchSteps()
		{
            // Blocking round trip; the reply body is decompressed by GetDecompressedString and
            // returned as text, and the MatchSteps list is not touched.
            IMessage commandMessage = this.messageFactory.CreateCommandMessageGetMatchSteps();
			session.SendMessage(commandMessage);

            IMessage replyCommandMessage = session.ReceiveMessageByCorrelationId(commandMessage.MessageId);
            return pelvibex.ZipLib.GetDecompressedString(replyCommandMessage.Body.ToString());
		}

        /// <summary>
        /// Sets a player, using his position, as substitute and updates the score table
        /// </summary>
        /// <param name="position"></param>
        public void SetAsSubstitute(OnTablePosition position)
        {
        
            // Blocks for the reply, parses the hand meant for the substitute seat and stores it,
            // with its count, on both the seat array and the seated player; the player object for
            // that seat must already be in place, as it is used directly.
            IMessage commandMessage = this.messageFactory.CreateCommandMessageForSubstitution(position);
			session.SendMessage(commandMessage);
            IMessage replyCommandMessage = session.ReceiveMessageByCorrelationId(commandMessage.MessageId);

            ScoponeCardSet cset = new ScoponeCardSet();
			GameProtocolMessageInterpreter.ParseMessageForScoponeSubstitution(replyCommandMessage.Body, out cset);
            // A parsed set of 7 cards sets both the seat count and the player's NumberOfCards to
            // 7.
            playersNumberOfCards[(int)position] = cset.ListOfPlayingCards.Count;
            if (position == OnTablePosition.Nord)
            {
                this.nordPlayer.ScoponePlayingCardSet = cset;
                this.nordPlayer.NumberOfCards = cset.ListOfPlayingCards.Count;
            }
            if (position == OnTablePosition.Est)
            {
                this.estPlayer.ScoponePlayingCardSet = cset;
                this.estPlayer.NumberOfCards = cset.ListOfPlayingCards.Count;
            }
            if (position == OnTablePosition.Sud)
            {
                this.sudPlayer.ScoponePlayingCardSet = cset;
                this.sudPlayer.NumberOfCards = cset.ListOfPlayingCards.Count;
            }
            if (position == OnTablePosition.Ovest)
            {
                this.ovestPlayer.ScoponePlayingCardSet = cset;
                this.ovestPlayer.NumberOfCards = cset.ListOfPlayingCards.Count;
            }
        }

        #endregion


        #region IChatAvailable Members
        /// <summary>
        /// Sends an instant message to all connected user
        /// </summary>
        /// <param name="message"></param>
        public override void SendChatMessage(string message)
        {
            // Built directly with the CHAT document code instead of through messageFactory; no
            // reply is awaited, and incoming chat is handled separately as document code 3008.
            Message chatMessage = new Message(MessageTypes.Document, (int)DOCUMENTS.CHAT);
            chatMessage.Body = message;
            session.SendMessage(chatMessage);
        }
        #endregion

        public void SetMatchSetType(MatchSetType matchSetType)
        {
            // Stores the type and derives numberOfSets from it: UnSet through CinqueSet map to 1
            // through 5, and any other value, NotSpecified included, gives 0.
            this.MatchSetType = matchSetType;
            switch(this.MatchSetType)
            {
                        
                case MatchSetType.UnSet :
                    this.numberOfSets = 1;
                    break;
                
                case MatchSetType.DueSet :
                    this.numberOfSets = 2;
                    break;
                
                case MatchSetType.TreSet :
                    this.numberOfSets = 3;
                    break;                
                
                case MatchSetType.QuattroSet :
                    this.numberOfSets = 4;
                    break;
                
                case MatchSetType.CinqueSet :
                    this.numberOfSets = 5;
                    break;                
                
                default :
                    this.numberOfSets = 0;
                    break;
            }
        }
        /// <summary>
        /// Returns true if the player is allowed to exit during a suspension
        /// </summary>
        /// <param name="playerId"></param>
        /// <returns></returns>
        public bool IsAllowedToExit(Guid playerId)
        {
            // True once event 1027 or 2040 has granted this id; only Destroy clears the record.
            return this.playersAllowedToAbandon.Contains(playerId);
        }
        /// <summary>
        /// Returns true if position is occupied or not
        /// </summary>
        /// <param name="position"></param>
        /// <returns></returns>
        private bool IsPositionOccupied(OnTablePosition position)
        {
            // Inverts leavedUsers: a seat counts as occupied from SetPlayerInMatch until a
            // non-observer in it leaves or an UpdateMatch rebuild frees it.
            bool res = !this.leavedUsers[(int)position];
            return res;
        }
        #endregion
    }
}
