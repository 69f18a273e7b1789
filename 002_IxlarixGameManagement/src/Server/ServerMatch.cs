/*
 * Runs one card match on the server. Protocol messages arriving through a ServerSession are
 * applied to the table state: the card stack, the discard pile, two pozzetti, each team's melds
 * and score table, and four seats. The outcome is broadcast through the session or the parent
 * ServerMatchChannel. After each move a per-seat copy of the hand and flags is refreshed, so a
 * dropped seat can be reclaimed, handed to a substitute, or serialized to the database and
 * restored later. Departures drive a timer and a chain of polls, and tournament matches write
 * their results to tournament records. Initialize must run first, because it attaches the session
 * handlers.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Text;
using System.Text.RegularExpressions;
using log4net;
using Ixlarix.CommunicationLayer;
using Ixlarix.CommunicationLayer.Server;
using Ixlarix.CommunicationLayer.Client;
using Ixlarix.GameManagement.RuleEngine;
using Ixlarix.GameManagement.Types;
using Ixlarix.GameManagement.Gateways;
using System.Threading;
using System.Timers;
using FenbeBex;

namespace Ixlarix.GameManagement.Server
{
    /// <summary>
    /// Builds on BaseMatch and uses its players list (the ids of everyone in the match, seated or
    /// observing), messageFactory, currentSet, numberOfSets, the user counters and
    /// parentMatchChannel. Seats are read through fixed slots 1 to 4 as Nord, Est, Sud, Ovest, and
    /// also through (int)TablePosition. Those enum values must therefore stay 1 to 4, or the
    /// per-seat arrays stop lining up.
    /// </summary>
    public class ServerMatch : BaseMatch
    {
        #region Constants

        /// <summary>
        /// Cards dealt to each player at the start of a hand. StartToPlay and the distribution
        /// command both pass this value to DistributesCards.
        /// </summary>
        private static int NUMBER_OF_CARDS = 11;
        /// <summary>
        /// Grand total that ends a match of set type Libera. CheckClosingMatchConditions compares
        /// both teams' totals with it after every hand, and a team wins on reaching it, not only on
        /// passing it.
        /// </summary>
        private static int FINAL_SCORE = 2005;
        /// <summary>
        /// First interval of the abandon timer, in milliseconds: 120000 ms gives two minutes
        /// between a player leaving and the first poll. After any poll result the interval is set
        /// to POLL_TIMEOUT and is never set back.
        /// </summary>
        private static int TIMEOUT_ABANDON = 120000;
        /// <summary>
        /// Interval, in milliseconds, for every abandon timer run after the first poll result. At
        /// 60000 ms an unresolved situation is polled again about once a minute.
        /// </summary>
        private static int POLL_TIMEOUT = 60000;
        /// <summary>
        /// Number of discards that CheckLastTurn counts once the tournament timer has set lastTurn.
        /// The discard that brings playedCount to 6 closes the match.
        /// </summary>
        private static int LASTTURNNUMBERFOURPLAYERS = 6;

        // The poll answers of PollManager, under the names this class reads them
        private const int POLL_RESPONSE_ABBANDON = PollManager.POLL_WAITRETURN;
        /// <summary>
        /// The local names do not follow the PollManager names one to one. POLL_RESPONSE_ABBANDON
        /// carries POLL_WAITRETURN, POLL_RESPONSE_WAIT_ANOTHER carries POLL_ALLOWANOTHER, and
        /// POLL_RESPONSE_CLOSE carries POLL_WAITANOTHER. Every switch and response list below uses
        /// the local names, so changing a mapping here changes which branch each answer takes.
        /// </summary>
        private const int POLL_RESPONSE_WAIT_ANOTHER = PollManager.POLL_ALLOWANOTHER;
        private const int POLL_RESPONSE_CLOSE = PollManager.POLL_WAITANOTHER;
        private const int POLL_RESPONSE_CLOSE_TERMINATE = PollManager.POLL_CLOSEMATCH;
        private const int COMMAND_MESSAGE_ALLOW_ABBANDON_RESPONSE_ALLOW = PollManager.POLL_ALLOWABANDON;
        private const int COMMAND_MESSAGE_ALLOW_ABBANDON_RESPONSE_DENY = PollManager.POLL_REFUSEABANDON;
        private const int COMMAND_MESSAGE_ALLOW_SUSPENSION_RESPONSE_ALLOW = PollManager.POLL_ALLOWSUSPENSION;
        private const int COMMAND_MESSAGE_ALLOW_SUSPENSION_RESPONSE_DENY = PollManager.POLL_REFUSESUSPENSION;
        private const int COMMAND_MESSAGE_ALLOW_TECHNICAL_ABBANDON_RESPONSE_ALLOW = PollManager.POLL_ALLOWTECHNICALABANDON;
        private const int COMMAND_MESSAGE_ALLOW_TECHNICAL_ABBANDON_RESPONSE_DENY = PollManager.POLL_REFUSETECHNICALABANDON;

        #endregion

        #region Events

        /// <summary>
        /// Event fired when a player's timeout of reconnection has expired
        /// </summary>
		public event PlayerEventHandler PlayerAbandonedMatch;

        #endregion

        #region Private Field Declarations

		/// <summary>
		/// Compressed snapshots of the serialized model. UpdateMatchSteps appends one after each
		/// recorded move, and COMMAND_MESSAGE_GET_MATCH_STEPS returns the whole list. Nothing here
		/// removes entries, so the list grows for the life of the match.
		/// </summary>
		private ArrayList MatchSteps = new ArrayList();
        private ILog logger;
        /// <summary>
        /// Database key of the saved model. It stays 0 until SaveMatchModel first creates the row;
        /// after that it selects update instead of insert. The restore constructor sets it before
        /// loading.
        /// </summary>
        private int matchID;
        private MatchStatus matchStatus;
        /// <summary>
        /// The first pozzetto that TakePozzetto hands out. It is emptied in place once taken, and
        /// Deserialize infers firstPozzettoTaken from its being empty.
        /// </summary>
        private CardSet topPozzetto;
        /// <summary>
        /// The second pozzetto, handed out only after the top one has been taken.
        /// </summary>
        private CardSet bottomPozzetto;
        /// <summary>
        /// The draw stack. It is replaced at each new hand, on restore, and in carte uguali mode by
        /// the stored stack for the set.
        /// </summary>
        private CardStack playingCardStack;
        /// <summary>
        /// Face-up discard pile. Taking it moves every card to the taker and clears the list.
        /// </summary>
        private CardSet discardCardSet;
        /// <summary>
        /// Melds laid down by the Nord/Sud team, keyed by CardSetId, so that laying more cards on
        /// an existing meld overwrites the entry. ComputeCardsOnTableScore sums the Score of every
        /// value.
        /// </summary>
        private Hashtable nsCardSetOnTable;
        /// <summary>
        /// Melds of the Est/Ovest team, with the same keying as nsCardSetOnTable.
        /// </summary>
        private Hashtable eoCardSetOnTable;
        /// <summary>
        /// Whether the top pozzetto has been handed out, whichever team took it. TakePozzetto uses
        /// it to choose which pozzetto comes next.
        /// </summary>
        private bool firstPozzettoTaken;
        /// <summary>
        /// Whether the Nord/Sud team holds a pozzetto. It decides closing in HasTakenPozzetto and
        /// the pozzetto penalty in ComputeFinalScore.
        /// </summary>
        private bool nordSudPozzettoTaken;
        /// <summary>
        /// Whether the bottom pozzetto has been handed out. Once both flags are true, TakePozzetto
        /// does nothing.
        /// </summary>
        private bool secondPozzettoTaken;
        /// <summary>
        /// Est/Ovest counterpart of nordSudPozzettoTaken.
        /// </summary>
        private bool estOvestPozzettoTaken;
        /// <summary>
        /// The last player object placed at each seat. Leaving does not null it, so code checks
        /// IsPositionOccupied, not null, to know whether someone actually sits there.
        /// </summary>
        private ServerPlayer nordPlayer;
        private ServerPlayer ovestPlayer;
        private ServerPlayer sudPlayer;
        private ServerPlayer estPlayer;
        /// <summary>
        /// Player who leads the current hand. The first hand picks it at random; each later hand
        /// rotates it by SetNextPlayerWhoStartSet in turn order.
        /// </summary>
        private ServerPlayer playerWhoStartSet;
        /// <summary>
        /// Running scores of the two teams. ReadyToPlay resets their grand totals only when the
        /// first set begins.
        /// </summary>
        private ScoreTable nordSudScoreTable;
        private ScoreTable estOvestScoreTable;
        /// <summary>
        /// Set by StartToPlay and cleared when a hand ends. While it is true, another start request
        /// returns without dealing.
        /// </summary>
        private bool currentSetStarted;
        /// <summary>
        /// Saved hand for each seat, indexed by position (slots 1 to 4). It is refreshed after
        /// every draw, discard, meld and pozzetto so a substitute can take the hand over, observers
        /// can be told card counts, and the seat can be serialized.
        /// </summary>
        private CardSet[] leavedUserCards;
        /// <summary>
        /// Saved CanDiscard flag per seat. SetPlayerInMatch copies it back onto whoever sits next.
        /// </summary>
        private bool[] leavedUsersCanDiscardStatus;
        /// <summary>
        /// Saved per-seat copy of whether that seat took a pozzetto. It is restored into
        /// HasPozzetto on reseating.
        /// </summary>
        private bool[] leavedUsersPozzettoTakenStatus;
        /// <summary>
        /// true means the seat is free. All five slots start true, SetPlayerInMatch clears a slot,
        /// a seated leaver sets it again, and IsPositionOccupied returns its negation.
        /// </summary>
        public bool[] leavedUsers;
        /// <summary>
        /// Last username seated at each slot. It survives leaving, is written by Serialize, and
        /// provides the nickname list for SaveMatchModel.
        /// </summary>
        private string[] leavedUsernames;
        /// <summary>
        /// Saved PlayerMatchStatus per seat, updated whenever turns change. It lets a returning
        /// player resume as in turn or not.
        /// </summary>
        private PlayerMatchStatus[] leavedUsersMatchStatus;
        /// <summary>
        /// Seat whose turn it is. It is set by SetPlayerInTurn, TurnFor and GetNextPlayerInTurn, is
        /// sent to observers and serialized, and decides the closing side when a match is
        /// force-closed.
        /// </summary>
        private OnTablePosition sideInTurn;
        /// <summary>
        /// Open poll about absent players, created by the abandon timer. Answers whose codes belong
        /// to no request poll are counted here.
        /// </summary>
        private PollManager currentPoll;
        /// <summary>
        /// Open poll on a player's request to leave early. It is null when none is open, and
        /// answers arriving then are ignored.
        /// </summary>
        private PollManager currentAbandonRequestPoll;
        /// <summary>
        /// Open poll on a technical abandon request.
        /// </summary>
        private PollManager currentTechnicalAbandonRequestPoll;
        /// <summary>
        /// Open poll on a suspension request.
        /// </summary>
        private PollManager currentSuspensionRequestPoll;
        /// <summary>
        /// Requester of the open suspension poll, used when the result is sent back.
        /// </summary>
        private Guid currentSuspensionRequestPlayerId;
        /// <summary>
        /// Where the abandon flow stands. 0 waits for the leaver; 1 follows a departure that was
        /// approved or answered with POLL_RESPONSE_WAIT_ANOTHER; 2 follows POLL_RESPONSE_CLOSE; 3
        /// means the match was closed. OnAbandonTimerElapsed asks the abandon poll only in state 0,
        /// and the wait-for-substitute poll otherwise.
        /// </summary>
        private int currentPollStatus;
        /// <summary>
        /// Requester of the open abandon request poll.
        /// </summary>
        private Guid currentAbandonRequestPlayerId;
        /// <summary>
        /// Requester of the open technical abandon poll.
        /// </summary>
        private Guid currentTechnicalAbandonRequestPlayerId;
        /// <summary>
        /// Players whose early leave was voted through. OnPlayerLeavedMatch sends them down the
        /// approved branch, with no abandon record, and removes them from the list as they go.
        /// </summary>
        private List<Guid> playersAllowedToAbandon;
        /// <summary>
        /// Players who left without approval, keyed by lowercase username, with the seat they left.
        /// While allowOtherPlayers is false, only a name listed here may sit, and only in its own
        /// seat. Deserialize fills it with every saved player.
        /// </summary>
        public SortedList<string, OnTablePosition> abandonedPlayers;
        /// <summary>
        /// Single-shot timer (AutoReset false) behind the abandon polls. Each Start yields one
        /// Elapsed; OnAbandonTimerElapsed does not restart it, and only a poll result or a new
        /// departure does.
        /// </summary>
        private System.Timers.Timer abandonTimer;
        /// <summary>
        /// When false, SetPlayerPosition seats only players listed in abandonedPlayers. When true,
        /// anyone may take a free seat.
        /// </summary>
        private bool allowOtherPlayers;
        /// <summary>
        /// Seats that have been handed over to someone else; IsSubstitutedPosition reports them. A
        /// seat enters here through an approved leave or a POLL_RESPONSE_WAIT_ANOTHER or
        /// POLL_RESPONSE_CLOSE_TERMINATE result.
        /// </summary>
        List<OnTablePosition> substitutedPositions;
        /// <summary>
        /// Lowercase usernames whose technical abandon was voted through;
        /// IsTechnicalAbandonedPlayer queries it.
        /// </summary>
        private List<string> technicalAbandonPlayers;
        /// <summary>
        /// Lowercase usernames of players who left, with the penalty recorded for them (0 until a
        /// poll sets it). A banned user listed here may still sit once, and doing so lifts the ban
        /// and removes the entry.
        /// </summary>
        private SortedList<string, int> substitutedPlayers;
        /// <summary>
        /// true only for a match built by the restore constructor.
        /// </summary>
        private bool isRestored;
        /// <summary>
        /// Whether the Nord/Sud team's pozzetto has already been shown. It stops
        /// SendShowPozzettoMessage from firing twice in one hand.
        /// </summary>
        private bool ns_PozzetoShowed;
        private bool eo_PozzetoShowed;
        /// <summary>
        /// Id of the Nord/Sud player whose discard triggers the show message. It is the partner of
        /// the pozzetto taker, and it is reset to Guid.Empty once the message is sent.
        /// </summary>
        private Guid ns_PlayerWhoShowsPozzetto = Guid.Empty;
        private Guid eo_PlayerWhoShowsPozzetto = Guid.Empty;
        /// <summary>
        /// true between ReadyToPlay shuffling for a new hand and StartToPlay dealing it. While it
        /// is set, a successful seating starts the hand at once.
        /// </summary>
        private bool matchShuffling;
        /// <summary>
        /// A value above 0 marks a tournament match. It skips blacklist checks and the abandon
        /// timer, and adds victory points and tournament record updates to scoring.
        /// </summary>
        private int torneoID;
        /// <summary>
        /// The value 1 selects the per-turn pair lookup and the participant score updates in
        /// UpdatePunteggioSfida.
        /// </summary>
        private int torneoTipologia;
        /// <summary>
        /// Key of the Sfida record that UpdatePunteggioSfida loads and closes.
        /// </summary>
        private int sfidaID;
        /// <summary>
        /// Turn length in seconds: the constructors build torneoTimer with durataTurno * 1000 ms,
        /// 120000 ms at the default. It and the three fields below are also sent in match details
        /// messages.
        /// </summary>
        private int durataTurno = 120;
        private int timeLessFourCards = 120;
        private int timeLessTenCards = 120;
        private int timeMoreTenCards = 120;

        #endregion

        #region Tournament Field Declarations

        /// <summary>
        /// Single-shot tournament timer. When it elapses it only sets lastTurn, and CheckLastTurn
        /// then counts down the remaining discards.
        /// </summary>
        public System.Timers.Timer torneoTimer;
        /// <summary>
        /// When true, every set is dealt from the stored cu_ arrays instead of the shuffled stack.
        /// Est always starts, StartToPlay runs straight after shuffling, and the shuffler is not
        /// announced.
        /// </summary>
        public bool isCarteUgualiTurno;
        /// <summary>
        /// Stored deal for set 1: pozzetti, four hands and the draw stack. The fields ending in 1
        /// serve set 2 and those ending in 2 serve set 3; any other set number finds no stored
        /// deal.
        /// </summary>
        public Card[] cu_topPozzetto;
        public Card[] cu_bottomPozzetto;
        public Card[] cu_firstCardSet;
        public Card[] cu_secondCardSet;
        public Card[] cu_thirdCardSet;
        public Card[] cu_fourthCardSet;
        /// <summary>
        /// Draw stack that StartToPlay swaps in for set 1 after dealing in carte uguali mode.
        /// </summary>
        public CardStack cu_playingCardStack;
        public Card[] cu_topPozzetto1;
        public Card[] cu_bottomPozzetto1;
        public Card[] cu_firstCardSet1;
        public Card[] cu_secondCardSet1;
        public Card[] cu_thirdCardSet1;
        public Card[] cu_fourthCardSet1;
        public CardStack cu_playingCardStack1;
        public Card[] cu_topPozzetto2;
        public Card[] cu_bottomPozzetto2;
        public Card[] cu_firstCardSet2;
        public Card[] cu_secondCardSet2;
        public Card[] cu_thirdCardSet2;
        public Card[] cu_fourthCardSet2;
        public CardStack cu_playingCardStack2;

        #endregion

        #region Protected Field Declarations

        /// <summary>
        /// Channel to the connected clients. Every broadcast, reply and removal goes through it,
        /// and its events feed the Process methods once Initialize has run.
        /// </summary>
        protected ServerSession session;

        #endregion

        #region Properties

        /// <summary>
        /// Gets or sets the matchID 
        /// </summary>
        public int MatchID {
		    get {
                return matchID;
            }
            set {
                matchID = value;
            }
        }

        /// <summary>
        /// Gets or sets the matchStatus 
        /// </summary>
        public MatchStatus MatchStatus {
		    get {
                return matchStatus;
            }
            set {
                matchStatus = value;
            }
		}

        /// <summary>
        /// Gets or sets the topPozzetto 
        /// </summary>
        public CardSet TopPozzetto {
		    get {
                return topPozzetto;
            }
            set {
                topPozzetto = value;
            }
		}

        /// <summary>
        /// Gets or sets the bottomPozzetto 
        /// </summary>
        public CardSet BottomPozzetto {
		    get {
                return bottomPozzetto;
            }
            set {
                bottomPozzetto = value;
            }
		}

        /// <summary>
        /// Gets or sets the playingCardStack 
        /// </summary>
        public CardStack PlayingCardStack {
		    get {
                return playingCardStack;
            }
            set {
                playingCardStack = value;
            }
		}

        /// <summary>
        /// Gets or sets the discardCardSet 
        /// </summary>
        public CardSet DiscardCardSet {
		    get {
                return discardCardSet;
            }
            set {
                discardCardSet = value;
            }
		}

        /// <summary>
        /// Gets or sets the nsCardSetOnTable 
        /// </summary>
        public Hashtable NSCardSetOnTable {
		    get {
                return nsCardSetOnTable;
            }
            set {
                nsCardSetOnTable = value;
            }
		}

        /// <summary>
        /// Gets or sets the eoCardSetOnTable 
        /// </summary>
        public Hashtable EOCardSetOnTable {
		    get {
                return eoCardSetOnTable;
            }
            set {
                eoCardSetOnTable = value;
            }
		}

        /// <summary>
        /// Gets or sets the firstPozzettoTaken 
        /// </summary>
        public bool FirstPozzettoTaken {
		    get {
                return firstPozzettoTaken;
            }
            set {
                firstPozzettoTaken = value;
            }
		}

        /// <summary>
        /// Gets or sets the secondPozzettoTaken 
        /// </summary>
        public bool SecondPozzettoTaken {
		    get {
                return secondPozzettoTaken;
            }
            set {
                secondPozzettoTaken = value;
            }
		}

        /// <summary>
        /// Gets or sets the nordSudPozzettoTaken 
        /// </summary>
        public bool NordSudPozzettoTaken {
		    get {
                return nordSudPozzettoTaken;
            }
            set {
                nordSudPozzettoTaken = value;
            }
		}

        /// <summary>
        /// Gets or sets the estOvestPozzettoTaken 
        /// </summary>
        public bool EstOvestPozzettoTaken {
		    get {
                return estOvestPozzettoTaken;
            }
            set {
                estOvestPozzettoTaken = value;
            }
		}

        /// <summary>
        /// Gets or sets the nordPlayer 
        /// </summary>
        public ServerPlayer NordPlayer {
		    get {
                return nordPlayer;
            }
            set {
                nordPlayer = value;
            }
		}

        /// <summary>
        /// Gets or sets the ovestPlayer 
        /// </summary>
        public ServerPlayer OvestPlayer {
		    get {
                return ovestPlayer;
            }
            set {
                ovestPlayer = value;
            }
		}

        /// <summary>
        /// Gets or sets the sudPlayer 
        /// </summary>
        public ServerPlayer SudPlayer {
		    get {
                return sudPlayer;
            }
            set {
                sudPlayer = value;
            }
		}

        /// <summary>
        /// Gets the PlayerInTurn 
        /// </summary>
		public ServerPlayer PlayerInTurn {
			// Scans the seats in the order Nord, Est, Ovest, Sud and returns the first player
			// whose IsInTurn is set. It returns null when none is in turn, and it does not check
			// whether the seat is still occupied.
			get {
			    ServerPlayer playerInTurn = null;
                if (NordPlayer != null && NordPlayer.IsInTurn) {
                    playerInTurn = NordPlayer;
                }
                else if (EstPlayer != null && EstPlayer.IsInTurn) {
                    playerInTurn = EstPlayer;
                }
                else if (OvestPlayer != null && OvestPlayer.IsInTurn) {
                    playerInTurn = OvestPlayer;
                }
                else if (SudPlayer != null && SudPlayer.IsInTurn) {
                    playerInTurn = SudPlayer;
                }
                // If more than one player were flagged, the first in that order would win.
                return playerInTurn;                
			}
		}

        /// <summary>
        /// Gets or sets the playerWhoStartSet 
        /// </summary>
        public ServerPlayer PlayerWhoStartSet {
		    get {
                return playerWhoStartSet;
            }
            set {
                playerWhoStartSet = value;
            }
		}

        /// <summary>
        /// Gets or sets the estPlayer 
        /// </summary>
        public ServerPlayer EstPlayer {
		    get {
                return estPlayer;
            }
            set {
                estPlayer = value;
            }
        }
		
		/// <summary>
        /// Gets the grand total of the nordSudScoreTable 
        /// </summary>
        public int NordSudScore {
		    get {
                // Both score properties read GrandTotal at call time, so they change once
                // ComputeFinalScore runs UpdateGrandTotal.
                return nordSudScoreTable.GrandTotal;
            }
        }

		/// <summary>
        /// Gets the grand total of the estOvestScoreTable 
        /// </summary>
        public int EstOvestScore {
		    get {
                return estOvestScoreTable.GrandTotal;
            }
        }

        /// <summary>
        /// Read-only outside. Only StartToPlay, the closing of a hand and Deserialize change it.
        /// </summary>
        public bool CurrentSetStarted {
            get {
                return currentSetStarted;
            }
        }

        /// <summary>
        /// Gets the parent chsatchannel
        /// </summary>
        public ServerMatchChannel ParentMatchChannel {
            get {
                // The base class stores the channel untyped. The cast relies on both constructors
                // receiving a ServerMatchChannel.
                return (ServerMatchChannel)parentMatchChannel;
            }
        }

        /// <summary>
        /// Gets the numOfPlayers in this match. It refers to the 
        /// overriding method in base class
        /// </summary>
        public override int NumberOfPlayers {
            // Counts seats marked occupied in leavedUsers, not the numOfPlayers counter. Example:
            // Nord and Est seated, with Sud having left, gives 1 + 1 + 0 + 0 = 2. Poll sizes and
            // the full-table checks use this value.
            get {
                int tmpNumOfPlayers = 0;
                tmpNumOfPlayers += Convert.ToInt32(IsPositionOccupied(OnTablePosition.Nord));
                tmpNumOfPlayers += Convert.ToInt32(IsPositionOccupied(OnTablePosition.Est));
                tmpNumOfPlayers += Convert.ToInt32(IsPositionOccupied(OnTablePosition.Ovest));
                tmpNumOfPlayers += Convert.ToInt32(IsPositionOccupied(OnTablePosition.Sud));
                return tmpNumOfPlayers;
            }
        }

        /// <summary>
        /// Gets a value indicating whether the match has been restored from db
        /// </summary>
        public bool IsRestored {
            // Lets callers tell a match reloaded from the database from a fresh one.
            get {
                return isRestored;
            }
        }

        /// <summary>
        /// Gets or sets the torneoID 
        /// </summary>
        public int TorneoID {
            get {
                return torneoID;
            }
            set {
                torneoID = value;
            }
        }

        /// <summary>
        /// Gets or sets the torneoTipologia 
        /// </summary>
        public int TorneoTipologia {
            get {
                return torneoTipologia;
            }
            set {
                torneoTipologia = value;
            }
        }

        /// <summary>
        /// Gets or sets the sfidaID 
        /// </summary>
        public int SfidaID {
            get {
                return sfidaID;
            }
            set {
                sfidaID = value;
            }
        }

        /// <summary>
        /// Gets or sets the durataTurno 
        /// </summary>
        public int DurataTurno {
            get {
                return durataTurno;
            }
            set {
                durataTurno = value;
            }
        }

        /// <summary>
        /// Gets or sets the timeLessFourCards 
        /// </summary>
        public int TimeLessFourCards {
            get {
                return timeLessFourCards;
            }
            set {
                timeLessFourCards = value;
            }
        }

        /// <summary>
        /// Gets or sets the timeLessTenCards 
        /// </summary>
        public int TimeLessTenCards {
            get {
                return timeLessTenCards;
            }
            set {
                timeLessTenCards = value;
            }
        }

        /// <summary>
        /// Gets or sets the timeMoreTenCards 
        /// </summary>
        public int TimeMoreTenCards {
            get {
                return timeMoreTenCards;
            }
            set {
                timeMoreTenCards = value;
            }
        }

        #endregion

        #region Constructors

		/// <summary>
		/// Initializes a new instance of the <see cref="ServerMatch"/> class.
		/// </summary>
		/// <param name="session"></param>
		/// <param name="parentMatchChannel"></param>
        public ServerMatch(ServerSession session, ServerMatchChannel parentMatchChannel) {
            // variabili di comodo
            this.firstPozzettoTaken          = false;
            this.secondPozzettoTaken         = false;
            this.nordSudPozzettoTaken        = false;
            this.estOvestPozzettoTaken       = false;
            // fine variabili di comodo
            this.session = session;
            // MatchId takes the session id, so the match and its session share one identifier.
            // SendMessageToPlayers stamps it as ContainerId.
            this.MatchId = session.SessionId;
            this.MatchName = session.SessionName;
            this.MatchType = MatchType.NotSpecified;
            this.matchStatus = MatchStatus.WaitForStart;
            // Counters start at zero. Seating, leaving and observing adjust them, while
            // NumberOfPlayers is computed from the seats.
            this.numOfPlayers = 0;
            this.numOfObservers = 0;
            this.currentSet = 0;
            this.PlayingCardStack = new CardStack();
            this.discardCardSet = new CardSet();
            this.nsCardSetOnTable = new Hashtable();
            this.eoCardSetOnTable = new Hashtable();
            this.nordSudScoreTable = new ScoreTable();
            this.estOvestScoreTable = new ScoreTable();
			this.parentMatchChannel = parentMatchChannel;
            this.sideInTurn = OnTablePosition.None;
            // Five slots so that a position value can index them directly. Slots 1 to 4 are the
            // seats.
            this.leavedUserCards = new CardSet[5];
            this.leavedUsersCanDiscardStatus = new bool[5];
            this.leavedUsersPozzettoTakenStatus = new bool[5];
            this.leavedUsers = new bool[5];
            this.leavedUsersMatchStatus = new PlayerMatchStatus[5];
            this.leavedUsernames = new string[5];
            // Every slot starts free and empty: no saved hand, no pozzetto, no right to discard
            // and no username. Serialize therefore writes no seat until someone sits.
            for (int i = 0; i < 5; i++) {
                leavedUserCards[i] = new CardSet();
                leavedUsersCanDiscardStatus[i] = false;
                leavedUsersPozzettoTakenStatus[i] = false;
                leavedUsers[i] = true;
                leavedUsersMatchStatus[i] = PlayerMatchStatus.NotSet;
                leavedUsernames[i] = String.Empty;
            }
            this.currentPoll = null;
            this.currentPollStatus = 0;
            // Two-minute single-shot abandon timer, created disabled. Departures and poll results
            // start it.
            this.abandonTimer = new System.Timers.Timer(TIMEOUT_ABANDON);
            this.abandonTimer.Enabled = false;
            this.abandonTimer.AutoReset = false;
            this.abandonTimer.Elapsed += new ElapsedEventHandler(OnAbandonTimerElapsed);
            this.abandonedPlayers = new SortedList<string,OnTablePosition>();
            this.substitutedPlayers = new SortedList<string, int>();
            // A new match lets anyone take any free seat. The restore constructor instead reserves
            // the seats for the saved players.
            this.allowOtherPlayers = true;
            this.substitutedPositions = new List<OnTablePosition>();
            this.technicalAbandonPlayers = new List<string>();
            this.currentAbandonRequestPlayerId = Guid.Empty;
            this.playersAllowedToAbandon = new List<Guid>();
            this.currentAbandonRequestPoll = null;
            this.currentSuspensionRequestPoll = null;
            this.currentSuspensionRequestPlayerId = Guid.Empty;
            // The interval is fixed here from durataTurno as it stands at construction, 120
            // seconds by default.
            this.torneoTimer = new System.Timers.Timer();
            this.torneoTimer.Interval = this.durataTurno*1000;
            this.torneoTimer.Enabled = false;
            this.torneoTimer.AutoReset = false;
            this.torneoTimer.Elapsed += new ElapsedEventHandler(OnTorneoTimerElapsed);
            this.isRestored = false;
            // The logger is created last here. Nothing earlier in this constructor logs.
            this.logger = LogManager.GetLogger(this.GetType());
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ServerMatch"/> class.
        /// </summary>
        /// <param name="session"></param>
		/// <param name="parentMatchChannel"></param>
        public ServerMatch(int matchID, ServerSession session, ServerMatchChannel parentMatchChannel) {
            // variabili di comodo
            this.firstPozzettoTaken          = false;
            this.secondPozzettoTaken         = false;
            this.nordSudPozzettoTaken        = false;
            this.estOvestPozzettoTaken       = false;
            // fine variabili di comodo
            this.matchID = matchID;
            this.session = session;
            this.MatchId = session.SessionId;
            this.MatchName = session.SessionName;
            this.MatchType = MatchType.NotSpecified;
            this.matchStatus = MatchStatus.WaitForStart;
            this.numOfPlayers = 0;
            this.numOfObservers = 0;
            this.currentSet = 0;
            this.PlayingCardStack = new CardStack();
            this.discardCardSet = new CardSet();
            this.nsCardSetOnTable = new Hashtable();
            this.eoCardSetOnTable = new Hashtable();
            this.nordSudScoreTable = new ScoreTable();
            this.estOvestScoreTable = new ScoreTable();
			this.parentMatchChannel = parentMatchChannel;
            this.sideInTurn = OnTablePosition.None;
            this.leavedUserCards = new CardSet[5];
            this.leavedUsersCanDiscardStatus = new bool[5];
            this.leavedUsersPozzettoTakenStatus = new bool[5];
            this.leavedUsers = new bool[5];
            this.leavedUsersMatchStatus = new PlayerMatchStatus[5];
            this.leavedUsernames = new string[5];
            for (int i = 0; i < 5; i++) {
                leavedUserCards[i] = new CardSet();
                leavedUsersCanDiscardStatus[i] = false;
                leavedUsersPozzettoTakenStatus[i] = false;
                leavedUsers[i] = true;
                leavedUsersMatchStatus[i] = PlayerMatchStatus.NotSet;
                leavedUsernames[i] = String.Empty;
            }
            this.currentPoll = null;
            this.currentPollStatus = 0;
            this.abandonTimer = new System.Timers.Timer(TIMEOUT_ABANDON);
            this.abandonTimer.Enabled = false;
            this.abandonTimer.AutoReset = false;
            this.abandonTimer.Elapsed += new ElapsedEventHandler(OnAbandonTimerElapsed);
            this.abandonedPlayers = new SortedList<string,OnTablePosition>();
            this.substitutedPlayers = new SortedList<string, int>();
            // A restored match starts with the seats closed to newcomers. Only the names that
            // Deserialize puts in abandonedPlayers can sit, each in its own seat.
            this.allowOtherPlayers = false;
            this.substitutedPositions = new List<OnTablePosition>();
            this.technicalAbandonPlayers = new List<string>();
            this.currentAbandonRequestPlayerId = Guid.Empty;
            this.playersAllowedToAbandon = new List<Guid>();
            this.currentAbandonRequestPoll = null;
            this.currentSuspensionRequestPoll = null;
            this.currentSuspensionRequestPlayerId = Guid.Empty;
            this.torneoTimer = new System.Timers.Timer(this.durataTurno * 1000);
            this.torneoTimer.Enabled = false;
            this.torneoTimer.AutoReset = false;
            this.torneoTimer.Elapsed += new ElapsedEventHandler(OnTorneoTimerElapsed);
            // The logger must exist before RetrieveMatchModel, whose catch block logs any load
            // failure.
            this.logger = LogManager.GetLogger(this.GetType());
            // Loading fills the saved slots and abandonedPlayers, so the collections above must
            // already exist. A failure is logged and leaves the match as built so far.
            this.RetrieveMatchModel();
            // Set even when the load failed, since RetrieveMatchModel swallows its exceptions.
            this.isRestored = true;
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Attaches the session handlers. Until this runs, no command, document, join or leave
        /// reaches the match, so it must be called once after construction; calling it twice would
        /// attach every handler twice.
        /// </summary>
        public override void Initialize() {
            this.session.CommandMessageReceived += new MessageEventHandler(session_CommandMessageReceived);
            this.session.DocumentMessageReceived += new MessageEventHandler(session_DocumentMessageReceived);
            this.session.EventMessageReceived += new MessageEventHandler(session_EventMessageReceived);
            this.session.ErrorMessageReceived += new MessageEventHandler(session_ErrorMessageReceived);
            this.session.UserJoinedSession += new UserEventHandler(session_UserJoinedSession);
            this.session.UserLeavedSession += new UserEventHandler(session_UserLeavedSession);
        }

        /// <summary>
        /// Clears the match lists and destroys the session, then stops and disposes the abandon
        /// timer so that no Elapsed fires on a dead match.
        /// </summary>
        public override void Destroy() {
            this.players.Clear();
            this.session.Destroy();
            this.substitutedPositions.Clear();
            this.playersAllowedToAbandon.Clear();
            this.substitutedPlayers.Clear();
            this.technicalAbandonPlayers.Clear();
            if (this.abandonTimer != null) {
                this.abandonTimer.Enabled = false;
                this.abandonTimer.Stop();
                this.abandonTimer.Dispose();
            }
        }

        /// <summary>
        /// Builds the same details as the GET_MATCH_DETAILS reply but returns them as a string.
        /// Seats whose player has left are passed as null. The factory takes the players in the
        /// order Nord, Ovest, Sud, Est.
        /// </summary>
        public string GetMatchDetails() {
            string messageBody = string.Empty;
            IPlayer NordPlayerTemp = this.IsPositionOccupied(OnTablePosition.Nord) ? this.NordPlayer : null;
            IPlayer EstPlayerTemp = this.IsPositionOccupied(OnTablePosition.Est) ? this.EstPlayer : null;
            IPlayer OvestPlayerTemp = this.IsPositionOccupied(OnTablePosition.Ovest) ? this.OvestPlayer : null;
            IPlayer SudPlayerTemp = this.IsPositionOccupied(OnTablePosition.Sud) ? this.SudPlayer : null;
            messageBody = this.messageFactory.FormatMatchDetails(this.MatchId, this.MatchType, this.MatchSetType, this.MatchStatus, this.AllowObservers, this.NumberOfSets, this.CurrentSet, this.NumberOfPlayers, this.NumberOfObservers, NordPlayerTemp, OvestPlayerTemp, SudPlayerTemp, EstPlayerTemp, torneoID, durataTurno, timeLessFourCards, timeLessTenCards, timeMoreTenCards);
            return messageBody;
        }
        /// <summary>
        /// Tiene traccia dell'utente che, dopo aver chiuso una mano, mostrerà il pozzetto alla fine della smazzata.
        /// </summary>
        protected void SetPlayerWhoShowsPozzetto(OnTablePosition pozzettoPosition) {
            // Records who will trigger the show when a pozzetto is taken: the taker's partner
            // across the table. Example: a Nord taker designates Sud, and an Ovest taker
            // designates Est. It expects the partner seat to hold a player object.
            if (pozzettoPosition == OnTablePosition.Nord) {
                this.ns_PlayerWhoShowsPozzetto = this.sudPlayer.PlayerId;
            }
            else if (pozzettoPosition == OnTablePosition.Est) {
                this.eo_PlayerWhoShowsPozzetto = this.ovestPlayer.PlayerId;
            }
            if (pozzettoPosition == OnTablePosition.Sud) {
                this.ns_PlayerWhoShowsPozzetto = this.nordPlayer.PlayerId;
            }
            if (pozzettoPosition == OnTablePosition.Ovest) {
                this.eo_PlayerWhoShowsPozzetto = this.estPlayer.PlayerId;
            }
        }

        /// <summary>
        /// Invia il messaggio al client per far si che quest'ultimo possa vedere il pozzetto.
        /// </summary>
        protected void SendShowPozzettoMessage(OnTablePosition playerWhoShowsPosition) {
            // Sends the show command to the partner of the given seat. CheckClosingCondition
            // passes the designated player's own seat, so the pozzetto taker receives it. Example:
            // Sud was designated after Nord took the pozzetto; when Sud discards, Nord is told to
            // show.
            Guid receiverId = Guid.Empty;
            if (playerWhoShowsPosition == OnTablePosition.Nord) {
                receiverId = this.sudPlayer.PlayerId;
            }
            else if (playerWhoShowsPosition == OnTablePosition.Est) {
                receiverId = this.ovestPlayer.PlayerId;
            }
            else if (playerWhoShowsPosition == OnTablePosition.Sud) {
                receiverId = this.nordPlayer.PlayerId;
            }
            else if (playerWhoShowsPosition == OnTablePosition.Ovest) {
                receiverId = this.estPlayer.PlayerId;
            }
            IMessage message = null;
            // A position outside the four seats leaves receiverId empty, so nothing is sent and no
            // flag changes.
            if (receiverId != Guid.Empty) {
                message = this.messageFactory.CreateCommandMessageShowPozzetto(receiverId);
                this.session.SendMessage(message);
                // Marking the team as shown and clearing the designated id keeps later discards
                // from sending the show again in this hand.
                if (playerWhoShowsPosition == OnTablePosition.Nord || playerWhoShowsPosition == OnTablePosition.Sud) {
                    this.ns_PozzetoShowed = true;
                    this.ns_PlayerWhoShowsPozzetto = Guid.Empty;
                }
                if (playerWhoShowsPosition == OnTablePosition.Est || playerWhoShowsPosition == OnTablePosition.Ovest) {
                    this.eo_PozzetoShowed = true;
                    this.eo_PlayerWhoShowsPozzetto = Guid.Empty;
                }
            }
        }

        /// <summary>
        /// Invia il messaggio al client per nascondere il pozzetto.
        /// </summary>
        protected void SendHidePozzettoMessage(Guid playerId) {
            IMessage message = null;
            // An empty id sends nothing.
            if (playerId != Guid.Empty) {
                message = this.messageFactory.CreateCommandMessageHidePozzetto(playerId);
                this.session.SendMessage(message);
            }
        }

        #endregion

        #region Event Handler Methods

		/// <summary>
		/// Handler for the Session's UserJoinedSession event
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		protected void session_UserJoinedSession(object sender, UserEventArgs e) {
            // Turns a session join into a match join. OnPlayerJoinedMatch then records the id.
            PlayerEventArgs playerEventArgs = new PlayerEventArgs(e.UserId, e.Username);
            this.OnPlayerJoinedMatch(playerEventArgs);
        }

        /// <summary>
        /// Handler for the Session's UserLeavedSession event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected void session_UserLeavedSession(object sender, UserEventArgs e) {
            // Copies the admin, hidden observer and role details, because OnPlayerLeavedMatch
            // needs the role to record guest abandons.
            PlayerEventArgs playerEventArgs = new PlayerEventArgs(e.UserId, e.Username, e.IsAdmin, e.IsHiddenObserver);
            playerEventArgs.Role = e.Role;
            this.OnPlayerLeavedMatch(playerEventArgs);
        }

        protected void OnPlayerAbandonedMatch(PlayerEventArgs e) {
            // Raised with the penalty for each absent player when a poll settles their seat, so
            // listeners can apply it.
            if (PlayerAbandonedMatch != null) {
                PlayerAbandonedMatch(this, e);
            }
        }

        /// <summary>
        /// Override of base class method. When a valid user joins a match it is added
        /// to the local players collection.
        /// </summary>
        /// <param name="e"></param>
        protected override void OnPlayerJoinedMatch(PlayerEventArgs e) {
            // A user is counted and listed once, however many join events arrive. The players list
            // is locked only around the Add.
            if (!this.players.Contains(e.UserId)) {
                this.numOfUsers ++;
                Monitor.Enter(this.players);
                this.players.Add(e.UserId);
                Monitor.Exit(this.players);
            }
            base.OnPlayerJoinedMatch(e);
        }

        protected override void OnPlayerLeavedMatch(PlayerEventArgs e) {
            
            // Only ids still in players are handled. A repeated leave event for the same id just
            // logs and reaches the base class.
            if (this.players.Contains(e.UserId)) {
                ServerPlayer leavingPlayer = (ServerPlayer)PlayersDirectory.GetPlayerById(e.UserId);
                Monitor.Enter(this.players);
                this.players.Remove(e.UserId);
                Monitor.Exit(this.players);
                // Observers only lower the counters. A seated leaver frees the seat at once, while
                // the saved hand and flags in the other slot arrays stay for a returning player or
                // a substitute.
                if (!leavingPlayer.IsObserver) {
                    this.numOfUsers --;
                    this.numOfPlayers --;
                    this.leavedUsers[(int)leavingPlayer.TablePosition] = true;
                    // Abandon handling runs only while a match is under way and at least one seat
                    // is still filled; NumberOfPlayers already excludes the leaver. Leaving before
                    // the start, after the end, or as the last player records nothing.
                    if (this.MatchStatus != MatchStatus.Created &&
                        this.MatchStatus != MatchStatus.WaitForStart &&
                        this.MatchStatus != MatchStatus.Completed &&
                        NumberOfPlayers > 0) {

                        // Unapproved leave: the name is stored lowercase with the seat it left.
                        // LogLastMatch lets the player be offered this match again, and the name
                        // enters substitutedPlayers with a penalty of 0.
                        if (!this.playersAllowedToAbandon.Contains(leavingPlayer.PlayerId)) {
                            string playerNameLower = leavingPlayer.Username.ToLower();
                            if (!this.abandonedPlayers.ContainsKey(playerNameLower)) {
                                this.abandonedPlayers.Add(playerNameLower, leavingPlayer.TablePosition);
                                this.logger.Warn("PLAYER ADDED TO ABBANDONED PALYERS :" + playerNameLower);
                                // the match the player is offered at its next login (LeavedMatch)
                                new MatchDataGateway().LogLastMatch(this.MatchId, leavingPlayer.Username, (int)leavingPlayer.TablePosition, this.ParentMatchChannel.MatchChannelId);
                            }
                            if (!this.substitutedPlayers.ContainsKey(playerNameLower)) {
                                this.substitutedPlayers.Add(playerNameLower, 0);
                            }
                            // Outside tournaments, open polls shrink to the remaining seats and
                            // the state returns to 0 (waiting for the leaver). Others are kept
                            // out, and the abandon timer starts: two minutes on first use, 60
                            // seconds once any poll has been answered. In a tournament the seat
                            // opens to others at once and no timer runs.
                            if (torneoID == 0) {
                                if (currentPoll != null) {
                                    this.currentPoll.ChangeRequiredResponses(this.NumberOfPlayers);
                                }
                                if (currentAbandonRequestPoll != null) {
                                    // The abandon request poll excludes its requester, so it
                                    // expects one answer fewer than the seats now filled.
                                    this.currentAbandonRequestPoll.ChangeRequiredResponses((this.NumberOfPlayers - 1));
                                }
                                currentPollStatus = 0;
                                this.allowOtherPlayers = false;                            
                                this.abandonTimer.Enabled = true;
                                this.abandonTimer.Start();
                            }
                            else {
                                this.allowOtherPlayers = true;
                            }
                            // Guest abandons are recorded by HdSerial. SetPlayerPosition removes
                            // the record if the guest comes back to the same seat.
                            if (e.Role == UserRole.Guest) {
                                PlayerDataGateway.AddGuestAbbandon(leavingPlayer.HdSerial);
                            }
                        }
                        else {
                            // Approved leave: the seat is marked substituted and the approval is
                            // used up. Others may sit, and the state moves to 1, so when the timer
                            // fires outside tournaments the wait-for-substitute poll is asked.
                            if (!this.substitutedPositions.Contains(leavingPlayer.TablePosition)) {
                                this.substitutedPositions.Add(leavingPlayer.TablePosition);
                            }
                            this.playersAllowedToAbandon.Remove(leavingPlayer.PlayerId);
                            this.allowOtherPlayers = true;
                            this.currentPollStatus = 1;
                            if (this.torneoID == 0) {
                                this.abandonTimer.Enabled = true;
                                this.abandonTimer.Start();
                            }
                        }
                    }
                    // Every seated leaver, approved or not, is announced to the whole channel with
                    // the freed flag true. SetPlayerPosition sends the same message with false
                    // when a seat is taken.
                    IMessage eventMessage = this.messageFactory.CreateEventMessagePlayerPositionSet(leavingPlayer.PlayerId, Convert.ToInt32(leavingPlayer.TablePosition), this.MatchId, true);
                    eventMessage.ContainerId = ParentMatchChannel.MatchChannelId;
                    this.ParentMatchChannel.SendMessageToAll(eventMessage);
                }
                else {
                    this.numOfUsers --;
                    this.numOfObservers --;
                }
            }
            this.logger.Warn("PLAYER LEAVED MATCH : " + e.Username);
            base.OnPlayerLeavedMatch(e);
        }

        /// <summary>
        /// Like the first abandon poll but without POLL_RESPONSE_ABBANDON, so players can only
        /// allow a substitute or close. Each seated player gets a copy and one answer per seat is
        /// expected.
        /// </summary>
        private void SendNoReasonAbandonPoll() {
            SortedList<int, string> allowedResponses = this.CreateAllowedResponsesForNoReasonAbandon();
            this.currentPoll = new PollManager(allowedResponses, POLL_RESPONSE_WAIT_ANOTHER, this.NumberOfPlayers);
            string question = string.Format("{0} giocatore/i hanno abbandonato la partita. Cosa si desidera fare?", this.abandonedPlayers.Count);
            IMessage message = this.messageFactory.CreateCommandMessagePollRequest(question, allowedResponses);
            this.SendMessageToPlayers(message);
        }

        /// <summary>
        /// Method called back when the nofify timer fires
        /// </summary>
        /// <param name="source"></param>
        /// <param name="e"></param>
        private void OnAbandonTimerElapsed(Object source, ElapsedEventArgs e) {
            // State 0: if the seats are still short of the count given by (int)MatchType, the
            // abandon poll goes out (wait, allow substitute, close); if they are full again, the
            // timer stops and the poll is dropped. Any other state asks whether to keep waiting
            // for a substitute or close. A new poll replaces currentPoll and loses the answers
            // given to an older one.
            if (this.currentPollStatus == 0) {
                if (this.NumberOfPlayers != (int)this.MatchType) {
                    SortedList<int, string> allowedResponses = this.CreateAllowedResponsesForAbandon();
                    this.currentPoll = new PollManager(allowedResponses, POLL_RESPONSE_WAIT_ANOTHER, this.NumberOfPlayers);
                    string question = string.Format("{0} giocatore/i hanno abbandonato la partita. Cosa si desidera fare?", this.abandonedPlayers.Count);
                    IMessage message = this.messageFactory.CreateCommandMessagePollRequest(question, allowedResponses);
                    this.SendMessageToPlayers(message);
                }
                else {
                    // The table is full again, so nothing needs deciding.
                    this.abandonTimer.Enabled = false;
                    this.abandonTimer.Stop();
                    this.currentPoll = null;
                }
            }
            else {
                // After a substitute was allowed or waited for, the only choices are to keep
                // waiting or to close. POLL_RESPONSE_CLOSE_TERMINATE is passed as the second
                // argument.
                SortedList<int, string> allowedResponses = this.CreateAllowedResponsesForWaitAnother();
                this.currentPoll = new PollManager(allowedResponses, POLL_RESPONSE_CLOSE_TERMINATE, this.NumberOfPlayers);
                string question = string.Format("La partita è sospesa in attesa di giocatori subentranti. Cosa si desidera fare?");
                IMessage message = this.messageFactory.CreateCommandMessagePollRequest(question, allowedResponses);
                this.SendMessageToPlayers(message);
            }
        }

        private void session_CommandMessageReceived(object sender, MessageEventArgs e) {
            //elaborazione del messaggio
            IMessage commandMessage = e.Message;
            // Command handling runs on the session's raising thread; only ready and start requests
            // lock inside ProcessCommandMessage.
            this.ProcessCommandMessage(commandMessage);
        }

        private void session_DocumentMessageReceived(object sender, MessageEventArgs e) {
            //elaborazione del messaggio
            IMessage documentMessage = e.Message;
            this.ProcessDocumentMessage(documentMessage);
        }

        private void session_EventMessageReceived(object sender, MessageEventArgs e) {
            //elaborazione del messaggio
            IMessage eventMessage = e.Message;
            this.ProcessEventMessage(eventMessage);
        }

        private void session_ErrorMessageReceived(object sender, MessageEventArgs e) {
            IMessage errorMessage = e.Message;
        }
        #endregion

        #region Protected Methods

        /// <summary>
        /// Process an incoming event message and perform the action defined by the message
        /// </summary>
        /// <param name="eventMessage"></param>
        protected override void ProcessEventMessage(IMessage eventMessage) {
            Guid userId = Guid.Empty;
            Guid receiverId = Guid.Empty;
            string username = string.Empty;
            string errorBody = string.Empty;
            int eventMessageCode = eventMessage.Code;
            switch (eventMessageCode) {
                case GameProtocolMessageCodes.EVENT_MESSAGE_CHANNEL_REJOIN_REQUEST:
                    break;
                case GameProtocolMessageCodes.EVENT_MESSAGE_MATCH_REJOIN_REQUEST:
                    break;
            }
        }

        /// <summary>
        /// Process an incoming command message and perform the action defined by the message
        /// </summary>
        /// <param name="commandMessage"></param>
        protected override void ProcessCommandMessage(IMessage commandMessage) {
            // The whole switch runs in one try block. Any exception from a handler is logged with
            // its first stack frame and the message code and body, and the command is dropped
            // without a reply.
            try {
                IMessage responseMessage = null;
                Guid userId = Guid.Empty;
                Guid receiverId = Guid.Empty;
                string username = string.Empty;
                int intval = -1;
                int positionInt = -1;
                Card cardBuf = null;
                CardSet cardSetBuf = null;
                int commandMessageCode = commandMessage.Code;
                switch (commandMessageCode) {
                    case GameProtocolMessageCodes.COMMAND_MESSAGE_GET_MATCH_DETAILS:
                        // Seats are reported only when occupied. A seat whose player left is sent
                        // as null even though the old object is still held.
                        IPlayer NordPlayerTemp = this.IsPositionOccupied(OnTablePosition.Nord) ? this.NordPlayer : null;
                        IPlayer EstPlayerTemp = this.IsPositionOccupied(OnTablePosition.Est) ? this.EstPlayer : null;
                        IPlayer OvestPlayerTemp = this.IsPositionOccupied(OnTablePosition.Ovest) ? this.OvestPlayer : null;
                        IPlayer SudPlayerTemp = this.IsPositionOccupied(OnTablePosition.Sud) ? this.SudPlayer : null;
                        responseMessage = this.messageFactory.CreateResponseMessageGetMatchDetails(commandMessage, this.MatchId, this.MatchType, this.MatchSetType, this.MatchStatus, this.AllowObservers, this.NumberOfSets, this.CurrentSet, this.NumberOfPlayers, this.NumberOfObservers, NordPlayerTemp, OvestPlayerTemp, SudPlayerTemp, EstPlayerTemp, torneoID, durataTurno, timeLessFourCards, timeLessTenCards, timeMoreTenCards);
                        this.session.SendMessage(responseMessage);
                        break;
                    case GameProtocolMessageCodes.COMMAND_MESSAGE_GET_MATCH_DETAILS_FOR_OBSERVER:
                        // Hand sizes for observers: a seated player's live hand is used when
                        // present, otherwise the saved copy in leavedUserCards. An empty seat
                        // therefore still shows how many cards wait for its substitute.
                        int NordPlayerCardsCount = 0, EstPlayerCardsCount = 0, SudPlayerCardsCount = 0, OvestPlayerCardsCount = 0;
                        if (IsPositionOccupied(OnTablePosition.Nord)) {
                            if (this.NordPlayer.PlayingCardSet != null) {
                                NordPlayerCardsCount = this.NordPlayer.PlayingCardSet.NumberOfCards;
                            }
                            else if (this.leavedUserCards[1] != null) {
                                NordPlayerCardsCount = this.leavedUserCards[1].NumberOfCards;
                            }
                        }
                        else {
                            if (this.leavedUserCards[1] != null) {
                                NordPlayerCardsCount = this.leavedUserCards[1].NumberOfCards;
                            }
                        }
                        
                        if (this.IsPositionOccupied(OnTablePosition.Sud)) {
                            if (this.SudPlayer.PlayingCardSet != null) {
                                SudPlayerCardsCount = this.SudPlayer.PlayingCardSet.NumberOfCards;
                            }
                            else if (this.leavedUserCards[3] != null) {
                                SudPlayerCardsCount = this.leavedUserCards[3].NumberOfCards;
                            }
                        }
                        else {
                            if (this.leavedUserCards[3] != null) {
                                SudPlayerCardsCount = this.leavedUserCards[3].NumberOfCards;
                            }
                        }

                        if (this.IsPositionOccupied(OnTablePosition.Est)) {
                            if (this.EstPlayer.PlayingCardSet != null) {
                                EstPlayerCardsCount = this.EstPlayer.PlayingCardSet.NumberOfCards;
                            }
                            else if (this.leavedUserCards[2] != null) {
                                EstPlayerCardsCount = this.leavedUserCards[2].NumberOfCards;
                            }
                        }
                        else {
                            if (this.leavedUserCards[2] != null) {
                                EstPlayerCardsCount = this.leavedUserCards[2].NumberOfCards;
                            }
                        }

                        if (this.IsPositionOccupied(OnTablePosition.Ovest)) {
                            if (this.OvestPlayer.PlayingCardSet != null) {
                                OvestPlayerCardsCount = this.OvestPlayer.PlayingCardSet.NumberOfCards;
                            }
                            else if (this.leavedUserCards[4] != null) {
                                OvestPlayerCardsCount = this.leavedUserCards[4].NumberOfCards;
                            }
                        }
                        else {
                            if (this.leavedUserCards[4] != null) {
                                OvestPlayerCardsCount = this.leavedUserCards[4].NumberOfCards;
                            }
                        }

                        // The per-seat flags are passed in the order Nord, Sud, Est, Ovest (slots
                        // 1, 3, 2, 4), matching the order of the card counts before them.
                        responseMessage = this.messageFactory.CreateResponseMessageGetMatchDetailsForObserver(commandMessage, this.DiscardCardSet, this.NordSudScore, this.NSCardSetOnTable, this.EstOvestScore, this.eoCardSetOnTable, this.PlayingCardStack.RemainingCardsCount, this.MatchType, NordPlayerCardsCount, SudPlayerCardsCount, EstPlayerCardsCount, OvestPlayerCardsCount, this.NordSudPozzettoTaken, this.estOvestPozzettoTaken, this.sideInTurn, this.leavedUsersCanDiscardStatus[1], this.leavedUsersCanDiscardStatus[3], this.leavedUsersCanDiscardStatus[2], this.leavedUsersCanDiscardStatus[4], this.leavedUsersPozzettoTakenStatus[1], this.leavedUsersPozzettoTakenStatus[3], this.leavedUsersPozzettoTakenStatus[2], this.leavedUsersPozzettoTakenStatus[4], this.CurrentSetStarted);
                        this.session.SendMessage(responseMessage);
                        break;
                    // A substitute asks for the hand of its seat. The saved copy is cloned into
                    // the seat's player object and the saved copy itself is sent back. A position
                    // outside the four seats sets no player hand.
                    case GameProtocolMessageCodes.COMMAND_MESSAGE_ASK_FOR_SUBSTITUTION:
                        OnTablePosition position = OnTablePosition.None;
                        GameProtocolMessageInterpreter.ParseCommandMessageSubstitution(commandMessage, out position);
                        positionInt = (int)position;
                        if (positionInt == (int)OnTablePosition.Nord) {
                            this.NordPlayer.PlayingCardSet = this.leavedUserCards[(int)positionInt].Clone();
                        }
                        else if (positionInt == (int)OnTablePosition.Est) {
                            this.EstPlayer.PlayingCardSet = this.leavedUserCards[(int)positionInt].Clone();
                        }
                        else if (positionInt == (int)OnTablePosition.Sud) {
                            this.SudPlayer.PlayingCardSet = this.leavedUserCards[(int)positionInt].Clone();
                        }
                        else if (positionInt == (int)OnTablePosition.Ovest) {
                            this.OvestPlayer.PlayingCardSet = this.leavedUserCards[(int)positionInt].Clone();
                        }
                        responseMessage = this.messageFactory.CreateResponseMessageForSubstitution(commandMessage, this.leavedUserCards[(int)positionInt]);
                        this.session.SendMessage(responseMessage);
                        break;
                    case GameProtocolMessageCodes.COMMAND_MESSAGE_SHUFFLING:
                        GameProtocolMessageInterpreter.ParseCommandMessageShuffling(commandMessage, out userId);
                        this.Shuffle(userId);
                        break;
                    case GameProtocolMessageCodes.COMMAND_MESSAGE_CUT_CARDSTACK:
                        GameProtocolMessageInterpreter.ParseCommandMessageCutCardStack(commandMessage, out userId);
                        this.CutCardStack(userId);
                        break;
                    // The deal is sent to every id in players, observers included, and each
                    // message carries that user's own PlayingCardSet.
                    case GameProtocolMessageCodes.COMMAND_MESSAGE_REQUEST_CARDS_DISTRIBUTION:
                        GameProtocolMessageInterpreter.ParseCommandMessageDistributeCards(commandMessage, out userId);
                        this.DistributesCards(userId, NUMBER_OF_CARDS);
                        PlayersCollection players = this.GetPlayers();
                        foreach (ServerPlayer player in players) {
                            responseMessage = this.messageFactory.CreateResponseMessageDistributeCards(commandMessage, player.PlayerId, player.PlayingCardSet);
                            player.SendMessage(responseMessage);
                        }
                        break;
                    // TakeACardFromStack broadcasts only that a card was drawn. The drawer alone
                    // learns which card it was, and the step is recorded afterwards.
                    case GameProtocolMessageCodes.COMMAND_MESSAGE_TAKE_CARD_FROM_STACK:
                        GameProtocolMessageInterpreter.ParseCommandMessageTakeCardFromStack(commandMessage, out userId);
                        Card tempCard = this.TakeACardFromStack(userId);
                        IPlayer player2 = this.GetPlayerById(userId);
                        responseMessage = this.messageFactory.CreateResponseMessageTakeACardFromStack(commandMessage, userId, tempCard);
                        player2.SendMessage(responseMessage);
                        this.UpdateMatchSteps();
                        break;
                    case GameProtocolMessageCodes.COMMAND_MESSAGE_MAKE_POZZETTI:
                        GameProtocolMessageInterpreter.ParseCommandMessageMakePozzetti(commandMessage, out userId);
                        this.CreatesPozzetti(userId);
                        break;
                    // Order: the discard, which may pass the turn or close the hand, then the
                    // snapshot, then the tournament last-turn check, which counts each discard.
                    case GameProtocolMessageCodes.COMMAND_MESSAGE_DISCARD_CARD:
                        GameProtocolMessageInterpreter.ParseCommandMessageDiscardCard(commandMessage, out userId, out cardBuf);
                        this.DiscardCard(userId, cardBuf);
                        this.UpdateMatchSteps();
                        this.CheckLastTurn();
                        break;
                    case GameProtocolMessageCodes.COMMAND_MESSAGE_TAKE_DISCARD_SET:
                        GameProtocolMessageInterpreter.ParseCommandMessageTakeDiscardSet(commandMessage, out userId);
                        this.TakeDiscardCardSet(userId);
                        this.UpdateMatchSteps();
                        break;
                    // The meld is applied, then echoed to everyone with the sender id so that
                    // clients place it on the right team's side. username is still empty here, so
                    // the raised event carries no name.
                    case GameProtocolMessageCodes.COMMAND_MESSAGE_PULL_DOWN_CARDSET:
                        GameProtocolMessageInterpreter.ParseCommandMessagePullDownCardSet(commandMessage, out userId, out cardSetBuf);
                        this.PullDownCardSet(userId, cardSetBuf);
                        responseMessage = this.messageFactory.CreateResponseMessageCardSetPulledDown(commandMessage, userId, cardSetBuf);
                        session.SendMessageToAll(responseMessage);
                        CardSetEventArgs eventArgs = new CardSetEventArgs(userId, username, cardSetBuf);
                        this.OnCardSetPulledDown(eventArgs);
                        this.UpdateMatchSteps();
                        break;
                    case GameProtocolMessageCodes.COMMAND_MESSAGE_SET_PLAYER_PERSONAL_STATUS:
                        GameProtocolMessageInterpreter.ParseCommandMessagePlayerChangeStatus(commandMessage, out userId, out intval);
                        PlayerPersonalStatus newStatus = PlayerPersonalStatus.Online;
                        newStatus = (PlayerPersonalStatus)intval;
                        this.ChangeStatus(userId, newStatus);
                        break;
                    // result starts as Occupato and stays so when the user ends up observing. This
                    // overload applies the abandon, blacklist and ban rules before seating.
                    case GameProtocolMessageCodes.COMMAND_MESSAGE_SET_PLAYER_POSITION:
                        GameProtocolMessageInterpreter.ParseCommandMessageSetPlayerPosition(commandMessage, out userId, out positionInt);
                        OnTablePosition newPosition = OnTablePosition.None;
                        newPosition = (OnTablePosition)positionInt;
                        MatchSetPositionResult result = MatchSetPositionResult.Occupato;
                        this.SetPlayerPosition(userId, newPosition, out result);
                        responseMessage = this.messageFactory.CreateResponseMessageSetMatchPosition(commandMessage, userId, result);
                        this.session.SendMessage(responseMessage);
                        break;
                    // ReadyToPlay and StartToPlay run under lock(this), so two such commands
                    // cannot interleave. StartToPlay also ignores a second start of the same hand.
                    case GameProtocolMessageCodes.COMMAND_MESSAGE_READY_TO_PLAY:
                        GameProtocolMessageInterpreter.ParseCommandMessageReadyToPlay(commandMessage, out userId);
                        lock (this) {
                            this.ReadyToPlay(userId);
                        }
                        break;
                    case GameProtocolMessageCodes.COMMAND_MESSAGE_START_TO_PLAY:
                        GameProtocolMessageInterpreter.ParseCommandMessageReadyToPlay(commandMessage, out userId);
                        lock (this) {
                            this.StartToPlay();
                        }
                        break;
                    case GameProtocolMessageCodes.COMMAND_MESSAGE_PLAYER_OBSERVING_MATCH:
                        GameProtocolMessageInterpreter.ParseCommandMessagePlayerObservingMatch(commandMessage, out userId);
                        this.ObserveMatch(userId);
                        break;
                    // Abandon request poll: sent to every seated player except the requester,
                    // expecting NumberOfPlayers - 1 answers, with the deny code as its second
                    // argument. A new request overwrites any open one together with its answers.
                    case GameProtocolMessageCodes.COMMAND_MESSAGE_ABBANDON_REQUEST:
                        GameProtocolMessageInterpreter.ParseCommandMessageAbandonRequest(commandMessage, out userId);
                        ServerPlayer abandonPlayer = (ServerPlayer)this.GetPlayerById(userId);
                        if (abandonPlayer != null) {
                            this.currentAbandonRequestPlayerId = userId;
                            SortedList<int, string> allowedResponses = this.CreateAllowedResponsesForAbandonRequest();
                            this.currentAbandonRequestPoll = new PollManager(allowedResponses, COMMAND_MESSAGE_ALLOW_ABBANDON_RESPONSE_DENY, (this.NumberOfPlayers - 1));
                            string question = string.Format("{0} ha chiesto di poter abbandonare in anticipo la partita. Cosa si desidera fare?", abandonPlayer.Username);
                            IMessage message = this.messageFactory.CreateCommandMessagePollRequest(question, allowedResponses);
                            this.SendMessageToPlayers(message, userId);
                        }
                        break;
                    // Same scheme for suspension. If it is granted, the match is saved and
                    // completed so that it can be restored later.
                    case GameProtocolMessageCodes.COMMAND_MESSAGE_SUSPENSION_REQUEST:
                        GameProtocolMessageInterpreter.ParseCommandMessageSuspensionRequest(commandMessage, out userId);
                        ServerPlayer suspensionPlayer = (ServerPlayer)this.GetPlayerById(userId);
                        if (suspensionPlayer != null) {
                            this.currentSuspensionRequestPlayerId = userId;
                            SortedList<int, string> allowedResponses = this.CreateAllowedResponsesForSuspensionRequest();
                            this.currentSuspensionRequestPoll = new PollManager(allowedResponses, COMMAND_MESSAGE_ALLOW_SUSPENSION_RESPONSE_DENY, (this.NumberOfPlayers - 1));
                            string question = string.Format("{0} ha chiesto di poter sospendere la partita. Sarà possibile riprenderla in un secondo momento. Cosa si desidera fare?", suspensionPlayer.Username);
                            IMessage message = this.messageFactory.CreateCommandMessagePollRequest(question, allowedResponses);
                            this.SendMessageToPlayers(message, userId);
                        }
                        break;
                    case GameProtocolMessageCodes.COMMAND_MESSAGE_GET_ALL_CARDSTACK:
                        // The order of the cards still to draw goes to an admin only.
                        IPlayer cardStackRequester = this.GetPlayerById(commandMessage.SenderId);
                        // Non-admins and unknown senders get no reply at all.
                        if (cardStackRequester != null && cardStackRequester.IsAdmin) {
                            responseMessage = this.messageFactory.CreateResponseMessageGetAllCardStack(commandMessage, this.playingCardStack);
                            this.session.SendMessage(responseMessage);
                        }
                        break;
					// Returns every compressed snapshot recorded so far, oldest first.
					case GameProtocolMessageCodes.COMMAND_MESSAGE_GET_MATCH_STEPS:
						responseMessage = this.messageFactory.CreateResponseMessageGetMatchSteps(commandMessage, this.MatchSteps);
                        this.session.SendMessage(responseMessage);
	                    break;
                    // Unlike the plain abandon request, this poll goes to every seated player,
                    // requester included, and waits for NumberOfPlayers answers.
                    case GameProtocolMessageCodes.COMMAND_MESSAGE_TECHNICAL_ABBANDON_REQUEST:
                        GameProtocolMessageInterpreter.ParseCommandMessageTechnicalAbandonRequest(commandMessage, out userId);
                        ServerPlayer technicalAbandonPlayer = (ServerPlayer)this.GetPlayerById(userId);
                        if (technicalAbandonPlayer != null) {
                            this.currentTechnicalAbandonRequestPlayerId = userId;
                            SortedList<int, string> allowedResponses = this.CreateAllowedResponsesForTechnicalAbandonRequest();
                            this.currentTechnicalAbandonRequestPoll = new PollManager(allowedResponses, COMMAND_MESSAGE_ALLOW_TECHNICAL_ABBANDON_RESPONSE_DENY, this.NumberOfPlayers);
                            string question = string.Format("{0} ha chiesto di poter abbandonare in anticipo la partita per motivi tecnici. Cosa si desidera fare?", technicalAbandonPlayer.Username);
                            IMessage message = this.messageFactory.CreateCommandMessagePollRequest(question, allowedResponses);
                            this.SendMessageToPlayers(message);
                        }
                        break;
                    // The leaver's username goes into BannedPlayersDirectory. SetPlayerPosition
                    // turns such a user away unless substitutedPlayers holds the name, in which
                    // case the seating lifts the ban.
                    case GameProtocolMessageCodes.COMMAND_MESSAGE_NO_REASON_ABBANDON:
                        GameProtocolMessageInterpreter.ParseCommandMessageNoReasonAbandon(commandMessage, out userId);
                        ServerPlayer noReasonAbandonPlayer = (ServerPlayer)PlayersDirectory.GetPlayerById(userId);
                        BannedPlayersDirectory.AddPlayer(noReasonAbandonPlayer.Username);
                        break;
                }
            }
            catch (Exception e) {
                StackTrace stackTrace = new StackTrace(e, true);
                this.logger.Warn("------------> ERRORE PROCESS COMMAND SERVERMATCH:" + e.Message);
                this.logger.Warn(stackTrace.GetFrame(0).GetMethod().Name);
                this.logger.Warn("Line: " + stackTrace.GetFrame(0).GetFileLineNumber());
                this.logger.Warn("Column: " + stackTrace.GetFrame(0).GetFileColumnNumber());
                this.logger.Warn("MESSAGE : " + commandMessage.Code + " - " + commandMessage.Body);
            }
        }

        /// <summary>
        /// Process an incoming document message and perform the action defined by the message
        /// </summary>
        /// <param name="documentMessage"></param>
        protected override void ProcessDocumentMessage(IMessage documentMessage) {
            Guid senderId = Guid.Empty;
            string senderName = string.Empty;
            IPlayer sender = null;
            int responseCode = -1;
            int winnerResponseCode = 0;
            bool endWaitForSubstitute = false;
            IMessage garbageMessage = null;
            IMessage sendMessage = null;
            int documentMessageCode = documentMessage.Code;
            switch (documentMessageCode) {
                // Chat is relayed unchanged to every session member. The name comes from the
                // player directory and is empty for an unknown sender id.
                case GameProtocolMessageCodes.DOCUMENT_MESSAGE_CHAT_MESSAGE:
                    sender = this.GetPlayerById(documentMessage.SenderId);
                    if (sender != null) {
                        senderId = sender.PlayerId;
                        senderName = sender.Username;
                    }
                    else {
                        senderId = documentMessage.SenderId;
                        senderName = string.Empty;
                    }
                    this.session.SendMessageToAll(documentMessage);
                    ChatMessageEventArgs eventArgs = new ChatMessageEventArgs(senderId, senderName, documentMessage.Body);
                    this.OnChatMessageReceived(eventArgs);
                    break;
                case GameProtocolMessageCodes.DOCUMENT_MESSAGE_RESPONSE_POLL:
                    // Answers are routed by code: each request poll has its own pair of codes, and
                    // any other code goes to currentPoll. An answer for a poll that is not open is
                    // dropped.
                    GameProtocolMessageInterpreter.ParseDocumentMessageResponseToPoll(documentMessage, out responseCode);
                    if (responseCode == COMMAND_MESSAGE_ALLOW_ABBANDON_RESPONSE_ALLOW || responseCode == COMMAND_MESSAGE_ALLOW_ABBANDON_RESPONSE_DENY) {
                        if (this.currentAbandonRequestPoll != null) {
                            this.currentAbandonRequestPoll.AddResponse(responseCode);
                            // Once every answer is in, an allow win counts only when
                            // codePercentege equals NumberOfPlayers - 1. Otherwise the requester
                            // gets a refusal and the result becomes a deny. Example: with four
                            // seated players the value must be 3.
                            if (this.currentAbandonRequestPoll.IsCompleted()) {
                                int codePercentege = 0;
                                winnerResponseCode = this.currentAbandonRequestPoll.GetWinnerResponseCode(out codePercentege);
                                switch (winnerResponseCode) {
                                    case COMMAND_MESSAGE_ALLOW_ABBANDON_RESPONSE_ALLOW:
                                        if (codePercentege == (this.NumberOfPlayers - 1)) {
                                            // Being on this list sends the player's later leave
                                            // down the approved branch of OnPlayerLeavedMatch,
                                            // with no abandon record and the seat opened to
                                            // substitutes.
                                            this.playersAllowedToAbandon.Add(this.currentAbandonRequestPlayerId);
                                            garbageMessage = this.messageFactory.CreateResponseMessageAbandonRequest(this.currentAbandonRequestPlayerId, true);
                                            this.session.SendMessage(garbageMessage);
                                        }
                                        else {
                                            garbageMessage = this.messageFactory.CreateResponseMessageAbandonRequest(this.currentAbandonRequestPlayerId, false);
                                            this.session.SendMessage(garbageMessage);
                                            winnerResponseCode = COMMAND_MESSAGE_ALLOW_ABBANDON_RESPONSE_DENY;
                                        }
                                        break;
                                    case COMMAND_MESSAGE_ALLOW_ABBANDON_RESPONSE_DENY:
                                        garbageMessage = this.messageFactory.CreateResponseMessageAbandonRequest(this.currentAbandonRequestPlayerId, false);
                                        this.session.SendMessage(garbageMessage);
                                        break;
                                }
                                // The poll is closed before the outcome goes out. A denial is
                                // broadcast as PollCompleted, and a grant as AbandonRequestAllowed
                                // naming the requester.
                                this.currentAbandonRequestPoll = null;
                                if (winnerResponseCode == COMMAND_MESSAGE_ALLOW_ABBANDON_RESPONSE_DENY) {
                                    garbageMessage = this.messageFactory.CreateEventMessagePollCompleted(winnerResponseCode);
                                    this.session.SendMessageToAll(garbageMessage);
                                }
                                else {
                                    garbageMessage = this.messageFactory.CreateEventMessageAbandonRequestAllowed(this.currentAbandonRequestPlayerId);
                                    this.session.SendMessageToAll(garbageMessage);
                                }
                            }
                        }
                    }
                    else if (responseCode == COMMAND_MESSAGE_ALLOW_SUSPENSION_RESPONSE_ALLOW || responseCode == COMMAND_MESSAGE_ALLOW_SUSPENSION_RESPONSE_DENY) {
                        if (this.currentSuspensionRequestPoll != null) {
                            this.currentSuspensionRequestPoll.AddResponse(responseCode);
                            if (this.currentSuspensionRequestPoll.IsCompleted()) {
                                int codePercentege = 0;
                                winnerResponseCode = this.currentSuspensionRequestPoll.GetWinnerResponseCode(out codePercentege);
                                switch (winnerResponseCode) {
                                    case COMMAND_MESSAGE_ALLOW_SUSPENSION_RESPONSE_ALLOW:
                                        // Same rule as for abandon: with four seated players the
                                        // value must equal 3, or the suspension is refused.
                                        if (codePercentege == (this.NumberOfPlayers - 1)) {
                                            garbageMessage = this.messageFactory.CreateResponseMessageSuspensionRequest(this.currentSuspensionRequestPlayerId, true);
                                            this.session.SendMessage(garbageMessage);
                                        }
                                        else {
                                            garbageMessage = this.messageFactory.CreateResponseMessageSuspensionRequest(this.currentSuspensionRequestPlayerId, false);
                                            this.session.SendMessage(garbageMessage);
                                            winnerResponseCode = COMMAND_MESSAGE_ALLOW_SUSPENSION_RESPONSE_DENY;
                                        }
                                        break;
                                    case COMMAND_MESSAGE_ALLOW_SUSPENSION_RESPONSE_DENY:
                                        garbageMessage = this.messageFactory.CreateResponseMessageSuspensionRequest(this.currentSuspensionRequestPlayerId, false);
                                        this.session.SendMessage(garbageMessage);
                                        break;
                                }
                                this.currentSuspensionRequestPoll = null;
                                if (winnerResponseCode == COMMAND_MESSAGE_ALLOW_SUSPENSION_RESPONSE_DENY) {
                                    garbageMessage = this.messageFactory.CreateEventMessagePollCompleted(winnerResponseCode);
                                    this.session.SendMessageToAll(garbageMessage);
                                }
                                else {
                                    // The model is saved while the status is still a playing one,
                                    // because SaveMatchModel skips Completed matches. Saving after
                                    // the status change would write nothing.
                                    this.SaveMatchModel();
                                    this.MatchStatus = MatchStatus.Completed;
                                    garbageMessage = this.messageFactory.CreateEventMessageSuspensionRequestAllowed();
                                    this.session.SendMessageToAll(garbageMessage);
                                }
                            }
                        }
                    }
                    else if (responseCode == COMMAND_MESSAGE_ALLOW_TECHNICAL_ABBANDON_RESPONSE_ALLOW || responseCode == COMMAND_MESSAGE_ALLOW_TECHNICAL_ABBANDON_RESPONSE_DENY) {
                        if (this.currentTechnicalAbandonRequestPoll != null) {
                            this.currentTechnicalAbandonRequestPoll.AddResponse(responseCode);
                            if (this.currentTechnicalAbandonRequestPoll.IsCompleted()) {
                                int codePercentege = 0;
                                winnerResponseCode = this.currentTechnicalAbandonRequestPoll.GetWinnerResponseCode(out codePercentege);
                                switch (winnerResponseCode) {
                                    // A technical abandon needs only the winning code, with no
                                    // count check. The name is recorded lowercase for
                                    // IsTechnicalAbandonedPlayer, and the id joins
                                    // playersAllowedToAbandon so the leave is treated as approved.
                                    case COMMAND_MESSAGE_ALLOW_TECHNICAL_ABBANDON_RESPONSE_ALLOW:
                                        sender = this.GetPlayerById(this.currentTechnicalAbandonRequestPlayerId);
                                        if (sender != null) {
                                            if (!this.technicalAbandonPlayers.Contains(sender.Username.ToLower())) {
                                                this.technicalAbandonPlayers.Add(sender.Username.ToLower());
                                            }
                                        }
                                        this.playersAllowedToAbandon.Add(this.currentTechnicalAbandonRequestPlayerId);
                                        garbageMessage = this.messageFactory.CreateResponseMessageTechnicalAbandonRequest(this.currentTechnicalAbandonRequestPlayerId, true);
                                        this.session.SendMessage(garbageMessage);
                                        break;
                                    case COMMAND_MESSAGE_ALLOW_TECHNICAL_ABBANDON_RESPONSE_DENY:
                                        garbageMessage = this.messageFactory.CreateResponseMessageTechnicalAbandonRequest(this.currentTechnicalAbandonRequestPlayerId, false);
                                        this.session.SendMessage(garbageMessage);
                                        break;
                                }
                                this.currentTechnicalAbandonRequestPoll = null;
                                if (winnerResponseCode == COMMAND_MESSAGE_ALLOW_TECHNICAL_ABBANDON_RESPONSE_DENY) {
                                    garbageMessage = this.messageFactory.CreateEventMessagePollCompleted(winnerResponseCode);
                                    this.session.SendMessageToAll(garbageMessage);
                                }
                                else {
                                    garbageMessage = this.messageFactory.CreateEventMessageTechnicalAbandonRequestAllowed(this.currentTechnicalAbandonRequestPlayerId);
                                    this.session.SendMessageToAll(garbageMessage);
                                }
                            }
                        }
                    }
                    else {
                        // General poll about absent players. AddResponse counts the answer, and
                        // the winner is read only after all expected answers have arrived.
                        if (this.currentPoll != null) {
                            this.currentPoll.AddResponse(responseCode);
                            if (this.currentPoll.IsCompleted()) {
                                winnerResponseCode = this.currentPoll.GetWinnerResponseCode();
                                switch (winnerResponseCode) {
                                    // Keep waiting for the absent players: back to state 0 with
                                    // the seats closed to newcomers. The timer restarts at 60
                                    // seconds; if seats are still missing when it fires, the
                                    // abandon poll is asked again.
                                    case POLL_RESPONSE_ABBANDON:
                                        this.currentPollStatus = 0;
                                        this.allowOtherPlayers = false;
                                        this.abandonTimer.Interval = POLL_TIMEOUT;
                                        this.abandonTimer.Enabled = true;
                                        this.abandonTimer.Start();
                                        break;
                                    // Allow substitutes: state 1 and seats open. Each absent
                                    // player gets a penalty, the seat is marked substituted, the
                                    // penalty is stored under the name, and PlayerAbandonedMatch
                                    // is raised. Example: a Nord leaver with Nord/Sud at 1000 and
                                    // Est/Ovest at 1450 gives a difference of 450, GetPoints of 2,
                                    // and a penalty of 4.
                                    case POLL_RESPONSE_WAIT_ANOTHER:
                                        this.currentPollStatus = 1;
                                        this.abandonTimer.Interval = POLL_TIMEOUT;
                                        this.abandonTimer.Enabled = true;
                                        this.abandonTimer.Start();
                                        this.allowOtherPlayers = true;
                                        foreach (KeyValuePair<string, OnTablePosition> entry in this.abandonedPlayers) {
                                            int penalty = ComputePenaltyForAbandon(entry.Value);
                                            if (!this.substitutedPositions.Contains(entry.Value)) {
                                                this.substitutedPositions.Add(entry.Value);
                                            }
                                            if (!this.substitutedPlayers.ContainsKey(entry.Key.ToLower())) {
                                                this.substitutedPlayers.Add(entry.Key.ToLower(), penalty);
                                            }
                                            else {
                                                this.substitutedPlayers[entry.Key] = penalty;
                                            }
                                            PlayerEventArgs eventArgs2 = new PlayerEventArgs(entry.Key, penalty);
                                            this.OnPlayerAbandonedMatch(eventArgs2);
                                        }
                                        // With the list empty, the previous players can no longer
                                        // reclaim seats by name. They sit like anyone else now
                                        // that seats are open.
                                        abandonedPlayers.Clear();
                                        break;
                                    // Keep waiting for a substitute: state 2 with the seats open.
                                    // The timer restarts, and its next firing asks the
                                    // wait-for-substitute poll again.
                                    case POLL_RESPONSE_CLOSE:
                                        this.currentPollStatus = 2;
                                        this.allowOtherPlayers = true;
                                        this.abandonTimer.Interval = POLL_TIMEOUT;
                                        this.abandonTimer.Enabled = true;
                                        this.abandonTimer.Start();
                                        break;
                                    // Close the match. From set 3 on, the hand is scored without a
                                    // closure bonus and penalties are taken from those scores;
                                    // before set 3 no final score is computed and each penalty
                                    // recomputes table scores on a copy. Either way every absent
                                    // player raises PlayerAbandonedMatch.
                                    case POLL_RESPONSE_CLOSE_TERMINATE:
                                        this.currentPollStatus = 3;
                                        this.abandonTimer.Enabled = false;
                                        this.abandonTimer.Stop();
                                        this.MatchStatus = MatchStatus.Completed;
                                        if (this.CurrentSet >= 3) {
                                            this.ComputeFinalScore(this.sideInTurn, false);
                                            endWaitForSubstitute = true;
                                        }
                                        else {
                                            endWaitForSubstitute = false;
                                        }
                                        foreach(KeyValuePair<string, OnTablePosition> entry in this.abandonedPlayers) {
                                            if (!this.substitutedPositions.Contains(entry.Value)) {
                                                this.substitutedPositions.Add(entry.Value);
                                            }
                                            int penalty = ComputePenaltyForAbandon(entry.Value, endWaitForSubstitute);
                                            PlayerEventArgs eventArgs2 = new PlayerEventArgs(entry.Key, penalty);
                                            this.OnPlayerAbandonedMatch(eventArgs2);
                                        }
                                        abandonedPlayers.Clear();
                                        // The finished-match broadcast and completion event,
                                        // flagged true, go out only from set 3 on. Earlier closes
                                        // end the match silently apart from the poll result.
                                        if (this.CurrentSet >= 3) {
                                            sendMessage = this.messageFactory.CreateEventMessageMatchFinished(nordSudScoreTable, estOvestScoreTable);
                                            this.session.SendMessageToAll(sendMessage);
                                            MatchEventArgs matchEventArgs = new MatchEventArgs(this.MatchId, this.MatchName, true);
                                            this.OnMatchCompleted(matchEventArgs);
                                        }
                                        break;
                                    // Any other winning code stops the timer and opens the seats.
                                    default:
                                        this.abandonTimer.Enabled = false;
                                        this.abandonTimer.Stop();
                                        this.allowOtherPlayers = true;
                                        break;
                                }
                                // Every finished general poll ends with a PollCompleted broadcast
                                // carrying the winning code, whatever branch ran.
                                sendMessage = this.messageFactory.CreateEventMessagePollCompleted(winnerResponseCode);
                                this.session.SendMessageToAll(sendMessage);
                            }
                        }
                    }
                    break;
            }
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Joining goes through the session, whose UserJoinedSession event then reaches
        /// OnPlayerJoinedMatch.
        /// </summary>
        public override void JoinMatch(Guid playerId, string username) {
            this.session.JoinSession(playerId, username);
        }

		/// <summary>
		/// Leaving likewise goes through the session, so the abandon logic runs from its
		/// UserLeavedSession event.
		/// </summary>
		public override void LeaveMatch(Guid playerId) {
            this.session.LeaveSession(playerId);
        }

        /// <summary>
        /// Shuffles the current stack and records a step. The shuffle event is broadcast only for a
        /// named player, so ReadyToPlay's shuffle with Guid.Empty is silent to clients.
        /// </summary>
        public override void Shuffle(Guid playerId) {
            this.logger.Warn("--------->Shuffle " + this.MatchName);
            this.PlayingCardStack.Shuffle();
            if (playerId != Guid.Empty) {
                IMessage eventMessage = this.messageFactory.CreateEventMessageShuffling(playerId);
                this.session.SendMessageToAll(eventMessage);
            }
            CardStackEventArgs eventArgs
                = new CardStackEventArgs(playerId, string.Empty);
            this.OnCardStackShuffled(eventArgs);
            this.UpdateMatchSteps();
        }

        /// <summary>
        /// Cuts the stack and announces it with an empty sender whatever playerId is given. It
        /// always returns null.
        /// </summary>
        public override Card[] CutCardStack(Guid playerId) {
            this.PlayingCardStack.Cut();
            IMessage eventMessage
                = this.messageFactory.CreateEventMessageCardStackCutted(Guid.Empty);
            this.session.SendMessageToAll(eventMessage);
            CardStackEventArgs eventArgs
                = new CardStackEventArgs(Guid.Empty, string.Empty);
            this.OnCardStackCutted(eventArgs);
            this.UpdateMatchSteps();
            return null;
        }

        /// <summary>
        /// Splits hands from the stack and assigns them so that cardSet1 goes to the starter and
        /// the rest follow turn order Nord, Est, Sud, Ovest. Example: with Sud starting, Sud gets
        /// cardSet1, Ovest cardSet2, Nord cardSet3 and Est cardSet4. Each seat's saved slot gets a
        /// copy of its hand.
        /// </summary>
        public override void DistributesCards(Guid playerId, int numOfCardsToDistribute) {
                Card[] cardSet1;
                Card[] cardSet2;
                Card[] cardSet3;
                Card[] cardSet4;
                int cardOutsideStack = 0;
            // Two-player deals only Nord and Est; Sud and Ovest are never given cards.
            if (this.MatchType == MatchType.TwoPlayer) {
                this.PlayingCardStack.GetCardSets(out cardSet1, out cardSet2, numOfCardsToDistribute);
                Card[] nordCardSet;
                Card[] estCardSet;
                if (this.PlayerWhoStartSet.TablePosition == OnTablePosition.Nord) {
                    nordCardSet = cardSet1;
                    estCardSet = cardSet2;
                }
                else {
                    nordCardSet = cardSet2;
                    estCardSet = cardSet1;
                }
                if (this.NordPlayer != null) {
                    this.NordPlayer.PlayingCardSet = new CardSet(nordCardSet);
                    // cardOutsideStack is overwritten by each seat, so the broadcast carries the
                    // size of the last hand assigned, 11 in a normal deal, not a total.
                    cardOutsideStack = this.NordPlayer.PlayingCardSet.ListOfPlayingCards.Count;
                    this.leavedUserCards[1] = this.NordPlayer.PlayingCardSet.Clone();
                }
                if (this.EstPlayer != null) {
                    this.EstPlayer.PlayingCardSet = new CardSet(estCardSet);
                    cardOutsideStack = this.EstPlayer.PlayingCardSet.ListOfPlayingCards.Count;
                    this.leavedUserCards[2] = this.EstPlayer.PlayingCardSet.Clone();
                }
            }
            if (this.MatchType == MatchType.FourPlayer) {
                this.PlayingCardStack.GetCardSets(out cardSet1, out cardSet2, out cardSet3, out cardSet4, numOfCardsToDistribute);
                // se isCarteUgualiTurno è settata a true modifica le assegnazioni
                if (this.isCarteUgualiTurno) {
                    if (currentSet == 1) {
                        cardSet1 = cu_firstCardSet;
                        cardSet2 = cu_secondCardSet;
                        cardSet3 = cu_thirdCardSet;
                        cardSet4 = cu_fourthCardSet;
                    }
                    else if (currentSet == 2) {
                        cardSet1 = cu_firstCardSet1;
                        cardSet2 = cu_secondCardSet1;
                        cardSet3 = cu_thirdCardSet1;
                        cardSet4 = cu_fourthCardSet1;
                    }
                    else if (currentSet == 3) {
                        cardSet1 = cu_firstCardSet2;
                        cardSet2 = cu_secondCardSet2;
                        cardSet3 = cu_thirdCardSet2;
                        cardSet4 = cu_fourthCardSet2;                        
                    }
                }
                Card[] nordCardSet;
                Card[] estCardSet;
                Card[] sudCardSet;
                Card[] ovestCardSet;
                if (this.PlayerWhoStartSet.TablePosition == OnTablePosition.Nord) {
                    nordCardSet = cardSet1;
                    estCardSet = cardSet2;
                    sudCardSet = cardSet3;
                    ovestCardSet = cardSet4;
                }
                else if (this.PlayerWhoStartSet.TablePosition == OnTablePosition.Est) {
                    nordCardSet = cardSet4;
                    estCardSet = cardSet1;
                    sudCardSet = cardSet2;
                    ovestCardSet = cardSet3;
                }
                else if (this.PlayerWhoStartSet.TablePosition == OnTablePosition.Sud) {
                    nordCardSet = cardSet3;
                    estCardSet = cardSet4;
                    sudCardSet = cardSet1;
                    ovestCardSet = cardSet2;
                }
                else {
                    nordCardSet = cardSet2;
                    estCardSet = cardSet3;
                    sudCardSet = cardSet4;
                    ovestCardSet = cardSet1;
                }
                if (this.NordPlayer != null) {
                    this.NordPlayer.PlayingCardSet = new CardSet(nordCardSet);
                    cardOutsideStack = this.NordPlayer.PlayingCardSet.ListOfPlayingCards.Count;
                    this.leavedUserCards[1] = this.NordPlayer.PlayingCardSet.Clone();
                }
                if (this.EstPlayer != null) {
                    this.EstPlayer.PlayingCardSet = new CardSet(estCardSet);
                    cardOutsideStack = this.EstPlayer.PlayingCardSet.ListOfPlayingCards.Count;
                    this.leavedUserCards[2] = this.EstPlayer.PlayingCardSet.Clone();
                }
                if (this.SudPlayer != null) {
                    this.SudPlayer.PlayingCardSet = new CardSet(sudCardSet);
                    cardOutsideStack = this.SudPlayer.PlayingCardSet.ListOfPlayingCards.Count;
                    this.leavedUserCards[3] = this.SudPlayer.PlayingCardSet.Clone();
                }
                if (this.OvestPlayer != null) {
                    this.OvestPlayer.PlayingCardSet = new CardSet(ovestCardSet);
                    cardOutsideStack = this.OvestPlayer.PlayingCardSet.ListOfPlayingCards.Count;
                    this.leavedUserCards[4] = this.OvestPlayer.PlayingCardSet.Clone();
                }
            }
            IMessage eventMessage
                = this.messageFactory.CreateEventMessageCardsDistributed(Guid.Empty, cardOutsideStack);
            this.session.SendMessageToAll(eventMessage);
            CardStackEventArgs eventArgs = new CardStackEventArgs(Guid.Empty, string.Empty, this.playingCardStack);
            this.OnCardStackDistributed(eventArgs);
        }

        /// <summary>
        /// Takes two pozzetti off the stack: 11 and 11, or 18 and 11 for ThreePlayer.
        /// cardOutsideStack is their sum, 22 or 29. In carte uguali mode the stored pozzetti for
        /// sets 1 to 3 are used; for any other set the old ones stay and the count sent is 0.
        /// </summary>
        public override void CreatesPozzetti(Guid playerId) {
            Card[] pozzettoCardSet1;
            Card[] pozzettoCardSet2;
            int cardOutsideStack = 0;
            if (!this.isCarteUgualiTurno) {
                if (this.MatchType != MatchType.ThreePlayer) {
                    this.PlayingCardStack.GetPozzetti(out pozzettoCardSet1, 11, out pozzettoCardSet2, 11);
                }
                else {
                    this.PlayingCardStack.GetPozzetti(out pozzettoCardSet1, 18, out pozzettoCardSet2, 11);
                }
                this.TopPozzetto = new CardSet(pozzettoCardSet1);
                cardOutsideStack += this.TopPozzetto.ListOfPlayingCards.Count;
                this.BottomPozzetto = new CardSet(pozzettoCardSet2);
                cardOutsideStack += this.BottomPozzetto.ListOfPlayingCards.Count;
            }
            else {
                if (currentSet == 1) {
                    this.TopPozzetto = new CardSet(cu_topPozzetto);
                    cardOutsideStack += this.TopPozzetto.ListOfPlayingCards.Count;
                    this.BottomPozzetto = new CardSet(cu_bottomPozzetto);
                    cardOutsideStack += this.BottomPozzetto.ListOfPlayingCards.Count;
                }
                else if (currentSet == 2) {
                    this.TopPozzetto = new CardSet(cu_topPozzetto1);
                    cardOutsideStack += this.TopPozzetto.ListOfPlayingCards.Count;
                    this.BottomPozzetto = new CardSet(cu_bottomPozzetto1);
                    cardOutsideStack += this.BottomPozzetto.ListOfPlayingCards.Count;
                }
                else if (currentSet == 3) {
                    this.TopPozzetto = new CardSet(cu_topPozzetto2);
                    cardOutsideStack += this.TopPozzetto.ListOfPlayingCards.Count;
                    this.BottomPozzetto = new CardSet(cu_bottomPozzetto2);
                    cardOutsideStack += this.BottomPozzetto.ListOfPlayingCards.Count;
                }
            }
            IMessage eventMessage
                = this.messageFactory.CreateEventMessagePozzettiMaked(Guid.Empty, cardOutsideStack);
            this.session.SendMessageToAll(eventMessage);
            CardStackEventArgs eventArgs = new CardStackEventArgs(Guid.Empty, string.Empty, this.playingCardStack);
            this.OnPozzettiMaked(eventArgs);
            this.UpdateMatchSteps();
        }

        /// <summary>
        /// The drawer may now discard, and both the flag and the new hand are saved to its slot
        /// before the broadcast, so a drop right after drawing keeps that state.
        /// </summary>
        public override Card TakeACardFromStack(Guid playerId) {
            Card card;
            ServerPlayer player = (ServerPlayer)this.GetPlayerById(playerId);
            card = player.TakeACardFromStack(this.PlayingCardStack);
            player.CanDiscard = true;
            this.leavedUsersCanDiscardStatus[(int)player.TablePosition] = true;
            this.leavedUserCards[(int)player.TablePosition] = player.PlayingCardSet.Clone();
            IMessage eventMessage
                = this.messageFactory.CreateEventMessageCardTakenFromStack(player.PlayerId);
            this.session.SendMessageToAll(eventMessage);
            CardStackEventArgs eventArgs
                = new CardStackEventArgs(player.PlayerId, player.Username);
            this.OnCardTakenFromStack(eventArgs);
            return card;
        }

        /// <summary>
        /// The card is added to the pile before the player's own DiscardCard runs. Then the flag
        /// and hand are saved, the new hand size is broadcast, and CheckClosingCondition decides
        /// the next turn or the end of the hand.
        /// </summary>
        public override Card DiscardCard(Guid playerId, Card card) {
            Card playerCard;
            ServerPlayer player = (ServerPlayer)this.GetPlayerById(playerId);
            this.discardCardSet.AddCard(card);
            playerCard = player.DiscardCard(card);
            player.CanDiscard = false;
            this.leavedUsersCanDiscardStatus[(int)player.TablePosition] = false;
            this.leavedUserCards[(int)player.TablePosition] = player.PlayingCardSet.Clone();
            IMessage eventMessage
                = this.messageFactory.CreateEventMessageCardDiscarded(player.PlayerId, card, player.PlayingCardSet.NumberOfCards);
            this.session.SendMessageToAll(eventMessage);
            CardEventArgs eventArgs = new CardEventArgs(player.PlayerId, player.Username, card);
            this.OnCardDiscarded(eventArgs);
            this.CheckClosingCondition(player);
            return playerCard;
        }

		/// <summary>
		/// Turns the top card of the stack face up to start the pile. The sender is empty and the
		/// hand size is 0, since no player discarded it.
		/// </summary>
		public void DiscardCard() {
			Card pozzettoCard;
			pozzettoCard = this.PlayingCardStack.GetCard();
			this.discardCardSet.AddCard(pozzettoCard);
			IMessage eventMessage
				= this.messageFactory.CreateEventMessageCardDiscarded(Guid.Empty, pozzettoCard, 0);
			this.session.SendMessageToAll(eventMessage);
		}

        /// <summary>
        /// Decides what follows a discard or a meld that empties the hand. In four-player games,
        /// the designated partner's discard first triggers the show to the pozzetto taker. An empty
        /// hand either closes the hand, if the team already holds a pozzetto, or takes one.
        /// Otherwise the hand ends when two or fewer cards remain in the stack, or the turn passes.
        /// </summary>
        private void CheckClosingCondition(IPlayer player) {
            ServerPlayer tempPlayer = (ServerPlayer)player;
            if (this.MatchType == MatchType.FourPlayer) {
                if (tempPlayer.PlayerId == this.ns_PlayerWhoShowsPozzetto && !this.ns_PozzetoShowed) {
                    this.SendShowPozzettoMessage(tempPlayer.TablePosition);
                }
                else if (tempPlayer.PlayerId == this.eo_PlayerWhoShowsPozzetto && !this.eo_PozzetoShowed) {
                    this.SendShowPozzettoMessage(tempPlayer.TablePosition);
                }
            }
            if (tempPlayer.PlayingCardSet.ListOfPlayingCards.Count == 0) {
                // Closing needs a pozzetto already taken by the player or the partner. The closure
                // earns the bonus, then set or match completion is checked.
                if (this.HasTakenPozzetto(tempPlayer)) {
                    this.ComputeFinalScore(tempPlayer.TablePosition);
                    this.CheckClosingMatchConditions();
                }
                else {
                    // First time out of cards: the player takes the next pozzetto, the team is
                    // flagged and the new hand saved. If the hand was emptied by a discard
                    // (CanDiscard false), the turn passes.
                    this.TakePozzetto(tempPlayer.PlayerId);
                    this.SetPozzettoTaken(tempPlayer);
                    this.leavedUserCards[(int)tempPlayer.TablePosition] = tempPlayer.PlayingCardSet.Clone();
                    if (tempPlayer.CanDiscard == false) {
                        ServerPlayer nextPlayer = this.GetNextPlayerInTurn(tempPlayer);
                        tempPlayer.ChangeMatchStatus(PlayerMatchStatus.IsPlaying);
                        this.leavedUsersMatchStatus[(int)tempPlayer.TablePosition] = PlayerMatchStatus.IsPlaying;
                        this.SetPlayerInTurn(nextPlayer);
                    }
                    else {
                        // Emptied by a meld, the player keeps the turn and must still discard. In
                        // four-player games the pozzetto is shown to them at once, and the team's
                        // show is marked done.
                        if (this.MatchType == MatchType.FourPlayer) {
                            IMessage message = null;
                            message = this.messageFactory.CreateCommandMessageShowPozzetto(tempPlayer.PlayerId);
                            this.session.SendMessage(message);
                            if (tempPlayer.TablePosition == OnTablePosition.Nord || tempPlayer.TablePosition == OnTablePosition.Sud) {
                                this.ns_PozzetoShowed = true;
                                this.ns_PlayerWhoShowsPozzetto = Guid.Empty;
                            }
                            if (tempPlayer.TablePosition == OnTablePosition.Est || tempPlayer.TablePosition == OnTablePosition.Ovest) {
                                this.eo_PozzetoShowed = true;
                                this.eo_PlayerWhoShowsPozzetto = Guid.Empty;
                            }
                        }
                    }
                }
            }
            else {
                // With two or fewer cards left in the stack, the hand ends without a closure bonus
                // and each team lacking a pozzetto is penalized. Example: a discard with 2 cards
                // left ends the hand; with 3 the turn passes.
                if (this.playingCardStack.RemainingCardsCount <= 2) {
                    this.ComputeFinalScore(tempPlayer.TablePosition, false);
                    this.CheckClosingMatchConditions();
                }
                else {
                    ServerPlayer nextPlayer = this.GetNextPlayerInTurn(tempPlayer);
                    tempPlayer.ChangeMatchStatus(PlayerMatchStatus.IsPlaying);
                    this.leavedUsersMatchStatus[(int)tempPlayer.TablePosition] = PlayerMatchStatus.IsPlaying;
                    this.SetPlayerInTurn(nextPlayer);
                }
            }
        }

        /// <summary>
        /// Nord/Sud and Est/Ovest share one flag per team, so a player counts as having taken a
        /// pozzetto when the partner took it. Any other position gives false.
        /// </summary>
        private bool HasTakenPozzetto(ServerPlayer player) {
            bool playerHasTaken = false;
            switch (player.TablePosition) {
                case OnTablePosition.Nord:
                    playerHasTaken = (player.HasPozzetto || this.NordSudPozzettoTaken);
                    break;
                case OnTablePosition.Sud:
                    playerHasTaken = (player.HasPozzetto || this.NordSudPozzettoTaken);
                    break;
                case OnTablePosition.Est:
                    playerHasTaken = (player.HasPozzetto || this.EstOvestPozzettoTaken);
                    break;
                case OnTablePosition.Ovest:
                    playerHasTaken = (player.HasPozzetto || this.EstOvestPozzettoTaken);
                    break;
            }
            return playerHasTaken;
        }

        /// <summary>
        /// Libera matches end when either team's grand total reaches 2005; other set types end when
        /// currentSet reaches numberOfSets. Otherwise the set is announced, currentSet advances and
        /// the next hand waits for ReadyToPlay. Example: TreSet ends after the hand that closes
        /// with currentSet at 3.
        /// </summary>
        private void CheckClosingMatchConditions() {
            if (this.MatchSetType == MatchSetType.Libera) {
                if (this.NordSudScore >= ServerMatch.FINAL_SCORE || this.EstOvestScore >= ServerMatch.FINAL_SCORE) {
                    this.MatchStatus = MatchStatus.Completed;
                    IMessage eventMessage = this.messageFactory.CreateEventMessageMatchFinished(this.nordSudScoreTable, this.estOvestScoreTable);
                    this.session.SendMessageToAll(eventMessage);
                    MatchEventArgs matchEventArgs = new MatchEventArgs(this.MatchId, this.MatchName);
                    this.OnMatchCompleted(matchEventArgs);
                    // Both tables are reset after the final result has been broadcast, so the
                    // message carries the closing scores.
                    this.nordSudScoreTable.Reset();
                    this.estOvestScoreTable.Reset();
                }
                else {
                    IMessage eventMessage = this.messageFactory.CreateEventMessageSetCompleted(this.nordSudScoreTable, this.estOvestScoreTable);
                    this.session.SendMessageToAll(eventMessage);
                    SetEventArgs eventArgs = new SetEventArgs(this.MatchId, this.MatchName, this.MatchSetType, this.currentSet);
                    this.OnSetSetCompleted(eventArgs);
                    this.currentSet++;
                    this.currentSetStarted = false;
                    this.nordSudScoreTable.Reset();
                    this.estOvestScoreTable.Reset();
                }
            }
            else {
                if (this.currentSet >= this.numberOfSets) {
                    this.MatchStatus = MatchStatus.Completed;
                    IMessage finisMatchEventMessage = this.messageFactory.CreateEventMessageMatchFinished(this.nordSudScoreTable, this.estOvestScoreTable);
                    this.session.SendMessageToAll(finisMatchEventMessage);
                    MatchEventArgs matchEventArgs = new MatchEventArgs(this.MatchId, this.MatchName);
                    this.OnMatchCompleted(matchEventArgs);
                    this.nordSudScoreTable.Reset();
                    this.estOvestScoreTable.Reset();
                }
                else {
                    IMessage eventMessage = this.messageFactory.CreateEventMessageSetCompleted(this.nordSudScoreTable, this.estOvestScoreTable);
                    this.session.SendMessageToAll(eventMessage);
                    SetEventArgs eventArgs = new SetEventArgs(this.MatchId, this.MatchName, this.MatchSetType, this.currentSet);
                    this.OnSetSetCompleted(eventArgs);
                    this.currentSet++;
                    this.currentSetStarted = false;
                    this.nordSudScoreTable.Reset();
                    this.estOvestScoreTable.Reset();
                }
            }
        }

		/// <summary>
		/// A failed serialization or compression is logged and that step is simply missing from
		/// MatchSteps; the move itself stands.
		/// </summary>
		private void UpdateMatchSteps() {
            try {
			    string modelSerialized = this.Serialize();
				this.MatchSteps.Add(pelvibex.ZipLib.GetCompressedString(modelSerialized));
            }
            catch (Exception e) {
                this.logger.Warn("------------> ERRORE SHUFFLE : " + e.Message);
            }
		}

        /// <summary>
        /// Prepares a new hand: pozzetto flags, show tracking, stack, pile and melds are replaced,
        /// and each seat's cards and flags are cleared. Because left players keep their object,
        /// their saved slots are cleared too, so a hand saved for a substitute does not carry into
        /// the next deal.
        /// </summary>
        public void RecreateMatchStructures() {
            this.firstPozzettoTaken = false;
            this.secondPozzettoTaken = false;
            this.nordSudPozzettoTaken = false;
            this.estOvestPozzettoTaken = false;
            this.ns_PlayerWhoShowsPozzetto = Guid.Empty;
            this.eo_PlayerWhoShowsPozzetto = Guid.Empty;
            this.ns_PozzetoShowed = false;
            this.eo_PozzetoShowed = false;
            this.PlayingCardStack = new CardStack();
            this.discardCardSet = new CardSet();
            this.nsCardSetOnTable = new Hashtable();
            this.eoCardSetOnTable = new Hashtable();
            if (this.NordPlayer != null) {
                // The hand is cleared in place, not replaced, and clients receive new hands only
                // when dealing.
                this.NordPlayer.PlayingCardSet.ListOfPlayingCards.Clear();
                this.NordPlayer.ChangeMatchStatus(PlayerMatchStatus.NotSet);
                this.NordPlayer.HasPozzetto = false;
                this.NordPlayer.CanDiscard = false;
                this.leavedUserCards[1] = new CardSet();
                this.leavedUsersPozzettoTakenStatus[1] = false;
                this.leavedUsersCanDiscardStatus[1] = false;
                this.leavedUsersMatchStatus[1] = PlayerMatchStatus.NotSet;
            }
            if (this.OvestPlayer != null) {
                this.OvestPlayer.PlayingCardSet.ListOfPlayingCards.Clear();
                this.OvestPlayer.ChangeMatchStatus(PlayerMatchStatus.NotSet);
                this.OvestPlayer.HasPozzetto = false;
                this.OvestPlayer.CanDiscard = false;
                this.leavedUserCards[4] = new CardSet();
                this.leavedUsersPozzettoTakenStatus[4] = false;
                this.leavedUsersCanDiscardStatus[4] = false;
                this.leavedUsersMatchStatus[4] = PlayerMatchStatus.NotSet;
            }
            if (this.SudPlayer != null) {
                this.SudPlayer.PlayingCardSet.ListOfPlayingCards.Clear();
                this.SudPlayer.ChangeMatchStatus(PlayerMatchStatus.NotSet);
                this.SudPlayer.HasPozzetto = false;
                this.SudPlayer.CanDiscard = false;
                this.leavedUserCards[3] = new CardSet();
                this.leavedUsersPozzettoTakenStatus[3] = false;
                this.leavedUsersCanDiscardStatus[3] = false;
                this.leavedUsersMatchStatus[3] = PlayerMatchStatus.NotSet;
            }
            if (this.EstPlayer != null) {
                this.EstPlayer.PlayingCardSet.ListOfPlayingCards.Clear();
                this.EstPlayer.ChangeMatchStatus(PlayerMatchStatus.NotSet);
                this.EstPlayer.HasPozzetto = false;
                this.EstPlayer.CanDiscard = false;
                this.leavedUserCards[2] = new CardSet();
                this.leavedUsersPozzettoTakenStatus[2] = false;
                this.leavedUsersCanDiscardStatus[2] = false;
                this.leavedUsersMatchStatus[2] = PlayerMatchStatus.NotSet;
            }
        }

        /// <summary>
        /// Sets the player's flag, the team flag and the seat's saved copy together, so reseating
        /// and serialization see the same state. Any other position changes nothing.
        /// </summary>
        private void SetPozzettoTaken(ServerPlayer player) {
            switch (player.TablePosition) {
                case OnTablePosition.Nord:
                    player.HasPozzetto = true;
                    this.NordSudPozzettoTaken = true;
                    this.leavedUsersPozzettoTakenStatus[1] = true;
                    break;
                case OnTablePosition.Sud:
                    player.HasPozzetto = true;
                    this.NordSudPozzettoTaken = true;
                    this.leavedUsersPozzettoTakenStatus[3] = true;
                    break;
                case OnTablePosition.Est:
                    player.HasPozzetto = true;
                    this.EstOvestPozzettoTaken = true;
                    this.leavedUsersPozzettoTakenStatus[2] = true;
                    break;
                case OnTablePosition.Ovest:
                    player.HasPozzetto = true;
                    this.EstOvestPozzettoTaken = true;
                    this.leavedUsersPozzettoTakenStatus[4] = true;
                    break;
            }
        }

		/// <summary>
		/// The whole pile goes to the taker, who may then discard. The response listing the taken
		/// cards is built before the pile is cleared.
		/// </summary>
		public override void TakeDiscardCardSet(Guid playerId) {
            ServerPlayer player = (ServerPlayer)this.GetPlayerById(playerId);
            player.TakeDiscardCardSet(this.discardCardSet);
            player.CanDiscard = true;
            this.leavedUsersCanDiscardStatus[(int)player.TablePosition] = true;
            this.leavedUserCards[(int)player.TablePosition] = player.PlayingCardSet.Clone();
            IMessage eventMessage = this.messageFactory.CreateEventMessageDiscardSetTaken(player.PlayerId);
            this.session.SendMessageToAll(eventMessage);
            IMessage responseMessage = this.messageFactory.CreateResponseMessageTakeDiscardCardSet(eventMessage, player.PlayerId, this.discardCardSet);
            player.SendMessage(responseMessage);
            this.DiscardCardSet.ListOfPlayingCards.Clear();
            CardSetEventArgs eventArgs = new CardSetEventArgs(player.PlayerId, player.Username, discardCardSet);
            this.OnDiscardSetTaken(eventArgs);
        }

		/// <summary>
		/// A set whose CardSetId is already on the table replaces the stored one; this is how
		/// additions to an existing meld are recorded. The team is chosen by seat, Nord/Sud or else
		/// Est/Ovest.
		/// </summary>
		public override void PullDownCardSet(Guid playerId, CardSet cardSet) {
            ServerPlayer player = (ServerPlayer)this.GetPlayerById(playerId);
            player.PullDownCardSet(cardSet);
            this.leavedUserCards[(int)player.TablePosition] = player.PlayingCardSet.Clone();
            if (player.TablePosition == OnTablePosition.Nord || player.TablePosition == OnTablePosition.Sud) {
                if (this.NSCardSetOnTable.Contains(cardSet.CardSetId)) {
                    this.NSCardSetOnTable[cardSet.CardSetId] = cardSet;
                }
                else {
                    this.NSCardSetOnTable.Add(cardSet.CardSetId, cardSet);
                }
            }
            else {
                if (this.EOCardSetOnTable.Contains(cardSet.CardSetId)) {
                    this.EOCardSetOnTable[cardSet.CardSetId] = cardSet;
                }
                else {
                    this.EOCardSetOnTable.Add(cardSet.CardSetId, cardSet);
                }
            }
            // Melding the last card runs the closing check. The player usually still holds
            // CanDiscard from the draw, so a first empty hand takes a pozzetto and keeps the turn.
            if (player.PlayingCardSet.ListOfPlayingCards.Count == 0) {
                this.CheckClosingCondition(player);
            }
        }

		/// <summary>
		/// A player who already holds a pozzetto gets nothing. Otherwise the top pozzetto goes
		/// first, then the bottom; once both are out, nothing happens. In four-player games the
		/// partner is designated to trigger the later show.
		/// </summary>
		public override void TakePozzetto(Guid playerId) {
            IPlayer player = this.GetPlayerById(playerId);
            CardSetEventArgs eventArgs = new CardSetEventArgs();
            IMessage eventMessage = null;
            if (!player.HasPozzetto) {
                if (MatchType == MatchType.FourPlayer) {
                    this.SetPlayerWhoShowsPozzetto(player.TablePosition);
                }
                if (!this.FirstPozzettoTaken) {
                    player.TakePozzetto(this.topPozzetto);
                    eventMessage = this.messageFactory.CreateEventMessagePozzettoTaken(player.PlayerId);
                    this.session.SendMessageToAll(eventMessage);
                    this.firstPozzettoTaken = true;
                    // The response carrying the cards is built before the pozzetto list is
                    // cleared.
                    IMessage responseMessage = this.messageFactory.CreateResponseMessageTakePozzetto(eventMessage, player.PlayerId, this.topPozzetto);
                    player.SendMessage(responseMessage);
                    this.topPozzetto.ListOfPlayingCards.Clear();
                    eventArgs = new CardSetEventArgs(player.PlayerId, player.Username);
                    this.OnPozzettoTaken(eventArgs);
                }
                else if (!this.SecondPozzettoTaken) {
                    player.TakePozzetto(this.bottomPozzetto);
                    eventMessage = this.messageFactory.CreateEventMessagePozzettoTaken(player.PlayerId);
                    this.session.SendMessageToAll(eventMessage);
                    IMessage responseMessage = this.messageFactory.CreateResponseMessageTakePozzetto(eventMessage, player.PlayerId, this.bottomPozzetto);
                    player.SendMessage(responseMessage);
                    this.bottomPozzetto.ListOfPlayingCards.Clear();
                    this.secondPozzettoTaken = true;
                    eventArgs = new CardSetEventArgs(player.PlayerId, player.Username);
                    this.OnPozzettoTaken(eventArgs);
                }
            }
        }

		/// <summary>
		/// Public turn switch: it records the seat and flags the player without updating the seat's
		/// saved status, unlike SetPlayerInTurn.
		/// </summary>
		public override void TurnFor(Guid playerId) {
            IPlayer player = this.GetPlayerById(playerId);
            this.sideInTurn = player.TablePosition;
            player.TurnFor();
            IMessage eventMessage = this.messageFactory.CreateEventMessageTurnFor(playerId);
            this.session.SendMessageToAll(eventMessage);
            PlayerEventArgs eventArgs = new PlayerEventArgs(player);
            this.OnPlayerTurnedFor(eventArgs);
        }

		/// <summary>
		/// Runs one hand's setup in a fixed order: cut, pozzetti, deal, optional stored stack,
		/// private hands, first discard, starter's turn, snapshot. A second call while
		/// currentSetStarted is true returns without dealing.
		/// </summary>
		public void StartToPlay() {
            this.logger.Warn("----------------------->Start To Play " + this.MatchName);
            if (this.currentSetStarted) {
                this.logger.Warn("----------------------->Doppia Richiesta di Avvio ");
                return;
            }
            this.matchShuffling = false;
            this.currentSetStarted = true;
            // This path expects Est, Nord and the starter to hold player objects.
            this.CutCardStack(this.EstPlayer.PlayerId);
            this.CreatesPozzetti(this.EstPlayer.PlayerId);
            this.DistributesCards(this.NordPlayer.PlayerId, NUMBER_OF_CARDS);
            // The stored stack replaces the shuffled one after dealing. All later draws and the
            // first discard then come from the set's stored stack.
            if (this.isCarteUgualiTurno) {
                if (currentSet == 1) {
                    this.playingCardStack = cu_playingCardStack;
                }
                else if (currentSet == 2) {
                    this.playingCardStack = cu_playingCardStack1;
                }
                else if (currentSet == 3) {
                    this.playingCardStack = cu_playingCardStack2;
                }
            }
            // One request message is used only as the template for each seat's private reply;
            // seats without a player object are skipped.
            IMessage casMessage = this.messageFactory.CreateCommandMessageDistributeCards(this.NordPlayer.PlayerId);
            if (this.NordPlayer != null) {
                IMessage responseMessage = this.messageFactory.CreateResponseMessageDistributeCards(casMessage, this.NordPlayer.PlayerId, this.NordPlayer.PlayingCardSet);
                this.NordPlayer.SendMessage(responseMessage);
            }
            if (this.EstPlayer != null) {
                IMessage responseMessage = this.messageFactory.CreateResponseMessageDistributeCards(casMessage, this.EstPlayer.PlayerId, this.EstPlayer.PlayingCardSet);
                this.EstPlayer.SendMessage(responseMessage);
            }
            if (this.SudPlayer != null) {
                IMessage responseMessage = this.messageFactory.CreateResponseMessageDistributeCards(casMessage, this.SudPlayer.PlayerId, this.SudPlayer.PlayingCardSet);
                this.SudPlayer.SendMessage(responseMessage);
            }
            if (this.OvestPlayer != null) {
                IMessage responseMessage = this.messageFactory.CreateResponseMessageDistributeCards(casMessage, this.OvestPlayer.PlayerId, this.OvestPlayer.PlayingCardSet);
                this.OvestPlayer.SendMessage(responseMessage);
            }
            // The first card turned face up comes from the stack in use after any swap above.
            this.DiscardCard();
            this.SetPlayerInTurn(this.playerWhoStartSet);
            this.UpdateMatchSteps();
        }

		/// <summary>
		/// Marks a seated player ready and broadcasts it. Players without a seat are ignored. When
		/// every seat is ready, a new hand is prepared: the first time it also starts the match and
		/// resets all scores.
		/// </summary>
		public override void ReadyToPlay(Guid playerId) {
            IPlayer player = this.GetPlayerById(playerId);
            OnTablePosition playerPosition = ((ServerPlayer)player).TablePosition;
            if (playerPosition != OnTablePosition.None) {
                player.ReadyToPlay();
                IMessage eventMessage = this.messageFactory.CreateEventMessageReadyToPlay(player.PlayerId);
                this.session.SendMessageToAll(eventMessage);
                PlayerEventArgs eventArgs = new PlayerEventArgs(player);
                this.OnPlayerReadyToPlay(eventArgs);
                // When all are ready the stack is shuffled and matchShuffling set. Dealing waits
                // for a start command or a seating, except in carte uguali mode, which starts at
                // once.
                if (this.AllPlayersReadyToPlay()) {
                    // currentSet 0 only before the first hand, so the grand totals are reset once
                    // per match.
                    if (this.currentSet == 0) {
                        this.currentSet = 1;
                        this.nordSudScoreTable.Reset();
                        this.nordSudScoreTable.ResetGrandTotal();
                        this.estOvestScoreTable.Reset();
                        this.estOvestScoreTable.ResetGrandTotal();
						MatchEventArgs matchEventArgs = new MatchEventArgs(this.MatchId, this.MatchName);
                        this.MatchStatus = MatchStatus.Started;
                        this.OnMatchStarted(matchEventArgs);
                        eventMessage = this.messageFactory.CreateEventMessageMatchStarted();
                        this.session.SendMessageToAll(eventMessage);
                        eventMessage = this.messageFactory.CreateEventMessageSetStarted(this.CurrentSet);
                        this.session.SendMessageToAll(eventMessage);
                        SetEventArgs setEventArgs = new SetEventArgs(this.MatchId, this.MatchName, this.MatchSetType, this.currentSet);
                        this.OnSetStarted(setEventArgs);
                        this.SetNextPlayerWhoStartSet();
                        this.RecreateMatchStructures();
                        this.Shuffle(Guid.Empty);
                        this.matchShuffling = true;
                        if (this.isCarteUgualiTurno) {
                            this.StartToPlay();
                        }                        
					}
                    else {
                        eventMessage = this.messageFactory.CreateEventMessageSetStarted(this.CurrentSet);
                        this.session.SendMessageToAll(eventMessage);
                        SetEventArgs setEventArgs = new SetEventArgs(this.MatchId, this.MatchName, this.MatchSetType, this.currentSet);
                        this.OnSetStarted(setEventArgs);
                        this.SetNextPlayerWhoStartSet();
                        this.RecreateMatchStructures();
                        this.Shuffle(Guid.Empty);
                        this.matchShuffling = true;
                        if (this.isCarteUgualiTurno) {
                            this.StartToPlay();
                        }
                    }
                }
            }
        }

		/// <summary>
		/// Only TwoPlayer and FourPlayer can be fully ready; any other match type always returns
		/// false. Each required seat must be occupied and its player flagged ready.
		/// </summary>
		private bool AllPlayersReadyToPlay() {
            bool isAll = false;
            if (this.MatchType != MatchType.NotSpecified) {
                if (this.MatchType == MatchType.TwoPlayer) {
                    if (this.IsPositionOccupied(OnTablePosition.Nord) && this.IsPositionOccupied(OnTablePosition.Est) && this.NordPlayer.IsReadyToPlay && this.EstPlayer.IsReadyToPlay) {
                        isAll = true;
                    }
                }
                else if (MatchType == MatchType.FourPlayer) {
                    if (this.IsPositionOccupied(OnTablePosition.Nord) && this.IsPositionOccupied(OnTablePosition.Est) && this.IsPositionOccupied(OnTablePosition.Sud) && this.IsPositionOccupied(OnTablePosition.Ovest) && this.NordPlayer.IsReadyToPlay && this.EstPlayer.IsReadyToPlay && this.SudPlayer.IsReadyToPlay && this.OvestPlayer.IsReadyToPlay) {
                        isAll = true;
                    }
                }
            }
            return isAll;
        }

        /// <summary>
        /// Picks 1 to maxRange: two players choose Nord or Est, four players choose Nord, Est,
        /// Ovest or Sud (default). A new Random is created on each call.
        /// </summary>
        private ServerPlayer GetRandomFirst(int NUMPLAYERS) {
            int maxRange = 0;
            if (NUMPLAYERS == (int)MatchType.TwoPlayer) {
                maxRange = 2;
            }
            else {
                maxRange = 4;
            }
            int randex = 0;
            Random r = new Random();
            randex = r.Next(maxRange) + 1;
            switch (randex) {
                case 1:
                    return this.NordPlayer;
                case 2:
                    return this.EstPlayer;
                case 3:
                    return this.OvestPlayer;
                default:
                    return this.SudPlayer;
            }
        }

		/// <summary>
		/// Rotates the starter in turn order: Nord to Est, Est to Sud, Sud to Ovest, Ovest to Nord.
		/// Two players alternate. A null starter (first hand) is picked at random, and carte uguali
		/// forces Est.
		/// </summary>
		private void SetNextPlayerWhoStartSet() {
			if (this.MatchType == MatchType.FourPlayer) {
				if (this.playerWhoStartSet == null) {
					this.playerWhoStartSet =  this.GetRandomFirst((int)MatchType.FourPlayer);
                    if (this.isCarteUgualiTurno) {
                        this.PlayerWhoStartSet = this.EstPlayer;
                    }
				}
				else if (this.playerWhoStartSet.TablePosition == OnTablePosition.Nord) {
					this.playerWhoStartSet = this.EstPlayer;
				}
				else if (this.playerWhoStartSet.TablePosition == OnTablePosition.Ovest) {
					this.playerWhoStartSet = this.NordPlayer;
				}
				else if (this.playerWhoStartSet.TablePosition == OnTablePosition.Sud) {
					this.playerWhoStartSet = this.OvestPlayer;
				}
				else if (this.playerWhoStartSet.TablePosition == OnTablePosition.Est) {
					this.playerWhoStartSet = this.SudPlayer;
				}
                else {
                    this.playerWhoStartSet = this.EstPlayer;
                }
			}
			else if (this.MatchType == MatchType.TwoPlayer) {
				if (this.playerWhoStartSet == null) {
					this.playerWhoStartSet =  this.GetRandomFirst((int)MatchType.TwoPlayer);
                }
				else if (this.playerWhoStartSet.TablePosition == OnTablePosition.Nord) {
					this.playerWhoStartSet = this.EstPlayer;
				}
				else if (this.playerWhoStartSet.TablePosition == OnTablePosition.Est) {
					this.playerWhoStartSet = this.NordPlayer;
				}
				else {
					this.playerWhoStartSet = this.EstPlayer;
				}
			}
            //comunico il solo dealer in caso non siano carte uguali
            if (!this.isCarteUgualiTurno) {
                ServerPlayer shufflerPlayer = this.GetShufflerPlayerByPosition();
                this.SendPlayerWhoStartSetToPlayers(shufflerPlayer);
            }
        }

        /// <summary>
        /// Returns the seat played just before the starter. Four players: Nord starting gives
        /// Ovest, Est gives Nord, Sud gives Est, Ovest gives Sud. Two players: the other seat.
        /// </summary>
        private ServerPlayer GetShufflerPlayerByPosition() {
            if (this.MatchType == MatchType.FourPlayer) {
                if (this.playerWhoStartSet.TablePosition == OnTablePosition.Nord) {
                    return this.OvestPlayer;
                }
                else if (this.playerWhoStartSet.TablePosition == OnTablePosition.Est) {
                    return this.NordPlayer;
                }
                else if (this.playerWhoStartSet.TablePosition == OnTablePosition.Sud) {
                    return this.EstPlayer;
                }
                else {
                    return this.SudPlayer;
                }
            }
            else {
                if (this.playerWhoStartSet.TablePosition == OnTablePosition.Nord) {
                    return this.EstPlayer;
                }
                else {
                    return this.NordPlayer;
                }
            }
        }

		/// <summary>
		/// The message goes to every session member, observers included.
		/// </summary>
		private void SendPlayerWhoStartSetToPlayers(ServerPlayer player) {
            IMessage eventMessage = this.messageFactory.CreateEventMessagePlayerWhoStartTurn(player.PlayerId);
            this.session.SendMessageToAll(eventMessage);
        }

        /// <summary>
        /// Turn order Nord, Est, Sud, Ovest, then Nord again; two players alternate between Nord
        /// and Est. sideInTurn is updated as a side effect. Any other position, or any other match
        /// type, gives null.
        /// </summary>
        private ServerPlayer GetNextPlayerInTurn(ServerPlayer player) {
            ServerPlayer nextPlayer = null;
            if (this.MatchType == MatchType.FourPlayer) {
                switch (player.TablePosition) {
                    case OnTablePosition.Nord:
                        this.sideInTurn = OnTablePosition.Est;
                        nextPlayer = this.EstPlayer;
                        break;
                    case OnTablePosition.Ovest:
                        this.sideInTurn = OnTablePosition.Nord;
                        nextPlayer = this.NordPlayer;
                        break;
                    case OnTablePosition.Sud:
                        this.sideInTurn = OnTablePosition.Ovest;
                        nextPlayer = this.OvestPlayer;
                        break;
                    case OnTablePosition.Est:
                        this.sideInTurn = OnTablePosition.Sud;
                        nextPlayer = this.SudPlayer;
						break;
					default:
						this.sideInTurn = OnTablePosition.Est;
						nextPlayer = this.EstPlayer;
                        break;
                }
            }
            else if (this.MatchType == MatchType.TwoPlayer) {
                if (player.TablePosition == OnTablePosition.Nord) {
                    this.sideInTurn = OnTablePosition.Est;
                    nextPlayer = this.EstPlayer;
                    }
                else if (player.TablePosition == OnTablePosition.Est) {
                    this.sideInTurn = OnTablePosition.Nord;
                    nextPlayer = this.NordPlayer;
                    }
                else {
                    this.sideInTurn = OnTablePosition.Est;
                    nextPlayer = this.EstPlayer;
                    }
            }
            return nextPlayer;
        }
			
        /// <summary>
        /// Flags the player as in turn, saves that to the seat's slot for restore, records the side
        /// and broadcasts. It expects a non-null player.
        /// </summary>
        private void SetPlayerInTurn(ServerPlayer player) {
            player.ChangeMatchStatus(PlayerMatchStatus.IsPlayingInTurn);
            this.leavedUsersMatchStatus[(int)player.TablePosition] = PlayerMatchStatus.IsPlayingInTurn;
            this.sideInTurn = player.TablePosition;
            IMessage eventMessage = this.messageFactory.CreateEventMessageTurnFor(player.PlayerId);
            this.session.SendMessageToAll(eventMessage);
            PlayerEventArgs eventArgs = new PlayerEventArgs(player.PlayerId, player.Username);
            this.OnPlayerTurnedFor(eventArgs);
        }

		/// <summary>
		/// Personal status is broadcast to all as its integer value.
		/// </summary>
		public override void ChangeStatus(Guid playerId, PlayerPersonalStatus status) {
            IPlayer player = this.GetPlayerById(playerId);
            player.ChangeStatus(status);
            IMessage eventMessage =
                this.messageFactory.CreateEventMessagePlayerChangedStatus(player.PlayerId, Convert.ToInt32(status));
			this.session.SendMessageToAll(eventMessage);
            PlayerEventArgs eventArgs = new PlayerEventArgs(player);
            this.OnPlayerChangedStatus(eventArgs);
        }

		/// <summary>
		/// The player loses its seat and is marked observing even when observers are not allowed;
		/// only the counter, broadcast and event depend on AllowObservers.
		/// </summary>
		public override void ObserveMatch(Guid playerId) {
            ServerPlayer player = (ServerPlayer)this.GetPlayerById(playerId);
            player.ChangeMatchStatus(PlayerMatchStatus.IsObserving);
            player.TablePosition = OnTablePosition.None;
            if (this.AllowObservers) {
                this.numOfObservers ++;
                IMessage eventMessage
                    = this.messageFactory.CreateEventMessagePlayerObservingMatch(player.PlayerId);
                this.session.SendMessageToAll(eventMessage);
                PlayerEventArgs eventArgs
                    = new PlayerEventArgs(player);
                this.OnPlayerObservingMatch(eventArgs);
            }
        }

        /// <summary>
        /// Seats a player with only the blacklist and free-seat checks; the abandon and ban rules
        /// of the out overload are skipped. A blacklisted user is left as is, and a refused seat
        /// makes the user an observer.
        /// </summary>
        public override void SetPlayerPosition(Guid playerId, OnTablePosition position) {
            ServerPlayer player = (ServerPlayer)this.GetPlayerById(playerId);
            if (!this.CanTakePositionInMatch(player)) {
                return;
            }
            if (!this.IsPositionOccupied(position) && this.MatchStatus != MatchStatus.Completed) {
                player.SetPosition(position);
                player.ChangeMatchStatus(PlayerMatchStatus.HasSetPosition);
                this.SetPlayerInMatch(player, position);
                this.numOfPlayers ++;
                IMessage eventMessage
                    = this.messageFactory.CreateEventMessagePlayerPositionSet(player.PlayerId, Convert.ToInt32(position));
                this.session.SendMessageToAll(eventMessage);
                eventMessage = this.messageFactory.CreateEventMessagePlayerPositionSet(player.PlayerId, Convert.ToInt32(position), this.MatchId, false);
                eventMessage.ContainerId = ParentMatchChannel.MatchChannelId;
                this.ParentMatchChannel.SendMessageToAll(eventMessage);
                PlayerEventArgs eventArgs = new PlayerEventArgs(player);
                this.OnPlayerSetPosition(eventArgs);
            }
            else {
                this.ObserveMatch(playerId);
            }
        }
        
        /// <summary>
        /// Tournament matches always allow. Otherwise the newcomer is checked with CanTakePosition
        /// against each seated player still in the match, and also with CheckUserBlackList when
        /// that player's name equals the table name. Any false refuses the seat.
        /// </summary>
        private bool CanTakePositionInMatch(ServerPlayer player) {
            bool canPlayer = true;
            bool north = true;
            bool est = true;
            bool south = true;
            bool west = true;
            string playerName = player.Username;
            try {
                // The table name is the match name in lowercase with "il tavolo di " removed,
                // which is compared with seated usernames to find the owner.
                string tableName = MatchName.ToLower().Replace("il tavolo di ", "").Trim();
                if (torneoID > 0){
                    return true; 
                }


                if (this.nordPlayer != null && this.players.Contains(this.nordPlayer.PlayerId)) {
                    north = FenbeBex.MatchBlackList.CanTakePosition(playerName, this.nordPlayer.Username, this.parentMatchChannel.MatchChannelName);
                    if (this.nordPlayer.Username.ToLower() == tableName) {
                        canPlayer = FenbeBex.MatchBlackList.CheckUserBlackList(playerName, tableName);
                    }
                }
                if (this.estPlayer != null && this.players.Contains(this.estPlayer.PlayerId)) {
                    est = FenbeBex.MatchBlackList.CanTakePosition(playerName, this.estPlayer.Username, this.parentMatchChannel.MatchChannelName);
                    if (this.estPlayer.Username.ToLower() == tableName) {
                        canPlayer = FenbeBex.MatchBlackList.CheckUserBlackList(playerName, tableName);
                    }
                }
                if (this.sudPlayer != null && this.players.Contains(this.sudPlayer.PlayerId)) {
                    south = FenbeBex.MatchBlackList.CanTakePosition(playerName, this.sudPlayer.Username, this.parentMatchChannel.MatchChannelName);
                    if (this.sudPlayer.Username.ToLower() == tableName) {
                        canPlayer = FenbeBex.MatchBlackList.CheckUserBlackList(playerName, tableName);
                    }
                }
                if (this.ovestPlayer != null && this.players.Contains(this.ovestPlayer.PlayerId)) {
                    west = FenbeBex.MatchBlackList.CanTakePosition(playerName, this.ovestPlayer.Username, this.parentMatchChannel.MatchChannelName);
                    if (this.ovestPlayer.Username.ToLower() == tableName) {
                        canPlayer = FenbeBex.MatchBlackList.CheckUserBlackList(playerName, tableName);
                    }
                }
            }
            catch {
            }

            // If an exception is thrown, the flags keep whatever values they had reached, since
            // the catch does nothing.
            if (!north || !est || !south || !west) {
                canPlayer = false;
            }
            return canPlayer;
        }

        /// <summary>
        /// Seats a player in stages: the abandon reservation, the blacklist, the ban, then the
        /// free-seat check. result is Blacked, Banned, Libero, or stays Occupato when the user ends
        /// up observing.
        /// </summary>
        public void SetPlayerPosition(Guid playerId, OnTablePosition position, out MatchSetPositionResult result) {
            result = MatchSetPositionResult.Occupato;
            ServerPlayer player = (ServerPlayer)this.GetPlayerById(playerId);
            bool allowPosition = false;
            this.logger.Warn("PLAYER TRY TO KEEP POSITION : " + player.Username + " WHILE ALLOWOTHERPLAYERS=" + this.allowOtherPlayers);
            // While seats are closed, only a name in abandonedPlayers asking for the very seat it
            // left is allowed. Reclaiming removes the name and any guest abandon record. When no
            // absentee is left, the timer stops and the poll is dropped.
            if (!this.allowOtherPlayers) {
                string playerNameLower = player.Username.ToLower();
                if (this.abandonedPlayers.ContainsKey(playerNameLower)) {
                    allowPosition = (this.abandonedPlayers[playerNameLower] == position);
                }
                if (allowPosition) {
                    this.logger.Warn("PLAYER ALLOWED TO KEEP POSITION : " + player.Username);
                    this.abandonedPlayers.Remove(playerNameLower);
                    if (player.Role == UserRole.Guest) {
                        PlayerDataGateway.RemoveGuestAbbandon(player.HdSerial);
                    }
                    if (this.abandonedPlayers.Count <= 0) {
                        this.abandonTimer.Enabled = false;
                        this.abandonTimer.Stop();
                        this.currentPoll = null;
                    }
                }
                else {
                    this.logger.Warn("PLAYER NOT ALLOWED TO KEEP POSITION : " + player.Username);
                }
            }
            else {
                allowPosition = true;
            }
            // A blacklisted user is removed from the session and the match, and every seated
            // player is told the name.
            if (!this.CanTakePositionInMatch(player)) {
                result = MatchSetPositionResult.Blacked;
                // player is blacklisted. Remove From current match
                this.session.RemoveUser(player.PlayerId);
                this.numOfUsers--;
                Monitor.Enter(this.players);
                this.players.Remove(player.PlayerId);
                Monitor.Exit(this.players);
                Message msg = new Message(MessageTypes.Event, GameProtocolMessageCodes.EVENT_MESSAGE_PLAYER_BLACKLISTED);
                StringBuilder sb = new StringBuilder();
                sb.AppendFormat("{0}", player.Username);
                msg.Body = sb.ToString();
                this.SendMessageToPlayers(msg);
                return;
            }
            // A banned user is turned away unless substitutedPlayers holds the name; in that case
            // the ban is lifted and the entry removed, so this exception is used once.
            if (Ixlarix.GameManagement.Types.BannedPlayersDirectory.IsBanned(player.Username) && !this.substitutedPlayers.ContainsKey(player.Username.ToLower())) {
                result = MatchSetPositionResult.Banned;
                // player is banned. Remove From current match
                this.session.RemoveUser(player.PlayerId);
                this.numOfUsers--;
                Monitor.Enter(this.players);
                this.players.Remove(player.PlayerId);
                Monitor.Exit(this.players);
                Message msg = new Message(MessageTypes.Event, GameProtocolMessageCodes.EVENT_MESSAGE_PLAYER_BANNED);
                StringBuilder sb = new StringBuilder();
                sb.AppendFormat("{0}", player.Username);
                msg.Body = sb.ToString();
                this.SendMessageToPlayers(msg);
                return;
            }
            if (Ixlarix.GameManagement.Types.BannedPlayersDirectory.IsBanned(player.Username)) {
                Ixlarix.GameManagement.Types.BannedPlayersDirectory.RemovePlayer(player.Username);
                this.substitutedPlayers.Remove(player.Username.ToLower());
            }
            lock (new Object()) {
                this.logger.Warn("PLAYER CHECK POSITION FREE : " + (!this.IsPositionOccupied(position)).ToString() + " - " + player.Username);
                this.logger.Warn("PLAYER CAN TAKE POSITION : " + allowPosition.ToString() + " - " + player.Username);
                this.logger.Warn("PLAYER MATCH STATUS POSITION : " + this.MatchStatus.ToString() + " - " + player.Username);
                // The seat must be free, the match not completed and the reservation rule met. A
                // successful seating while matchShuffling is set starts the hand at once.
                if (!this.IsPositionOccupied(position) && this.MatchStatus != MatchStatus.Completed && allowPosition != false) {
                    this.logger.Warn("PLAYER HAS SET POSITION : " + player.Username);
                    player.SetPosition(position);
                    player.ChangeMatchStatus(PlayerMatchStatus.HasSetPosition);
                    this.logger.Warn("PLAYER STATUS : " + player.PlayerMatchStatus.ToString() + "  " + player.Username);
                    this.SetPlayerInMatch(player, position);
                    this.numOfPlayers++;
                    IMessage eventMessage
                        = this.messageFactory.CreateEventMessagePlayerPositionSet(player.PlayerId, Convert.ToInt32(position));
                    this.session.SendMessageToAll(eventMessage);
                    eventMessage = this.messageFactory.CreateEventMessagePlayerPositionSet(player.PlayerId, Convert.ToInt32(position), this.MatchId, false);
                    eventMessage.ContainerId = ParentMatchChannel.MatchChannelId;
                    this.ParentMatchChannel.SendMessageToAll(eventMessage);
                    PlayerEventArgs eventArgs = new PlayerEventArgs(player);
                    this.OnPlayerSetPosition(eventArgs);
                    result = MatchSetPositionResult.Libero;
                    if (this.matchShuffling) {
                        this.StartToPlay();
                    }
                }
                else {
                    this.logger.Warn("PLAYER NOT HAS SET POSITION : " + player.Username);
                    this.ObserveMatch(playerId);
                }
            }
        }

		/// <summary>
		/// Maps the set type to a set count from 1 to 5. Any other type, Libera included, gives 0,
		/// and such matches end by score instead.
		/// </summary>
		public void SetMatchSetType(MatchSetType matchSetType) {
            this.MatchSetType = matchSetType;
            switch (this.MatchSetType) {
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

		/// <summary>
		/// Puts the player in a seat and restores the seat's saved CanDiscard, pozzetto and status,
		/// so a returning player or a substitute resumes as the seat left off. It also passes on
		/// any pending pozzetto show, then stops abandon handling once the table is full.
		/// </summary>
		private void SetPlayerInMatch(IPlayer player, OnTablePosition position) {
            this.leavedUsers[(int)position] = false;
            this.leavedUsernames[(int)position] = player.Username;
            switch (position) {
                case OnTablePosition.Nord:
                    this.NordPlayer = (ServerPlayer)player;
                    this.NordPlayer.SetPosition(position);
                    this.NordPlayer.CanDiscard = this.leavedUsersCanDiscardStatus[(int)position];
                    this.NordPlayer.HasPozzetto = this.leavedUsersPozzettoTakenStatus[(int)position];
                    this.NordPlayer.ChangeMatchStatus(this.leavedUsersMatchStatus[(int)position]);
                    // If the partner is the player designated to trigger the show, the newcomer is
                    // sent a hide command. A designated id that is not the partner's is taken to
                    // be the previous occupant's and moves to the newcomer.
                    if (this.sudPlayer != null) {
                        if (this.ns_PlayerWhoShowsPozzetto != Guid.Empty && this.ns_PlayerWhoShowsPozzetto == this.sudPlayer.PlayerId) {
                            this.SendHidePozzettoMessage(player.PlayerId);
                        }
                        else if (this.ns_PlayerWhoShowsPozzetto != Guid.Empty && this.ns_PlayerWhoShowsPozzetto != this.sudPlayer.PlayerId) {
                            this.ns_PlayerWhoShowsPozzetto = player.PlayerId;
                        }
                    }
                    break;
                case OnTablePosition.Ovest:
                    this.OvestPlayer = (ServerPlayer)player;
                    this.OvestPlayer.SetPosition(position);
                    this.OvestPlayer.CanDiscard = this.leavedUsersCanDiscardStatus[(int)position];
                    this.OvestPlayer.HasPozzetto = this.leavedUsersPozzettoTakenStatus[(int)position];
                    this.OvestPlayer.ChangeMatchStatus(this.leavedUsersMatchStatus[(int)position]);
                    if (this.estPlayer != null) {
                        if (this.eo_PlayerWhoShowsPozzetto != Guid.Empty && this.eo_PlayerWhoShowsPozzetto == this.estPlayer.PlayerId) {
                            this.SendHidePozzettoMessage(player.PlayerId);
                        }
                        else if (this.eo_PlayerWhoShowsPozzetto != Guid.Empty && this.eo_PlayerWhoShowsPozzetto != this.estPlayer.PlayerId) {
                            this.eo_PlayerWhoShowsPozzetto = player.PlayerId;
                        }
                    }
                    break;
                case OnTablePosition.Sud:
                    this.SudPlayer = (ServerPlayer)player;
                    this.SudPlayer.SetPosition(position);
                    this.SudPlayer.CanDiscard = this.leavedUsersCanDiscardStatus[(int)position];
                    this.SudPlayer.HasPozzetto = this.leavedUsersPozzettoTakenStatus[(int)position];
                    this.SudPlayer.ChangeMatchStatus(this.leavedUsersMatchStatus[(int)position]);
                    if (this.nordPlayer != null) {
                        if (this.ns_PlayerWhoShowsPozzetto != Guid.Empty && this.ns_PlayerWhoShowsPozzetto == this.nordPlayer.PlayerId) {
                            this.SendHidePozzettoMessage(player.PlayerId);
                        }
                        else if (this.ns_PlayerWhoShowsPozzetto != Guid.Empty && this.ns_PlayerWhoShowsPozzetto != this.nordPlayer.PlayerId) {
                            this.ns_PlayerWhoShowsPozzetto = player.PlayerId;
                        }
                    }
                    break;
                case OnTablePosition.Est:
                    this.EstPlayer = (ServerPlayer)player;
                    this.EstPlayer.SetPosition(position);
                    this.EstPlayer.CanDiscard = this.leavedUsersCanDiscardStatus[(int)position];
                    this.EstPlayer.HasPozzetto = this.leavedUsersPozzettoTakenStatus[(int)position];
                    this.EstPlayer.ChangeMatchStatus(this.leavedUsersMatchStatus[(int)position]);
                    if (this.ovestPlayer != null) {
                        if (this.eo_PlayerWhoShowsPozzetto != Guid.Empty && this.eo_PlayerWhoShowsPozzetto == this.ovestPlayer.PlayerId) {
                            this.SendHidePozzettoMessage(player.PlayerId);
                        }
                        else if (this.eo_PlayerWhoShowsPozzetto != Guid.Empty && this.eo_PlayerWhoShowsPozzetto != this.ovestPlayer.PlayerId) {
                            this.eo_PlayerWhoShowsPozzetto = player.PlayerId;
                        }
                    }
                    break;
            }
            // The count comes from (int)MatchType. Example: four seats filled in a FourPlayer
            // match stops the timer and drops the open poll.
            if (this.NumberOfPlayers == (int)this.MatchType) {
                this.abandonTimer.Enabled = false;
                this.abandonTimer.Stop();
                this.currentPoll = null;
            }
        }

        /// <summary>
        /// Rebuilds each team's table score as the sum of its melds' Score, starting from 0 so that
        /// repeated calls do not add up.
        /// </summary>
        private void ComputeCardsOnTableScore() {
            this.nordSudScoreTable.CardsOnTableScore = 0;
            foreach (CardSet cardSet in this.NSCardSetOnTable.Values) {
                this.nordSudScoreTable.CardsOnTableScore += cardSet.Score;
            }
            this.estOvestScoreTable.CardsOnTableScore = 0;
            foreach (CardSet cardSet in this.EOCardSetOnTable.Values) {
                this.estOvestScoreTable.CardsOnTableScore += cardSet.Score;
            }
        }

		/// <summary>
		/// Normal closing by emptying the hand: the closure bonus applies.
		/// </summary>
		private void ComputeFinalScore(OnTablePosition closingPlayer) {
            this.ComputeFinalScore(closingPlayer, true);
        }

        /// <summary>
        /// With the bonus, the closing team gets it and the other team is penalized if it has no
        /// pozzetto. Without it (stack run out or forced close), each team lacking a pozzetto is
        /// penalized. Hand scores are then added and the grand totals updated. Tournaments also
        /// assign victory points and write the result.
        /// </summary>
        private void ComputeFinalScore(OnTablePosition closingPlayer, bool assignClosureBonus) {
            this.ComputeCardsOnTableScore();
            if (assignClosureBonus) {
                if (closingPlayer == OnTablePosition.Nord || closingPlayer == OnTablePosition.Sud) {
                    this.nordSudScoreTable.SetClosureBonus();
                }
                else {
                    this.estOvestScoreTable.SetClosureBonus();
                }
                if (closingPlayer == OnTablePosition.Nord || closingPlayer == OnTablePosition.Sud) {
                    if (!this.estOvestPozzettoTaken) {
                        this.estOvestScoreTable.SetPozzettoPenalty();
                    }
                }
                else {
                    if (!this.nordSudPozzettoTaken) {
                        this.nordSudScoreTable.SetPozzettoPenalty();
                    }
                }
            }
            else {
                if (!this.estOvestPozzettoTaken) {
                    this.estOvestScoreTable.SetPozzettoPenalty();
                }
                if (!this.nordSudPozzettoTaken) {
                    this.nordSudScoreTable.SetPozzettoPenalty();
                }
            }
            // Cards still in hand are scored through the rule engine for the seats that hold
            // player objects, including seats whose player has left.
            this.nordSudScoreTable.CardsInHandScore = 0;
            if (this.NordPlayer != null && this.NordPlayer.PlayingCardSet.NumberOfCards > 0) {
                this.nordSudScoreTable.CardsInHandScore += RuleEngine.ApplicatedRule.GetScore(this.NordPlayer.PlayingCardSet, false);
            }
            if (this.SudPlayer != null && this.SudPlayer.PlayingCardSet.NumberOfCards > 0) {
                this.nordSudScoreTable.CardsInHandScore += RuleEngine.ApplicatedRule.GetScore(this.SudPlayer.PlayingCardSet, false);
            }
            this.estOvestScoreTable.CardsInHandScore = 0;
            if (this.EstPlayer != null && this.EstPlayer.PlayingCardSet.NumberOfCards > 0) {
                this.estOvestScoreTable.CardsInHandScore += RuleEngine.ApplicatedRule.GetScore(this.EstPlayer.PlayingCardSet, false);
            }
            if (this.OvestPlayer != null && this.OvestPlayer.PlayingCardSet.NumberOfCards > 0) {
                this.estOvestScoreTable.CardsInHandScore += RuleEngine.ApplicatedRule.GetScore(this.OvestPlayer.PlayingCardSet, false);
            }
            this.nordSudScoreTable.UpdateGrandTotal();
            this.estOvestScoreTable.UpdateGrandTotal();

            int punteggioVittoria = 0;
            int difference = 0;
            this.nordSudScoreTable.VictorPoint = 0;
            this.estOvestScoreTable.VictorPoint = 0;
            // Victory points add up to 20. Example: if the lookup for the difference gives 14, the
            // leading team gets 14 and the other 6. On equal totals Est/Ovest takes the looked-up
            // value.
            if (torneoID > 0) {
                difference = Math.Abs(this.nordSudScoreTable.GrandTotal - this.estOvestScoreTable.GrandTotal);
                punteggioVittoria = Sfida.GetVPByTorneoID(torneoID, difference);
                if (this.nordSudScoreTable.GrandTotal > this.estOvestScoreTable.GrandTotal) {
                    this.nordSudScoreTable.VictorPoint = punteggioVittoria;
                    this.estOvestScoreTable.VictorPoint = 20 - punteggioVittoria;
                }
                else {
                    this.estOvestScoreTable.VictorPoint = punteggioVittoria;
                    this.nordSudScoreTable.VictorPoint = 20 - punteggioVittoria;
                }
                this.UpdatePunteggioSfida();
            }
        }

        /// <summary>
        /// Writes the tournament result. The match pair's record gets both grand totals and is
        /// closed, each pair's classification row gets its signed difference and victory points,
        /// and with type 1 the four participants' scores are updated. The channel then refreshes
        /// tournament stats.
        /// </summary>
        private void UpdatePunteggioSfida() {
            
        int punteggioNordSud = 0;
        int punteggioEstOvest = 0;
        int difference = Math.Abs(this.nordSudScoreTable.GrandTotal - this.estOvestScoreTable.GrandTotal);
        int risultatoNordSud = 1;
        int risultatoEstOvest = 1;
        
        int risultatoCoppiaIn = 0;
        int risultatoCoppiaOut = 0; 

        Sfida sfida = Sfida.GetItem((int)this.sfidaID);

        Coppia coppiaIn;
        Coppia coppiaOut;

        if (this.TorneoTipologia == 1){
            coppiaIn = (Coppia.GetCoppiaCognomiClass(this.torneoID, sfida.Coppia1Numero, sfida.Turno))[0];
            coppiaOut = (Coppia.GetCoppiaCognomiClass(this.torneoID, sfida.Coppia2Numero, sfida.Turno))[0];
        }else{
            coppiaIn = (Coppia.GetCoppiaCognomiClass(this.torneoID, sfida.Coppia1Numero, 0))[0];
            coppiaOut = (Coppia.GetCoppiaCognomiClass(this.torneoID, sfida.Coppia2Numero, 0))[0];
        }

        // Signed results mirror each other. Example: Nord/Sud 2300 and Est/Ovest 1800 give +500 to
        // Nord/Sud and -500 to Est/Ovest. On equal totals both are 0.
        if (this.nordSudScoreTable.GrandTotal > this.estOvestScoreTable.GrandTotal){
            risultatoNordSud = (int)difference;
            risultatoEstOvest = (int)difference * -1;
        }else{
            risultatoNordSud = (int)difference * -1;
            risultatoEstOvest = (int)difference;
        }
        // Coppia1 is taken to sit Nord/Sud when its first name matches Nord or its second matches
        // Sud. Otherwise the totals are swapped, so punteggioNordSud and risultatoCoppiaIn always
        // hold Coppia1's values.
        if (coppiaIn.UsernameI.ToLower() == this.nordPlayer.Username.ToLower() || coppiaIn.UsernameII.ToLower() == this.sudPlayer.Username.ToLower()) {
            sfida.Coppia1Risultato = this.nordSudScoreTable.GrandTotal;
            sfida.Coppia2Risultato = this.estOvestScoreTable.GrandTotal;
            punteggioNordSud = this.nordSudScoreTable.VictorPoint;
            punteggioEstOvest = this.estOvestScoreTable.VictorPoint;

            risultatoCoppiaIn = risultatoNordSud;
            risultatoCoppiaOut = risultatoEstOvest;
        }
        else{
            sfida.Coppia2Risultato = this.nordSudScoreTable.GrandTotal;
            sfida.Coppia1Risultato = this.estOvestScoreTable.GrandTotal;
            punteggioEstOvest = this.nordSudScoreTable.VictorPoint;
            punteggioNordSud = this.estOvestScoreTable.VictorPoint;

            risultatoCoppiaIn = risultatoEstOvest;
            risultatoCoppiaOut = risultatoNordSud;
            
        }
        sfida.Stato = Sfida.SfidaStato.Conclusa;
        sfida.Update();

        ClassificaPosizione cla = new ClassificaPosizione();
        cla = ClassificaPosizione.GetItem((int)torneoID, sfida.Turno, sfida.Coppia1Numero);
        cla.Girone = sfida.Girone;
        cla.CoppiaID = sfida.Coppia1Numero;
        cla.Risultato = risultatoCoppiaIn;
        cla.Punteggio = punteggioNordSud;
        cla.TorneoID = sfida.TorneoID;
        cla.TurnoID = sfida.Turno;
        cla.PartiteGiocate = sfida.Turno;

        cla.Update();

        cla = new ClassificaPosizione();
        cla = ClassificaPosizione.GetItem((int)torneoID, sfida.Turno, sfida.Coppia2Numero);
        cla.Girone = sfida.Girone;
        cla.CoppiaID = sfida.Coppia2Numero;
        cla.Risultato = risultatoCoppiaOut;
        cla.Punteggio = punteggioEstOvest;
        cla.TorneoID = sfida.TorneoID;
        cla.TurnoID = sfida.Turno;
        cla.PartiteGiocate = sfida.Turno;
        cla.Update();

        if (torneoTipologia == 1) {

            Partecipante.UpdateScores(coppiaIn.Partecipante1ID, this.torneoID);

            Partecipante.UpdateScores(coppiaIn.Partecipante2ID, this.torneoID);

            Partecipante.UpdateScores(coppiaOut.Partecipante1ID, this.torneoID);

            Partecipante.UpdateScores(coppiaOut.Partecipante2ID, this.torneoID);

        }
        ServerMatchChannel MC = (ServerMatchChannel)this.parentMatchChannel;
        MC.UpdateTorneoStats((int)this.torneoID, sfida.Turno, this.torneoTipologia);
    }

		/// <summary>
		/// Builds one score element per classification row, compresses the text with
		/// pelvibex.ZipLib, and sends it to the whole channel as event code 1030. If the turn is
		/// complete, the turn is marked concluded and the tournament's completion is checked.
		/// </summary>
		private void UpdateTorneoStats(int turno) {
            DataTable dt = TorneoClassifica.GetDTClassifica(torneoID);
            StringBuilder sb = new StringBuilder();

            DataRow dr;
            for (int i = 0; i < dt.Rows.Count; i++) {
                dr = dt.Rows[i];
                sb.AppendFormat("<score coppia=\"{0}\" pg=\"{1}\" vp=\"{2}\" risultato=\"{3}\" girone=\"{4}\" />", dr["usernameI"] + "-" + dr["usernameII"], turno, dr["vp"], dr["risultato"], dr["girone"]);
            }

            string tmpMsg = pelvibex.ZipLib.GetCompressedString(sb.ToString());
            ServerMatchChannel MC = (ServerMatchChannel)this.parentMatchChannel;
            Message msg = new Message(MessageTypes.Event, 1030);
            msg.Body = tmpMsg;
            MC.SendMessageToAll(msg);
            if (Turno.IsCompleted(turno, torneoID)) {
                Turno t = Turno.GetItem(turno, torneoID);
                t.TurnoConcluso = Turno.TurnoStato.Concluso;
                t.Update();
                Torneo.IsCompleted(torneoID);
            }
        }

        /// <summary>
        /// Counts discards in a tournament once the turn timer has expired. The first counted
        /// discard (playedCount 0) warns the seated players with the match id and the seat in turn.
        /// The sixth completes the match without a closure bonus, unless it is already Completed.
        /// </summary>
        private void CheckLastTurn() {
            if (this.torneoID > 0 && lastTurn) {
                if (this.playedCount == 0) {
                    Message msg = new Message(MessageTypes.Event, GameProtocolMessageCodes.EVENT_MESSAGE_TORNEO_TIMEOUT);
                    
                    StringBuilder sb = new StringBuilder();
                    sb.AppendFormat("<matchguid>{0}</matchguid>", MatchId);
                    sb.AppendFormat("<position>{0}</position>", (int)PlayerInTurn.TablePosition);
                    msg.Body = sb.ToString();
                    SendMessageToPlayers(msg);
                }
                this.playedCount++;
                if (this.playedCount >= LASTTURNNUMBERFOURPLAYERS) {   
                    if (this.matchStatus == MatchStatus.Completed) {
                        return;
                    }
                    this.MatchStatus = MatchStatus.Completed;
					this.ComputeFinalScore(this.sideInTurn, false);
					IMessage endMatchEventMessage
						= this.messageFactory.CreateEventMessageMatchFinished(this.nordSudScoreTable, this.estOvestScoreTable);
                    this.session.SendMessageToAll(endMatchEventMessage);
                    MatchEventArgs matchEventArgs = new MatchEventArgs(this.MatchId, this.MatchName, true);
                    this.OnMatchCompleted(matchEventArgs);
                }
            }
        }

        /// <summary>
        /// Only flags lastTurn; the match then ends through CheckLastTurn as discards come in.
        /// </summary>
        private void OnTorneoTimerElapsed(Object source, ElapsedEventArgs e) {
            this.torneoTimer.Stop();
            this.torneoTimer.Enabled = false;
            this.lastTurn = true;
        }

		/// <summary>
		/// Looks the id up in the shared player directory, not only among this match's players.
		/// </summary>
		public override IPlayer GetPlayerById(Guid playerId) {
            return PlayersDirectory.GetPlayerById(playerId);
        }

        /// <summary>
		/// Gets the Id of the player with the given username.
        /// </summary>
        /// <param name="username"></param>
        /// <returns></returns>
        public override Guid GetPlayerId(string username) {
            return PlayersDirectory.GetPlayerId(username);
        }

        /// <summary>
        /// Gets the cached players in a match.
        /// </summary> 
        /// <returns></returns>
        public override PlayersCollection GetPlayers() {
            // Resolves this match's ids, observers included, through the shared directory.
            return PlayersDirectory.GetPlayers(this.players);
        }

        /// <summary>
        /// Matches the id against the held seat objects, which includes players who have left, and
        /// returns None if none matches.
        /// </summary>
        public OnTablePosition GetPlayerPosition(Guid playerGuid){
            if(this.nordPlayer != null && this.nordPlayer.PlayerId == playerGuid){
                return OnTablePosition.Nord;
            }else
			if(this.estPlayer != null && this.estPlayer.PlayerId == playerGuid){
				return OnTablePosition.Est;
			}else
			if(this.ovestPlayer != null && this.ovestPlayer.PlayerId == playerGuid){
				return OnTablePosition.Ovest;
			}else
			if(this.sudPlayer != null && this.sudPlayer.PlayerId == playerGuid){
				return OnTablePosition.Sud;
			}else
            return OnTablePosition.None;
           
        }

		/// <summary>
		/// True for anyone in the match, seated or observing.
		/// </summary>
		public override bool IsPlayerInMatch(Guid playerId) {
            return this.players.Contains(playerId);
        }

		/// <summary>
		/// Sent as a chat document to every session member.
		/// </summary>
		public override void SendChatMessage(string message) {
            Message mess = new Message(MessageTypes.Document, GameProtocolMessageCodes.DOCUMENT_MESSAGE_CHAT_MESSAGE);
            mess.Body = message;
            this.session.SendMessageToAll(mess);
        }

        /// <summary>
        /// True once a seat has been opened to a substitute by an approved leave or a poll result.
        /// </summary>
        public bool IsSubstitutedPosition(OnTablePosition position) {
            return this.substitutedPositions.Contains(position);
        }

        /// <summary>
        /// The lookup is case-insensitive through the lowercase stored names.
        /// </summary>
        public bool IsTechnicalAbandonedPlayer(string username) {
            return this.technicalAbandonPlayers.Contains(username.ToLower());
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Reads the seat array directly, so a position value outside 0 to 4 would throw.
        /// </summary>
        private bool IsPositionOccupied(OnTablePosition position) {
            return !this.leavedUsers[(int)position];
        }

        /// <summary>
        /// Guid.Empty as the excluded id leaves every seated player included.
        /// </summary>
        private void SendMessageToPlayers(IMessage message) {
            this.SendMessageToPlayers(message, Guid.Empty);
        }

        /// <summary>
        /// Sends each occupied seat its own clone, stamped with an empty sender, that player as
        /// destination and this match as container. The excluded player receives nothing.
        /// </summary>
        private void SendMessageToPlayers(IMessage message, Guid playerIdToExclude) {
            if (this.IsPositionOccupied(OnTablePosition.Nord) && this.NordPlayer != null && this.NordPlayer.PlayerId != playerIdToExclude) {
                IMessage nordMessage = message.Clone();
                nordMessage.SenderId = Guid.Empty;
                nordMessage.DestinationId = this.NordPlayer.PlayerId;
                nordMessage.ContainerId = this.MatchId;
                this.session.SendMessage(nordMessage);
            }
            if (this.IsPositionOccupied(OnTablePosition.Est) && this.EstPlayer != null && this.EstPlayer.PlayerId != playerIdToExclude) {
                IMessage estMessage = message.Clone();
                estMessage.SenderId = Guid.Empty;
                estMessage.DestinationId = this.EstPlayer.PlayerId;
                estMessage.ContainerId = this.MatchId;
                this.session.SendMessage(estMessage);
            }
            if (this.IsPositionOccupied(OnTablePosition.Ovest) && this.OvestPlayer != null && this.OvestPlayer.PlayerId != playerIdToExclude) {
                IMessage ovestMessage = message.Clone();
                ovestMessage.SenderId = Guid.Empty;
                ovestMessage.DestinationId = this.OvestPlayer.PlayerId;
                ovestMessage.ContainerId = this.MatchId;
                this.session.SendMessage(ovestMessage);
            }
            if (this.IsPositionOccupied(OnTablePosition.Sud) && this.SudPlayer != null && this.SudPlayer.PlayerId != playerIdToExclude) {
                IMessage sudMessage = message.Clone();
                sudMessage.SenderId = Guid.Empty;
                sudMessage.DestinationId = this.SudPlayer.PlayerId;
                sudMessage.ContainerId = this.MatchId;
                this.session.SendMessage(sudMessage);
            }
        }
        /// <summary>
        /// Divides the score gap by 200, rounds with Math.Round's default to-even rule and caps at
        /// 5. Examples: 450 gives 2.25 and then 2; 500 gives 2.5 and then 2; 700 gives 3.5 and then
        /// 4; 1300 gives 6.5, then 6, capped to 5.
        /// </summary>
        private int GetPoints(int NOS, double diffScore) {

            int points = 0;
            double tempdb = 0;

            tempdb = (double)diffScore / 200;

            points = Convert.ToInt32(Math.Round(tempdb));

            if (points > 5) {

                points = 5;
            }
            return points;
        }

        /// <summary>
        /// Penalty for a seat whose player left, with scores not yet closed for the hand.
        /// </summary>
        private int ComputePenaltyForAbandon(OnTablePosition position) {
            return this.ComputePenaltyForAbandon(position, false);
        }

        /// <summary>
        /// Works on clones of the score tables, so the live grand totals stay untouched, although
        /// the live table scores are refreshed first when scores are not yet computed. Only a team
        /// that was behind pays: twice GetPoints of the gap, from 0 to 10.
        /// </summary>
        private int ComputePenaltyForAbandon(OnTablePosition position, bool scoresAlreadyComputed) {
            ScoreTable nordSudScoreTable = null;
            ScoreTable estOvestScoreTable = null;
            int result = 0;
            if (!scoresAlreadyComputed) {
                this.ComputeCardsOnTableScore();
                nordSudScoreTable = (ScoreTable)this.nordSudScoreTable.Clone();
                estOvestScoreTable = (ScoreTable)this.estOvestScoreTable.Clone();
                nordSudScoreTable.UpdateGrandTotal();
                estOvestScoreTable.UpdateGrandTotal();
            }
            else {
                nordSudScoreTable = (ScoreTable)this.nordSudScoreTable.Clone();
                estOvestScoreTable = (ScoreTable)this.estOvestScoreTable.Clone();
            }
            double difference = 0;
            if (position == OnTablePosition.Nord || position == OnTablePosition.Sud) {
                difference = estOvestScoreTable.GrandTotal - nordSudScoreTable.GrandTotal;
                if (difference > 0) {
                    result = this.GetPoints(this.numberOfSets, difference) * 2;
                }
            }
            else if (position == OnTablePosition.Est || position == OnTablePosition.Ovest) {
                difference = nordSudScoreTable.GrandTotal - estOvestScoreTable.GrandTotal;
                if (difference > 0) {
                    result = this.GetPoints(this.numberOfSets, difference) * 2;
                }
            }
            return result;
        }

        #endregion

        /// <summary>
        /// The first abandon poll: wait for the player, allow a substitute, or close. The codes are
        /// the keys and the Italian labels are shown to players.
        /// </summary>
        private SortedList<int, string> CreateAllowedResponsesForAbandon() {
            SortedList<int, string> allowedResponses = new SortedList<int, string>();
            allowedResponses.Add(POLL_RESPONSE_ABBANDON, "Attendi il giocatore");
            allowedResponses.Add(POLL_RESPONSE_WAIT_ANOTHER, "Consenti subentro");
            allowedResponses.Add(POLL_RESPONSE_CLOSE_TERMINATE, "Chiudi la partita");
            return allowedResponses;
        }

        /// <summary>
        /// Abandon poll without the option to wait for the player.
        /// </summary>
        private SortedList<int, string> CreateAllowedResponsesForNoReasonAbandon() {
            SortedList<int, string> allowedResponses = new SortedList<int, string>();
            allowedResponses.Add(POLL_RESPONSE_WAIT_ANOTHER, "Consenti subentro");
            allowedResponses.Add(POLL_RESPONSE_CLOSE_TERMINATE, "Chiudi la partita");
            return allowedResponses;
        }

        /// <summary>
        /// Poll asked once substitutes are allowed: keep waiting for one, or close.
        /// </summary>
        private SortedList<int, string> CreateAllowedResponsesForWaitAnother() {
            SortedList<int, string> allowedResponses = new SortedList<int, string>();
            allowedResponses.Add(POLL_RESPONSE_CLOSE, "Attendi un subentro");
            allowedResponses.Add(POLL_RESPONSE_CLOSE_TERMINATE, "Chiudi la partita");
            return allowedResponses;
        }

        /// <summary>
        /// Both request polls use a plain allow or deny pair of codes, distinct from the general
        /// poll codes so ProcessDocumentMessage can route the answers.
        /// </summary>
        private SortedList<int, string> CreateAllowedResponsesForAbandonRequest() {
            SortedList<int, string> allowedResponses = new SortedList<int, string>();
            allowedResponses.Add(COMMAND_MESSAGE_ALLOW_ABBANDON_RESPONSE_ALLOW, "Consenti abbandono");
            allowedResponses.Add(COMMAND_MESSAGE_ALLOW_ABBANDON_RESPONSE_DENY, "Rifiuta abbandono");
            return allowedResponses;
        }

        private SortedList<int, string> CreateAllowedResponsesForTechnicalAbandonRequest() {
            SortedList<int, string> allowedResponses = new SortedList<int, string>();
            allowedResponses.Add(COMMAND_MESSAGE_ALLOW_TECHNICAL_ABBANDON_RESPONSE_ALLOW, "Consenti abbandono tecnico");
            allowedResponses.Add(COMMAND_MESSAGE_ALLOW_TECHNICAL_ABBANDON_RESPONSE_DENY, "Rifiuta abbandono tecnico");
            return allowedResponses;
        }

        private SortedList<int, string> CreateAllowedResponsesForSuspensionRequest() {
            SortedList<int, string> allowedResponses = new SortedList<int, string>();
            allowedResponses.Add(COMMAND_MESSAGE_ALLOW_SUSPENSION_RESPONSE_ALLOW, "Consenti sospensione");
            allowedResponses.Add(COMMAND_MESSAGE_ALLOW_SUSPENSION_RESPONSE_DENY, "Rifiuta sospensione");
            return allowedResponses;
        }

        /// <summary>
        /// Status helpers read matchStatus directly; Completed is also set by a granted suspension
        /// and by a forced close.
        /// </summary>
        public override bool HasStarted() {
            return this.matchStatus == MatchStatus.Started;
        }

        public override bool IsAborted() {
            return this.matchStatus == MatchStatus.Aborted;
        }

        public override bool IsCompleted() {
            return this.matchStatus == MatchStatus.Completed;
        }

        public override bool IsSuspended() {
            return this.matchStatus == MatchStatus.Suspended;
        }

        #region Persistence Methods

        /// <summary>
        /// Saves only a match in play; Created, WaitForStart and Completed are skipped.
        /// (int)MatchType is used as the seat count, so a type with value 2 saves the names in
        /// slots 1 and 2 (Nord, Est). A zero key inserts and keeps the returned id; any other key
        /// updates. Errors are logged and swallowed.
        /// </summary>
        public override void SaveMatchModel() {
            try {
                if (this.MatchStatus != MatchStatus.Created && this.MatchStatus != MatchStatus.WaitForStart && this.MatchStatus != MatchStatus.Completed) {
                    int numberOfPlayers = (int)this.MatchType;
                    string[] nicknames = new string[numberOfPlayers];
                    MatchDataGateway matchDataGateway = new MatchDataGateway();
                    for (int i = 0; i < nicknames.Length; i++) {
                        nicknames[i] = this.leavedUsernames[i + 1];
                    }
                    string matchModel = this.Serialize();
                    if (this.matchID == 0) {
                        this.matchID = matchDataGateway.CreateMatch(nicknames, matchModel, DateTime.Now, this.MatchStatus, this.MatchType, this.MatchSetType, this.MatchName);
                    }
                    else {
                        matchDataGateway.UpdateMatch(this.matchID, nicknames, matchModel, DateTime.Now, this.MatchStatus);
                    }
                }
            }
            catch (Exception ex) {
                this.logger.Error(ex);
            }
        }

        /// <summary>
        /// A zero key loads nothing and Deserialize gets an empty string, which matches no section
        /// and leaves the match as constructed.
        /// </summary>
        public override void RetrieveMatchModel() {
            try {
                MatchDataGateway matchDataGateway = new MatchDataGateway();
                string matchModel = string.Empty;
                if (this.matchID != 0) {
                    matchModel = matchDataGateway.GetMatchModel(this.matchID);
                }
                this.Deserialize(matchModel);
            }
            catch (Exception ex) {
                this.logger.Error(ex);
            }
        }

        /// <summary>
        /// Writes the match as tagged text: match attributes, both score tables, stack, pile,
        /// pozzetti, both teams' melds, then each named seat's saved flags and hand. Deserialize
        /// reads it back with regexes keyed on this exact layout and attribute order, so any change
        /// here must be mirrored there.
        /// </summary>
        private string Serialize() {
            StringBuilder result = new StringBuilder();
            try {
                result.AppendFormat("<match name=\"{0}\" type=\"{1}\" setType=\"{2}\" status=\"{3}\" allowObservers=\"{4}\" sideInTurn=\"{5}\" currentSet=\"{6}\" currentSetStarted=\"{7}\" nordSudPozzettoTaken=\"{8}\" estOvestPozzettoTaken=\"{9}\">", this.MatchName, (int)this.MatchType, (int)this.MatchSetType, (int)this.MatchStatus, this.AllowObservers, ((int)this.sideInTurn), this.CurrentSet, this.CurrentSetStarted, this.NordSudPozzettoTaken, this.EstOvestPozzettoTaken);
                result.Append("<nordSudScoreTable>");
                result.Append(this.nordSudScoreTable.Serialize());
                result.Append("</nordSudScoreTable>");
                result.Append("<estOvestScoreTable>");
                result.Append(this.estOvestScoreTable.Serialize());
                result.Append("</estOvestScoreTable>");
                result.Append("<playingCardStack>");
                result.Append(this.playingCardStack.Serialize());
                result.Append("</playingCardStack>");
                result.Append("<discardCardSet>");
                result.Append(this.discardCardSet.Serialize());
                result.Append("</discardCardSet>");
                if (topPozzetto != null)
                {
                    result.Append("<topPozzetto>");
                    result.Append(this.topPozzetto.Serialize());
                    result.Append("</topPozzetto>");
                }
                if (bottomPozzetto != null)
                {
                    result.Append("<bottomPozzetto>");
                    result.Append(this.bottomPozzetto.Serialize());
                    result.Append("</bottomPozzetto>");
                }
                result.Append("<nordSudCardSetOnTable>");
                foreach (DictionaryEntry entry in this.nsCardSetOnTable) {
                    CardSet nordSudCardSet = (CardSet)entry.Value;
                    result.Append(nordSudCardSet.Serialize());
                }
                result.Append("</nordSudCardSetOnTable>");
                result.Append("<estOvestCardSetOnTable>");
                foreach (DictionaryEntry entry in this.eoCardSetOnTable) {
                    CardSet estOvestCardSet = (CardSet)entry.Value;
                    result.Append(estOvestCardSet.Serialize());
                }
                result.Append("</estOvestCardSetOnTable>");
                result.Append("<players>");
                // Seats never used keep an empty name and are left out, so a restore sets up only
                // the seats that had a player.
                if (this.leavedUsernames[1].Length > 0) {
                    string username = this.leavedUsernames[1];
                    bool pozzettoTaken = this.leavedUsersPozzettoTakenStatus[1];
                    bool canDiscard = this.leavedUsersCanDiscardStatus[1];
                    PlayerMatchStatus matchStatus = this.leavedUsersMatchStatus[1];
                    string cardSetSerialized = this.leavedUserCards[1].Serialize();
                    result.AppendFormat("<nord username=\"{0}\" pozzettoTaken=\"{1}\" canDiscard=\"{2}\" matchStatus=\"{3}\">", username, pozzettoTaken, canDiscard, ((int)matchStatus));
                    result.Append(cardSetSerialized);
                    result.Append("</nord>");
                }
                if (this.leavedUsernames[2].Length > 0) {
                    string username = this.leavedUsernames[2];
                    bool pozzettoTaken = this.leavedUsersPozzettoTakenStatus[2];
                    bool canDiscard = this.leavedUsersCanDiscardStatus[2];
                    PlayerMatchStatus matchStatus = this.leavedUsersMatchStatus[2];
                    string cardSetSerialized = this.leavedUserCards[2].Serialize();
                    result.AppendFormat("<est username=\"{0}\" pozzettoTaken=\"{1}\" canDiscard=\"{2}\" matchStatus=\"{3}\">", username, pozzettoTaken, canDiscard, ((int)matchStatus));
                    result.Append(cardSetSerialized);
                    result.Append("</est>");
                }
                if (this.leavedUsernames[3].Length > 0) {
                    string username = this.leavedUsernames[3];
                    bool pozzettoTaken = this.leavedUsersPozzettoTakenStatus[3];
                    bool canDiscard = this.leavedUsersCanDiscardStatus[3];
                    PlayerMatchStatus matchStatus = this.leavedUsersMatchStatus[3];
                    string cardSetSerialized = this.leavedUserCards[3].Serialize();
                    result.AppendFormat("<sud username=\"{0}\" pozzettoTaken=\"{1}\" canDiscard=\"{2}\" matchStatus=\"{3}\">", username, pozzettoTaken, canDiscard, ((int)matchStatus));
                    result.Append(cardSetSerialized);
                    result.Append("</sud>");
                }
                if (this.leavedUsernames[4].Length > 0)
                {
                    string username = this.leavedUsernames[4];
                    bool pozzettoTaken = this.leavedUsersPozzettoTakenStatus[4];
                    bool canDiscard = this.leavedUsersCanDiscardStatus[4];
                    PlayerMatchStatus matchStatus = this.leavedUsersMatchStatus[4];
                    string cardSetSerialized = this.leavedUserCards[4].Serialize();
                    result.AppendFormat("<ovest username=\"{0}\" pozzettoTaken=\"{1}\" canDiscard=\"{2}\" matchStatus=\"{3}\">", username, pozzettoTaken, canDiscard, ((int)matchStatus));
                    result.Append(cardSetSerialized);
                    result.Append("</ovest>");
                }
                result.Append("</players>");
                result.Append("</match>");
            }
            catch (Exception ex) {
                StackTrace stackTrace = new StackTrace(ex, true);
                this.logger.Warn("------------> ERRORE PROCESS COMMAND :" + ex.Message);
                this.logger.Warn(stackTrace.GetFrame(0).GetMethod().Name);
                this.logger.Warn("Line: " + stackTrace.GetFrame(0).GetFileLineNumber());
                this.logger.Warn("Column: " + stackTrace.GetFrame(0).GetFileColumnNumber());
            }
            return result.ToString();
        }

        /// <summary>
        /// Each section is found by its own regex across the whole text, and a missing section
        /// leaves the current value. Every saved seat refills its slot arrays and is added to
        /// abandonedPlayers, so after a restore only those players can reclaim their seats.
        /// </summary>
        private void Deserialize(string modelData) {
            #region REGULAR EXPRESSIONS
            Regex matchexp = new Regex("<match name=\"(?<name>[^\"]+)\" type=\"(?<type>[^\"]+)\" setType=\"(?<setType>[^\"]+)\" status=\"(?<status>[^\"]+)\" allowObservers=\"(?<allowObservers>[^\"]+)\" sideInTurn=\"(?<sideInTurn>[^\"]+)\" currentSet=\"(?<currentSet>[^\"]+)\" currentSetStarted=\"(?<currentSetStarted>[^\"]+)\" nordSudPozzettoTaken=\"(?<nordSudPozzettoTaken>[^\"]+)\" estOvestPozzettoTaken=\"(?<estOvestPozzettoTaken>[^\"]+)\">(?<matchModel>.*)</match>", RegexOptions.Compiled | RegexOptions.IgnoreCase);
            Regex nordSudScoreTableexp = new Regex("<nordSudScoreTable>(?<scoreTable>.*)</nordSudScoreTable>", RegexOptions.Compiled | RegexOptions.IgnoreCase);
            Regex estOvestScoreTableexp = new Regex("<estOvestScoreTable>(?<scoreTable>.*)</estOvestScoreTable>", RegexOptions.Compiled | RegexOptions.IgnoreCase);
            Regex playingCardStackexp = new Regex("<playingCardStack>(?<cardStack>.*)</playingCardStack>", RegexOptions.Compiled | RegexOptions.IgnoreCase);
            Regex discardCardSetexp = new Regex("<discardCardSet>(?<cardSet>.*)</discardCardSet>", RegexOptions.Compiled | RegexOptions.IgnoreCase);
            Regex topPozzettoexp = new Regex("<topPozzetto>(?<cardSet>.*)</topPozzetto>", RegexOptions.Compiled | RegexOptions.IgnoreCase);
            Regex bottomPozzettoexp = new Regex("<bottomPozzetto>(?<cardSet>.*)</bottomPozzetto>", RegexOptions.Compiled | RegexOptions.IgnoreCase);
            Regex nordSudCardSetOnTableexp = new Regex("<nordSudCardSetOnTable>(?<cardSet>.*)</nordSudCardSetOnTable>", RegexOptions.Compiled | RegexOptions.IgnoreCase);
            Regex estOvestCardSetOnTableexp = new Regex("<estOvestCardSetOnTable>(?<cardSet>.*)</estOvestCardSetOnTable>", RegexOptions.Compiled | RegexOptions.IgnoreCase);
            Regex nordPlayerexp = new Regex("<nord username=\"(?<username>[^\"]+)\" pozzettoTaken=\"(?<pozzettoTaken>[^\"]+)\" canDiscard=\"(?<canDiscard>[^\"]+)\" matchStatus=\"(?<matchStatus>[^\"]+)\">(?<cardSet>.*)</nord>", RegexOptions.Compiled | RegexOptions.IgnoreCase);
            Regex estPlayerexp = new Regex("<est username=\"(?<username>[^\"]+)\" pozzettoTaken=\"(?<pozzettoTaken>[^\"]+)\" canDiscard=\"(?<canDiscard>[^\"]+)\" matchStatus=\"(?<matchStatus>[^\"]+)\">(?<cardSet>.*)</est>", RegexOptions.Compiled | RegexOptions.IgnoreCase);
            Regex sudPlayerexp = new Regex("<sud username=\"(?<username>[^\"]+)\" pozzettoTaken=\"(?<pozzettoTaken>[^\"]+)\" canDiscard=\"(?<canDiscard>[^\"]+)\" matchStatus=\"(?<matchStatus>[^\"]+)\">(?<cardSet>.*)</sud>", RegexOptions.Compiled | RegexOptions.IgnoreCase);
            Regex ovestPlayerexp = new Regex("<ovest username=\"(?<username>[^\"]+)\" pozzettoTaken=\"(?<pozzettoTaken>[^\"]+)\" canDiscard=\"(?<canDiscard>[^\"]+)\" matchStatus=\"(?<matchStatus>[^\"]+)\">(?<cardSet>.*)</ovest>", RegexOptions.Compiled | RegexOptions.IgnoreCase);
            #endregion
            #region LET THEN CONST
            Match currentMatch = matchexp.Match(modelData);
            Match nordSudScoreTableMatch = nordSudScoreTableexp.Match(modelData);
            Match estOvestScoreTableMatch = estOvestScoreTableexp.Match(modelData);
            Match playingCardStackMatch = playingCardStackexp.Match(modelData);
            Match discardCardSetMatch = discardCardSetexp.Match(modelData);
            Match topPozzettoMatch = topPozzettoexp.Match(modelData);
            Match bottomPozzettoMatch = bottomPozzettoexp.Match(modelData);
            Match nordSudCardSetOnTableMatch = nordSudCardSetOnTableexp.Match(modelData);
            Match estOvestCardSetOnTableMatch = estOvestCardSetOnTableexp.Match(modelData);
            Match nordPlayerMatch = nordPlayerexp.Match(modelData);
            Match estPlayerMatch = estPlayerexp.Match(modelData);
            Match sudPlayerMatch = sudPlayerexp.Match(modelData);
            Match ovestPlayerMatch = ovestPlayerexp.Match(modelData);
            CardSet nordPlayerCardSet = new CardSet();
            CardSet estPlayerCardSet = new CardSet();
            CardSet sudPlayerCardSet = new CardSet();
            CardStack playingCardStackModel = new CardStack();
            #endregion
            #region DESERIALIZE MATCH
            // Restores the match attributes, then SetMatchSetType recomputes numberOfSets, which
            // is not itself saved.
            if (currentMatch.Success) {
                string matchName = currentMatch.Groups["name"].Value;
                MatchType matchType = (MatchType)Convert.ToInt32(currentMatch.Groups["type"].Value);
                MatchSetType matchSetType = (MatchSetType)Convert.ToInt32(currentMatch.Groups["setType"].Value);
                MatchStatus matchStatus = (MatchStatus)Convert.ToInt32(currentMatch.Groups["status"].Value);
                bool allowObservers = Convert.ToBoolean(currentMatch.Groups["allowObservers"].Value);
                OnTablePosition sideInTurn = (OnTablePosition)Convert.ToInt32(currentMatch.Groups["sideInTurn"].Value);
                int currentSet = Convert.ToInt32(currentMatch.Groups["currentSet"].Value);
                bool currentSetStarted = Convert.ToBoolean(currentMatch.Groups["currentSetStarted"].Value);
                bool nordSudPozzettoTaken = Convert.ToBoolean(currentMatch.Groups["nordSudPozzettoTaken"].Value);
                bool estOvestPozzettoTaken = Convert.ToBoolean(currentMatch.Groups["estOvestPozzettoTaken"].Value);
                this.MatchName = matchName;
                this.MatchType = matchType;
                this.MatchSetType = matchSetType;
                this.MatchStatus = matchStatus;
                this.AllowObservers = allowObservers;
                this.sideInTurn = sideInTurn;
                this.currentSet = currentSet;
                this.currentSetStarted = currentSetStarted;
                this.NordSudPozzettoTaken = nordSudPozzettoTaken;
                this.EstOvestPozzettoTaken = estOvestPozzettoTaken;
                this.SetMatchSetType(this.MatchSetType);
            }
            #endregion
            #region DESERIALIZE NORDSUDSCORETABLE
            if (nordSudScoreTableMatch.Success) {
                string nordSudScoreTableSerialized = nordSudScoreTableMatch.Groups["scoreTable"].Value;
                ScoreTable nordSudScoreTable = new ScoreTable();
                nordSudScoreTable.Deserialize(nordSudScoreTableSerialized);
                this.nordSudScoreTable = nordSudScoreTable;
            }
            #endregion
            #region DESERIALIZE ESTOVESTSCORETABLE
            if (estOvestScoreTableMatch.Success) {
                string estOvestScoreTableSerialized = estOvestScoreTableMatch.Groups["scoreTable"].Value;
                ScoreTable estOvestScoreTable = new ScoreTable();
                estOvestScoreTable.Deserialize(estOvestScoreTableSerialized);
                this.estOvestScoreTable = estOvestScoreTable;
            }
            #endregion
            #region DESERIALIZE PLAYINGCARDSTACK
            if (playingCardStackMatch.Success) {
                string playingCardStackModelSerialized = playingCardStackMatch.Groups["cardStack"].Value;
                playingCardStackModel.Deserialize(playingCardStackModelSerialized);
                this.playingCardStack = playingCardStackModel;
            }
            #endregion
            #region DESERIALIZE DISCARDCARDSET
            if (discardCardSetMatch.Success) {
                string discardCardSetSerialized = discardCardSetMatch.Groups["cardSet"].Value;
                CardSet discardCardSetModel = new CardSet();
                discardCardSetModel.Deserialize(discardCardSetSerialized);
                this.discardCardSet = discardCardSetModel;
            }
            #endregion
            #region DESERIALIZE TOPPOZZETTO
            // Whether each pozzetto was taken is inferred from its being empty.
            if (topPozzettoMatch.Success) {
                string topPozzettoSerialized = topPozzettoMatch.Groups["cardSet"].Value;
                CardSet topPozzettoModel = new CardSet();
                topPozzettoModel.Deserialize(topPozzettoSerialized);
                this.topPozzetto = topPozzettoModel;
                this.firstPozzettoTaken = (topPozzettoModel.NumberOfCards == 0);
            }
            #endregion
            #region DESERIALIZE BOTTOMPOZZETTO
            if (bottomPozzettoMatch.Success) {
                string bottomPozzettoSerialized = bottomPozzettoMatch.Groups["cardSet"].Value;
                CardSet bottomPozzettoModel = new CardSet();
                bottomPozzettoModel.Deserialize(bottomPozzettoSerialized);
                this.bottomPozzetto = bottomPozzettoModel;
                this.secondPozzettoTaken = (bottomPozzettoModel.NumberOfCards == 0);
            }
            #endregion
            #region DESERIALIZE NORDSUDCARDSETONTABLE
            // Melds are split out with CardSet's own regex and re-keyed by CardSetId after the
            // table is cleared. Hashtable.Add throws on a repeated id, and RetrieveMatchModel only
            // logs that.
            if (nordSudCardSetOnTableMatch.Success) {
                System.Text.RegularExpressions.MatchCollection matches = CardSet.RegularExpression.Matches(nordSudCardSetOnTableMatch.Groups["cardSet"].Value);
                this.nsCardSetOnTable.Clear();
                foreach (Match match in matches) {
                    CardSet cardSetModel = new CardSet();
                    cardSetModel.Deserialize(match.Value);
                    this.nsCardSetOnTable.Add(cardSetModel.CardSetId, cardSetModel);
                }
            }
            #endregion
            #region DESERIALIZE ESTOVESTCARDSETONTABLE
            if (estOvestCardSetOnTableMatch.Success) {
                System.Text.RegularExpressions.MatchCollection matches = CardSet.RegularExpression.Matches(estOvestCardSetOnTableMatch.Groups["cardSet"].Value);
                this.eoCardSetOnTable.Clear();
                foreach (Match match in matches) {
                    CardSet cardSetModel = new CardSet();
                    cardSetModel.Deserialize(match.Value);
                    this.eoCardSetOnTable.Add(cardSetModel.CardSetId, cardSetModel);
                }
            }
            #endregion
            #region DESERIALIZE NORDPLAYER
            if (nordPlayerMatch.Success) {
                string nordPlayerCardSetSerialized = nordPlayerMatch.Groups["cardSet"].Value;
                string username = nordPlayerMatch.Groups["username"].Value;
                bool pozzettoTaken = Convert.ToBoolean(nordPlayerMatch.Groups["pozzettoTaken"].Value);
                bool canDiscard = Convert.ToBoolean(nordPlayerMatch.Groups["canDiscard"].Value);
                PlayerMatchStatus matchStatus = (PlayerMatchStatus)Convert.ToInt32(nordPlayerMatch.Groups["matchStatus"].Value);
                nordPlayerCardSet.Deserialize(nordPlayerCardSetSerialized);
                this.leavedUsernames[1] = username;
                this.leavedUserCards[1] = nordPlayerCardSet;
                this.leavedUsersCanDiscardStatus[1] = canDiscard;
                this.leavedUsersPozzettoTakenStatus[1] = pozzettoTaken;
                this.leavedUsersMatchStatus[1] = matchStatus;
                // SortedList.Add throws on a repeated lowercase name. The exception reaches
                // RetrieveMatchModel's catch, and any later seat is left unrestored.
                this.abandonedPlayers.Add(username.ToLower(), OnTablePosition.Nord);
            }
            #endregion
            #region DESERIALIZE ESTPLAYER
            if (estPlayerMatch.Success) {
                string estPlayerCardSetSerialized = estPlayerMatch.Groups["cardSet"].Value;
                string username = estPlayerMatch.Groups["username"].Value;
                bool pozzettoTaken = Convert.ToBoolean(estPlayerMatch.Groups["pozzettoTaken"].Value);
                bool canDiscard = Convert.ToBoolean(estPlayerMatch.Groups["canDiscard"].Value);
                PlayerMatchStatus matchStatus = (PlayerMatchStatus)Convert.ToInt32(estPlayerMatch.Groups["matchStatus"].Value);
                estPlayerCardSet.Deserialize(estPlayerCardSetSerialized);
                this.leavedUsernames[2] = username;
                this.leavedUserCards[2] = estPlayerCardSet;
                this.leavedUsersCanDiscardStatus[2] = canDiscard;
                this.leavedUsersPozzettoTakenStatus[2] = pozzettoTaken;
                this.leavedUsersMatchStatus[2] = matchStatus;
                this.abandonedPlayers.Add(username.ToLower(), OnTablePosition.Est);
            }
            #endregion
            #region DESERIALIZE SUDPLAYER
            if (sudPlayerMatch.Success) {
                string sudPlayerCardSetSerialized = sudPlayerMatch.Groups["cardSet"].Value;
                string username = sudPlayerMatch.Groups["username"].Value;
                bool pozzettoTaken = Convert.ToBoolean(sudPlayerMatch.Groups["pozzettoTaken"].Value);
                bool canDiscard = Convert.ToBoolean(sudPlayerMatch.Groups["canDiscard"].Value);
                PlayerMatchStatus matchStatus = (PlayerMatchStatus)Convert.ToInt32(sudPlayerMatch.Groups["matchStatus"].Value);
                sudPlayerCardSet.Deserialize(sudPlayerCardSetSerialized);
                this.leavedUsernames[3] = username;
                this.leavedUserCards[3] = sudPlayerCardSet;
                this.leavedUsersCanDiscardStatus[3] = canDiscard;
                this.leavedUsersPozzettoTakenStatus[3] = pozzettoTaken;
                this.leavedUsersMatchStatus[3] = matchStatus;
                this.abandonedPlayers.Add(username.ToLower(), OnTablePosition.Sud);
            }
            #endregion
            #region DESERIALIZE OVESTPLAYER
            if (ovestPlayerMatch.Success)
            {
                string ovestPlayerCardSetSerialized = ovestPlayerMatch.Groups["cardSet"].Value;
                string username = ovestPlayerMatch.Groups["username"].Value;
                bool pozzettoTaken = Convert.ToBoolean(ovestPlayerMatch.Groups["pozzettoTaken"].Value);
                bool canDiscard = Convert.ToBoolean(ovestPlayerMatch.Groups["canDiscard"].Value);
                PlayerMatchStatus matchStatus = (PlayerMatchStatus)Convert.ToInt32(ovestPlayerMatch.Groups["matchStatus"].Value);
                CardSet ovestPlayerCardSet = new CardSet();
                ovestPlayerCardSet.Deserialize(ovestPlayerCardSetSerialized);
                this.leavedUsernames[4] = username;
                this.leavedUserCards[4] = ovestPlayerCardSet;
                this.leavedUsersCanDiscardStatus[4] = canDiscard;
                this.leavedUsersPozzettoTakenStatus[4] = pozzettoTaken;
                this.leavedUsersMatchStatus[4] = matchStatus;
                this.abandonedPlayers.Add(username.ToLower(), OnTablePosition.Ovest);
            }
            #endregion
        }
        /// <summary>
        /// Utilizzata per il torneo.
        /// </summary>
        public int playedCount;
        /// <summary>
        /// playedCount above and this flag are public and shared with the tournament flow;
        /// OnTorneoTimerElapsed sets lastTurn, and CheckLastTurn counts discards in playedCount.
        /// </summary>
        public bool lastTurn;
        #endregion
    }
}
