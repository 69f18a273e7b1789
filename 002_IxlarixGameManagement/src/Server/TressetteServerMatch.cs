/*
 * Runs one server-side Tressette table. It subscribes to a ServerSession, sends each incoming
 * command or document message through a code switch, and changes the table state: the card stack,
 * the current trick, the cards each side has won, the two score tables and four seat references.
 * It then broadcasts event messages through the session or the parent channel. ReadyToPlay starts
 * a set once every seat is ready; each DiscardCard then runs CheckClosingCondition, which closes
 * tricks, passes the turn and, when a hand is empty, scores the set and calls
 * CheckClosingMatchConditions. Per-seat shadow arrays let a departed player be substituted or
 * restored, and Serialize/Deserialize persist that state through MatchDataGateway.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using VelveMex;
using log4net;
using pelvibex;
using Ixlarix;
using Ixlarix.CommunicationLayer;
using Ixlarix.CommunicationLayer.Server;
using Ixlarix.GameManagement.Server;
using Ixlarix.GameManagement.Gateways;
using Ixlarix.GameManagement.Types;
using Ixlarix.GameManagement.Tressette.Types;
using FenbeBex;

namespace Ixlarix.GameManagement.Server
{
	/// <summary>
	/// Work reaches this class from session event handlers and from two System.Timers timers, which
	/// raise Elapsed on pool threads. Only changes to the players list and the
	/// TRESSETTE_READY_TO_PLAY dispatch take a lock; the other fields are read and written with no
	/// lock.
	/// </summary>
	public class TressetteServerMatch : TressetteBaseMatch
	{
        #region Events
        /// <summary>
        /// Raised once per abandoned username when the abandon poll is won by substitution (code 1)
        /// or by closing (code 3). The arguments carry the lower-cased username and the penalty
        /// returned by ComputePenaltyForAbandon.
        /// </summary>
        public event PlayerEventHandler PlayerAbandonedMatch;
        #endregion

        #region Variables
        private ILog logger;

		/// <summary>
		/// Database key of the persisted model. Zero means the match has not been saved yet, so
		/// SaveMatchModel creates a row and stores the returned id; later saves update that row.
		/// The restoring constructor sets it before RetrieveMatchModel reads the model.
		/// </summary>
		private int matchID;
		/// <summary>
		/// Checked by the running-state tests in OnPlayerLeavedMatch and SaveMatchModel, which both
		/// skip Created, WaitForStart and Completed, and by the seat-taking code, which refuses
		/// seats once the value is Completed.
		/// </summary>
		private MatchStatus matchStatus;
		/// <summary>
		/// Built by CreatesPozzetti from the playing stack. Serialize writes it only when it is
		/// non-null, and Deserialize sets firstPozzettoTaken to true when the restored set has zero
		/// cards.
		/// </summary>
		private TressetteCardSet topPozzetto;
		/// <summary>
		/// Second set built by CreatesPozzetti. Its restored card count drives secondPozzettoTaken
		/// in the same way the top set drives firstPozzettoTaken.
		/// </summary>
		private TressetteCardSet bottomPozzetto;
		/// <summary>
		/// Replaced with a new stack by RecreateMatchStructures at every set start, before Shuffle,
		/// CutCardStack and DistributesCards use it.
		/// </summary>
		private TressetteCardStack playingCardStack;
		/// <summary>
		/// Cards played in the current trick. The trick leader's card sets MainSuit, and
		/// CheckClosingCondition moves every card to the winning side's on-table set and clears it
		/// when the turn returns to the leader.
		/// </summary>
		private TressetteCardSet discardCardSet;
		/// <summary>
		/// Declaration kept from the trick leader's latest discard. The parameterless DiscardCard
		/// re-broadcasts this value with a card drawn from the stack.
		/// </summary>
		private DeclarationType declarationValue;
		/// <summary>
		/// Cards won so far in this set by the Nord/Sud side. ComputeCardsOnTableScore turns it
		/// into CardsOnTableScore, and RecreateMatchStructures replaces it at each set start.
		/// </summary>
		private TressetteCardSet nsCardSetOnTable;
		/// <summary>
		/// Cards won so far in this set by the Est/Ovest side, scored and reset exactly like
		/// nsCardSetOnTable.
		/// </summary>
		private TressetteCardSet eoCardSetOnTable;
		/// <summary>
		/// Both constructors start these four flags as true; RecreateMatchStructures sets them
		/// false at set start, and SetPozzettoTaken later sets the side flag of the player who
		/// takes a pozzetto.
		/// </summary>
		private bool firstPozzettoTaken;
		private bool nordSudPozzettoTaken;
		private bool secondPozzettoTaken;
		private bool estOvestPozzettoTaken;
		private ServerPlayer nordPlayer;
        private ServerPlayer ovestPlayer;
        private ServerPlayer sudPlayer;
        private ServerPlayer estPlayer;
        /// <summary>
        /// Chosen at random by GetRandomFirst for the first set, when the field is still null.
        /// After that SetNextPlayerWhoStartSet rotates it one seat per set and gives that player
        /// the turn.
        /// </summary>
        private ServerPlayer playerWhoStartSet;
        /// <summary>
        /// Leader of the current trick. Its discard fixes the main suit. When the next player in
        /// turn would be this player again, the trick is closed and the winner replaces it as
        /// leader. Players are compared by lower-cased username.
        /// </summary>
        private ServerPlayer playerWhoStartHand;
        /// <summary>
        /// Grows by one compressed Serialize snapshot after each set start and after each discard,
        /// take-card and take-discard-set command. TRESSETTE_GET_MATCH_STEPS returns the whole
        /// list.
        /// </summary>
        private ArrayList MatchSteps = new ArrayList();
        
        /// <summary>
        /// Per-side score tables. NordSudScore and EstOvestScore read their GrandTotal, and
        /// tournament scoring also reads and writes their VictorPoint.
        /// </summary>
        private TressetteScoreTable nordSudScoreTable;
        private TressetteScoreTable estOvestScoreTable;

        /// <summary>
        /// True between the start of a set in ReadyToPlay and the end of that set in
        /// CheckClosingMatchConditions. It is serialized and reported to observers.
        /// </summary>
        private bool currentSetStarted;
		
		/// <summary>
		/// Shadow copy of each seat's hand, in five slots indexed by the cast OnTablePosition
		/// value. DistributesCards and DiscardCard store clones after every change, so an empty
		/// seat keeps its cards for a substitute, for observers' card counts and for Serialize.
		/// </summary>
		private TressetteCardSet[] leavedUserCards;
        /// <summary>
        /// Shadow can-discard flag for each seat. SetPlayerInMatch copies it into whoever next
        /// takes the seat.
        /// </summary>
        private bool[] leavedUsersCanDiscardStatus;
        /// <summary>
        /// Shadow pozzetto flag for each seat. It starts true, is cleared by
        /// RecreateMatchStructures and is set by SetPozzettoTaken; SetPlayerInMatch restores it
        /// into the player who sits down.
        /// </summary>
        private bool[] leavedUsersPozzettoTakenStatus;
        /// <summary>
        /// Shadow PlayerMatchStatus for each seat, updated by SetPlayerInTurn and
        /// CheckClosingCondition and restored by SetPlayerInMatch.
        /// </summary>
        private PlayerMatchStatus[] leavedUsersMatchStatus;
		/// <summary>
		/// True means the seat is empty. IsPositionOccupied returns its negation, so every slot
		/// starts true. SetPlayerInMatch sets it false and OnPlayerLeavedMatch sets it back to
		/// true, while the seat's player field keeps its reference.
		/// </summary>
		public bool[] leavedUsers;
        /// <summary>
        /// Last username seen in each seat. Serialize writes a player element only for non-empty
        /// names, and SaveMatchModel reads slots 1 to (int)MatchType.
        /// </summary>
        private string[] leavedUsernames;

		
        /// <summary>
        /// Position whose turn it is. SetPlayerInTurn and TurnFor write it, and GetNextPlayerInTurn
        /// also writes it as a side effect. It is reported to observers, serialized, and passed as
        /// the closing side when a poll or the tournament's last turn ends the match.
        /// </summary>
        private OnTablePosition sideInTurn;

        /// <summary>
        /// Poll about players who left without permission (codes 0 to 3). The abandon timer handler
        /// replaces it, and it is cleared when the table fills again or the abandoned list empties.
        /// </summary>
        private PollManager currentPoll;
        private PollManager currentAbandonRequestPoll;
        private PollManager currentTechnicalAbandonRequestPoll;
        private PollManager currentSuspensionRequestPoll;
        private Guid currentSuspensionRequestPlayerId;
        /// <summary>
        /// Outcome of the latest abandon poll: 0 waiting for the same player, 1 substitution
        /// allowed, 2 waiting for a substitute, 3 closed. OnAbandonTimerElapsed only tests whether
        /// it is 0 to choose the next poll.
        /// </summary>
        private int currentPollStatus;
        private Guid currentAbandonRequestPlayerId;
        private Guid currentTechnicalAbandonRequestPlayerId;
        /// <summary>
        /// Ids whose abandon request or technical abandon request was accepted. When such a player
        /// leaves, OnPlayerLeavedMatch takes the no-penalty branch, marks the seat as substituted
        /// and removes the id, so each acceptance covers one departure.
        /// </summary>
        private List<Guid> playersAllowedToAbandon;

        /// <summary>
        /// Maps a lower-cased username to the seat that user left without permission. While
        /// allowOtherPlayers is false, only these users may sit down, and only in their own seat.
        /// Deserialize fills it with every restored seat.
        /// </summary>
        public SortedList<string, OnTablePosition> abandonedPlayers;
        /// <summary>
        /// One-shot timer (AutoReset false). The first expiry comes after TIMEOUT_ABANDON; every
        /// poll outcome that restarts it first sets POLL_TIMEOUT as the interval.
        /// </summary>
        private System.Timers.Timer abandonTimer;
        /// <summary>
        /// When false, SetPlayerPosition only lets abandoned users take back their own seats. It
        /// becomes true once substitution or waiting for a substitute is chosen, in tournaments,
        /// and after an authorised departure.
        /// </summary>
        private bool allowOtherPlayers;
        /// <summary>
        /// Seats whose occupant was replaced after an authorised or penalised departure, queried
        /// through IsSubstitutedPosition.
        /// </summary>
        private List<OnTablePosition> substitutedPositions;
        
        private List<string> technicalAbandonPlayers;
        /// <summary>
        /// Lower-cased username mapped to the penalty computed when substitution was allowed (0
        /// before any poll). A banned user listed here may still take a seat, and taking one lifts
        /// the ban and drops the entry.
        /// </summary>
        private SortedList<string, int> substitutedPlayers;
        /// <summary>
        /// Milliseconds before the first abandon poll after a departure: 120000 ms is two minutes.
        /// </summary>
        private static int TIMEOUT_ABANDON = 120000;
        /// <summary>
        /// Milliseconds between the later abandon polls: 60000 ms is one minute.
        /// </summary>
        private static int POLL_TIMEOUT = 60000;        
        
        /// <summary>
        /// True only for instances built by the restoring constructor, even if loading the model
        /// failed and the error was only logged.
        /// </summary>
        private bool isRestored;

		/// <summary>
		/// Maps card.ToString() to the player who played that card in the current trick.
		/// GetPlayerWhoWonHand looks up the winning card here, and the map is cleared whenever a
		/// trick closes.
		/// </summary>
		private SortedList<string, ServerPlayer> playerDiscardedCards;

		protected ServerSession session;
        private static int FINAL_SCORE = 41;
        /// <summary>
        /// Cards dealt to each player per set. It is passed to DistributesCards both by ReadyToPlay
        /// and by the TRESSETTE_DISTRIBUTE_CARDS command.
        /// </summary>
        private static int NUMBER_OF_CARDS = 10;

        /// <summary>
        /// Event codes for raw Message objects built in this class rather than by the message
        /// factory.
        /// </summary>
        private const int TORNEO_CLASSIFICA_CODE = 1030;
        private const int LASTTURN_WARN_CODE = 1031;
        private const int PLAYER_FOREVER_BAN_CODE = 1032;
        private const int SUBSTITUTION_BAN_CODE = 1033;

        /// <summary>
        /// Any value above 0 switches on tournament behaviour: seat checks are skipped, sets write
        /// results through the Sfida types, the last-turn countdown runs and no abandon timer is
        /// started.
        /// </summary>
        private int torneoID;
        private int torneoTipologia;
        private int sfidaID;

        /// <summary>
        /// Turn length in seconds. Both constructors multiply it by 1000 once to set the
        /// torneoTimer interval; the property setter does not touch the timer.
        /// </summary>
        private int durataTurno = 120;
        
        /// <summary>
        /// These three time values are only forwarded unchanged in match-details messages.
        /// </summary>
        private int timeLessFourCards = 120;
        private int timeLessTenCards = 120;
        private int timeMoreTenCards = 120;

        /// <summary>
        /// One-shot timer, disabled at construction. When it elapses it sets lastTurn to true.
        /// </summary>
        public System.Timers.Timer torneoTimer;
        /// <summary>
        /// Discards counted after lastTurn was set. The first one triggers a warning message, and
        /// reaching LASTTURNNUMBERFOURPLAYERS ends the match.
        /// </summary>
        public int playedCount;
        public bool lastTurn;

        /// <summary>
        /// Number of discards after the last-turn signal before a tournament match is closed.
        /// </summary>
        private static int LASTTURNNUMBERFOURPLAYERS = 6;
		#endregion

		#region Public Properties
		public int MatchID
		{
			get { return matchID; }
			set { this.matchID = value; }
		}

		public MatchStatus MatchStatus
		{
			get { return matchStatus; }
			set { matchStatus = value; }
		}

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

		public TressetteCardStack PlayingCardStack
		{
			get { return playingCardStack; }
			set { playingCardStack = value; }
		}

		public TressetteCardSet DiscardCardSet
		{
			get { return discardCardSet; }
			set { discardCardSet = value; }
		}

		public TressetteCardSet NSCardSetOnTable
		{
			get { return nsCardSetOnTable; }
			set { nsCardSetOnTable = value; }
		}

		public TressetteCardSet EOCardSetOnTable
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

		/// <summary>Nord player.</summary>
		public ServerPlayer NordPlayer
		{
			get 
			{ 
				return nordPlayer; 
			}
			set { nordPlayer = value; }
		}

		/// <summary>Ovest player.</summary>
		public ServerPlayer OvestPlayer
		{
			get 
			{ 
				return ovestPlayer; 
			}
			set { ovestPlayer = value; }
		}

		/// <summary>Sud player.</summary>
		public ServerPlayer SudPlayer
		{
			get 
			{ 
				return sudPlayer; 
			}
			set { sudPlayer = value; }
		}

		/// <summary>Player in turn.</summary>
		public ServerPlayer PlayerInTurn
		{
			get 
			{
				// Checks the seats in the fixed order Nord, Est, Ovest, Sud and returns the first
				// one whose IsInTurn is true, or null if none is.
				ServerPlayer player = null;
				if (this.NordPlayer != null && this.NordPlayer.IsInTurn)
				{
					player = this.NordPlayer;
				}
				else if (this.EstPlayer != null && this.EstPlayer.IsInTurn)
				{
					player = this.EstPlayer;
				}
				else if (this.OvestPlayer != null && this.OvestPlayer.IsInTurn)
				{
					player = this.OvestPlayer;
				}
				else if (this.SudPlayer != null && this.SudPlayer.IsInTurn)
				{
					player = this.SudPlayer;
				}
				return player;
			}
		}

		/// <summary>Player who start set.</summary>
		public ServerPlayer PlayerWhoStartSet
		{
			get { return playerWhoStartSet; }
			set { playerWhoStartSet = value; }
		}

		/// <summary>Est player.</summary>
		public ServerPlayer EstPlayer
		{
			get 
			{ 
				return estPlayer; 
			}
			set { estPlayer = value; }
		}

		/// <summary>Score of Nord e Sud.</summary>
		public int NordSudScore
		{
			// Both score properties return grand totals, which CheckClosingMatchConditions
			// compares with the 31 or 41 threshold.
			get { return this.nordSudScoreTable.GrandTotal; }
		}

		/// <summary>Score of Est e Ovest.</summary>
		public int EstOvestScore
		{
			get { return this.estOvestScoreTable.GrandTotal; }
		}

		/// <summary>Current set started.</summary>
		public bool CurrentSetStarted
		{
			get { return this.currentSetStarted; }
		}

		public ServerMatchChannel ParentMatchChannel
		{
			get 
			{ 
				return (ServerMatchChannel)this.parentMatchChannel; 
			}
		}

		public override int NumberOfPlayers
		{
			get
			{
				// Counts occupied seats from the leavedUsers flags, not from the players list, so
				// observers and joined but unseated users are not counted. Code elsewhere compares
				// this count with (int)MatchType to decide whether the table is full.
				int num = 0;
				num += Convert.ToInt32(this.IsPositionOccupied(OnTablePosition.Nord));
				num += Convert.ToInt32(this.IsPositionOccupied(OnTablePosition.Est));
				num += Convert.ToInt32(this.IsPositionOccupied(OnTablePosition.Ovest));
				num += Convert.ToInt32(this.IsPositionOccupied(OnTablePosition.Sud));
				return num;
			}
		}

        public bool IsRestored
        {
            get { return isRestored; }
        }

        public int TorneoID
        {
            get { return torneoID; }
            set { torneoID = value; }
        }

        public int TorneoTipologia
        {
            get { return torneoTipologia; }
            set { torneoTipologia = value; }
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

        #region Torneo Events Handlers
        private void OnTorneoTimerElapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            // Runs on a timer thread and only sets lastTurn. CheckLastTurn acts on it at the next
            // discard command.
            torneoTimer.Stop();
            torneoTimer.Enabled = false;
            lastTurn = true;
        }
        #endregion

        #region Torneo Private methods
        private void UpdatePunteggioSfida()
        {
            // Writes the finished game into the tournament records. It picks the Sfida by sfidaID
            // and the two Coppia records, decides which pair sat Nord/Sud, stores each pair's
            // grand total, score difference and VictorPoint, and then refreshes the standings rows
            // and channel statistics.
            int c1VP = 0;
            int c2VP = 0;
            // Absolute difference of the grand totals. For example, Nord/Sud 45 and Est/Ovest 30
            // give ds = 15.
            int ds = Math.Abs(this.nordSudScoreTable.GrandTotal - this.estOvestScoreTable.GrandTotal);
            int c1DS = 1;
            int c2DS = 1;
            int c1R = 0;
            int c2R = 0;


            Sfida s = FenbeBex.Sfida.GetItem(this.sfidaID);
            Coppia c1;
            Coppia c2;
            // TorneoTipologia 1 looks the pairs up by the Sfida's turn; any other type uses turn
            // 0.
            if (this.TorneoTipologia == 1)
            {
                c1 = Coppia.GetCoppiaCognomiClass(this.TorneoID, s.Coppia1Numero, s.Turno)[0];
                c2 = FenbeBex.Coppia.GetCoppiaCognomiClass(this.TorneoID, s.Coppia2Numero, s.Turno)[0];
            }
            else
            {
                c1 = Coppia.GetCoppiaCognomiClass(this.TorneoID, s.Coppia1Numero, 0)[0];
                c2 = FenbeBex.Coppia.GetCoppiaCognomiClass(this.TorneoID, s.Coppia2Numero, 0)[0];
            }



            // The leading side gets +ds and the other -ds; a tie goes to the else branch with both
            // set to 0. With 45 to 30, c1DS = 15 and c2DS = -15.
            if (this.nordSudScoreTable.GrandTotal > this.estOvestScoreTable.GrandTotal)
            {
                c1DS = ds;
                c2DS = ds * -1;
            }
            else
            {
                c1DS = ds * -1;
                c2DS = ds;
            }

            // Pair 1 is taken to be the Nord/Sud side if its first username equals Nord's or its
            // second equals Sud's, compared in lower case. Otherwise every figure is swapped so
            // pair 1 receives the Est/Ovest values.
            if (c1.UsernameI.ToLower() == this.NordPlayer.Username.ToLower() ||
                c1.UsernameII.ToLower() == this.SudPlayer.Username.ToLower())
            {
                s.Coppia1Risultato = this.nordSudScoreTable.GrandTotal;
                s.Coppia2Risultato = this.estOvestScoreTable.GrandTotal;

                c1VP = this.nordSudScoreTable.VictorPoint;
                c2VP = this.estOvestScoreTable.VictorPoint;

                c1R = c1DS;
                c2R = c2DS;
            }
            else
            {
                s.Coppia2Risultato = this.nordSudScoreTable.GrandTotal;
                s.Coppia1Risultato = this.estOvestScoreTable.GrandTotal;
                c2VP = this.nordSudScoreTable.VictorPoint;
                c1VP = this.estOvestScoreTable.VictorPoint;
                c2R = c1DS;
                c1R = c2DS;
            }
            
            // The Sfida is marked concluded and saved before the standings rows are written.
            s.Stato = Sfida.SfidaStato.Conclusa;
            s.Update();

            ClassificaPosizione cp = new ClassificaPosizione();
            // Loads the standings row for this tournament, turn and pair, then overwrites its
            // group, result, score and games-played count (set to the turn number).
            cp = FenbeBex.ClassificaPosizione.GetItem(this.TorneoID, s.Turno, s.Coppia1Numero);
            cp.Girone = s.Girone;
            cp.CoppiaID = s.Coppia1Numero;
            cp.Risultato = c1R;
            cp.Punteggio = c1VP;
            cp.TorneoID = s.TorneoID;
            cp.TurnoID = s.Turno;
            cp.PartiteGiocate = s.Turno;
            cp.Update();
            
            cp = new ClassificaPosizione();
            cp = FenbeBex.ClassificaPosizione.GetItem(this.TorneoID, s.Turno, s.Coppia2Numero);
            cp.Girone = s.Girone;
            cp.CoppiaID = s.Coppia2Numero;
            cp.Risultato = c2R;
            cp.Punteggio = c2VP;
            cp.TorneoID = s.TorneoID;
            cp.TurnoID = s.Turno;
            cp.PartiteGiocate = s.Turno;
            cp.Update();

            // Participant score recalculation runs only for tournament type 1, once for each of
            // the four participants.
            if (this.torneoTipologia == 1)
            {
                Partecipante.UpdateScores(c1.Partecipante1ID, this.TorneoID);
                Partecipante.UpdateScores(c1.Partecipante2ID, this.TorneoID);
                Partecipante.UpdateScores(c2.Partecipante1ID, this.TorneoID);
                Partecipante.UpdateScores(c2.Partecipante2ID, this.TorneoID);
            }

            // The parent channel updates the tournament statistics last, after every row above has
            // been saved.
            ServerMatchChannel smc = (ServerMatchChannel)this.parentMatchChannel;
            smc.UpdateTorneoStats(this.TorneoID, s.Turno, this.TorneoTipologia);
        }

        private void UpdateTorneoStats(int turno)
        {
            // Builds one score element for each standings row, naming the pair as
            // "usernameI-usernameII". It compresses the text with ZipLib and broadcasts it under
            // TORNEO_CLASSIFICA_CODE.
            DataTable d = TorneoClassifica.GetDTClassifica(this.TorneoID);
            StringBuilder sb = new StringBuilder();
            int i = 0;
            for (i = 0; i < d.Rows.Count; i++)
            {
                DataRow r = d.Rows[i];
                sb.AppendFormat("<score coppia=\"{0}\" pg=\"{1}\" vp=\"{2}\" risultato=\"{3}\" girone=\"{4}\" />", r["usernameI"] + "-" + r["usernameII"], turno, r["vp"], r["risultato"], r["girone"]);
            }

            string s = ZipLib.GetCompressedString(sb.ToString());
            ServerMatchChannel smc = (ServerMatchChannel)this.parentMatchChannel;
            Message m = new Message(MessageTypes.Event, TORNEO_CLASSIFICA_CODE);
            m.Body = s;
            smc.SendMessageToAll(m);
            // When every game of the turn is complete, the turn is marked concluded and the
            // tournament's own completion check runs.
            if (FenbeBex.Turno.IsCompleted(turno, this.TorneoID))
            {
                FenbeBex.Turno tt = FenbeBex.Turno.GetItem(turno, this.TorneoID);
                tt.TurnoConcluso = Turno.TurnoStato.Concluso;
                tt.Update();
                Torneo.IsCompleted(this.TorneoID);
            }
        }

        private void CheckLastTurn()
        {
            // Runs after each discard command. It does nothing unless this is a tournament match
            // whose turn timer has already set lastTurn.
            if (this.torneoID > 0 && this.lastTurn)
            {

                // Only the first discard after the signal sends the last-turn warning. The
                // position in it is the player now in turn, because the discard has already passed
                // the turn on.
                if (this.playedCount == 0)
                {
                    Message m = new Message(MessageTypes.Event, LASTTURN_WARN_CODE);
                    StringBuilder sb = new StringBuilder();
                    sb.AppendFormat("<matchguid>{0}</matchguid>", this.MatchId);
                    sb.AppendFormat("<position>{0}</position>", (int)this.PlayerInTurn.TablePosition);
                    m.Body = sb.ToString();
                    this.SendMessageToPlayers(m as IMessage);
                }
                this.playedCount++;
                // For example, after the warning the sixth counted discard gives playedCount = 6,
                // which is at least LASTTURNNUMBERFOURPLAYERS, so the match is closed.
                if (this.playedCount >= LASTTURNNUMBERFOURPLAYERS)
                {
                    // Protects against a second close if more discards arrive after completion.
                    if (this.matchStatus == MatchStatus.Completed)
                    {
                        return;
                    }
                    this.MatchStatus = MatchStatus.Completed;
                    // Scores the set without the closure bonus, using the side currently in turn,
                    // then broadcasts the final tables and raises MatchCompleted with its third
                    // argument set to true.
                    this.ComputeFinalScore(this.sideInTurn, false);
                    IMessage eventMessage = messageFactory.CreateEventMessageTressetteMatchFinished(this.nordSudScoreTable, this.estOvestScoreTable);
                    this.session.SendMessageToAll(eventMessage);
                    MatchEventArgs e = new MatchEventArgs(this.MatchId, this.MatchName, true);
                    this.OnMatchCompleted(e);
                }   
            }
        }

        public OnTablePosition GetPlayerPosition(Guid playerGuid)
        {
            // Compares the id against the four seat fields, not the leavedUsers flags, so a player
            // who left but is still referenced in a field is still found. It returns None when no
            // field matches.
            if (this.nordPlayer != null && this.nordPlayer.PlayerId == playerGuid)
            {
                return OnTablePosition.Nord;
            }
            else if (this.estPlayer != null && this.estPlayer.PlayerId == playerGuid)
            {
                return OnTablePosition.Est;
            }
            else if (this.ovestPlayer != null && this.ovestPlayer.PlayerId == playerGuid)
            {
                return OnTablePosition.Ovest;
            }
            else if (this.sudPlayer != null && this.sudPlayer.PlayerId == playerGuid)
            {
                return OnTablePosition.Sud;
            }
            return OnTablePosition.None;
        }
        #endregion

        /// <summary>Initializes a new instance of the TressettoMatch class.</summary>
        /// <param name="session"></param>
        /// <param name="parentMatchChannel"></param>
		public TressetteServerMatch(ServerSession session, ServerMatchChannel parentMatchChannel) : base()
		{
			// The pozzetto flags start true and stay so until RecreateMatchStructures clears them
			// at the first set.
			firstPozzettoTaken = true;
			secondPozzettoTaken = true;
			nordSudPozzettoTaken = true;
			estOvestPozzettoTaken = true;
			this.session = session;
			// MatchId is the session id, which is separate from the numeric database matchID.
			this.MatchId = session.SessionId;
			this.MatchName = session.SessionName;
			this.MatchType = MatchType.NotSpecified;
            this.matchStatus = MatchStatus.WaitForStart;
			
			this.numOfPlayers = 0;
			this.numOfObservers = 0;
			currentSet = 0;
			PlayingCardStack = new TressetteCardStack();
            discardCardSet = new TressetteCardSet();
            this.nsCardSetOnTable = new TressetteCardSet();
            this.eoCardSetOnTable = new TressetteCardSet();
			nordSudScoreTable = new TressetteScoreTable();
			estOvestScoreTable = new TressetteScoreTable();
			
			this.playerDiscardedCards = new SortedList<string, ServerPlayer>();
			this.parentMatchChannel = parentMatchChannel;
			
			this.sideInTurn = OnTablePosition.None;
			
			// Five slots per shadow array, indexed by the cast OnTablePosition value. Every seat
			// starts empty (leavedUsers true), with no cards, pozzetto true, NotSet status and an
			// empty username, so Serialize writes no player element.
			leavedUserCards = new TressetteCardSet[5];
            leavedUsersCanDiscardStatus = new bool[5];
            leavedUsersPozzettoTakenStatus = new bool[5];
			leavedUsers = new bool[5];
            leavedUsersMatchStatus = new PlayerMatchStatus[5];
            leavedUsernames = new string[5];
			for (int i = 0; i < 5; i++)
			{
				leavedUserCards[i] = new TressetteCardSet();
				leavedUsersCanDiscardStatus[i] = false;
				leavedUsersPozzettoTakenStatus[i] = true;
				leavedUsers[i] = true;
                leavedUsersMatchStatus[i] = PlayerMatchStatus.NotSet;
                leavedUsernames[i] = string.Empty;
			}
			this.currentPoll = null;
            this.currentPollStatus = 0;
            // The abandon timer is created disabled and one-shot; OnPlayerLeavedMatch is what
            // starts it.
            this.abandonTimer = new System.Timers.Timer(TIMEOUT_ABANDON);
            this.abandonTimer.Enabled = false;
            this.abandonTimer.AutoReset = false;
            this.abandonTimer.Elapsed += new System.Timers.ElapsedEventHandler(OnAbandonTimerElapsed);
            this.abandonedPlayers = new SortedList<string,OnTablePosition>();
            this.substitutedPlayers = new SortedList<string, int>();
			// A fresh table lets anyone take any free seat.
			this.allowOtherPlayers = true;
			this.substitutedPositions = new List<OnTablePosition>();
            this.technicalAbandonPlayers = new List<string>();

            this.currentAbandonRequestPlayerId = Guid.Empty;
			this.playersAllowedToAbandon = new List<Guid>();
			this.currentAbandonRequestPoll = null;
            this.currentSuspensionRequestPoll = null;
            this.currentSuspensionRequestPlayerId = Guid.Empty;

            // At the default 120 seconds the interval is 120000 ms; it is computed here, before
            // any DurataTurno assignment.
            torneoTimer = new System.Timers.Timer();
            torneoTimer.Interval = this.durataTurno * 1000;
            torneoTimer.Enabled = false;
            torneoTimer.AutoReset = false;
            torneoTimer.Elapsed += new System.Timers.ElapsedEventHandler(OnTorneoTimerElapsed);
            isRestored = false;
            this.logger = LogManager.GetLogger(this.GetType());
		}

        /// <summary>Initializes a new instance of the TressetteServerMatch class.</summary>
        /// <param name="matchID"></param>
        /// <param name="session"></param>
        /// <param name="parentMatchChannel"></param>
        public TressetteServerMatch(int matchID, ServerSession session, ServerMatchChannel parentMatchChannel) : base()
        {
            // Restoring constructor: it builds the same empty structures as the other constructor,
            // then loads the persisted model for matchID.
            firstPozzettoTaken = true;
            secondPozzettoTaken = true;
            nordSudPozzettoTaken = true;
            estOvestPozzettoTaken = true;
            this.matchID = matchID;
            this.session = session;
            this.MatchId = session.SessionId;
            this.MatchName = session.SessionName;
            this.MatchType = MatchType.NotSpecified;
            this.matchStatus = MatchStatus.WaitForStart;

            this.numOfPlayers = 0;
            this.numOfObservers = 0;
            currentSet = 0;
            PlayingCardStack = new TressetteCardStack();
            discardCardSet = new TressetteCardSet();
            this.nsCardSetOnTable = new TressetteCardSet();
            this.eoCardSetOnTable = new TressetteCardSet();
            nordSudScoreTable = new TressetteScoreTable();
            estOvestScoreTable = new TressetteScoreTable();

            this.playerDiscardedCards = new SortedList<string, ServerPlayer>();
            this.parentMatchChannel = parentMatchChannel;

            this.sideInTurn = OnTablePosition.None;

            leavedUserCards = new TressetteCardSet[5];
            leavedUsersCanDiscardStatus = new bool[5];
            leavedUsersPozzettoTakenStatus = new bool[5];
            leavedUsers = new bool[5];
            leavedUsersMatchStatus = new PlayerMatchStatus[5];
            leavedUsernames = new string[5];
            for (int i = 0; i < 5; i++)
            {
                leavedUserCards[i] = new TressetteCardSet();
                leavedUsersCanDiscardStatus[i] = false;
                leavedUsersPozzettoTakenStatus[i] = true;
                leavedUsers[i] = true;
                leavedUsersMatchStatus[i] = PlayerMatchStatus.NotSet;
                leavedUsernames[i] = string.Empty;
            }

            this.currentPoll = null;
            this.currentPollStatus = 0;
            this.abandonTimer = new System.Timers.Timer(TIMEOUT_ABANDON);
            this.abandonTimer.Enabled = false;
            this.abandonTimer.AutoReset = false;
            this.abandonTimer.Elapsed += new System.Timers.ElapsedEventHandler(OnAbandonTimerElapsed);
            this.abandonedPlayers = new SortedList<string, OnTablePosition>();
            this.substitutedPlayers = new SortedList<string, int>();
            // Unlike a fresh table, only users that Deserialize put in abandonedPlayers may sit
            // down, each in their own seat, until a poll opens the table.
            this.allowOtherPlayers = false;
            this.substitutedPositions = new List<OnTablePosition>();
            this.technicalAbandonPlayers = new List<string>();

            this.currentAbandonRequestPlayerId = Guid.Empty;
            this.playersAllowedToAbandon = new List<Guid>();
            this.currentAbandonRequestPoll = null;
            this.currentSuspensionRequestPoll = null;
            this.currentSuspensionRequestPlayerId = Guid.Empty;

            torneoTimer = new System.Timers.Timer(this.durataTurno * 1000);
            torneoTimer.Enabled = false;
            torneoTimer.AutoReset = false;
            torneoTimer.Elapsed += new System.Timers.ElapsedEventHandler(OnTorneoTimerElapsed);


            this.logger = LogManager.GetLogger(this.GetType());
            // Must come after every collection is built, because Deserialize writes the shadow
            // arrays and adds to abandonedPlayers. Any error is logged inside RetrieveMatchModel,
            // and isRestored is still set.
            this.RetrieveMatchModel();
            isRestored = true;
        }

        /// <summary>Initialize the match.</summary>
        public override void Initialize()
            {
			// Must be called after construction: until these handlers are attached, no command,
			// document, event or join/leave message reaches the match.
			this.session.CommandMessageReceived += new MessageEventHandler(session_CommandMessageReceived);
			this.session.DocumentMessageReceived += new MessageEventHandler(session_DocumentMessageReceived);
			this.session.EventMessageReceived += new MessageEventHandler(session_EventMessageReceived);
			this.session.ErrorMessageReceived += new MessageEventHandler(session_ErrorMessageReceived);
			this.session.UserJoinedSession += new UserEventHandler(session_UserJoinedSession);
			this.session.UserLeavedSession += new UserEventHandler(session_UserLeavedSession);
		}

        /// <summary>Destroy the match.</summary>
		public override void Destroy()
		{
			// Clears the membership list and the substitution and abandon bookkeeping, destroys
			// the session, and stops and disposes the abandon timer.
			players.Clear();
            this.session.Destroy();
            this.substitutedPositions.Clear();
            this.playersAllowedToAbandon.Clear();
            this.substitutedPlayers.Clear();
            this.technicalAbandonPlayers.Clear();
            if (this.abandonTimer != null)
            {
                this.abandonTimer.Enabled = false;
                this.abandonTimer.Stop();
                this.abandonTimer.Dispose();
            }
		}

		/*METHODS*/
		/// <summary>Gets details of the match.</summary>
		/// <returns>String representing the match details.</returns>
		public string GetMatchDetails()
		{
			// Empty seats are passed as null, so a departed player whose reference is still in a
			// seat field is not reported. The factory receives the seats in the order nord, ovest,
			// sud, est.
			string message = string.Empty;
            IPlayer nord = this.IsPositionOccupied(OnTablePosition.Nord) ? this.NordPlayer : null;
            IPlayer est = this.IsPositionOccupied(OnTablePosition.Est) ? this.EstPlayer : null;
            IPlayer ovest = this.IsPositionOccupied(OnTablePosition.Ovest) ? this.OvestPlayer : null;
            IPlayer sud = this.IsPositionOccupied(OnTablePosition.Sud) ? this.SudPlayer : null;
			message = this.messageFactory.FormatMatchDetails(this.MatchId, 
															 this.MatchType,
                                                             this.MatchSetType,
															 this.MatchStatus,
															 this.AllowObservers,
                                                             this.NumberOfSets,
															 this.CurrentSet,
															 this.NumberOfPlayers,
															 this.NumberOfObservers,
															 nord,
															 ovest,
															 sud,
                                                             est,
                                                             this.torneoID,
                                                             this.durataTurno,
                                                             this.timeLessFourCards,
                                                             this.timeLessTenCards,
                                                             this.timeMoreTenCards);
			return message;
		}

		#region Events Handling
		
		#region Event Delegates
		protected void session_UserJoinedSession(object sender, UserEventArgs e)
		{
			// Turns a session join into a match join. The user only counts as a player once
			// SetPlayerPosition seats them.
			PlayerEventArgs pe = new PlayerEventArgs(e.UserId, e.Username);
			this.OnPlayerJoinedMatch(pe);
		}

		protected void session_UserLeavedSession(object sender, UserEventArgs e)
		{
			// Carries the admin, hidden-observer and role flags; OnPlayerLeavedMatch uses the role
			// to record guest abandons.
			PlayerEventArgs pe = new PlayerEventArgs(e.UserId, e.Username, e.IsAdmin, e.IsHiddenObserver);
            pe.Role = e.Role;
			this.OnPlayerLeavedMatch(pe);
		}

        protected void OnPlayerAbandonedMatch(PlayerEventArgs e)
        {
            if (this.PlayerAbandonedMatch != null)
            {
                this.PlayerAbandonedMatch(this, e);
            }
        }
		#endregion

		#region OnEvent Methods
		protected override void OnPlayerJoinedMatch(PlayerEventArgs e)
		{
			
			// Adding a duplicate id is skipped, so numOfUsers counts each connection once. It
			// counts observers as well as seated players.
			if (!this.players.Contains(e.UserId))
			{
				this.numOfUsers++;
				Monitor.Enter(this.players);
				this.players.Add(e.UserId);
				Monitor.Exit(this.players);
			}
			base.OnPlayerJoinedMatch(e);
		}


        protected override void OnPlayerLeavedMatch(PlayerEventArgs e)
        {
            // Ids not in the members list skip all bookkeeping but are still logged and passed to
            // the base class.
            if (this.players.Contains(e.UserId))
            {
                ServerPlayer player = (ServerPlayer)PlayersDirectory.GetPlayerById(e.UserId);
                Monitor.Enter(this.players);
                this.players.Remove(e.UserId);
                Monitor.Exit(this.players);
                // For a seated player the seat is marked empty, but the seat field, shadow cards
                // and flags stay, so a substitute or the returning player can continue the same
                // hand.
                if (!player.IsObserver)
                {
                    this.numOfUsers--;
                    this.numOfPlayers--;
                    this.leavedUsers[(int)player.TablePosition] = true;



                    // Departures count as abandons only while the match is running and at least
                    // one seat is still occupied.
                    if (MatchStatus != MatchStatus.Created && 
                        MatchStatus != MatchStatus.WaitForStart && 
                        MatchStatus != MatchStatus.Completed &&
                        NumberOfPlayers > 0)
                    {
                        // Giocatore non autorizzato all'abbandono
                        if (!this.playersAllowedToAbandon.Contains(player.PlayerId))
                        {
                            // Usernames are keyed in lower case so a returning player matches
                            // whatever casing they log in with.
                            string k = player.Username.ToLower();
                            if(!this.abandonedPlayers.ContainsKey(k))
                            {
                                this.abandonedPlayers.Add(k, player.TablePosition);
                                this.logger.Warn("PLAYER ADDED TO ABBANDONED PALYERS :" + k);
                                
                            }
                            // Recording a 0 penalty here is what later lets this user past the ban
                            // check in SetPlayerPosition.
                            if (!this.substitutedPlayers.ContainsKey(k))
                            {
                                this.substitutedPlayers.Add(k, 0);
                            }
                            
                            if (this.torneoID == 0)
                            {
                                if (this.currentPoll != null)
                                {
                                    // The open polls shrink to the remaining players. For example,
                                    // when one of four leaves, the abandon poll now expects 3
                                    // responses and the abandon-request poll 2, since its
                                    // requester does not vote.
                                    this.currentPoll.ChangeRequiredResponses(this.NumberOfPlayers);
                                }
                                if (this.currentAbandonRequestPoll != null)
                                {
                                    this.currentAbandonRequestPoll.ChangeRequiredResponses(this.NumberOfPlayers - 1);
                                }
                                // Resetting to 0 makes the timer's first poll offer waiting for
                                // this same player, and closing the table keeps strangers out
                                // meanwhile.
                                this.currentPollStatus = 0;
                                this.allowOtherPlayers = false;
                                this.abandonTimer.Enabled = true;
                                this.abandonTimer.Start();
                            }
                            else
                            {
                                // Tournament tables open the seat to others at once and start no
                                // abandon timer.
                                this.allowOtherPlayers = true;
                            }
                                

                            if (e.Role == UserRole.Guest)
                            {
                                PlayerDataGateway.AddGuestAbbandon(e.Username);
                            }
                        }
                        // Giocatore che è stato autorizzato ricevera' il permesso di abbandonare all'inizio della prossima mano
                        else 
                        {
                            // Authorised departure: no penalty and no abandoned entry. The seat is
                            // marked substituted, the permission is used up, and status 1 makes
                            // the next timer expiry offer the wait-for-substitute poll.
                            if (!this.substitutedPositions.Contains(player.TablePosition))
                            {
                                this.substitutedPositions.Add(player.TablePosition);
                            }
                            this.playersAllowedToAbandon.Remove(player.PlayerId);
                            this.allowOtherPlayers = true;
                            this.currentPollStatus = 1;
                            if (this.torneoID == 0)
                            {
                                this.abandonTimer.Enabled = true;
                                this.abandonTimer.Start();
                            }
                        }
                    }
                                        
                    // Tells the parent channel the seat is free again; the final true argument is
                    // what differs from the message sent when a seat is taken.
                    IMessage message = this.messageFactory.CreateEventMessagePlayerPositionSet(player.PlayerId, System.Convert.ToInt32(player.TablePosition), this.MatchId, true);
                    message.ContainerId = this.ParentMatchChannel.MatchChannelId;
                    this.ParentMatchChannel.SendMessageToAll(message);

                }
                else
                {
                    this.numOfUsers--;
                    this.numOfObservers--;
                }
            }
            this.logger.Warn("PLAYER LEAVED MATCH : " + e.Username);
            base.OnPlayerLeavedMatch(e);
        }
        #endregion

        #endregion
        #region Abandon Methods

        private void SendNoReasonAbandonPoll()
        {
            // Same as the timer's first poll but without the option to wait for the player (only
            // codes 1 and 3). The poll is sized to the seated player count, the same count
            // ChangeRequiredResponses later adjusts.
            SortedList<int, string> allowedResponses = this.CreateAllowedResponsesForNoReasonAbandon();
            this.currentPoll = new PollManager(allowedResponses, 1, this.NumberOfPlayers);
            string text = string.Format("{0} giocatore/i hanno abbandonato la partita. Cosa si desidera fare?", this.abandonedPlayers.Count);
            IMessage pollMessage = this.messageFactory.CreateCommandMessagePollRequest(text, allowedResponses);
            this.SendMessageToPlayers(pollMessage);
        }

        private void OnAbandonTimerElapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            // Status 0 (waiting for the same player) sends the wait/substitute/close poll, unless
            // the table is full again, in which case the timer and poll are cleared.
            if (this.currentPollStatus == 0)
            {
                if (this.NumberOfPlayers != (int)this.MatchType)
                {
                    SortedList<int, string> allowedResponses = this.CreateAllowedResponsesForAbandon();
                    this.currentPoll = new PollManager(allowedResponses, 1, this.NumberOfPlayers);
                    string text = string.Format("{0} giocatore/i hanno abbandonato la partita. Cosa si desidera fare?", this.abandonedPlayers.Count);
                    IMessage pollMessage = this.messageFactory.CreateCommandMessagePollRequest(text, allowedResponses);
                    this.SendMessageToPlayers(pollMessage);
                }
                else
                {
                    this.abandonTimer.Enabled = false;
                    this.abandonTimer.Stop();
                    this.currentPoll = null;
                }
            }
            else
            {
                // Any other status sends the wait-for-substitute or close poll. Because poll
                // outcomes 0, 1 and 2 restart the one-shot timer, the players are asked again
                // every POLL_TIMEOUT until the seats fill or the match is closed.
                SortedList<int, string> allowedResponses = this.CreateAllowedResponsesForWaitAnother();
                this.currentPoll = new PollManager(allowedResponses, 3, this.NumberOfPlayers);
                string text = "La partita è sospesa in attesa di giocatori subentranti. Cosa si desidera fare?";
                IMessage pollMessage = this.messageFactory.CreateCommandMessagePollRequest(text, allowedResponses);
                this.SendMessageToPlayers(pollMessage);
            }
        }
        #endregion

        #region Messages Protocol Handling
        #region Event Handler
        private void session_CommandMessageReceived(object sender, MessageEventArgs e)
        {
            // The three handlers below only forward the message to the matching Process method on
            // the session's thread.
            IMessage commandMessage = e.Message;
            this.ProcessCommandMessage(commandMessage);
        }

        private void session_DocumentMessageReceived(object sender, MessageEventArgs e)
        {
            IMessage documentMessage = e.Message;
            this.ProcessDocumentMessage(documentMessage);
        }

        private void session_EventMessageReceived(object sender, MessageEventArgs e)
        {
            IMessage eventMessage = e.Message;
            this.ProcessEventMessage(eventMessage);
        }

        private void session_ErrorMessageReceived(object sender, MessageEventArgs e)
        {
            // Error messages are received but not acted on.
            IMessage errorMessage = e.Message;
        }
        #endregion

        #region Protected Methods
        protected override void ProcessEventMessage(IMessage eventMessage)
        {
            // Only PLAYER_SET_POSITION has a case and it does nothing, so every incoming event
            // message is ignored.
            Guid matchId = Guid.Empty;
            Guid connectionId = Guid.Empty;
            string username = string.Empty;
            string message = string.Empty;
            int code = (int)eventMessage.Code;
            switch (code)
            {
                case EventMessageCodes.PLAYER_SET_POSITION:
                    break;
            }
        }

        protected override void ProcessCommandMessage(IMessage commandMessage)
        {
            // Central command dispatcher. Answers go to the session with SendMessage, while state
            // changes are broadcast by the game methods each case calls.
            IMessage responseMessage = null;
            Guid playerID = Guid.Empty;
            Guid destinationId = Guid.Empty;
            string content = string.Empty;
            int position = -1;
            int status = -1;
            TressetteCard card = null;
            DeclarationType declValue;
            int code = (int)commandMessage.Code;
            switch (code)
            {
                case CommandMessageCodes.TRESSETTE_GET_MATCH_DETAILS:
                    IPlayer nord = this.IsPositionOccupied(OnTablePosition.Nord) ? this.NordPlayer : null;
                    IPlayer est = this.IsPositionOccupied(OnTablePosition.Est) ? this.EstPlayer : null;
                    IPlayer ovest = this.IsPositionOccupied(OnTablePosition.Ovest) ? this.OvestPlayer : null;
                    IPlayer sud = this.IsPositionOccupied(OnTablePosition.Sud) ? this.SudPlayer : null;

                    responseMessage = messageFactory.CreateResponseMessageGetMatchDetails(commandMessage,
																						  this.MatchId,
																						  this.MatchType, 
                                                                                          this.MatchSetType,
																						  this.MatchStatus,
																						  this.AllowObservers,
																						  this.NumberOfSets,
																						  this.CurrentSet,
																						  this.NumberOfPlayers,
																						  this.NumberOfObservers,
																						  nord,
																						  ovest,
																						  sud,
                                                                                          est,
                                                                                          this.torneoID,
                                                                                          this.durataTurno,
                                                                                          timeLessFourCards,
                                                                                          timeLessTenCards,
                                                                                          timeMoreTenCards);

					session.SendMessage(responseMessage);
                    break;

                case CommandMessageCodes.TRESSETTE_GET_WONHANDPLAYERID:
                    // Reports the current trick leader, or the set starter before any trick has a
                    // leader, or Guid.Empty when neither exists.
                    Guid wonHandPlayerId = Guid.Empty;
                    if (this.playerWhoStartHand != null)
                    {
                        wonHandPlayerId = this.playerWhoStartHand.PlayerId;
                    }
                    else if (this.playerWhoStartSet != null)
                    {
                        wonHandPlayerId = this.playerWhoStartSet.PlayerId;
                    }
                    responseMessage = messageFactory.CreateResponseMessageGetPlayerWhoStardHandID(commandMessage, wonHandPlayerId);
                    session.SendMessage(responseMessage);
                    break;

                case CommandMessageCodes.TRESSETTE_GET_MATCH_DETAILS_FOR_OBSERVER:
                    // Each count comes from the seated player's live hand when one exists,
                    // otherwise from the shadow copy. The literal slots 1 to 4 are read for the
                    // north, south, east and west counts.
                    int nCardNorth = 0;
                    int nCardSouth = 0;
                    int nCardEast = 0;
                    int nCardWest = 0;
                    if (this.IsPositionOccupied(OnTablePosition.Nord))
                    {
                        if (this.NordPlayer.TressettePlayingCardSet != null)
                        {
                            nCardNorth = this.NordPlayer.TressettePlayingCardSet.NumberOfCards;
                        }
                        else if (this.leavedUserCards[1] != null)
                        {
                            nCardNorth = this.leavedUserCards[1].NumberOfCards;
                        }
                    }
                    else
                    {
                        if (this.leavedUserCards[1] != null)
                        {
                            nCardNorth = this.leavedUserCards[1].NumberOfCards;
                        }
                    }

                    if (this.IsPositionOccupied(OnTablePosition.Sud))
                    {
                        if (this.SudPlayer.TressettePlayingCardSet != null)
                        {
                            nCardSouth = this.SudPlayer.TressettePlayingCardSet.NumberOfCards;
                        }
                        else if (this.leavedUserCards[3] != null)
                        {
                            nCardSouth = this.leavedUserCards[3].NumberOfCards;
                        }
                    }
                    else
                    {
                        if (this.leavedUserCards[3] != null)
                        {
                            nCardSouth = this.leavedUserCards[3].NumberOfCards;
                        }
                    }

                    if (this.IsPositionOccupied(OnTablePosition.Est))
                    {
                        if (this.EstPlayer.TressettePlayingCardSet != null)
                        {
                            nCardEast = this.EstPlayer.TressettePlayingCardSet.NumberOfCards;
                        }
                        else if (this.leavedUserCards[2] != null)
                        {
                            nCardEast = this.leavedUserCards[2].NumberOfCards;
                        }
                    }
                    else
                    {
                        if (this.leavedUserCards[2] != null)
                        {
                            nCardEast = this.leavedUserCards[2].NumberOfCards;
                        }
                    }

                    if (this.IsPositionOccupied(OnTablePosition.Ovest))
                    {
                        if (this.OvestPlayer.TressettePlayingCardSet != null)
                        {
                            nCardWest = this.OvestPlayer.TressettePlayingCardSet.NumberOfCards;
                        }
                        else if (this.leavedUserCards[4] != null)
                        {
                            nCardWest = this.leavedUserCards[4].NumberOfCards;
                        }
                    }
                    else
                    {
                        if (this.leavedUserCards[4] != null)
                        {
                            nCardWest = this.leavedUserCards[4].NumberOfCards;
                        }
                    }

                    // Along with the counts, the observer receives the trick, both won sets,
                    // scores, remaining stack size, side in turn and the shadow flags for each
                    // seat.
                    responseMessage = messageFactory.CreateResponseMessageTressetteGetMatchDetailsForObserver(commandMessage,
																											  this.DiscardCardSet,
																											  this.NordSudScore,
																											  this.NSCardSetOnTable,
																											  this.EstOvestScore,
																											  this.EOCardSetOnTable,
																											  this.PlayingCardStack.RemainingCardsCount,
																											  this.MatchType,
                                                                                                              nCardNorth,
                                                                                                              nCardSouth,
                                                                                                              nCardEast,
                                                                                                              nCardWest,
																											  this.nordSudPozzettoTaken,
																											  this.estOvestPozzettoTaken,
																											  this.sideInTurn,
																											  this.leavedUsersCanDiscardStatus[(int)OnTablePosition.Nord],
																											  this.leavedUsersCanDiscardStatus[(int)OnTablePosition.Sud],
																											  this.leavedUsersCanDiscardStatus[(int)OnTablePosition.Est],
																											  this.leavedUsersCanDiscardStatus[(int)OnTablePosition.Ovest],
																											  this.leavedUsersPozzettoTakenStatus[(int)OnTablePosition.Nord],
																											  this.leavedUsersPozzettoTakenStatus[(int)OnTablePosition.Sud],
																											  this.leavedUsersPozzettoTakenStatus[(int)OnTablePosition.Est],
																											  this.leavedUsersPozzettoTakenStatus[(int)OnTablePosition.Ovest],
																											  this.currentSetStarted);

					session.SendMessage(responseMessage);
                    break;
				case CommandMessageCodes.TRESSETTE_SUBSTITUTION:
					// Gives the substitute a clone of the seat's shadow hand, so later changes to
					// the player's hand do not alter the shadow copy. The response sends the
					// shadow set itself.
					OnTablePosition p;
                    GameProtocolMessageInterpreter.ParseCommandMessageSubstitution(commandMessage, out p);
                    if (p == OnTablePosition.Nord)
                    {
                        this.nordPlayer.TressettePlayingCardSet = this.leavedUserCards[(int)p].Clone();
                    }
                    else if (p == OnTablePosition.Est)
                    {
                        this.estPlayer.TressettePlayingCardSet = this.leavedUserCards[(int)p].Clone();
                    }
                    else if (p == OnTablePosition.Sud)
                    {
                        this.sudPlayer.TressettePlayingCardSet = this.leavedUserCards[(int)p].Clone();
                    }
                    else if (p == OnTablePosition.Ovest)
                    {
                        this.ovestPlayer.TressettePlayingCardSet = this.leavedUserCards[(int)p].Clone();
                    }
					responseMessage = messageFactory.CreateResponseMessageForTressetteSubstitution(commandMessage, this.leavedUserCards[(int)p]);
                    session.SendMessage(responseMessage);
                    break;

                case CommandMessageCodes.TRESSETTE_SHUFFLE_CARD_STACK:
                    // The parsed player id is passed on, but Shuffle and CutCardStack do not use
                    // it.
                    GameProtocolMessageInterpreter.ParseCommandMessageShuffling(commandMessage, out playerID);
                    this.Shuffle(playerID);
                    break;

                case CommandMessageCodes.TRESSETTE_CUT_CARD_STACK:
                    GameProtocolMessageInterpreter.ParseCommandMessageCutCardStack(commandMessage, out playerID);
                    this.CutCardStack(playerID);
                    break;

                case CommandMessageCodes.TRESSETTE_DISTRIBUTE_CARDS:
                    // Deals the cards, then sends each member of the match its own hand as the
                    // response, one message per member.
                    GameProtocolMessageInterpreter.ParseCommandMessageDistributeCards(commandMessage, out playerID);
                    this.DistributesCards(playerID, NUMBER_OF_CARDS);
                    PlayersCollection players = this.GetPlayers();
                    foreach (ServerPlayer player in players)
                    {
                        responseMessage = this.messageFactory.CreateResponseMessageTressetteDistributeCards(commandMessage, player.PlayerId, player.TressettePlayingCardSet);
                        player.SendMessage(responseMessage);
                    }
                    break;

                case CommandMessageCodes.TRESSETTE_TAKE_A_CARD_FROM_STACK:
                    GameProtocolMessageInterpreter.ParseCommandMessageTakeCardFromStack(commandMessage, out playerID);
                    Card c = this.TakeACardFromStack(playerID);
                    IPlayer p3 = this.GetPlayerById(playerID);
                    responseMessage = this.messageFactory.CreateResponseMessageTakeACardFromStack(commandMessage, playerID, c);
                    p3.SendMessage(responseMessage);
                    // A step snapshot is recorded after the take-card command.
                    this.UpdateMatchSteps();
                    break;

                case CommandMessageCodes.TRESSETTE_MAKE_POZZETTI:
                    GameProtocolMessageInterpreter.ParseCommandMessageMakePozzetti(commandMessage, out playerID);
                    this.CreatesPozzetti(playerID);
                    break;

                case CommandMessageCodes.TRESSETTE_DISCARD_CARD:
                    // The order matters: the discard plays the card and advances the turn, the
                    // snapshot records the result, and CheckLastTurn then counts the discard
                    // toward a tournament close.
                    GameProtocolMessageInterpreter.ParseCommandMessageTressetteDiscardCard(commandMessage, out playerID, out card, out declValue);
                    this.DiscardCard(playerID, card, declValue);
                    this.UpdateMatchSteps();
                    CheckLastTurn();
                    break;

                case CommandMessageCodes.TRESSETTE_TAKE_THE_DISCARD_SET:
                    GameProtocolMessageInterpreter.ParseCommandMessageTakeDiscardSet(commandMessage, out playerID);
                    this.TakeDiscardCardSet(playerID);
                    this.UpdateMatchSteps();
                    break;

				case CommandMessageCodes.TRESSETTE_PLAYER_CHANGE_STATUS:
                    GameProtocolMessageInterpreter.ParseCommandMessagePlayerChangeStatus(commandMessage, out playerID, out status);
					PlayerPersonalStatus ps = PlayerPersonalStatus.Online;
					// The raw integer is cast straight to PlayerPersonalStatus, with no range
					// check.
					ps = (PlayerPersonalStatus)status;
					this.ChangeStatus(playerID, ps);
					break;

				case CommandMessageCodes.TRESSETTE_SET_MATCH_POSITION:
                    GameProtocolMessageInterpreter.ParseCommandMessageSetPlayerPosition(commandMessage, out playerID, out position);
					OnTablePosition otp = OnTablePosition.None;
					otp = (OnTablePosition)position;
					// Defaults to Occupato, which stays the answer whenever the out overload sends
					// the player to observe instead.
					MatchSetPositionResult setResult = MatchSetPositionResult.Occupato;
					this.SetPlayerPosition(playerID, otp, out setResult);
					responseMessage = messageFactory.CreateResponseMessageSetMatchPosition(commandMessage, playerID, setResult);
                    session.SendMessage(responseMessage);
					break;

				case CommandMessageCodes.TRESSETTE_READY_TO_PLAY:
                    GameProtocolMessageInterpreter.ParseCommandMessageReadyToPlay(commandMessage, out playerID);
                    // Runs ReadyToPlay calls from different connections one at a time, so the
                    // all-ready check and the set start do not interleave.
                    lock (this)
					{
						this.ReadyToPlay(playerID);
					}
					break;

				case CommandMessageCodes.TRESSETTE_OBSERVE_MATCH:
                    GameProtocolMessageInterpreter.ParseCommandMessagePlayerObservingMatch(commandMessage, out playerID);
					this.ObserveMatch(playerID);
					break;
                case CommandMessageCodes.TRESSETTE_ABANDON_REQUEST:
                    GameProtocolMessageInterpreter.ParseCommandMessageAbandonRequest(commandMessage, out playerID);
                    // Requests from ids the directory cannot resolve are dropped. Otherwise a poll
                    // is opened for the other seated players; the requester is excluded both from
                    // the recipients and from the required count.
                    ServerPlayer player1 = (ServerPlayer)this.GetPlayerById(playerID);
                    if (player1 == null)
                    {
                        break;
                    }
                    this.currentAbandonRequestPlayerId = playerID;
                    SortedList<int, string> allowedResponsesForAR = this.CreateAllowedResponsesForAbandonRequest();
                    // Opening a new request poll replaces any open one, and earlier votes are
                    // lost.
                    this.currentAbandonRequestPoll = new PollManager(allowedResponsesForAR, 5, this.NumberOfPlayers - 1);
                    string textForAR = string.Format("{0} ha chiesto di poter abbandonare in anticipo la partita. Cosa si desidera fare?", player1.Username);
                    IMessage pollMessageForAR = this.messageFactory.CreateCommandMessagePollRequest(textForAR, allowedResponsesForAR);
                    this.SendMessageToPlayers(pollMessageForAR, playerID);
                    break;
                case CommandMessageCodes.TRESSETTE_SUSPENSION_REQUEST:
                    GameProtocolMessageInterpreter.ParseCommandMessageSuspensionRequest(commandMessage, out playerID);
                    ServerPlayer player2 = (ServerPlayer)this.GetPlayerById(playerID);
                    if (player2 == null)
                    {
                        break;
                    }
                    // Same shape as the abandon request; an accepted suspension saves the model
                    // and completes the match in ProcessDocumentMessage.
                    this.currentSuspensionRequestPlayerId = playerID;
                    SortedList<int, string> allowedResponsesForSR = this.CreateAllowedResponsesForSuspensionRequest();
                    this.currentSuspensionRequestPoll = new PollManager(allowedResponsesForSR, 7, this.NumberOfPlayers - 1);
                    string textForSR = string.Format("{0} ha chiesto di poter sospendere la partita. Sarà possibile riprenderla in un secondo momento. Cosa si desidera fare?", player2.Username);
                    IMessage pollMessageForSR = this.messageFactory.CreateCommandMessagePollRequest(textForSR, allowedResponsesForSR);
                    this.SendMessageToPlayers(pollMessageForSR, playerID);
                    break;
                case CommandMessageCodes.TRESSETTE_GET_MATCH_STEPS:
                    responseMessage = messageFactory.CreateResponseMessageGetMatchSteps(commandMessage, this.MatchSteps);
                    this.session.SendMessage(responseMessage);
                    break;

                case CommandMessageCodes.TRESSETTE_TECHNICAL_ABANDON_REQUEST:
                    GameProtocolMessageInterpreter.ParseCommandMessageTechnicalAbandonRequest(commandMessage, out playerID);
                    // Unlike the other requests, the technical abandon poll goes to every seated
                    // player including the requester, and all of them count toward completion.
                    ServerPlayer player3 = (ServerPlayer)this.GetPlayerById(playerID);
                    if (player3 == null)
                    {
                        break;
                    }
                    this.currentTechnicalAbandonRequestPlayerId = playerID;
                    SortedList<int, string> allowedResponsesForTR = this.CreateAllowedResponsesForTechnicalAbandonRequest();
                    this.currentTechnicalAbandonRequestPoll = new PollManager(allowedResponsesForTR, 9, this.NumberOfPlayers);
                    string textForTR = string.Format("{0} ha chiesto di poter abbandonare in anticipo la partita per motivi tecnici. Cosa si desidera fare?", player3.Username);
                    IMessage pollMessageForTR = this.messageFactory.CreateCommandMessagePollRequest(textForTR, allowedResponsesForTR);
                    this.SendMessageToPlayers(pollMessageForTR);
                    break;
                
                case CommandMessageCodes.NO_REASON_ABANDON:
                    GameProtocolMessageInterpreter.ParseCommandMessageNoReasonAbandon(commandMessage, out playerID);
                    // The username is added to the banned directory. Any later SetPlayerPosition
                    // call refuses the user unless substitutedPlayers already records them.
                    ServerPlayer player101 = (ServerPlayer)PlayersDirectory.GetPlayerById(playerID);
                    if (player101 == null)
                    {
                        break;
                    }
                    BannedPlayersDirectory.AddPlayer(player101.Username);
                    break;
            }
        }

        protected override void ProcessDocumentMessage(IMessage documentMessage)
        {
            Guid connectionId = Guid.Empty;
            string username = string.Empty;
            IPlayer player = null;
            int code = (int)documentMessage.Code;
            int PollResponse = -1;
            int status = 0;
            bool returnBool = false;


            IMessage m = null;
            IMessage m2 = null;

            ChatMessageEventArgs chatEventArgs;

            switch (code)
            {
                // Chat is relayed to the whole session, and ChatMessageReceived is raised with the
                // sender's username, or an empty one when the sender is not in the directory.
                case DocumentMessageCodes.NORMAL_CHAT_MESSAGE_RECEIVE:
                    player = this.GetPlayerById(documentMessage.SenderId);
                    if (player != null)
                    {
                        connectionId = player.PlayerId;
                        username = player.Username;
                    }
                    else
                    {
                        connectionId = documentMessage.SenderId;
                        username = string.Empty;
                    }
                    this.session.SendMessageToAll(documentMessage);
                    chatEventArgs = new ChatMessageEventArgs(connectionId, username, documentMessage.Body);
                    this.OnChatMessageReceived(chatEventArgs);
                    break;
                case DocumentMessageCodes.POLL_RESPONSE:
                    // Poll answers are routed by code range: 4–5 abandon request, 6–7 suspension,
                    // 8–9 technical abandon, anything else the abandon poll. The response codes
                    // built below must stay distinct for this routing to work.
                    GameProtocolMessageInterpreter.ParseDocumentMessageResponseToPoll(documentMessage, out PollResponse);
                    if (PollResponse == 4 || PollResponse == 5)
                    {
                        if (this.currentAbandonRequestPoll != null)
                        {
                            this.currentAbandonRequestPoll.AddResponse(PollResponse);
                            if (this.currentAbandonRequestPoll.IsCompleted())
                            {
                                int count = 0;
                                int wc = this.currentAbandonRequestPoll.GetWinnerResponseCode(out count);
                                switch (wc)
                                {
                                    case 4:
                                        // Approval needs every other player to vote yes. For
                                        // example, with four seated players, votes 4, 4, 5 give
                                        // winner 4 with count 2, which is not 3, so the request is
                                        // refused and wc becomes 5.
                                        if (count == this.NumberOfPlayers - 1)
                                        {
                                            this.playersAllowedToAbandon.Add(this.currentAbandonRequestPlayerId);
                                            m = messageFactory.CreateResponseMessageAbandonRequest(this.currentAbandonRequestPlayerId, true);
                                            session.SendMessage(m);
                                        }
                                        else
                                        {
                                            m = this.messageFactory.CreateResponseMessageAbandonRequest(this.currentAbandonRequestPlayerId, false);
                                            this.session.SendMessage(m);
                                            wc = 5;
                                        }
                                        break;
                                    case 5:
                                        m = this.messageFactory.CreateResponseMessageAbandonRequest(this.currentAbandonRequestPlayerId, false);
                                        this.session.SendMessage(m);
                                        break;
                                }
                                // The poll is cleared before broadcasting, so a new request can
                                // open at once. A refusal broadcasts PollCompleted and returns; an
                                // approval broadcasts AbandonRequestAllowed.
                                this.currentAbandonRequestPoll = null;
                                if (wc == 5)
                                {
                                    m2 = this.messageFactory.CreateEventMessagePollCompleted(wc);
                                    this.session.SendMessageToAll(m2);
                                    return;
                                }
                                m2 = this.messageFactory.CreateEventMessageAbandonRequestAllowed(this.currentAbandonRequestPlayerId);
                                this.session.SendMessageToAll(m2);
                            }
                        }
                    }
                    else if (PollResponse == 6 || PollResponse == 7)
                    {

                        if (this.currentSuspensionRequestPoll != null)
                        {
                            this.currentSuspensionRequestPoll.AddResponse(PollResponse);
                            if (this.currentSuspensionRequestPoll.IsCompleted())
                            {
                                int count = 0;
                                int wc = this.currentSuspensionRequestPoll.GetWinnerResponseCode(out count);
                                switch (wc)
                                {
                                    case 6:
                                        // Suspension also needs every other player to vote yes; a
                                        // split vote is turned into a refusal (7).
                                        if (count == this.NumberOfPlayers - 1)
                                        {
                                            m = this.messageFactory.CreateResponseMessageSuspensionRequest(this.currentSuspensionRequestPlayerId, true);
                                            session.SendMessage(m);
                                        }
                                        else
                                        {
                                            m = this.messageFactory.CreateResponseMessageSuspensionRequest(this.currentSuspensionRequestPlayerId, false);
                                            this.session.SendMessage(m);
                                            wc = 7;
                                        }
                                        break;
                                    case 7:
                                        m = this.messageFactory.CreateResponseMessageSuspensionRequest(this.currentSuspensionRequestPlayerId, false);
                                        this.session.SendMessage(m);
                                        break;
                                }
                                this.currentSuspensionRequestPoll = null;
                                if (wc == 7)
                                {
                                    m2 = this.messageFactory.CreateEventMessagePollCompleted(wc);
                                    this.session.SendMessageToAll(m2);
                                    return;
                                }
                                // The model is saved before the status becomes Completed, because
                                // SaveMatchModel ignores completed matches.
                                this.SaveMatchModel();
                                this.MatchStatus = MatchStatus.Completed;
                                m2 = this.messageFactory.CreateEventMessageSuspensionRequestAllowed();
                                this.session.SendMessageToAll(m2);
                            }
                        }
                    }
                    else if (PollResponse == 8 || PollResponse == 9)
                    {
                        if (this.currentTechnicalAbandonRequestPoll != null)
                        {
                            this.currentTechnicalAbandonRequestPoll.AddResponse(PollResponse);
                            if (this.currentTechnicalAbandonRequestPoll.IsCompleted())
                            {
                                int count = 0;
                                int wc = this.currentTechnicalAbandonRequestPoll.GetWinnerResponseCode(out count);
                                switch (wc)
                                {
                                    // A technical abandon needs only the winning code, with no
                                    // unanimity check. The requester is recorded by lower-cased
                                    // username and allowed one departure without penalty.
                                    case 8:
                                        player = this.GetPlayerById(this.currentTechnicalAbandonRequestPlayerId);
                                        if (player != null)
                                        {
                                            if (!this.technicalAbandonPlayers.Contains(player.Username.ToLower()))
                                            {
                                                this.technicalAbandonPlayers.Add(player.Username.ToLower());
                                            }
                                        }
                                        this.playersAllowedToAbandon.Add(this.currentTechnicalAbandonRequestPlayerId);
                                        m = messageFactory.CreateResponseMessageTechnicalAbandonRequest(this.currentTechnicalAbandonRequestPlayerId, true);
                                        session.SendMessage(m);
                                        break;
                                    case 9:
                                        m = this.messageFactory.CreateResponseMessageTechnicalAbandonRequest(this.currentTechnicalAbandonRequestPlayerId, false);
                                        this.session.SendMessage(m);
                                        break;
                                }
                                this.currentTechnicalAbandonRequestPoll = null;
                                if (wc == 9)
                                {
                                    m2 = this.messageFactory.CreateEventMessagePollCompleted(wc);
                                    this.session.SendMessageToAll(m2);
                                    return;
                                }
                                m2 = this.messageFactory.CreateEventMessageTechnicalAbandonRequestAllowed(this.currentTechnicalAbandonRequestPlayerId);
                                this.session.SendMessageToAll(m2);
                            }
                        }
                    }
                    else
                    {
                        // Abandon poll outcome: 0 waits for the same player, 1 allows substitution
                        // with penalties, 2 waits for any substitute, 3 closes the match. Every
                        // outcome except 3 and the default restarts the timer at POLL_TIMEOUT.
                        if (this.currentPoll != null)
                        {
                            this.currentPoll.AddResponse(PollResponse);
                            if (this.currentPoll.IsCompleted())
                            {
                                int code1 = this.currentPoll.GetWinnerResponseCode();
                                switch (code1)
                                {
                                    case 0:
                                        // Waiting keeps the seats reserved for the players who
                                        // left and asks again after a minute.
                                        this.currentPollStatus = 0;
                                        this.allowOtherPlayers = false;
                                        this.abandonTimer.Interval = TressetteServerMatch.POLL_TIMEOUT;
                                        this.abandonTimer.Enabled = true;
                                        this.abandonTimer.Start();
                                        break;
                                    case 1:
                                        this.currentPollStatus = 1;

                                        this.abandonTimer.Interval = TressetteServerMatch.POLL_TIMEOUT;
                                        this.abandonTimer.Enabled = true;
                                        this.abandonTimer.Start();
                                        this.allowOtherPlayers = true;
                                        foreach (KeyValuePair<string, OnTablePosition> de in this.abandonedPlayers)
                                        {
                                            // Each abandoned user gets a penalty from a copy of
                                            // the current scores, which raises
                                            // PlayerAbandonedMatch. The seat is marked
                                            // substituted, and clearing the list opens every seat
                                            // to anyone.
                                            status = ComputePenaltyForAbandon(de.Value);
                                            if (!this.substitutedPositions.Contains(de.Value))
                                            {
                                                this.substitutedPositions.Add(de.Value);
                                            }
                                            if (!this.substitutedPlayers.ContainsKey(de.Key.ToLower()))
                                            {
                                                this.substitutedPlayers.Add(de.Key.ToLower(), status);
                                            }
                                            else
                                            {
                                                this.substitutedPlayers[de.Key] = status;
                                            }
                                            PlayerEventArgs pe = new PlayerEventArgs(de.Key, status);
                                            this.OnPlayerAbandonedMatch(pe);
                                        }
                                        this.abandonedPlayers.Clear();
                                        break;
                                    case 2:
                                        this.currentPollStatus = 2;
                                        this.allowOtherPlayers = true;

                                        this.abandonTimer.Interval = TressetteServerMatch.POLL_TIMEOUT;
                                        this.abandonTimer.Enabled = true;
                                        this.abandonTimer.Start();
                                        break;
                                    case 3:
                                        this.currentPollStatus = 3;
                                        this.abandonTimer.Enabled = false;
                                        this.abandonTimer.Stop();
                                        this.MatchStatus = MatchStatus.Completed;
                                        
                                        // The match is scored and announced only when CurrentSet
                                        // is at least 3; otherwise it just becomes Completed, and
                                        // penalties compute their own score copy.
                                        if (this.CurrentSet >= 3)
                                        {
                                            this.ComputeFinalScore(this.sideInTurn, false);
                                            returnBool = true;
                                        }
                                        else
                                        {
                                            returnBool = false;
                                        }
                                        foreach (KeyValuePair<string, OnTablePosition> abandonPlayerTuple in this.abandonedPlayers)
                                        {
                                            if (!this.substitutedPositions.Contains(abandonPlayerTuple.Value))
                                            {
                                                this.substitutedPositions.Add(abandonPlayerTuple.Value);
                                            }
                                            // Passing returnBool tells ComputePenaltyForAbandon
                                            // whether the grand totals already include this set.
                                            status = this.ComputePenaltyForAbandon(abandonPlayerTuple.Value, returnBool);
                                            PlayerEventArgs pe = new PlayerEventArgs(abandonPlayerTuple.Key, status);
                                            this.OnPlayerAbandonedMatch(pe);
                                        }
                                        this.abandonedPlayers.Clear();

                                        if (this.CurrentSet >= 3)
                                        {
                                            IMessage eventMessage = this.messageFactory.CreateEventMessageTressetteMatchFinished(this.nordSudScoreTable, this.estOvestScoreTable);
                                            this.session.SendMessageToAll(eventMessage);
                                            MatchEventArgs e = new MatchEventArgs(this.MatchId, this.MatchName, true);
                                            this.OnMatchCompleted(e);
                                        }
                                        break;
                                    default:
                                        // Any other winning code stops the timer and opens the
                                        // table.
                                        this.abandonTimer.Enabled = false;
                                        this.abandonTimer.Stop();
                                        this.allowOtherPlayers = true;
                                        break;
                                }
                                // Every resolved abandon poll is announced to the session with its
                                // winning code.
                                m = this.messageFactory.CreateEventMessagePollCompleted(code1);
                                this.session.SendMessageToAll(m);
                            }
                        }
                    }
                    break;
            }
        }
        #endregion
        #endregion

        /// <summary>Join the match.</summary>
        /// <param name="playerId">Player identifier.</param>
        public override void JoinMatch(Guid playerId, string username)
        {
            // Joining and leaving go through the session; the session's events then reach
            // OnPlayerJoinedMatch and OnPlayerLeavedMatch.
            this.session.JoinSession(playerId, username);
        }

        /// <summary>Leave the match.</summary>
        /// <param name="playerId">Player identifier.</param>
        public override void LeaveMatch(Guid playerId)
        {
            this.session.LeaveSession(playerId);
        }

        /*GAME METHODS*/
        /// <summary>Shuffles the card stack.</summary>
        /// <param name="playerId">Player who shuffles.</param>
        public override void Shuffle(Guid playerId)
        {
            // The player id is not used; the event carries Guid.Empty as sender.
            this.PlayingCardStack.Shuffle();
            IMessage message = this.messageFactory.CreateEventMessageShuffling(Guid.Empty);
            this.session.SendMessageToAll(message);
            CardStackEventArgs cse = new CardStackEventArgs(Guid.Empty, string.Empty);
            this.OnCardStackShuffled(cse);
        }

        /// <summary>Cuts the card stack.</summary>
        /// <param name="playerId">Player who cuts.</param>
        public override TressetteCard[] CutCardStack(Guid playerId)
        {
            // Always returns null; callers only rely on the stack being cut and the broadcast.
            this.PlayingCardStack.Cut();
            IMessage message = this.messageFactory.CreateEventMessageCardStackCutted(Guid.Empty);
            this.session.SendMessageToAll(message);
            CardStackEventArgs cse = new CardStackEventArgs(Guid.Empty, string.Empty);
            this.OnCardStackCutted(cse);
			return null;
        }

        /// <summary>Distributes the cards.</summary>
        /// <param name="playerId">Player who distributes.</param>
		/// <param name="numOfCardsToDistribute">Number of cards to distribute.</param>
        public override void DistributesCards(Guid playerId, int numOfCardsToDistribute)
        {
			// Two-player games deal only to Nord and Est. Four-player games deal the four sets in
			// the order Nord, Ovest, Sud, Est. Any other type deals nothing and the broadcast
			// reports 0 cards.
			TressetteCard[] cards, cards2, cards3, cards4;
			int numOfCardsPlayer = 0;
			if (this.MatchType == MatchType.TwoPlayer)
			{
				this.PlayingCardStack.GetCardSets(out cards, out cards2, numOfCardsToDistribute);
				if (NordPlayer != null)
				{
					NordPlayer.TressettePlayingCardSet = new TressetteCardSet(cards);
                    numOfCardsPlayer = NordPlayer.TressettePlayingCardSet.ListOfPlayingCards.Count;
                    // The shadow copy is a clone, so later discards from the live hand do not
                    // change it until DiscardCard stores a new clone.
                    this.leavedUserCards[(int)OnTablePosition.Nord] = NordPlayer.TressettePlayingCardSet.Clone();
				}
				if (EstPlayer != null)
				{
					EstPlayer.TressettePlayingCardSet = new TressetteCardSet(cards2);
                    numOfCardsPlayer = EstPlayer.TressettePlayingCardSet.ListOfPlayingCards.Count;
                    this.leavedUserCards[(int)OnTablePosition.Est] = EstPlayer.TressettePlayingCardSet.Clone();
				}
			}
			if (this.MatchType == MatchType.FourPlayer)
			{
				this.PlayingCardStack.GetCardSets(out cards, out cards2, out cards3, out cards4, numOfCardsToDistribute);
				if (NordPlayer != null)
				{
					NordPlayer.TressettePlayingCardSet = new TressetteCardSet(cards);
                    numOfCardsPlayer = NordPlayer.TressettePlayingCardSet.ListOfPlayingCards.Count;
                    this.leavedUserCards[(int)OnTablePosition.Nord] = NordPlayer.TressettePlayingCardSet.Clone();
				}
				if (OvestPlayer != null)
				{
					OvestPlayer.TressettePlayingCardSet = new TressetteCardSet(cards2);
                    numOfCardsPlayer = OvestPlayer.TressettePlayingCardSet.ListOfPlayingCards.Count;
                    this.leavedUserCards[(int)OnTablePosition.Ovest] = OvestPlayer.TressettePlayingCardSet.Clone();
				}
				if (SudPlayer != null)
				{
					SudPlayer.TressettePlayingCardSet = new TressetteCardSet(cards3);
                    numOfCardsPlayer = SudPlayer.TressettePlayingCardSet.ListOfPlayingCards.Count;
                    this.leavedUserCards[(int)OnTablePosition.Sud] = SudPlayer.TressettePlayingCardSet.Clone();
				}
				if (EstPlayer != null)
				{
					EstPlayer.TressettePlayingCardSet = new TressetteCardSet(cards4);
                    numOfCardsPlayer = EstPlayer.TressettePlayingCardSet.ListOfPlayingCards.Count;
                    this.leavedUserCards[(int)OnTablePosition.Est] = EstPlayer.TressettePlayingCardSet.Clone();
				}
			}
            // The broadcast count is the hand size of the last seated player handled, for example
            // 10 when NUMBER_OF_CARDS is 10.
            IMessage message = this.messageFactory.CreateEventMessageCardsDistributed(Guid.Empty, numOfCardsPlayer);
            this.session.SendMessageToAll(message);
			CardStackEventArgs cse = new CardStackEventArgs(Guid.Empty, string.Empty, this.playingCardStack);
            this.OnCardStackDistributed(cse);
        }

        /// <summary>Creates the pozzetti.</summary>
        /// <param name="playerId">Player who make pozzetti.</param>
        public override void CreatesPozzetti(Guid playerId)
        {
            TressetteCard[] cards, cards2;
            int numOfCardsPozzetto = 0;
            // Every type except three-player takes two sets of 11; three-player takes 18 and 11.
            // The broadcast total is therefore 22 or 29.
            if (this.MatchType != MatchType.ThreePlayer) //Tressette Doppio
            {
                this.PlayingCardStack.GetPozzetti(out cards, 11, out cards2, 11);
            }
            else
            {
                this.PlayingCardStack.GetPozzetti(out cards, 18, out cards2, 11);
            }
			
			this.TopPozzetto = new TressetteCardSet(cards);
			numOfCardsPozzetto+=this.TopPozzetto.ListOfPlayingCards.Count;
            this.BottomPozzetto = new TressetteCardSet(cards2);
            numOfCardsPozzetto+=this.BottomPozzetto.ListOfPlayingCards.Count;

            IMessage message = this.messageFactory.CreateEventMessagePozzettiMaked(Guid.Empty, numOfCardsPozzetto);
            this.session.SendMessageToAll(message);
            CardStackEventArgs cse = new CardStackEventArgs(Guid.Empty, string.Empty, this.playingCardStack);
            this.OnPozzettiMaked(cse);
        }

        /// <summary>Take a card from stack.</summary>
        /// <param name="playerId">Player that takes the card.</param>
        /// <returns>Taken card.</returns>
        public override Card TakeACardFromStack(Guid playerId)
        {
            Card c = null;
            return c;
        }

        /// <summary>Discard a card.</summary>
        /// <param name="playerId">Player who discard the card.</param>
        /// <param name="card">Discarded card.</param>
		/// <param name="declarationValue">Declaration Value</param>
         public override TressetteCard DiscardCard(Guid playerId, TressetteCard card, DeclarationType declarationValue)
        {
            TressetteCard rtnCard;
			// Only the trick leader's card sets the main suit and keeps its declaration; any other
			// player's declaration is replaced with Undefined before the broadcast.
			ServerPlayer player = (ServerPlayer)this.GetPlayerById(playerId);
            if (this.playerWhoStartHand.Username.ToLower() == player.Username.ToLower())
            {
                this.discardCardSet.MainSuit = card.Suit;
                this.declarationValue = declarationValue;
            }
            else
            {
                declarationValue = DeclarationType.Undefined;
            }
			this.discardCardSet.AddCard(card);
			// An existing entry for the card is removed first, because SortedList.Add throws on a
			// duplicate key.
			if (this.playerDiscardedCards.ContainsKey(card.ToString()))
			{
				this.playerDiscardedCards.Remove(card.ToString());
			}
			this.playerDiscardedCards.Add(card.ToString(), player);
			rtnCard = player.DiscardCard(card);
			// The player loses the right to discard until the turn logic gives it back, and the
			// shadow state mirrors this for a possible substitute.
			player.CanDiscard = false;
            this.leavedUsersCanDiscardStatus[(int)player.TablePosition] = false;
			this.leavedUserCards[(int)player.TablePosition] = player.TressettePlayingCardSet.Clone();

            IMessage message = this.messageFactory.CreateEventMessageTressetteCardDiscarded(player.PlayerId, card, declarationValue);
            this.session.SendMessageToAll(message);
            CardEventArgs cse = new CardEventArgs(player.PlayerId, player.Username, card);
            this.OnCardDiscarded(cse);

            // Turn handling runs after the broadcast, so clients see the card before any
            // trick-taken or turn message.
            this.CheckClosingCondition(player);
            return rtnCard;
        }
		
		public void DiscardCard()
		{
			// Plays the next stack card into the trick with no owner record and the leader's
			// stored declaration, broadcast with Guid.Empty as sender.
			TressetteCard card = this.PlayingCardStack.GetCard();
			this.discardCardSet.AddCard(card);
			IMessage message = this.messageFactory.CreateEventMessageTressetteCardDiscarded(Guid.Empty, card, this.declarationValue);
			this.session.SendMessageToAll(message);
		}

		private void CheckClosingCondition(IPlayer player)
        {
			ServerPlayer currentPlayer = (ServerPlayer)player;
            // When the discarder has just played their last card, a closed trick also ends the
            // set: it is scored with the closure bonus check and the match-end test runs. No turn
            // is handed out in that case.
            if (currentPlayer.TressettePlayingCardSet.ListOfPlayingCards.Count == 0)
            {
                // GetNextPlayerInTurn also moves sideInTurn to the next seat. In four-player order
                // Nord → Ovest → Sud → Est, a trick led by Nord closes when Est discards, because
                // the next player would be Nord again.
                ServerPlayer nextPlayer = this.GetNextPlayerInTurn(currentPlayer);
                if (this.playerWhoStartHand.Username.ToLower() == nextPlayer.Username.ToLower()) 
                {
					this.playerWhoStartHand = this.GetPlayerWhoWonHand();
                    // The whole trick goes to the winning side's on-table set, and the broadcast
                    // carries that side's full set so far.
                    if (this.playerWhoStartHand.TablePosition == OnTablePosition.Nord || this.playerWhoStartHand.TablePosition == OnTablePosition.Sud)
					{
                        foreach (TressetteCard card in this.discardCardSet.ListOfPlayingCards)
                        {
                            this.nsCardSetOnTable.AddCard(card);
                        }
                        IMessage message = this.messageFactory.CreateEventMessageCardSetPulledDown(this.playerWhoStartHand.PlayerId, this.nsCardSetOnTable);
                        this.session.SendMessageToAll(message);
					}
					else
					{
                        foreach (TressetteCard card in this.discardCardSet.ListOfPlayingCards)
                        {
                            this.eoCardSetOnTable.AddCard(card);
                        }
                        IMessage message = this.messageFactory.CreateEventMessageCardSetPulledDown(this.playerWhoStartHand.PlayerId, this.eoCardSetOnTable);
                        this.session.SendMessageToAll(message);
					}
					this.playerDiscardedCards.Clear();
					this.discardCardSet.Clear();

                    IMessage message1 = this.messageFactory.CreateEventMessageDiscardSetTaken(this.playerWhoStartHand.PlayerId);
                    this.session.SendMessageToAll(message1);
                    this.ComputeFinalScore(this.playerWhoStartHand.TablePosition);
                    this.CheckClosingMatchConditions();
                }
                else
                {
					// Last card played but the trick is still open, so the turn simply passes on.
					currentPlayer.ChangeMatchStatus(PlayerMatchStatus.IsPlaying);
                    this.leavedUsersMatchStatus[(int)currentPlayer.TablePosition] = PlayerMatchStatus.IsPlaying;
					SetPlayerInTurn(nextPlayer);
                }
                
            }
			else
			{
                ServerPlayer nextPlayer = this.GetNextPlayerInTurn(currentPlayer);
				// A closed trick makes its winner the new leader and the next player in turn.
				if (nextPlayer.Username.ToLower() == this.playerWhoStartHand.Username.ToLower())
				{
					nextPlayer = this.GetPlayerWhoWonHand();
					this.playerWhoStartHand = nextPlayer;
                    if (nextPlayer.TablePosition == OnTablePosition.Nord || nextPlayer.TablePosition == OnTablePosition.Sud)
					{
						foreach (TressetteCard card in this.discardCardSet.ListOfPlayingCards)
						{
							this.nsCardSetOnTable.AddCard(card);
						}
						IMessage message = this.messageFactory.CreateEventMessageCardSetPulledDown(nextPlayer.PlayerId, this.nsCardSetOnTable);
						this.session.SendMessageToAll(message);
					}
					else
					{
						foreach (TressetteCard card in this.discardCardSet.ListOfPlayingCards)
						{
							this.eoCardSetOnTable.AddCard(card);
						}
                        IMessage message = this.messageFactory.CreateEventMessageCardSetPulledDown(nextPlayer.PlayerId, this.eoCardSetOnTable);
                        this.session.SendMessageToAll(message);
					}
					this.playerDiscardedCards.Clear();
					this.discardCardSet.Clear();
					this.DiscardCardSet.ListOfPlayingCards.Clear();
					
					IMessage message1 = this.messageFactory.CreateEventMessageDiscardSetTaken(this.playerWhoStartHand.PlayerId);
                    this.session.SendMessageToAll(message1);
				}
                // Either the winner or the next seat gets the turn, and the discarder's status
                // returns to IsPlaying.
                currentPlayer.ChangeMatchStatus(PlayerMatchStatus.IsPlaying);
                this.leavedUsersMatchStatus[(int)currentPlayer.TablePosition] = PlayerMatchStatus.IsPlaying;
                SetPlayerInTurn(nextPlayer);
            }
        }

        private ServerPlayer GetPlayerWhoWonHand()
        {
            // Looks up who played the winning card. It returns null when the card has no owner
            // record, such as a card added by the parameterless DiscardCard.
            TressetteCard card = this.discardCardSet.GetWonCard();
            if (this.playerDiscardedCards.ContainsKey(card.ToString()))
            {
				return this.playerDiscardedCards[card.ToString()];
            }
            return null;
        }

        private bool HasTakenPozzetto(ServerPlayer player)
        {
            // True when the player has a pozzetto or their side's flag is set; any other position
            // gives false.
            bool hasTakenPozzetto = false;
            switch (player.TablePosition)
            {
                case OnTablePosition.Nord:
                    hasTakenPozzetto = player.HasPozzetto || this.NordSudPozzettoTaken;
                    break;
                case OnTablePosition.Sud:
                    hasTakenPozzetto = player.HasPozzetto || this.NordSudPozzettoTaken;
                    break;
                case OnTablePosition.Est:
                    hasTakenPozzetto = player.HasPozzetto || this.EstOvestPozzettoTaken;
                    break;
                case OnTablePosition.Ovest:
                    hasTakenPozzetto = player.HasPozzetto || this.EstOvestPozzettoTaken;
                    break;
            }
            return hasTakenPozzetto;
        }
        
        private void CheckClosingMatchConditions()
        {
            // To31 and To41 end the match when either side's grand total reaches the threshold.
            // Other types end after the configured number of sets. For example, with numberOfSets
            // 3 the match completes after the third set, when currentSet is 3.
            if (this.MatchSetType == MatchSetType.To31)
            {
                if (this.NordSudScore >= 31 || this.EstOvestScore >= 31)
                {
                    this.MatchStatus = MatchStatus.Completed;
                    IMessage eventMessage = this.messageFactory.CreateEventMessageTressetteMatchFinished(this.nordSudScoreTable, this.estOvestScoreTable);
                    this.session.SendMessageToAll(eventMessage);
                    MatchEventArgs e = new MatchEventArgs(this.MatchId, this.MatchName);
                    this.OnMatchCompleted(e);
                    // Reset runs after the broadcasts, so the messages carry this set's figures.
                    this.nordSudScoreTable.Reset();
                    this.estOvestScoreTable.Reset();
                }
                else
                {
                    IMessage tsc = this.messageFactory.CreateEventMessageTressetteSetCompleted(this.nordSudScoreTable, this.estOvestScoreTable);
                    this.session.SendMessageToAll(tsc);
                    SetEventArgs sea = new SetEventArgs(this.MatchId, this.MatchName, this.MatchSetType, this.currentSet);
                    this.OnSetSetCompleted(sea);
                    // A match that continues moves to the next set number and waits for
                    // ReadyToPlay to start it.
                    this.currentSet++;
                    this.currentSetStarted = false;

                    this.nordSudScoreTable.Reset();
                    this.estOvestScoreTable.Reset();
                }
            }
            else if (this.MatchSetType == MatchSetType.To41)
            {
                if (this.NordSudScore >= 41 || this.EstOvestScore >= 41)
                {
                    this.MatchStatus = MatchStatus.Completed;
                    IMessage eventMessage = this.messageFactory.CreateEventMessageTressetteMatchFinished(this.nordSudScoreTable, this.estOvestScoreTable);
                    this.session.SendMessageToAll(eventMessage);
                    MatchEventArgs e = new MatchEventArgs(this.MatchId, this.MatchName);
                    this.OnMatchCompleted(e);
                    this.nordSudScoreTable.Reset();
                    this.estOvestScoreTable.Reset();
                }
                else
                {
                    IMessage tsc = this.messageFactory.CreateEventMessageTressetteSetCompleted(this.nordSudScoreTable, this.estOvestScoreTable);
                    this.session.SendMessageToAll(tsc);
                    SetEventArgs sea = new SetEventArgs(this.MatchId, this.MatchName, this.MatchSetType, this.currentSet);
                    this.OnSetSetCompleted(sea);
                    this.currentSet++;
                    this.currentSetStarted = false;
                    this.nordSudScoreTable.Reset();
                    this.estOvestScoreTable.Reset();
                }
            }
            else
            {
                if (this.currentSet >= this.numberOfSets)
                {
                    this.MatchStatus = MatchStatus.Completed;
                    IMessage eventMessage = this.messageFactory.CreateEventMessageTressetteMatchFinished(this.nordSudScoreTable, this.estOvestScoreTable);
                    this.session.SendMessageToAll(eventMessage);
                    MatchEventArgs e = new MatchEventArgs(this.MatchId, this.MatchName);
                    this.OnMatchCompleted(e);
                    this.nordSudScoreTable.Reset();
                    this.estOvestScoreTable.Reset();
                }
                else
                {
                    IMessage tsc = this.messageFactory.CreateEventMessageTressetteSetCompleted(this.nordSudScoreTable, this.estOvestScoreTable);
                    this.session.SendMessageToAll(tsc);
                    SetEventArgs sea = new SetEventArgs(this.MatchId, this.MatchName, this.MatchSetType, this.currentSet);
                    this.OnSetSetCompleted(sea);
                    this.currentSet++;
                    this.currentSetStarted = false;
                    this.nordSudScoreTable.Reset();
                    this.estOvestScoreTable.Reset();
                }
            }
        }

        private void RecreateMatchStructures()
        {
            // Called at every set start, after the starter is chosen and before Shuffle. It must
            // precede dealing because it installs a new stack and empties every seated hand.
            this.firstPozzettoTaken = false;
            this.secondPozzettoTaken = false;
            this.nordSudPozzettoTaken = false;
            this.estOvestPozzettoTaken = false;
			
            this.PlayingCardStack = new TressetteCardStack();
            discardCardSet = new TressetteCardSet();
            this.nsCardSetOnTable = new TressetteCardSet();
            this.eoCardSetOnTable = new TressetteCardSet();
            
			// Shadow state is reset only for seated players; an empty seat keeps its previous
			// shadow values.
			if (this.NordPlayer != null)
            {
                this.NordPlayer.TressettePlayingCardSet.ListOfPlayingCards.Clear();
				this.NordPlayer.ChangeMatchStatus(PlayerMatchStatus.NotSet);
                this.NordPlayer.HasPozzetto = false;
                this.NordPlayer.CanDiscard = false;

                this.leavedUserCards[(int)OnTablePosition.Nord] = new TressetteCardSet();
                this.leavedUsersPozzettoTakenStatus[(int)OnTablePosition.Nord] = false;
                this.leavedUsersCanDiscardStatus[(int)OnTablePosition.Nord] = false;
                this.leavedUsersMatchStatus[(int)OnTablePosition.Nord] = PlayerMatchStatus.NotSet;
            }
            if (this.OvestPlayer != null)
            {
                this.OvestPlayer.TressettePlayingCardSet.ListOfPlayingCards.Clear();
				this.OvestPlayer.ChangeMatchStatus(PlayerMatchStatus.NotSet);
                this.OvestPlayer.HasPozzetto = false;
                this.OvestPlayer.CanDiscard = false;

                this.leavedUserCards[(int)OnTablePosition.Ovest] = new TressetteCardSet();
                this.leavedUsersPozzettoTakenStatus[(int)OnTablePosition.Ovest] = false;
                this.leavedUsersCanDiscardStatus[(int)OnTablePosition.Ovest] = false;
                this.leavedUsersMatchStatus[(int)OnTablePosition.Ovest] = PlayerMatchStatus.NotSet;
            }
            if (this.SudPlayer != null)
            {
                this.SudPlayer.TressettePlayingCardSet.ListOfPlayingCards.Clear();
				this.SudPlayer.ChangeMatchStatus(PlayerMatchStatus.NotSet);
                this.SudPlayer.HasPozzetto = false;
                this.SudPlayer.CanDiscard = false;

                this.leavedUserCards[(int)OnTablePosition.Sud] = new TressetteCardSet();
                this.leavedUsersPozzettoTakenStatus[(int)OnTablePosition.Sud] = false;
                this.leavedUsersCanDiscardStatus[(int)OnTablePosition.Sud] = false;
                this.leavedUsersMatchStatus[(int)OnTablePosition.Sud] = PlayerMatchStatus.NotSet;
            }
            if (this.EstPlayer != null)
            {
                this.EstPlayer.TressettePlayingCardSet.ListOfPlayingCards.Clear();
				this.EstPlayer.ChangeMatchStatus(PlayerMatchStatus.NotSet);
                this.EstPlayer.HasPozzetto = false;
                this.EstPlayer.CanDiscard = false;

                this.leavedUserCards[(int)OnTablePosition.Est] = new TressetteCardSet();
                this.leavedUsersPozzettoTakenStatus[(int)OnTablePosition.Est] = false;
                this.leavedUsersCanDiscardStatus[(int)OnTablePosition.Est] = false;
                this.leavedUsersMatchStatus[(int)OnTablePosition.Est] = PlayerMatchStatus.NotSet;
            }
        }


        private void SetPozzettoTaken(ServerPlayer player)
        {
            // Marks the player and the player's side as having taken a pozzetto and mirrors it in
            // the seat's shadow flag; any other position changes nothing.
            switch (player.TablePosition)
            {
                case OnTablePosition.Nord:
                    player.HasPozzetto = true;
                    this.NordSudPozzettoTaken = true;
                    this.leavedUsersPozzettoTakenStatus[(int)OnTablePosition.Nord] = true;
                    break;
                case OnTablePosition.Sud:
                    player.HasPozzetto = true;
                    this.NordSudPozzettoTaken = true;
                    this.leavedUsersPozzettoTakenStatus[(int)OnTablePosition.Sud] = true;
                    break;
                case OnTablePosition.Est:
                    player.HasPozzetto = true;
                    this.EstOvestPozzettoTaken = true;
                    this.leavedUsersPozzettoTakenStatus[(int)OnTablePosition.Est] = true;
                    break;
                case OnTablePosition.Ovest:
                    player.HasPozzetto = true;
                    this.EstOvestPozzettoTaken = true;
                    this.leavedUsersPozzettoTakenStatus[(int)OnTablePosition.Ovest] = true;
                    break;
            }
        }

        /// <summary>Take card set.</summary>
        /// <param name="playerId">Player who uses the card set.</param>
        public override void TakeDiscardCardSet(Guid playerId)
        {
        }

		/// <summary>Take pozzetto.</summary>
		/// <param name="playerId">Player who takes pozzetto.</param>
		public override void TakePozzetto(Guid playerId)
		{
			IPlayer p = this.GetPlayerById(playerId);
            CardSetEventArgs cre = new CardSetEventArgs();
			if (!p.HasPozzetto && !this.FirstPozzettoTaken)
			{

			}
		}

        /// <summary>Turn for.</summary>
        /// <param name="playerId">Player that has to discard the card.</param>
        public override void TurnFor(Guid playerId)
        {
            // Unlike SetPlayerInTurn, this does not update the shadow match status.
            IPlayer p = this.GetPlayerById(playerId);
            this.sideInTurn = p.TablePosition;
            p.TurnFor();
			IMessage message = this.messageFactory.CreateEventMessageTurnFor(playerId);
			this.session.SendMessageToAll(message);
			PlayerEventArgs pe = new PlayerEventArgs(p);
			this.OnPlayerTurnedFor(pe);
		}

		/// <summary>Ready to play.</summary>
		/// <param name="playerId">Player who is ready to play.</param>
		public override void ReadyToPlay(Guid playerId)
		{
			// Only seated players count: an observer's readiness is ignored, with no broadcast.
			IPlayer player = this.GetPlayerById(playerId);
            OnTablePosition playerPosition = ((ServerPlayer)player).TablePosition;
			if (playerPosition != OnTablePosition.None)
			{
                player.ReadyToPlay();
                IMessage message = this.messageFactory.CreateEventMessageReadyToPlay(player.PlayerId);
                this.session.SendMessageToAll(message);
				
				PlayerEventArgs pe = new PlayerEventArgs(player);
				this.OnPlayerReadyToPlay(pe);

				//If settings are OK and every body is ready to play
				if (this.AllPlayersReadyToPlay())
				{
					// Only the first set resets both score tables including the grand totals, so
					// later sets add to the running totals.
					if (this.currentSet == 0)
					{
						this.currentSet = 1;
						this.nordSudScoreTable.Reset();
						this.nordSudScoreTable.ResetGrandTotal();
						this.estOvestScoreTable.Reset();
						this.estOvestScoreTable.ResetGrandTotal();
						MatchEventArgs tme = new MatchEventArgs(this.MatchId, this.MatchName);
						this.MatchStatus = MatchStatus.Started;
						this.OnMatchStarted(tme);
						//Invio messaggio di partita cominciata a tutti i giocatori
						message = this.messageFactory.CreateEventMessageMatchStarted();
						this.session.SendMessageToAll(message);
						//Invio messaggio di mano iniziata a tutti i giocatori
						message = this.messageFactory.CreateEventMessageSetStarted(this.CurrentSet);
						this.session.SendMessageToAll(message);
						SetEventArgs se = new SetEventArgs(this.MatchId, this.MatchName, this.MatchSetType, this.currentSet);
						this.OnSetStarted(se);
                        this.currentSetStarted = true;
                        // This picks the starter and gives them the turn; the trick leader starts
                        // equal to the set starter.
                        this.SetNextPlayerWhoStartSet();
                        this.playerWhoStartHand = this.playerWhoStartSet;
                        // The order matters: a new stack and empty hands first, then shuffle, cut
                        // and deal.
                        this.RecreateMatchStructures();
                        //Faccio partire il gioco
                        this.Shuffle(this.NordPlayer.PlayerId);
                        this.CutCardStack(this.EstPlayer.PlayerId);
                        this.DistributesCards(this.NordPlayer.PlayerId, NUMBER_OF_CARDS);
                        
                        //Invio le carte agli utenti
						IMessage command = this.messageFactory.CreateCommandMessageDistributeCards(this.NordPlayer.PlayerId);
                        if (this.NordPlayer != null)
						{
							IMessage response = this.messageFactory.CreateResponseMessageTressetteDistributeCards(command, this.NordPlayer.PlayerId, this.NordPlayer.TressettePlayingCardSet);
                            this.NordPlayer.SendMessage(response);
						}
                        if (this.EstPlayer != null)
						{
							IMessage response = this.messageFactory.CreateResponseMessageTressetteDistributeCards(command, this.EstPlayer.PlayerId, this.EstPlayer.TressettePlayingCardSet);
                            this.EstPlayer.SendMessage(response);
						}
                        if (this.SudPlayer != null)
						{
							IMessage response = this.messageFactory.CreateResponseMessageTressetteDistributeCards(command, this.SudPlayer.PlayerId, this.SudPlayer.TressettePlayingCardSet);
                            this.SudPlayer.SendMessage(response);
						}
                        if (this.OvestPlayer != null)
						{
							IMessage response = this.messageFactory.CreateResponseMessageTressetteDistributeCards(command, this.OvestPlayer.PlayerId, this.OvestPlayer.TressettePlayingCardSet);
                            this.OvestPlayer.SendMessage(response);
						}
					}
					else
					{
						//Invio messaggio ai giocatori di mano iniziata
						message = this.messageFactory.CreateEventMessageSetStarted(this.CurrentSet);
						this.session.SendMessageToAll(message);
						SetEventArgs se = new SetEventArgs(this.MatchId, this.MatchName, this.MatchSetType, this.currentSet);
						this.OnSetStarted(se);

						this.currentSetStarted = true;
						this.SetNextPlayerWhoStartSet();
                        this.playerWhoStartHand = this.playerWhoStartSet;
                        this.RecreateMatchStructures();
						//Faccio partire il gioco
                        this.Shuffle(this.NordPlayer.PlayerId);
                        this.CutCardStack(this.EstPlayer.PlayerId);
						// Later sets also clear any leftover trick state before dealing.
						this.playerDiscardedCards.Clear();
						this.discardCardSet.Clear();
                        this.DistributesCards(this.NordPlayer.PlayerId, NUMBER_OF_CARDS);
                        
                        //Invio le carte agli utenti
						IMessage command = this.messageFactory.CreateCommandMessageDistributeCards(this.NordPlayer.PlayerId);
                        if (this.NordPlayer != null)
						{
							IMessage response = this.messageFactory.CreateResponseMessageTressetteDistributeCards(command, this.NordPlayer.PlayerId, this.NordPlayer.TressettePlayingCardSet);
                            this.NordPlayer.SendMessage(response);
						}
                        if (this.EstPlayer != null)
						{
							IMessage response = this.messageFactory.CreateResponseMessageTressetteDistributeCards(command, this.EstPlayer.PlayerId, this.EstPlayer.TressettePlayingCardSet);
                            this.EstPlayer.SendMessage(response);
						}
                        if (this.SudPlayer != null)
						{
							IMessage response = this.messageFactory.CreateResponseMessageTressetteDistributeCards(command, this.SudPlayer.PlayerId, this.SudPlayer.TressettePlayingCardSet);
                            this.SudPlayer.SendMessage(response);
						}
                        if (this.OvestPlayer != null)
						{
							IMessage response = this.messageFactory.CreateResponseMessageTressetteDistributeCards(command, this.OvestPlayer.PlayerId, this.OvestPlayer.TressettePlayingCardSet);
                            this.OvestPlayer.SendMessage(response);
						}
					}
                    // The fresh deal is recorded as a step.
                    this.UpdateMatchSteps();
				}
			}
		}

		private bool AllPlayersReadyToPlay()
		{
			// False for unspecified and three-player types. Otherwise every required seat must be
			// occupied and its player ready.
			bool ret = false;
			if (this.MatchType != MatchType.NotSpecified)
			{
				if (this.MatchType == MatchType.TwoPlayer)
				{
					if (this.IsPositionOccupied(OnTablePosition.Nord) && 
						this.IsPositionOccupied(OnTablePosition.Est) && 
						this.NordPlayer.IsReadyToPlay && 
						this.EstPlayer.IsReadyToPlay)
					{
						ret = true;
					}
				}
				else if (this.MatchType == MatchType.FourPlayer)
				{
					if (this.IsPositionOccupied(OnTablePosition.Nord) && 
						this.IsPositionOccupied(OnTablePosition.Est) && 
						this.IsPositionOccupied(OnTablePosition.Sud) && 
						this.IsPositionOccupied(OnTablePosition.Ovest) && 
						this.NordPlayer.IsReadyToPlay && 
						this.EstPlayer.IsReadyToPlay && 
						this.SudPlayer.IsReadyToPlay && 
						this.OvestPlayer.IsReadyToPlay)
					{
						ret = true;
					}
				}
			}
			return ret;
		}

		private ServerPlayer GetRandomFirst(int NUMPLAYERS)
		{
			// Random.Next(total) returns 0 to total-1, so rnd ranges from 1 to total. With 2 the
			// result is Nord or Est; with 4 any seat. A new Random is created on each call.
			int total = 0;
			if (NUMPLAYERS == 2)
			{
				total = 2;
			}
			else
			{
				total = 4;
			}
			int rnd = 0;
            Random rndClass = new Random();
			rnd = rndClass.Next(total) + 1;
			switch (rnd)
			{
				case 1:
					return NordPlayer;
				case 2:
					return EstPlayer;
				case 3:
					return OvestPlayer;
				default:
					return SudPlayer;
			}
		}

		private void SetNextPlayerWhoStartSet()
		{
			// Four-player rotation is Nord → Ovest → Sud → Est → Nord, the same order as
			// GetNextPlayerInTurn. Two-player games alternate Nord and Est.
			if (this.MatchType == MatchType.FourPlayer)
			{
				if (this.playerWhoStartSet == null)
				{
					this.playerWhoStartSet = this.GetRandomFirst(4);
				}
				else
				{
					switch (this.playerWhoStartSet.TablePosition)
					{
						case OnTablePosition.Nord:
							this.playerWhoStartSet = this.OvestPlayer;
							break;
						case OnTablePosition.Ovest:
							this.playerWhoStartSet = this.SudPlayer;
							break;
						case OnTablePosition.Sud:
							this.playerWhoStartSet = this.EstPlayer;
							break;
						case OnTablePosition.Est:
							this.playerWhoStartSet = this.NordPlayer;
							break;
						default:
							this.playerWhoStartSet = this.EstPlayer;
							break;
					}
				}
			}
			else if (this.MatchType == MatchType.TwoPlayer)
			{
				if (this.playerWhoStartSet == null)
				{
					this.playerWhoStartSet = this.GetRandomFirst(2);
				}
				else
				{
					switch (this.playerWhoStartSet.TablePosition)
					{
						case OnTablePosition.Nord:
							this.playerWhoStartSet = this.EstPlayer;
							break;
						case OnTablePosition.Est:
							this.playerWhoStartSet = this.NordPlayer;
							break;
						default:
							this.playerWhoStartSet = this.EstPlayer;
							break;
					}
				}
            }
            // The chosen starter is given the turn at once; for other match types the existing
            // starter, possibly null, is used.
            this.SetPlayerInTurn(this.playerWhoStartSet);
		}

        private ServerPlayer GetNextPlayerInTurn(ServerPlayer player)
        {
            // Sets sideInTurn to the next seat as a side effect. Returns null for match types
            // other than two- and four-player.
            ServerPlayer nextPlayer = null;
            if (this.MatchType == MatchType.FourPlayer)
            {
                switch (player.TablePosition)
                {
                    case OnTablePosition.Nord:
                        this.sideInTurn = OnTablePosition.Ovest;
                        nextPlayer = this.OvestPlayer;
                        break;
                    case OnTablePosition.Ovest:
                        this.sideInTurn = OnTablePosition.Sud;
                        nextPlayer = this.SudPlayer;
                        break;
                    case OnTablePosition.Sud:
                        this.sideInTurn = OnTablePosition.Est;
                        nextPlayer = this.EstPlayer;
                        break;
                    case OnTablePosition.Est:
                        this.sideInTurn = OnTablePosition.Nord;
                        nextPlayer = this.NordPlayer;
                        break;
                    default:
                        this.sideInTurn = OnTablePosition.Est;
                        nextPlayer = this.EstPlayer;
						break;
                }
            }
            else if (this.MatchType == MatchType.TwoPlayer)
            {
                switch (player.TablePosition)
                {
                    case OnTablePosition.Nord:
                        this.sideInTurn = OnTablePosition.Est;
                        nextPlayer = this.EstPlayer;
                        break;
                    case OnTablePosition.Est:
                        this.sideInTurn = OnTablePosition.Nord;
                        nextPlayer = this.NordPlayer;
                        break;
                    default:
                        this.sideInTurn = OnTablePosition.Est;
                        nextPlayer = this.EstPlayer;
						break;
                }
            }
            return nextPlayer;
        }

        private void SetPlayerInTurn(ServerPlayer player)
        {
            // Updates the live player, the seat's shadow status and sideInTurn, then broadcasts
            // the turn message.
            player.ChangeMatchStatus(PlayerMatchStatus.IsPlayingInTurn);
            this.leavedUsersMatchStatus[(int)player.TablePosition] = PlayerMatchStatus.IsPlayingInTurn;
            this.sideInTurn = player.TablePosition;
            IMessage message = this.messageFactory.CreateEventMessageTurnFor(player.PlayerId);
            this.session.SendMessageToAll(message);
            PlayerEventArgs pe = new PlayerEventArgs(player.PlayerId, player.Username);
            this.OnPlayerTurnedFor(pe);
        }

		/// <summary>Change the status of the player.</summary>
		/// <param name="playerId">Player.</param>
		/// <param name="status">New status.</param>
		public override void ChangeStatus(Guid playerId, PlayerPersonalStatus status)
		{
			// Applies the status to the directory player and broadcasts it; the id is not checked
			// against the match's members.
			IPlayer player = this.GetPlayerById(playerId);
			player.ChangeStatus(status);
            IMessage message = this.messageFactory.CreateEventMessagePlayerChangedStatus(player.PlayerId, System.Convert.ToInt32(status));
            this.session.SendMessageToAll(message);
            PlayerEventArgs pe = new PlayerEventArgs(player);
            this.OnPlayerChangedStatus(pe);
		}

		public override void ObserveMatch(Guid playerId)
		{
			// Status and position are changed even when observers are not allowed; the observer
			// count and broadcast happen only when they are.
			ServerPlayer player = (ServerPlayer)this.GetPlayerById(playerId);
			player.ChangeMatchStatus(PlayerMatchStatus.IsObserving);
			player.TablePosition = OnTablePosition.None;
			if (this.AllowObservers)
			{
				this.numOfObservers++;
				IMessage message = this.messageFactory.CreateEventMessagePlayerObservingMatch(player.PlayerId);
                this.session.SendMessageToAll(message);
				PlayerEventArgs pe = new PlayerEventArgs(player);
				this.OnPlayerObservingMatch(pe);
			}
		}
		
		public override void SetPlayerPosition(Guid playerId, OnTablePosition position)
		{
            // A simpler seat request: it applies the blacklist check but not the abandon
            // reservation or the ban directory, and falls back to observing.
            ServerPlayer player = (ServerPlayer)GetPlayerById(playerId);
            if (!this.CanTakePositionInMatch(player))
            {
                return;
            }
            if (!this.IsPositionOccupied(position) && this.MatchStatus != MatchStatus.Completed)
            {
                player.SetPosition(position);
                player.ChangeMatchStatus(PlayerMatchStatus.HasSetPosition);
                this.SetPlayerInMatch(player, position);
                this.numOfPlayers++;
                IMessage message = this.messageFactory.CreateEventMessagePlayerPositionSet(player.PlayerId, System.Convert.ToInt32(position));
                this.session.SendMessageToAll(message);
                IMessage message1 = this.messageFactory.CreateEventMessagePlayerPositionSet(player.PlayerId, System.Convert.ToInt32(position), this.MatchId, false);
                message1.ContainerId = this.ParentMatchChannel.MatchChannelId;
                this.ParentMatchChannel.SendMessageToAll(message1);
                PlayerEventArgs pe = new PlayerEventArgs(player);
                this.OnPlayerSetPosition(pe);
            }
            else
            {
                this.ObserveMatch(playerId);
            }
		}

        private bool CanTakePositionInMatch(ServerPlayer player)
        {
            // Tournament matches always pass. Otherwise each seated player who is still a member
            // is checked against the blacklist for this channel, and any refusal blocks the seat.
            bool returnBool = true;
            bool c1 = true;
            bool c2 = true;
            bool c3 = true;
            bool c4 = true;
            string username = player.Username;

            try
            {
                // The name is lower-cased first so the prefix is removed whatever its casing. For
                // example, "Il tavolo di xyz" gives "xyz", which is compared with each seated
                // username.
                string utenteDestro = this.MatchName.ToLower().Replace("il tavolo di ", "").Trim();

                if (this.TorneoID > 0)
                {
                    return true;
                }

                if (this.nordPlayer != null && this.players.Contains(this.nordPlayer.PlayerId))
                {
                    c3 = MatchBlackList.CanTakePosition(username, this.nordPlayer.Username, this.parentMatchChannel.MatchChannelName);
                    if (this.nordPlayer.Username.ToLower() == utenteDestro)
                    {
                        // When the seated player is the table owner, the owner's personal
                        // blacklist result replaces the running result.
                        returnBool = MatchBlackList.CheckUserBlackList(username, utenteDestro);
                    }
                }

                if (this.estPlayer != null && this.players.Contains(this.estPlayer.PlayerId))
                {
                    c4 = MatchBlackList.CanTakePosition(username, this.estPlayer.Username, this.parentMatchChannel.MatchChannelName);
                    if (this.estPlayer.Username.ToLower() == utenteDestro)
                    {
                        returnBool = MatchBlackList.CheckUserBlackList(username, utenteDestro);
                    }
                }

                if (this.sudPlayer != null && this.players.Contains(this.sudPlayer.PlayerId))
                {
                    c1 = MatchBlackList.CanTakePosition(username, this.sudPlayer.Username, this.parentMatchChannel.MatchChannelName);
                    if (this.sudPlayer.Username.ToLower() == utenteDestro)
                    {
                        returnBool = MatchBlackList.CheckUserBlackList(username, utenteDestro);
                    }
                }

                if (this.ovestPlayer != null && this.players.Contains(this.ovestPlayer.PlayerId))
                {
                    c2 = MatchBlackList.CanTakePosition(username, this.ovestPlayer.Username, this.parentMatchChannel.MatchChannelName);
                    if (this.ovestPlayer.Username.ToLower() == utenteDestro)
                    {
                        returnBool = MatchBlackList.CheckUserBlackList(username, utenteDestro);
                    }
                }
            }
            catch
            {

            }

            // Any exception above is swallowed, and the checks completed before it still count.
            if (!c1 || !c2 || !c3 || !c4)
            {
                returnBool = false;
            }
            return returnBool;
        }

        public void SetPlayerPosition(Guid playerId, OnTablePosition position, out MatchSetPositionResult result)
        {
			// Full seat request used by the TRESSETTE_SET_MATCH_POSITION command. The result is
			// Blacked, Banned, Libero, or Occupato when the player is sent to observe.
			result = MatchSetPositionResult.Occupato;
            ServerPlayer player = (ServerPlayer)GetPlayerById(playerId);

            bool allowToPutPosition = false;
            this.logger.Warn("PLAYER TRY TO KEEP POSITION : " + player.Username + " WHILE ALLOWOTHERPLAYERS=" + this.allowOtherPlayers);


			// GESTIONE DEI GIOCATORI CHE ABBANDONANO: SE CI SONO GIA' GIOCATORI IN ATTESA DI UN SUBENTRO, I GIOCATORI NON POSSONO PIU' ENTRARE

            if (!this.allowOtherPlayers)
            {
                // While the table is reserved, only an abandoned user may sit, and only in the
                // seat they left. Once the last one returns, the timer and poll are cleared.
                string k1 = player.Username.ToLower();
                if (this.abandonedPlayers.ContainsKey(k1))
                {
                    allowToPutPosition = ((OnTablePosition)this.abandonedPlayers[k1]) == position;
                }

                if (allowToPutPosition)
                {
                    this.logger.Warn("PLAYER ALLOWED TO KEEP POSITION : " + player.Username);
                    this.abandonedPlayers.Remove(k1);
                    if (player.Role == UserRole.Guest)
                    {
                        PlayerDataGateway.RemoveGuestAbbandon(player.Username);
                    }
                    if (this.abandonedPlayers.Count <= 0)
                    {
                        this.abandonTimer.Enabled = false;
                        this.abandonTimer.Stop();
                        this.currentPoll = null;
                    }
                }
                else
                {
                    this.logger.Warn("PLAYER NOT ALLOWED TO KEEP POSITION : " + player.Username);
                }
            }
            else
            {
                allowToPutPosition = true;
            }
            // The reservation is released before this check, so a returning player who is now
            // blacklisted loses it anyway. A blacklisted player is removed from the session and
            // the members list, and every seated player is told.
            if (!this.CanTakePositionInMatch(player))
            {
                result = MatchSetPositionResult.Blacked;
                this.session.RemoveUser(player.PlayerId);
                this.numOfUsers--;
                Monitor.Enter(this.players);
                this.players.Remove(player.PlayerId);
                Monitor.Exit(this.players);
                IMessage msg = new Message(MessageTypes.Event, PLAYER_FOREVER_BAN_CODE);
                StringBuilder sb = new StringBuilder();
                sb.AppendFormat("{0}", player.Username);
                msg.Body = sb.ToString();
                this.SendMessageToPlayers(msg);
            }
            else if (BannedPlayersDirectory.IsBanned(player.Username) && !this.substitutedPlayers.ContainsKey(player.Username.ToLower()))
            {
                result = MatchSetPositionResult.Banned;
                this.session.RemoveUser(player.PlayerId);
                this.numOfUsers--;
                Monitor.Enter(this.players);
                this.players.Remove(player.PlayerId);
                Monitor.Exit(this.players);
                IMessage msg = new Message(MessageTypes.Event, SUBSTITUTION_BAN_CODE);
                StringBuilder sb = new StringBuilder();
                sb.AppendFormat("{0}", player.Username);
                msg.Body = sb.ToString();
                this.SendMessageToPlayers(msg);
            }
            else
            {
				// Taking a seat as a substituted banned user lifts the ban and drops the
				// substitution record.
				if (BannedPlayersDirectory.IsBanned(player.Username))
				{
                    BannedPlayersDirectory.RemovePlayer(player.Username);
                    this.substitutedPlayers.Remove(player.Username.ToLower());
				}
				object l = new object();
				lock (l)
				{
					this.logger.Warn("PLAYER CHECK POSITION FREE : " + !this.IsPositionOccupied(position) + " - " + player.Username);
					this.logger.Warn("PLAYER CAN TAKE POSITION : " + allowToPutPosition + " - " + player.Username);
					this.logger.Warn("PLAYER MATCH STATUS POSITION : " + MatchStatus + " - " + player.Username);
					// A seat is given only if it is empty, the match is not completed and the
					// reservation allows it; otherwise the player becomes an observer.
					if (!this.IsPositionOccupied(position) && 
						this.MatchStatus != MatchStatus.Completed && 
						allowToPutPosition != false)
					{
						this.logger.Warn("PLAYER HAS SET POSITION : " + player.Username);
						
						player.SetPosition(position);
						player.ChangeMatchStatus(PlayerMatchStatus.HasSetPosition);
						this.logger.Warn("PLAYER STATUS : " + player.PlayerMatchStatus.ToString() + "  " + player.Username);
						this.SetPlayerInMatch(player, position);
						this.numOfPlayers++;
						IMessage message = this.messageFactory.CreateEventMessagePlayerPositionSet(player.PlayerId, System.Convert.ToInt32(position));
						this.session.SendMessageToAll(message);
						IMessage message1 = this.messageFactory.CreateEventMessagePlayerPositionSet(player.PlayerId, System.Convert.ToInt32(position), this.MatchId, false);
						message1.ContainerId = this.ParentMatchChannel.MatchChannelId;
						this.ParentMatchChannel.SendMessageToAll(message1);
						PlayerEventArgs pe = new PlayerEventArgs(player);
						this.OnPlayerSetPosition(pe);
						result = MatchSetPositionResult.Libero;
					}
					else
					{
						this.logger.Warn("PLAYER NOT HAS SET POSITION : " + player.Username);
						this.ObserveMatch(playerId);
					}
				}
            }
        }

        #region Match Private Methods
                
        public void SetMatchSetType(MatchSetType matchSetType)
        {
            // Maps the set type to a set count, for example TreSet to 3. Any other type gets 0;
            // To31 and To41 end on score, so the count is not used for them.
            this.MatchSetType = matchSetType;
            switch (this.MatchSetType)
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

        private void SetPlayerInMatch(IPlayer player, OnTablePosition position)
		{
			// The newcomer takes over the seat's shadow flags and status, so a substitute
			// continues exactly where the previous occupant stopped.
			this.leavedUsers[(int)position] = false;
            this.leavedUsernames[(int)position] = player.Username;
			switch (position)
			{
				case OnTablePosition.Nord:
					NordPlayer = (ServerPlayer)player;
                    this.NordPlayer.SetPosition(position);
					NordPlayer.CanDiscard = this.leavedUsersCanDiscardStatus[(int)position];
					NordPlayer.HasPozzetto = this.leavedUsersPozzettoTakenStatus[(int)position];
					NordPlayer.ChangeMatchStatus(this.leavedUsersMatchStatus[(int)position]);
					break;
				case OnTablePosition.Ovest:
					OvestPlayer = (ServerPlayer)player;
                    this.OvestPlayer.SetPosition(position);
					OvestPlayer.CanDiscard = this.leavedUsersCanDiscardStatus[(int)position];
					OvestPlayer.HasPozzetto = this.leavedUsersPozzettoTakenStatus[(int)position];
					OvestPlayer.ChangeMatchStatus(this.leavedUsersMatchStatus[(int)position]);
					break;
				case OnTablePosition.Sud:
					SudPlayer = (ServerPlayer)player;
                    this.SudPlayer.SetPosition(position);
					SudPlayer.CanDiscard = this.leavedUsersCanDiscardStatus[(int)position];
					SudPlayer.HasPozzetto = this.leavedUsersPozzettoTakenStatus[(int)position];
					SudPlayer.ChangeMatchStatus(this.leavedUsersMatchStatus[(int)position]);
					break;
				case OnTablePosition.Est:
					EstPlayer = (ServerPlayer)player;
                    this.EstPlayer.SetPosition(position);
					EstPlayer.CanDiscard = this.leavedUsersCanDiscardStatus[(int)position];
					EstPlayer.HasPozzetto = this.leavedUsersPozzettoTakenStatus[(int)position];
					EstPlayer.ChangeMatchStatus(this.leavedUsersMatchStatus[(int)position]);
					break;
			}
            // A full table stops the abandon timer and drops the abandon poll.
            if (this.NumberOfPlayers == (int)this.MatchType)
            {
                this.abandonTimer.Enabled = false;
                this.abandonTimer.Stop();
                this.currentPoll = null;
            }
        }

        private void ComputeCardsOnTableScore()
        {
            // Recomputes each side's CardsOnTableScore from scratch from its won set.
            this.nordSudScoreTable.CardsOnTableScore = 0;
            this.nordSudScoreTable.CardsOnTableScore += this.nsCardSetOnTable.GetScore();
            
            this.estOvestScoreTable.CardsOnTableScore = 0;
            this.estOvestScoreTable.CardsOnTableScore += this.eoCardSetOnTable.GetScore();
        }


        private void ComputeFinalScore(OnTablePosition closingPlayer)
        {
            ComputeFinalScore(closingPlayer, true);
        }

        private void ComputeFinalScore(OnTablePosition closingPlayer, bool assignClosureBonus)
        {
            ComputeCardsOnTableScore();
            // The closing side gets the closure bonus only when it is allowed and the two won sets
            // together score under 11.
            if (assignClosureBonus && this.nsCardSetOnTable.Score + this.eoCardSetOnTable.Score < 11)
            {
                if (closingPlayer == OnTablePosition.Nord || closingPlayer == OnTablePosition.Sud)
                {
                    this.nordSudScoreTable.SetClosureBonus();
                }
                else
                {
                    this.estOvestScoreTable.SetClosureBonus();
                }
            }
            this.nordSudScoreTable.UpdateGrandTotal();
            this.estOvestScoreTable.UpdateGrandTotal();
            int vpRiusciti = 0;
            int ds=0;
            this.nordSudScoreTable.VictorPoint = 0;
            this.estOvestScoreTable.VictorPoint = 0;
            // Tournament matches turn the difference into VictorPoint: the leader gets the
            // looked-up value v and the other side 20 - v, with ties going to Est/Ovest. For
            // example, 40 to 25 gives ds 15. Results are then written for every scored set.
            if (this.TorneoID > 0)
            {
                ds = Math.Abs(this.nordSudScoreTable.GrandTotal - this.estOvestScoreTable.GrandTotal);
                vpRiusciti = FenbeBex.Sfida.GetVPByTorneoID(this.TorneoID, ds);
                if (this.nordSudScoreTable.GrandTotal > this.estOvestScoreTable.GrandTotal)
                {
                    this.nordSudScoreTable.VictorPoint = vpRiusciti;
                    this.estOvestScoreTable.VictorPoint = 20 - vpRiusciti;
                }
                else
                {
                    this.estOvestScoreTable.VictorPoint = vpRiusciti;
                    this.nordSudScoreTable.VictorPoint = 20 - vpRiusciti;
                }
                UpdatePunteggioSfida();
            }
        }

        private bool IsPositionOccupied(OnTablePosition position)
        {
            // A seat is occupied exactly when its leavedUsers slot is false.
            bool occupied = !this.leavedUsers[(int)position];
            return occupied;
        }

        private SortedList<int, string> CreateAllowedResponsesForAbandon()
        {
            // Abandon poll answers 0, 1 and 3; the switch in ProcessDocumentMessage acts on these
            // codes.
            SortedList<int, string> allowedResponses = new SortedList<int, string>();
            allowedResponses.Add(0, "Attendi il giocatore");
            allowedResponses.Add(1, "Consenti subentro");
            allowedResponses.Add(3, "Chiudi la partita");
            return allowedResponses;
        }

        private SortedList<int, string> CreateAllowedResponsesForNoReasonAbandon()
        {
            // Like the abandon poll but without the wait option (code 0).
            SortedList<int, string> allowedResponses = new SortedList<int, string>();
            allowedResponses.Add(1, "Consenti subentro");
            allowedResponses.Add(3, "Chiudi la partita");
            return allowedResponses;
        }

        private SortedList<int, string> CreateAllowedResponsesForWaitAnother()
        {
            // Codes 2 and 3, sent once status is no longer 0.
            SortedList<int, string> allowedResponses = new SortedList<int, string>();
            allowedResponses.Add(2, "Attendi un subentro");
            allowedResponses.Add(3, "Chiudi la partita");
            return allowedResponses;
        }

        private SortedList<int, string> CreateAllowedResponsesForAbandonRequest()
        {
            // Codes 4 and 5, routed to the abandon request poll.
            SortedList<int, string> allowedResponses = new SortedList<int, string>();
            allowedResponses.Add(4, "Consenti abbandono");
            allowedResponses.Add(5, "Rifiuta abbandono");
            return allowedResponses;
        }

        private SortedList<int, string> CreateAllowedResponsesForTechnicalAbandonRequest()
        {
            // Codes 8 and 9, routed to the technical abandon poll.
            SortedList<int, string> allowedResponses = new SortedList<int, string>();
            allowedResponses.Add(8, "Consenti abbandono tecnico");
            allowedResponses.Add(9, "Rifiuta abbandono tecnico");
            return allowedResponses;
        }

        private SortedList<int, string> CreateAllowedResponsesForSuspensionRequest()
        {
            // Codes 6 and 7, routed to the suspension poll.
            SortedList<int, string> allowedResponses = new SortedList<int, string>();
            allowedResponses.Add(6, "Consenti sospensione");
            allowedResponses.Add(7, "Rifiuta sospensione");
            return allowedResponses;
        }

        public override bool HasStarted()
        {
            return this.matchStatus == MatchStatus.Started;
        }

        public override bool IsAborted()
        {
            return this.matchStatus == MatchStatus.Aborted;
        }

        public override bool IsCompleted()
        {
            return this.matchStatus == MatchStatus.Completed;
        }

        public override bool IsSuspended()
        {
            return this.matchStatus == MatchStatus.Suspended;
        }

        private void UpdateMatchSteps()
        {
            // Each step is a full compressed snapshot of the serialized state, not a difference
            // from the previous one.
            string tmp = this.Serialize();
            this.MatchSteps.Add(ZipLib.GetCompressedString(tmp));
        }

        public override void SaveMatchModel()
        {
            try
            {
                // Only running matches are saved. Usernames come from shadow slots 1 to
                // (int)MatchType, so slot 0 is never stored.
                if (this.MatchStatus != MatchStatus.Created && this.MatchStatus != MatchStatus.WaitForStart && this.MatchStatus != MatchStatus.Completed)
                {
                    int numberOfPlayers = (int)this.MatchType;
                    string[] usernames = new string[numberOfPlayers];
                    MatchDataGateway matchGateway = new MatchDataGateway();
                    for (int i = 0; i < usernames.Length; i++)
                    {
                        usernames[i] = this.leavedUsernames[i+1];
                    }
                    string matchData = this.Serialize();
                    if (this.matchID == 0)
                    {
                        // The first save creates the row and keeps its id; later saves update that
                        // row.
                        this.matchID = matchGateway.CreateMatch(usernames, matchData, DateTime.Now, this.MatchStatus, this.MatchType, this.MatchSetType, this.MatchName);
                    }
                    else
                    {
                        matchGateway.UpdateMatch(this.matchID, usernames, matchData, DateTime.Now, this.MatchStatus);
                    }
                }
            }
            catch (Exception e)
            {
                // Failures are logged and not rethrown, so callers cannot tell whether the save
                // succeeded.
                this.logger.Error(e);
            }
        }

        public override void RetrieveMatchModel()
        {
            try
            {
                MatchDataGateway matchGateway = new MatchDataGateway();
                string retrivedMatchData = string.Empty;
                // Without a match id an empty string is parsed, nothing matches and the state
                // stays as constructed.
                if (this.matchID != 0)
                {
                    retrivedMatchData = matchGateway.GetMatchModel(this.matchID);
                }
                this.Deserialize(retrivedMatchData);
            }
            catch (Exception e)
            {
                this.logger.Error(e);
            }
        }
        #endregion

        /// <summary>Get a player by identifier.</summary>
        /// <param name="playerId">Player identifier.</param>
        /// <returns>A player object.</returns>
		public override IPlayer GetPlayerById(Guid playerId)
		{
			// Resolves any id in the global player directory, whether or not that player belongs
			// to this match.
			return PlayersDirectory.GetPlayerById(playerId);
		}

        /// <summary>Get the player id of a player.</summary>
        /// <param name="username">Username.</param>
        /// <returns>Player identifier.</returns>
		public override Guid GetPlayerId(string username)
		{
			return PlayersDirectory.GetPlayerId(username);
		}

		public override PlayersCollection GetPlayers()
		{
			// Resolves every member id, observers included.
			return PlayersDirectory.GetPlayers(this.players); ;
		}

		public override bool IsPlayerInMatch(Guid playerId)
		{
			return this.players.Contains(playerId);
		}

		public override void SendChatMessage(string message)
		{
			Message m = new Message(MessageTypes.Document, DocumentMessageCodes.NORMAL_CHAT_MESSAGE_RECEIVE);
			m.Body = message;
			this.session.SendMessageToAll(m);
		}

        public bool IsSubstitutedPosition(OnTablePosition position)
        {
            return this.substitutedPositions.Contains(position);
        }

        public bool IsTechnicalAbandonedPlayer(string username)
        {
            // Case-insensitive, because the list stores lower-cased usernames.
            return this.technicalAbandonPlayers.Contains(username.ToLower());
        }

        private void SendMessageToPlayers(IMessage message)
        {
            this.SendMessageToPlayers(message, Guid.Empty);
        }

        /// <summary>
        /// Sends a separate clone to each seated player with a non-null seat field, setting sender
        /// to empty, destination to that player and container to the match. The player whose id
        /// equals playerIdToExclude is skipped.
        /// </summary>
        private void SendMessageToPlayers(IMessage message, Guid playerIdToExclude)
        {
            if (this.IsPositionOccupied(OnTablePosition.Nord) && this.NordPlayer != null && this.NordPlayer.PlayerId != playerIdToExclude)
            {
                IMessage m1 = message.Clone();
                m1.SenderId = Guid.Empty;
                m1.DestinationId = this.NordPlayer.PlayerId;
                m1.ContainerId = this.MatchId;
                this.session.SendMessage(m1);
            }
            if (this.IsPositionOccupied(OnTablePosition.Est) && this.EstPlayer != null && this.EstPlayer.PlayerId != playerIdToExclude)
            {
                IMessage m2 = message.Clone();
                m2.SenderId = Guid.Empty;
                m2.DestinationId = this.EstPlayer.PlayerId;
                m2.ContainerId = this.MatchId;
                this.session.SendMessage(m2);
            }
            if (this.IsPositionOccupied(OnTablePosition.Ovest) && this.OvestPlayer != null && this.OvestPlayer.PlayerId != playerIdToExclude)
            {
                IMessage m3 = message.Clone();
                m3.SenderId = Guid.Empty;
                m3.DestinationId = this.OvestPlayer.PlayerId;
                m3.ContainerId = this.MatchId;
                this.session.SendMessage(m3);
            }
            if (this.IsPositionOccupied(OnTablePosition.Sud) && this.SudPlayer != null && this.SudPlayer.PlayerId != playerIdToExclude)
            {
                IMessage m4 = message.Clone();
                m4.SenderId = Guid.Empty;
                m4.DestinationId = this.SudPlayer.PlayerId;
                m4.ContainerId = this.MatchId;
                this.session.SendMessage(m4);
            }
        }

        private int GetPoints(int NOS, double diffScore)
        {
            // Base points by set count: 0 for 1 or 2 sets, 5 for 3, 8 otherwise. A single-set
            // match adds diff/200, others diff/100, rounded with Math.Round's default to-even
            // rule. For example, 3 sets and diff 150 give 1.5, rounded to 2, plus 5, which is 7.
            int points = 0;

            switch (NOS)
            {
                case 1:
                    points = 0;
                    break;
                case 2:
                    points = 0;
                    break;
                case 3:
                    points = 5;
                    break;
                default:
                    points = 8;
                    break;
            }
            double ifRow = 0.0;
            if (NOS == 1)
            {
                ifRow = ((double)diffScore) / 200;
            }
            else
            {
                ifRow = ((double)diffScore) / 100;
            }
            int ifResult = Convert.ToInt32(Math.Round(ifRow)) + points;

            return ifResult;
        }

        private int ComputePenaltyForAbandon(OnTablePosition position)
        {
            return this.ComputePenaltyForAbandon(position, false);
        }

        private int ComputePenaltyForAbandon(OnTablePosition position, bool scoresAlreadyComputed)
        {
            // Scores a penalty for a player on the trailing side without changing the real grand
            // totals; only the CardsOnTableScore on the live tables is recomputed. A side that is
            // level or ahead gets 0.
            TressetteScoreTable nordSud = null;
            TressetteScoreTable estOvest = null;
            int score = 0;
            if (!scoresAlreadyComputed)
            {
                this.ComputeCardsOnTableScore();
                // Clono le variabili di punteggio
                nordSud = (TressetteScoreTable)this.nordSudScoreTable.Clone();
                estOvest = (TressetteScoreTable)this.estOvestScoreTable.Clone();

                nordSud.UpdateGrandTotal();
                estOvest.UpdateGrandTotal();
            }
            else
            {
                nordSud = (TressetteScoreTable)this.nordSudScoreTable.Clone();
                estOvest = (TressetteScoreTable)this.estOvestScoreTable.Clone();
            }
            
            double diffScore = 0.0;
            if (position == OnTablePosition.Nord || position == OnTablePosition.Sud)
            {
                diffScore = estOvest.GrandTotal - nordSud.GrandTotal;
                if (diffScore > 0)
                {
                    // The points are doubled. For example, a Nord/Sud player trailing 100 to 300
                    // with 3 sets gets diff 200, 2 + 5 = 7, so 14.
                    score = GetPoints(this.numberOfSets, diffScore) * 2;
                }
            }
            else if (position == OnTablePosition.Est || position == OnTablePosition.Ovest)
            {
                diffScore = nordSud.GrandTotal - estOvest.GrandTotal;
                if (diffScore > 0)
                {
                    score = GetPoints(this.numberOfSets, diffScore) * 2;
                }
            }
            return score;
        }

        private string Serialize()
        {
            // Writes the match attributes, both score tables, the stack, the trick, any pozzetti,
            // both won sets and a player element for each seat with a known username. Deserialize
            // reads the same tag names back with regexes, so the two must change together.
            StringBuilder sb = new StringBuilder();
            sb.AppendFormat("<match name=\"{0}\" type=\"{1}\" setType=\"{2}\" status=\"{3}\" allowObservers=\"{4}\" sideInTurn=\"{5}\" currentSet=\"{6}\" currentSetStarted=\"{7}\" nordSudPozzettoTaken=\"{8}\" estOvestPozzettoTaken=\"{9}\">", 
				this.MatchName, 
				(int)this.MatchType, 
                (int)this.MatchSetType, 
				(int)this.MatchStatus, 
				this.AllowObservers, 
				(int)this.sideInTurn, 
				this.CurrentSet, 
				this.CurrentSetStarted, 
                this.NordSudPozzettoTaken,
                this.EstOvestPozzettoTaken);

            sb.Append("<nordSudScoreTable>");
            sb.Append(this.nordSudScoreTable.Serialize());
            sb.Append("</nordSudScoreTable>");

            sb.Append("<estOvestScoreTable>");
            sb.Append(this.estOvestScoreTable.Serialize());
            sb.Append("</estOvestScoreTable>");
			
			sb.Append("<playingCardStack>");
			sb.Append(this.playingCardStack.Serialize());
			sb.Append("</playingCardStack>");

			sb.Append("<discardCardSet>");
			sb.Append(this.discardCardSet.Serialize());
			sb.Append("</discardCardSet>");
			if (this.topPozzetto != null)
			{
				sb.Append("<topPozzetto>");
				sb.Append(this.topPozzetto.Serialize());
				sb.Append("</topPozzetto>");
			}
			if (this.bottomPozzetto != null)
			{
				sb.Append("<bottomPozzetto>");
				sb.Append(this.bottomPozzetto.Serialize());
				sb.Append("</bottomPozzetto>");
			}

			sb.Append("<nordSudCardSetOnTable>");
			sb.Append(this.nsCardSetOnTable.Serialize());
			sb.Append("</nordSudCardSetOnTable>");

			sb.Append("<estOvestCardSetOnTable>");
			sb.Append(this.eoCardSetOnTable.Serialize());
			sb.Append("</estOvestCardSetOnTable>");

			sb.Append("<players>");
            // Player data comes from the shadow arrays, so a seat that is currently empty is still
            // saved with its last occupant.
            if (this.leavedUsernames[(int)OnTablePosition.Nord].Length > 0)
            {
                string username = this.leavedUsernames[(int)OnTablePosition.Nord];
                bool pozzetto = this.leavedUsersPozzettoTakenStatus[(int)OnTablePosition.Nord];
                bool candiscard = this.leavedUsersCanDiscardStatus[(int)OnTablePosition.Nord];
                PlayerMatchStatus status = this.leavedUsersMatchStatus[(int)OnTablePosition.Nord];
                string cards = this.leavedUserCards[(int)OnTablePosition.Nord].Serialize();
                sb.AppendFormat("<nord username=\"{0}\" pozzettoTaken=\"{1}\" canDiscard=\"{2}\" matchStatus=\"{3}\">", username, pozzetto, candiscard, (int)status);
                sb.Append(cards);
                sb.Append("</nord>");
            }
            if (this.leavedUsernames[(int)OnTablePosition.Est].Length > 0)
            {
                string username = this.leavedUsernames[(int)OnTablePosition.Est];
                bool pozzetto = this.leavedUsersPozzettoTakenStatus[(int)OnTablePosition.Est];
                bool candiscard = this.leavedUsersCanDiscardStatus[(int)OnTablePosition.Est];
                PlayerMatchStatus status = this.leavedUsersMatchStatus[(int)OnTablePosition.Est];
                string cards = this.leavedUserCards[(int)OnTablePosition.Est].Serialize();
                sb.AppendFormat("<est username=\"{0}\" pozzettoTaken=\"{1}\" canDiscard=\"{2}\" matchStatus=\"{3}\">", username, pozzetto, candiscard, (int)status);
                sb.Append(cards);
                sb.Append("</est>");
            }
            if (this.leavedUsernames[(int)OnTablePosition.Sud].Length > 0)
            {
                string username = this.leavedUsernames[(int)OnTablePosition.Sud];
                bool pozzetto = this.leavedUsersPozzettoTakenStatus[(int)OnTablePosition.Sud];
                bool candiscard = this.leavedUsersCanDiscardStatus[(int)OnTablePosition.Sud];
                PlayerMatchStatus status = this.leavedUsersMatchStatus[(int)OnTablePosition.Sud];
                string cards = this.leavedUserCards[(int)OnTablePosition.Sud].Serialize();
                sb.AppendFormat("<sud username=\"{0}\" pozzettoTaken=\"{1}\" canDiscard=\"{2}\" matchStatus=\"{3}\">", username, pozzetto, candiscard, (int)status);
                sb.Append(cards);
                sb.Append("</sud>");
            }
            if (this.leavedUsernames[(int)OnTablePosition.Ovest].Length > 0)
            {
                string username = this.leavedUsernames[(int)OnTablePosition.Ovest];
                bool pozzetto = this.leavedUsersPozzettoTakenStatus[(int)OnTablePosition.Ovest];
                bool candiscard = this.leavedUsersCanDiscardStatus[(int)OnTablePosition.Ovest];
                PlayerMatchStatus status = this.leavedUsersMatchStatus[(int)OnTablePosition.Ovest];
                string cards = this.leavedUserCards[(int)OnTablePosition.Ovest].Serialize();
                sb.AppendFormat("<ovest username=\"{0}\" pozzettoTaken=\"{1}\" canDiscard=\"{2}\" matchStatus=\"{3}\">", username, pozzetto, candiscard, (int)status);
                sb.Append(cards);
                sb.Append("</ovest>");
            }

			sb.Append("</players>");
			
			sb.Append("</match>");
            return sb.ToString();
        }

        private void Deserialize(string modelData)
        {
            // Each section is matched independently across the whole text; a missing section
            // leaves the field as it was. The [^"]+ patterns require every attribute to be
            // non-empty for the element to match.
            Regex matchRegex = new Regex("<match name=\"(?<name>[^\"]+)\" type=\"(?<type>[^\"]+)\" setType=\"(?<setType>[^\"]+)\" status=\"(?<status>[^\"]+)\" allowObservers=\"(?<allowObservers>[^\"]+)\" sideInTurn=\"(?<sideInTurn>[^\"]+)\" currentSet=\"(?<currentSet>[^\"]+)\" currentSetStarted=\"(?<currentSetStarted>[^\"]+)\" nordSudPozzettoTaken=\"(?<nordSudPozzettoTaken>[^\"]+)\" estOvestPozzettoTaken=\"(?<estOvestPozzettoTaken>[^\"]+)\">(?<matchModel>.*)</match>", RegexOptions.Compiled | RegexOptions.IgnoreCase);
            Regex nordSudScoreTableRegex = new Regex("<nordSudScoreTable>(?<scoreTable>.*)</nordSudScoreTable>", RegexOptions.Compiled | RegexOptions.IgnoreCase);
            Regex estOvestScoreTableRegex = new Regex("<estOvestScoreTable>(?<scoreTable>.*)</estOvestScoreTable>", RegexOptions.Compiled | RegexOptions.IgnoreCase);
            Regex cardStackRegex = new Regex("<playingCardStack>(?<cardStack>.*)</playingCardStack>", RegexOptions.Compiled | RegexOptions.IgnoreCase);
            Regex discardCardSetRegex = new Regex("<discardCardSet>(?<cardSet>.*)</discardCardSet>", RegexOptions.Compiled | RegexOptions.IgnoreCase);
            Regex topPozzettoCardSetRegex = new Regex("<topPozzetto>(?<cardSet>.*)</topPozzetto>", RegexOptions.Compiled | RegexOptions.IgnoreCase);
            Regex bottomPozzettoCardSetRegex = new Regex("<bottomPozzetto>(?<cardSet>.*)</bottomPozzetto>", RegexOptions.Compiled | RegexOptions.IgnoreCase);
            Regex nsCardSetOnTableCardSetRegex = new Regex("<nordSudCardSetOnTable>(?<cardSet>.*)</nordSudCardSetOnTable>", RegexOptions.Compiled | RegexOptions.IgnoreCase);
            Regex eoCardSetOnTableCardSetRegex = new Regex("<estOvestCardSetOnTable>(?<cardSet>.*)</estOvestCardSetOnTable>", RegexOptions.Compiled | RegexOptions.IgnoreCase);
			Regex nordRegex = new Regex("<nord username=\"(?<username>[^\"]+)\" pozzettoTaken=\"(?<pozzettoTaken>[^\"]+)\" canDiscard=\"(?<canDiscard>[^\"]+)\" matchStatus=\"(?<matchStatus>[^\"]+)\">(?<cardSet>.*)</nord>", RegexOptions.Compiled | RegexOptions.IgnoreCase);
			Regex estRegex = new Regex("<est username=\"(?<username>[^\"]+)\" pozzettoTaken=\"(?<pozzettoTaken>[^\"]+)\" canDiscard=\"(?<canDiscard>[^\"]+)\" matchStatus=\"(?<matchStatus>[^\"]+)\">(?<cardSet>.*)</est>", RegexOptions.Compiled | RegexOptions.IgnoreCase);
			Regex sudRegex = new Regex("<sud username=\"(?<username>[^\"]+)\" pozzettoTaken=\"(?<pozzettoTaken>[^\"]+)\" canDiscard=\"(?<canDiscard>[^\"]+)\" matchStatus=\"(?<matchStatus>[^\"]+)\">(?<cardSet>.*)</sud>", RegexOptions.Compiled | RegexOptions.IgnoreCase);
			Regex ovestRegex = new Regex("<ovest username=\"(?<username>[^\"]+)\" pozzettoTaken=\"(?<pozzettoTaken>[^\"]+)\" canDiscard=\"(?<canDiscard>[^\"]+)\" matchStatus=\"(?<matchStatus>[^\"]+)\">(?<cardSet>.*)</ovest>", RegexOptions.Compiled | RegexOptions.IgnoreCase);

            Match mtchFather = matchRegex.Match(modelData);
            Match mtchNordSudScoreTable = nordSudScoreTableRegex.Match(modelData);
            Match mtchEstOvestScoreTable = estOvestScoreTableRegex.Match(modelData);

			Match mtchCardStack = cardStackRegex.Match(modelData);
			Match mtchDiscardCardSet = discardCardSetRegex.Match(modelData);
            Match mtchTopPozzettoCardSet = topPozzettoCardSetRegex.Match(modelData);
            Match mtchBottomPozzettoCardSet = bottomPozzettoCardSetRegex.Match(modelData);
            Match mtchNSCardSetOnTable = nsCardSetOnTableCardSetRegex.Match(modelData);
            Match mtchEOCardSetOnTable = eoCardSetOnTableCardSetRegex.Match(modelData);

			Match mtchNord = nordRegex.Match(modelData);
			Match mtchEst = estRegex.Match(modelData);
			Match mtchOvest = ovestRegex.Match(modelData);
			Match mtchSud = sudRegex.Match(modelData);

			TressetteCardSet newDiscardCardSet = new TressetteCardSet();
			TressetteCardStack cardStack = new TressetteCardStack();

            // Restores the header values, then SetMatchSetType recomputes numberOfSets from the
            // restored set type.
            if (mtchFather.Success)
            {
                string matchName = mtchFather.Groups["name"].Value;
				MatchType matchType = (MatchType)System.Convert.ToInt32(mtchFather.Groups["type"].Value);
                MatchSetType matchSetType = (MatchSetType)System.Convert.ToInt32(mtchFather.Groups["setType"].Value);
				MatchStatus matchStatus = (MatchStatus)System.Convert.ToInt32(mtchFather.Groups["status"].Value);
				bool allowObservers = System.Convert.ToBoolean(mtchFather.Groups["allowObservers"].Value);
				OnTablePosition sideInTurn = (OnTablePosition)System.Convert.ToInt32(mtchFather.Groups["sideInTurn"].Value);
				int currentSet = System.Convert.ToInt32(mtchFather.Groups["currentSet"].Value);
				bool currentSetStarted = System.Convert.ToBoolean(mtchFather.Groups["currentSetStarted"].Value);
                bool nordSudPozzettoTaken = System.Convert.ToBoolean(mtchFather.Groups["nordSudPozzettoTaken"].Value);
                bool estOvestPozzettoTaken = System.Convert.ToBoolean(mtchFather.Groups["estOvestPozzettoTaken"].Value);


                MatchName = matchName;
                MatchType = matchType;
                MatchSetType = matchSetType;
                MatchStatus = matchStatus;
                AllowObservers = allowObservers;
                this.sideInTurn = sideInTurn;
                this.currentSet = currentSet;
                this.currentSetStarted = currentSetStarted;
                NordSudPozzettoTaken = nordSudPozzettoTaken;
                EstOvestPozzettoTaken = estOvestPozzettoTaken;
                SetMatchSetType(MatchSetType);
            }

            if (mtchNordSudScoreTable.Success)
            {
                string scoreTable = mtchNordSudScoreTable.Groups["scoreTable"].Value;
                TressetteScoreTable tt = new TressetteScoreTable();
                tt.Deserialize(scoreTable);
                this.nordSudScoreTable = tt;
            }

            if (mtchEstOvestScoreTable.Success)
            {
                string scoreTable = mtchEstOvestScoreTable.Groups["scoreTable"].Value;
                TressetteScoreTable tt = new TressetteScoreTable();
                tt.Deserialize(scoreTable);
                this.estOvestScoreTable = tt;
            }

            if (mtchCardStack.Success)
            {
                string cardStackData = mtchCardStack.Groups["cardStack"].Value;
				cardStack.Deserialize(cardStackData);
				this.playingCardStack = cardStack;
			}

            if (mtchDiscardCardSet.Success)
            {
                string cardSetData = mtchDiscardCardSet.Groups["cardSet"].Value;
                newDiscardCardSet.Deserialize(cardSetData);
                this.discardCardSet = newDiscardCardSet;
			}

            if (mtchTopPozzettoCardSet.Success)
            {
                string cardSetData = mtchTopPozzettoCardSet.Groups["cardSet"].Value;
                TressetteCardSet topPz = new TressetteCardSet();
                topPz.Deserialize(cardSetData);
                this.topPozzetto = topPz;
                // A pozzetto restored with no cards counts as already taken.
                this.firstPozzettoTaken = (topPz.NumberOfCards == 0);
			}

            if (mtchBottomPozzettoCardSet.Success)
            {
                string cardSetData = mtchBottomPozzettoCardSet.Groups["cardSet"].Value;
                TressetteCardSet bottomPz = new TressetteCardSet();
                bottomPz.Deserialize(cardSetData);
                this.bottomPozzetto = bottomPz;
                this.secondPozzettoTaken = (bottomPz.NumberOfCards == 0);
			}

            if (mtchNSCardSetOnTable.Success)
            {
                System.Text.RegularExpressions.MatchCollection matches = CardSet.RegularExpression.Matches(mtchNSCardSetOnTable.Groups["cardSet"].Value);
                this.nsCardSetOnTable.Clear();
                foreach (Match match in matches)
                {
                    TressetteCardSet temp = new TressetteCardSet();
                    temp.Deserialize(match.Value);
                    this.nsCardSetOnTable = temp;
                }
            }

			if (mtchEOCardSetOnTable.Success)
			{
                System.Text.RegularExpressions.MatchCollection matches = CardSet.RegularExpression.Matches(mtchEOCardSetOnTable.Groups["cardSet"].Value);
                this.eoCardSetOnTable.Clear();
                foreach (Match match in matches)
                {
                    TressetteCardSet temp = new TressetteCardSet();
                    temp.Deserialize(match.Value);
                    this.eoCardSetOnTable = temp;
                }
			}

			// Each restored seat refills its shadow state and is put in abandonedPlayers, while
			// its leavedUsers slot stays true. The seat remains empty until that user takes it
			// back through SetPlayerPosition.
			if (mtchNord.Success)
			{
                TressetteCardSet newCardSet = new TressetteCardSet();
				string cardSetData = mtchNord.Groups["cardSet"].Value;
				string username = mtchNord.Groups["username"].Value;
				bool pozzetto = System.Convert.ToBoolean(mtchNord.Groups["pozzettoTaken"].Value);
				bool candiscard = System.Convert.ToBoolean(mtchNord.Groups["canDiscard"].Value);
				PlayerMatchStatus status = (PlayerMatchStatus)System.Convert.ToInt32(mtchNord.Groups["matchStatus"].Value);
				newCardSet.Deserialize(cardSetData);
				this.leavedUsernames[(int)OnTablePosition.Nord] = username;
				this.leavedUserCards[(int)OnTablePosition.Nord] = newCardSet;
				this.leavedUsersCanDiscardStatus[(int)OnTablePosition.Nord] = candiscard;
				this.leavedUsersPozzettoTakenStatus[(int)OnTablePosition.Nord] = pozzetto;
				this.leavedUsersMatchStatus[(int)OnTablePosition.Nord] = status;

                this.abandonedPlayers.Add(username.ToLower(), OnTablePosition.Nord);
			}

			if (mtchEst.Success)
			{
                TressetteCardSet newCardSet = new TressetteCardSet();
				string cardSetData = mtchEst.Groups["cardSet"].Value;
				string username = mtchEst.Groups["username"].Value;
				bool pozzetto = System.Convert.ToBoolean(mtchEst.Groups["pozzettoTaken"].Value);
				bool candiscard = System.Convert.ToBoolean(mtchEst.Groups["canDiscard"].Value);
				PlayerMatchStatus status = (PlayerMatchStatus)System.Convert.ToInt32(mtchEst.Groups["matchStatus"].Value);
				newCardSet.Deserialize(cardSetData);
				this.leavedUsernames[(int)OnTablePosition.Est] = username;
				this.leavedUserCards[(int)OnTablePosition.Est] = newCardSet;
				this.leavedUsersCanDiscardStatus[(int)OnTablePosition.Est] = candiscard;
				this.leavedUsersPozzettoTakenStatus[(int)OnTablePosition.Est] = pozzetto;
				this.leavedUsersMatchStatus[(int)OnTablePosition.Est] = status;

                this.abandonedPlayers.Add(username.ToLower(), OnTablePosition.Est);
			}

			if (mtchSud.Success)
			{
                TressetteCardSet newCardSet = new TressetteCardSet();
				string cardSetData = mtchSud.Groups["cardSet"].Value;
				string username = mtchSud.Groups["username"].Value;
				bool pozzetto = System.Convert.ToBoolean(mtchSud.Groups["pozzettoTaken"].Value);
				bool candiscard = System.Convert.ToBoolean(mtchSud.Groups["canDiscard"].Value);
				PlayerMatchStatus status = (PlayerMatchStatus)System.Convert.ToInt32(mtchSud.Groups["matchStatus"].Value);
				newCardSet.Deserialize(cardSetData);
				this.leavedUsernames[(int)OnTablePosition.Sud] = username;
				this.leavedUserCards[(int)OnTablePosition.Sud] = newCardSet;
				this.leavedUsersCanDiscardStatus[(int)OnTablePosition.Sud] = candiscard;
				this.leavedUsersPozzettoTakenStatus[(int)OnTablePosition.Sud] = pozzetto;
				this.leavedUsersMatchStatus[(int)OnTablePosition.Sud] = status;
                this.abandonedPlayers.Add(username.ToLower(), OnTablePosition.Sud);
            }
            if (mtchOvest.Success)
            {
                TressetteCardSet newCardSet = new TressetteCardSet();
                string cardSetData = mtchOvest.Groups["cardSet"].Value;
                string username = mtchOvest.Groups["username"].Value;
                bool pozzetto = System.Convert.ToBoolean(mtchOvest.Groups["pozzettoTaken"].Value);
                bool candiscard = System.Convert.ToBoolean(mtchOvest.Groups["canDiscard"].Value);
                PlayerMatchStatus status = (PlayerMatchStatus)System.Convert.ToInt32(mtchOvest.Groups["matchStatus"].Value);
                newCardSet.Deserialize(cardSetData);
                this.leavedUsernames[(int)OnTablePosition.Ovest] = username;
                this.leavedUserCards[(int)OnTablePosition.Ovest] = newCardSet;
                this.leavedUsersCanDiscardStatus[(int)OnTablePosition.Ovest] = candiscard;
                this.leavedUsersPozzettoTakenStatus[(int)OnTablePosition.Ovest] = pozzetto;
                this.leavedUsersMatchStatus[(int)OnTablePosition.Ovest] = status;
                this.abandonedPlayers.Add(username.ToLower(), OnTablePosition.Ovest);
            }
        }
    }
}
