using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using log4net;
using pelvibex;
using Ixlarix.CommunicationLayer;
using Ixlarix.CommunicationLayer.Server;
using Ixlarix.GameManagement.Gateways;
using Ixlarix.GameManagement.Types;
using Ixlarix.GameManagement.Scopone.Types;
using Ixlarix.GameManagement.Scopone.RuleEngine;
using FenbeBex;

namespace Ixlarix.GameManagement.Server
{
    /// <summary>
    /// Server engine of a Scopone match: four players in two pairs (Nord-Sud, Est-Ovest), ten
    /// cards each from a 40-card deck. Seats, polls, abandons, substitutions, match steps and the
    /// match model follow TressetteServerMatch; the play, the takes and the score are Scopone's.
    /// </summary>
    public class ScoponeServerMatch : ScoponeBaseMatch
    {
        #region Events
        public event PlayerEventHandler PlayerAbandonedMatch;
        #endregion

        #region Variables
        private ILog logger;

        private int matchID;
        private MatchStatus matchStatus;
        private ScoponeCardStack playingCardStack;
        // Cards on the table (the client's discard set)
        private ScoponeCardSet discardCardSet;
        // Cards taken by each pair
        private ScoponeCardSet nsCardSetOnTable;
        private ScoponeCardSet eoCardSetOnTable;
        private ServerPlayer nordPlayer;
        private ServerPlayer ovestPlayer;
        private ServerPlayer sudPlayer;
        private ServerPlayer estPlayer;
        private ServerPlayer playerWhoStartSet;
        // Position of the player who took last: the cards left on the table at the end of a hand go to his pair
        private OnTablePosition lastTakerPosition;
        private ArrayList MatchSteps = new ArrayList();

        private ScoponeScoreTable nordSudScoreTable;
        private ScoponeScoreTable estOvestScoreTable;

        private bool currentSetStarted;

        private ScoponeCardSet[] leavedUserCards;
        private bool[] leavedUsersCanDiscardStatus;
        private PlayerMatchStatus[] leavedUsersMatchStatus;
        public bool[] leavedUsers;
        private string[] leavedUsernames;

        private OnTablePosition sideInTurn;

        private PollManager currentPoll;
        private PollManager currentAbandonRequestPoll;
        private PollManager currentTechnicalAbandonRequestPoll;
        private PollManager currentSuspensionRequestPoll;
        private Guid currentSuspensionRequestPlayerId;
        private int currentPollStatus;
        private Guid currentAbandonRequestPlayerId;
        private Guid currentTechnicalAbandonRequestPlayerId;
        private List<Guid> playersAllowedToAbandon;

        public SortedList<string, OnTablePosition> abandonedPlayers;
        private System.Timers.Timer abandonTimer;
        private bool allowOtherPlayers;
        private List<OnTablePosition> substitutedPositions;

        private List<string> technicalAbandonPlayers;
        private SortedList<string, int> substitutedPlayers;
        private static int TIMEOUT_ABANDON = 120000;
        private static int POLL_TIMEOUT = 60000;

        private bool isRestored;

        protected ServerSession session;
        private static int NUMBER_OF_CARDS = 10;

        private const int PLAYER_FOREVER_BAN_CODE = 1032;
        private const int SUBSTITUTION_BAN_CODE = 1033;

        // Seats in the order the messages go out to the players
        private static OnTablePosition[] positions = new OnTablePosition[] { OnTablePosition.Nord, OnTablePosition.Est, OnTablePosition.Ovest, OnTablePosition.Sud };

        private int torneoID;
        private int torneoTipologia;
        private int sfidaID;

        private int durataTurno = 120;

        private int timeLessFourCards = 120;
        private int timeLessTenCards = 120;
        private int timeMoreTenCards = 120;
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

        public ScoponeCardStack PlayingCardStack
        {
            get { return playingCardStack; }
            set { playingCardStack = value; }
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

        /// <summary>Nord player.</summary>
        public ServerPlayer NordPlayer
        {
            get { return nordPlayer; }
            set { nordPlayer = value; }
        }

        /// <summary>Ovest player.</summary>
        public ServerPlayer OvestPlayer
        {
            get { return ovestPlayer; }
            set { ovestPlayer = value; }
        }

        /// <summary>Sud player.</summary>
        public ServerPlayer SudPlayer
        {
            get { return sudPlayer; }
            set { sudPlayer = value; }
        }

        /// <summary>Est player.</summary>
        public ServerPlayer EstPlayer
        {
            get { return estPlayer; }
            set { estPlayer = value; }
        }

        /// <summary>Player who start set.</summary>
        public ServerPlayer PlayerWhoStartSet
        {
            get { return playerWhoStartSet; }
            set { playerWhoStartSet = value; }
        }

        /// <summary>Score of Nord e Sud.</summary>
        public int NordSudScore
        {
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
            get { return (ServerMatchChannel)this.parentMatchChannel; }
        }

        public override int NumberOfPlayers
        {
            get
            {
                int num = 0;
                foreach (OnTablePosition position in positions)
                {
                    num += Convert.ToInt32(this.IsPositionOccupied(position));
                }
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

        #region Torneo Private methods
        private void UpdatePunteggioSfida()
        {
            int c1VP = 0;
            int c2VP = 0;
            int ds = Math.Abs(this.nordSudScoreTable.GrandTotal - this.estOvestScoreTable.GrandTotal);
            int c1DS = 1;
            int c2DS = 1;
            int c1R = 0;
            int c2R = 0;

            Sfida s = Sfida.GetItem(this.sfidaID);
            Coppia c1;
            Coppia c2;
            if (this.TorneoTipologia == 1)
            {
                c1 = Coppia.GetCoppiaCognomiClass(this.TorneoID, s.Coppia1Numero, s.Turno)[0];
                c2 = Coppia.GetCoppiaCognomiClass(this.TorneoID, s.Coppia2Numero, s.Turno)[0];
            }
            else
            {
                c1 = Coppia.GetCoppiaCognomiClass(this.TorneoID, s.Coppia1Numero, 0)[0];
                c2 = Coppia.GetCoppiaCognomiClass(this.TorneoID, s.Coppia2Numero, 0)[0];
            }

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

            s.Stato = Sfida.SfidaStato.Conclusa;
            s.Update();

            ClassificaPosizione cp = ClassificaPosizione.GetItem(this.TorneoID, s.Turno, s.Coppia1Numero);
            cp.Girone = s.Girone;
            cp.CoppiaID = s.Coppia1Numero;
            cp.Risultato = c1R;
            cp.Punteggio = c1VP;
            cp.TorneoID = s.TorneoID;
            cp.TurnoID = s.Turno;
            cp.PartiteGiocate = s.Turno;
            cp.Update();

            cp = ClassificaPosizione.GetItem(this.TorneoID, s.Turno, s.Coppia2Numero);
            cp.Girone = s.Girone;
            cp.CoppiaID = s.Coppia2Numero;
            cp.Risultato = c2R;
            cp.Punteggio = c2VP;
            cp.TorneoID = s.TorneoID;
            cp.TurnoID = s.Turno;
            cp.PartiteGiocate = s.Turno;
            cp.Update();

            if (this.torneoTipologia == 1)
            {
                Partecipante.UpdateScores(c1.Partecipante1ID, this.TorneoID);
                Partecipante.UpdateScores(c1.Partecipante2ID, this.TorneoID);
                Partecipante.UpdateScores(c2.Partecipante1ID, this.TorneoID);
                Partecipante.UpdateScores(c2.Partecipante2ID, this.TorneoID);
            }

            this.ParentMatchChannel.UpdateTorneoStats(this.TorneoID, s.Turno, this.TorneoTipologia);
        }
        #endregion

        /// <summary>Initializes a new instance of the ScoponeServerMatch class.</summary>
        /// <param name="session"></param>
        /// <param name="parentMatchChannel"></param>
        public ScoponeServerMatch(ServerSession session, ServerMatchChannel parentMatchChannel) : base()
        {
            this.InitializeStructures(session, parentMatchChannel);
            this.allowOtherPlayers = true;
            this.isRestored = false;
        }

        /// <summary>Initializes a new instance of the ScoponeServerMatch class from a stored match.</summary>
        /// <param name="matchID"></param>
        /// <param name="session"></param>
        /// <param name="parentMatchChannel"></param>
        public ScoponeServerMatch(int matchID, ServerSession session, ServerMatchChannel parentMatchChannel) : base()
        {
            this.InitializeStructures(session, parentMatchChannel);
            this.matchID = matchID;
            this.allowOtherPlayers = false;
            this.RetrieveMatchModel();
            this.isRestored = true;
        }

        private void InitializeStructures(ServerSession session, ServerMatchChannel parentMatchChannel)
        {
            this.session = session;
            this.MatchId = session.SessionId;
            this.MatchName = session.SessionName;
            this.MatchType = MatchType.NotSpecified;
            this.matchStatus = MatchStatus.WaitForStart;

            this.numOfPlayers = 0;
            this.numOfObservers = 0;
            currentSet = 0;
            this.playingCardStack = new ScoponeCardStack();
            this.discardCardSet = new ScoponeCardSet();
            this.nsCardSetOnTable = new ScoponeCardSet();
            this.eoCardSetOnTable = new ScoponeCardSet();
            this.nordSudScoreTable = new ScoponeScoreTable();
            this.estOvestScoreTable = new ScoponeScoreTable();
            this.parentMatchChannel = parentMatchChannel;

            this.sideInTurn = OnTablePosition.None;
            this.lastTakerPosition = OnTablePosition.None;

            leavedUserCards = new ScoponeCardSet[5];
            leavedUsersCanDiscardStatus = new bool[5];
            leavedUsers = new bool[5];
            leavedUsersMatchStatus = new PlayerMatchStatus[5];
            leavedUsernames = new string[5];
            for (int i = 0; i < 5; i++)
            {
                leavedUserCards[i] = new ScoponeCardSet();
                leavedUsersCanDiscardStatus[i] = false;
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
            this.substitutedPositions = new List<OnTablePosition>();
            this.technicalAbandonPlayers = new List<string>();

            this.currentAbandonRequestPlayerId = Guid.Empty;
            this.playersAllowedToAbandon = new List<Guid>();
            this.currentAbandonRequestPoll = null;
            this.currentSuspensionRequestPoll = null;
            this.currentSuspensionRequestPlayerId = Guid.Empty;

            this.logger = LogManager.GetLogger(this.GetType());
        }

        /// <summary>Gets details of the match, as the channel lists them (2030).</summary>
        public string GetMatchDetails()
        {
            return this.messageFactory.FormatMatchDetails(this.MatchId, this.MatchType, this.MatchSetType, this.MatchStatus,
                this.AllowObservers, this.NumberOfSets, this.CurrentSet, this.NumberOfPlayers, this.NumberOfObservers,
                this.GetSeatedPlayer(OnTablePosition.Nord), this.GetSeatedPlayer(OnTablePosition.Ovest),
                this.GetSeatedPlayer(OnTablePosition.Sud), this.GetSeatedPlayer(OnTablePosition.Est),
                this.torneoID, this.durataTurno, this.timeLessFourCards, this.timeLessTenCards, this.timeMoreTenCards);
        }

        /// <summary>Initialize the match.</summary>
        public override void Initialize()
        {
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

        #region Events Handling

        #region Event Delegates
        protected void session_UserJoinedSession(object sender, UserEventArgs e)
        {
            PlayerEventArgs pe = new PlayerEventArgs(e.UserId, e.Username);
            this.OnPlayerJoinedMatch(pe);
        }

        protected void session_UserLeavedSession(object sender, UserEventArgs e)
        {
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
            if (this.players.Contains(e.UserId))
            {
                ServerPlayer player = (ServerPlayer)PlayersDirectory.GetPlayerById(e.UserId);
                Monitor.Enter(this.players);
                this.players.Remove(e.UserId);
                Monitor.Exit(this.players);
                if (!player.IsObserver)
                {
                    this.numOfUsers--;
                    this.numOfPlayers--;
                    this.leavedUsers[(int)player.TablePosition] = true;

                    if (MatchStatus != MatchStatus.WaitForStart &&
                        MatchStatus != MatchStatus.Completed &&
                        NumberOfPlayers > 0)
                    {
                        // Giocatore non autorizzato all'abbandono
                        if (!this.playersAllowedToAbandon.Contains(player.PlayerId))
                        {
                            string k = player.Username.ToLower();
                            if (!this.abandonedPlayers.ContainsKey(k))
                            {
                                this.abandonedPlayers.Add(k, player.TablePosition);
                                this.logger.Warn("PLAYER ADDED TO ABBANDONED PALYERS :" + k);
                            }
                            if (!this.substitutedPlayers.ContainsKey(k))
                            {
                                this.substitutedPlayers.Add(k, 0);
                            }

                            if (this.torneoID == 0)
                            {
                                if (this.currentPoll != null)
                                {
                                    this.currentPoll.ChangeRequiredResponses(this.NumberOfPlayers);
                                }
                                if (this.currentAbandonRequestPoll != null)
                                {
                                    this.currentAbandonRequestPoll.ChangeRequiredResponses(this.NumberOfPlayers - 1);
                                }
                                this.currentPollStatus = 0;
                                this.allowOtherPlayers = false;
                                this.abandonTimer.Enabled = true;
                                this.abandonTimer.Start();
                            }
                            else
                            {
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
        private void OnAbandonTimerElapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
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
            this.ProcessCommandMessage(e.Message);
        }

        private void session_DocumentMessageReceived(object sender, MessageEventArgs e)
        {
            this.ProcessDocumentMessage(e.Message);
        }

        private void session_EventMessageReceived(object sender, MessageEventArgs e)
        {
            this.ProcessEventMessage(e.Message);
        }

        private void session_ErrorMessageReceived(object sender, MessageEventArgs e)
        {
        }
        #endregion

        #region Protected Methods
        protected override void ProcessEventMessage(IMessage eventMessage)
        {
        }

        protected override void ProcessCommandMessage(IMessage commandMessage)
        {
            IMessage responseMessage = null;
            Guid playerID = Guid.Empty;
            int position = -1;
            int status = -1;
            ScoponeCard card = null;
            int code = (int)commandMessage.Code;
            switch (code)
            {
                case GameProtocol.CommandUpdateMatch:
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
                                                                                          this.GetSeatedPlayer(OnTablePosition.Nord),
                                                                                          this.GetSeatedPlayer(OnTablePosition.Ovest),
                                                                                          this.GetSeatedPlayer(OnTablePosition.Sud),
                                                                                          this.GetSeatedPlayer(OnTablePosition.Est),
                                                                                          this.torneoID,
                                                                                          this.durataTurno,
                                                                                          timeLessFourCards,
                                                                                          timeLessTenCards,
                                                                                          timeMoreTenCards);
                    session.SendMessage(responseMessage);
                    break;

                case GameProtocol.CommandGetPlayerStartHand:
                    Guid startHandPlayerId = Guid.Empty;
                    if (this.playerWhoStartSet != null)
                    {
                        startHandPlayerId = this.playerWhoStartSet.PlayerId;
                    }
                    responseMessage = messageFactory.CreateResponseMessageGetPlayerWhoStardHandID(commandMessage, startHandPlayerId);
                    session.SendMessage(responseMessage);
                    break;

                case GameProtocol.CommandUpdateMatchForObserver:
                    responseMessage = messageFactory.CreateResponseMessageScoponeGetMatchDetailsForObserver(commandMessage,
                                                                                                            this.DiscardCardSet,
                                                                                                            this.NordSudScore,
                                                                                                            this.NSCardSetOnTable,
                                                                                                            this.EstOvestScore,
                                                                                                            this.EOCardSetOnTable,
                                                                                                            this.PlayingCardStack.RemainingCardsCount,
                                                                                                            this.MatchType,
                                                                                                            this.leavedUserCards[(int)OnTablePosition.Nord].NumberOfCards,
                                                                                                            this.leavedUserCards[(int)OnTablePosition.Sud].NumberOfCards,
                                                                                                            this.leavedUserCards[(int)OnTablePosition.Est].NumberOfCards,
                                                                                                            this.leavedUserCards[(int)OnTablePosition.Ovest].NumberOfCards,
                                                                                                            false,
                                                                                                            false,
                                                                                                            this.sideInTurn,
                                                                                                            this.leavedUsersCanDiscardStatus[(int)OnTablePosition.Nord],
                                                                                                            this.leavedUsersCanDiscardStatus[(int)OnTablePosition.Sud],
                                                                                                            this.leavedUsersCanDiscardStatus[(int)OnTablePosition.Est],
                                                                                                            this.leavedUsersCanDiscardStatus[(int)OnTablePosition.Ovest],
                                                                                                            false,
                                                                                                            false,
                                                                                                            false,
                                                                                                            false,
                                                                                                            this.currentSetStarted);
                    session.SendMessage(responseMessage);
                    break;

                case GameProtocol.CommandGetMatchDetail:
                    OnTablePosition p;
                    GameProtocolMessageInterpreter.ParseCommandMessageSubstitution(commandMessage, out p);
                    this.GetPlayerAt(p).ScoponePlayingCardSet = this.leavedUserCards[(int)p].Clone();
                    responseMessage = messageFactory.CreateResponseMessageForScoponeSubstitution(commandMessage, this.leavedUserCards[(int)p]);
                    session.SendMessage(responseMessage);
                    break;

                case GameProtocol.CommandShuffling:
                    GameProtocolMessageInterpreter.ParseCommandMessageShuffling(commandMessage, out playerID);
                    this.Shuffle(playerID);
                    break;

                case GameProtocol.CommandCutCardStack:
                    GameProtocolMessageInterpreter.ParseCommandMessageCutCardStack(commandMessage, out playerID);
                    this.CutCardStack(playerID);
                    break;

                case GameProtocol.CommandDistributeCards:
                    GameProtocolMessageInterpreter.ParseCommandMessageDistributeCards(commandMessage, out playerID);
                    this.DistributesCards(playerID, NUMBER_OF_CARDS);
                    foreach (ServerPlayer player in this.GetPlayers())
                    {
                        responseMessage = this.messageFactory.CreateResponseMessageScoponeDistributeCards(commandMessage, player.PlayerId, player.ScoponePlayingCardSet);
                        player.SendMessage(responseMessage);
                    }
                    break;

                case GameProtocol.CommandDiscardCard:
                    GameProtocolMessageInterpreter.ParseCommandMessageScoponeDiscardCard(commandMessage, out playerID, out card);
                    this.DiscardCard(playerID, card);
                    this.UpdateMatchSteps();
                    break;

                case GameProtocol.CommandPlayerChangeStatus:
                    GameProtocolMessageInterpreter.ParseCommandMessagePlayerChangeStatus(commandMessage, out playerID, out status);
                    this.ChangeStatus(playerID, (PlayerPersonalStatus)status);
                    break;

                case GameProtocol.CommandSetMatchPosition:
                    GameProtocolMessageInterpreter.ParseCommandMessageSetPlayerPosition(commandMessage, out playerID, out position);
                    MatchSetPositionResult setResult = MatchSetPositionResult.Occupato;
                    this.SetPlayerPosition(playerID, (OnTablePosition)position, out setResult);
                    responseMessage = messageFactory.CreateResponseMessageSetMatchPosition(commandMessage, playerID, setResult);
                    session.SendMessage(responseMessage);
                    break;

                case GameProtocol.CommandReadyToPlay:
                    GameProtocolMessageInterpreter.ParseCommandMessageReadyToPlay(commandMessage, out playerID);
                    lock (this)
                    {
                        this.ReadyToPlay(playerID);
                    }
                    break;

                case GameProtocol.CommandPlayerObserveMatch:
                    GameProtocolMessageInterpreter.ParseCommandMessagePlayerObservingMatch(commandMessage, out playerID);
                    this.ObserveMatch(playerID);
                    break;

                case GameProtocol.CommandAbandonRequest:
                    GameProtocolMessageInterpreter.ParseCommandMessageAbandonRequest(commandMessage, out playerID);
                    ServerPlayer player1 = (ServerPlayer)this.GetPlayerById(playerID);
                    if (player1 == null)
                    {
                        break;
                    }
                    this.currentAbandonRequestPlayerId = playerID;
                    SortedList<int, string> allowedResponsesForAR = this.CreateAllowedResponsesForAbandonRequest();
                    this.currentAbandonRequestPoll = new PollManager(allowedResponsesForAR, 5, this.NumberOfPlayers - 1);
                    string textForAR = string.Format("{0} ha chiesto di poter abbandonare in anticipo la partita. Cosa si desidera fare?", player1.Username);
                    IMessage pollMessageForAR = this.messageFactory.CreateCommandMessagePollRequest(textForAR, allowedResponsesForAR);
                    this.SendMessageToPlayers(pollMessageForAR, playerID);
                    break;

                case GameProtocol.CommandSuspensionRequest:
                    GameProtocolMessageInterpreter.ParseCommandMessageSuspensionRequest(commandMessage, out playerID);
                    ServerPlayer player2 = (ServerPlayer)this.GetPlayerById(playerID);
                    if (player2 == null)
                    {
                        break;
                    }
                    this.currentSuspensionRequestPlayerId = playerID;
                    SortedList<int, string> allowedResponsesForSR = this.CreateAllowedResponsesForSuspensionRequest();
                    this.currentSuspensionRequestPoll = new PollManager(allowedResponsesForSR, 7, this.NumberOfPlayers - 1);
                    string textForSR = string.Format("{0} ha chiesto di poter sospendere la partita. Sarà possibile riprenderla in un secondo momento. Cosa si desidera fare?", player2.Username);
                    IMessage pollMessageForSR = this.messageFactory.CreateCommandMessagePollRequest(textForSR, allowedResponsesForSR);
                    this.SendMessageToPlayers(pollMessageForSR, playerID);
                    break;

                case GameProtocol.CommandGetMatchSteps:
                    responseMessage = messageFactory.CreateResponseMessageGetMatchSteps(commandMessage, this.MatchSteps);
                    this.session.SendMessage(responseMessage);
                    break;

                case GameProtocol.CommandTechnicalAbandonRequest:
                    GameProtocolMessageInterpreter.ParseCommandMessageTechnicalAbandonRequest(commandMessage, out playerID);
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

                case GameProtocol.CommandNoReasonAbandon:
                    GameProtocolMessageInterpreter.ParseCommandMessageNoReasonAbandon(commandMessage, out playerID);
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

            switch (code)
            {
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
                    this.OnChatMessageReceived(new ChatMessageEventArgs(connectionId, username, documentMessage.Body));
                    break;

                case DocumentMessageCodes.POLL_RESPONSE:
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
                                if (wc == 4 && count != this.NumberOfPlayers - 1)
                                {
                                    wc = 5;
                                }
                                if (wc == 4)
                                {
                                    this.playersAllowedToAbandon.Add(this.currentAbandonRequestPlayerId);
                                }
                                m = this.messageFactory.CreateResponseMessageAbandonRequest(this.currentAbandonRequestPlayerId, wc == 4);
                                this.session.SendMessage(m);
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
                                if (wc == 6 && count != this.NumberOfPlayers - 1)
                                {
                                    wc = 7;
                                }
                                m = this.messageFactory.CreateResponseMessageSuspensionRequest(this.currentSuspensionRequestPlayerId, wc == 6);
                                this.session.SendMessage(m);
                                this.currentSuspensionRequestPoll = null;
                                if (wc == 7)
                                {
                                    m2 = this.messageFactory.CreateEventMessagePollCompleted(wc);
                                    this.session.SendMessageToAll(m2);
                                    return;
                                }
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
                                int wc = this.currentTechnicalAbandonRequestPoll.GetWinnerResponseCode();
                                if (wc == 8)
                                {
                                    player = this.GetPlayerById(this.currentTechnicalAbandonRequestPlayerId);
                                    if (player != null && !this.technicalAbandonPlayers.Contains(player.Username.ToLower()))
                                    {
                                        this.technicalAbandonPlayers.Add(player.Username.ToLower());
                                    }
                                    this.playersAllowedToAbandon.Add(this.currentTechnicalAbandonRequestPlayerId);
                                }
                                m = this.messageFactory.CreateResponseMessageTechnicalAbandonRequest(this.currentTechnicalAbandonRequestPlayerId, wc == 8);
                                this.session.SendMessage(m);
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
                    else if (this.currentPoll != null)
                    {
                        this.currentPoll.AddResponse(PollResponse);
                        if (this.currentPoll.IsCompleted())
                        {
                            int code1 = this.currentPoll.GetWinnerResponseCode();
                            switch (code1)
                            {
                                case 0:
                                    this.currentPollStatus = 0;
                                    this.allowOtherPlayers = false;
                                    this.abandonTimer.Interval = ScoponeServerMatch.POLL_TIMEOUT;
                                    this.abandonTimer.Enabled = true;
                                    this.abandonTimer.Start();
                                    break;
                                case 1:
                                    this.currentPollStatus = 1;
                                    this.abandonTimer.Interval = ScoponeServerMatch.POLL_TIMEOUT;
                                    this.abandonTimer.Enabled = true;
                                    this.abandonTimer.Start();
                                    this.allowOtherPlayers = true;
                                    foreach (KeyValuePair<string, OnTablePosition> de in this.abandonedPlayers)
                                    {
                                        status = ComputePenaltyForAbandon(de.Value);
                                        if (!this.substitutedPositions.Contains(de.Value))
                                        {
                                            this.substitutedPositions.Add(de.Value);
                                        }
                                        this.substitutedPlayers[de.Key.ToLower()] = status;
                                        this.OnPlayerAbandonedMatch(new PlayerEventArgs(de.Key, status));
                                    }
                                    this.abandonedPlayers.Clear();
                                    break;
                                case 2:
                                    this.currentPollStatus = 2;
                                    this.allowOtherPlayers = true;
                                    this.abandonTimer.Interval = ScoponeServerMatch.POLL_TIMEOUT;
                                    this.abandonTimer.Enabled = true;
                                    this.abandonTimer.Start();
                                    break;
                                case 3:
                                    this.currentPollStatus = 3;
                                    this.abandonTimer.Enabled = false;
                                    this.abandonTimer.Stop();
                                    this.MatchStatus = MatchStatus.Completed;

                                    returnBool = this.CurrentSet >= 3;
                                    if (returnBool)
                                    {
                                        this.ComputeFinalScore();
                                    }
                                    foreach (KeyValuePair<string, OnTablePosition> abandonPlayerTuple in this.abandonedPlayers)
                                    {
                                        if (!this.substitutedPositions.Contains(abandonPlayerTuple.Value))
                                        {
                                            this.substitutedPositions.Add(abandonPlayerTuple.Value);
                                        }
                                        status = this.ComputePenaltyForAbandon(abandonPlayerTuple.Value, returnBool);
                                        this.OnPlayerAbandonedMatch(new PlayerEventArgs(abandonPlayerTuple.Key, status));
                                    }
                                    this.abandonedPlayers.Clear();

                                    if (returnBool)
                                    {
                                        IMessage eventMessage = this.messageFactory.CreateEventMessageScoponeMatchFinished(this.nordSudScoreTable, this.estOvestScoreTable);
                                        this.session.SendMessageToAll(eventMessage);
                                        this.OnMatchCompleted(new MatchEventArgs(this.MatchId, this.MatchName, true));
                                    }
                                    break;
                                default:
                                    this.abandonTimer.Enabled = false;
                                    this.abandonTimer.Stop();
                                    this.allowOtherPlayers = true;
                                    break;
                            }
                            m = this.messageFactory.CreateEventMessagePollCompleted(code1);
                            this.session.SendMessageToAll(m);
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
            this.PlayingCardStack.Shuffle();
            IMessage message = this.messageFactory.CreateEventMessageShuffling(Guid.Empty);
            this.session.SendMessageToAll(message);
            this.OnCardStackShuffled(new CardStackEventArgs(Guid.Empty, string.Empty));
        }

        /// <summary>Cuts the card stack.</summary>
        /// <param name="playerId">Player who cuts.</param>
        public override ScoponeCard[] CutCardStack(Guid playerId)
        {
            this.PlayingCardStack.Cut();
            IMessage message = this.messageFactory.CreateEventMessageCardStackCutted(Guid.Empty);
            this.session.SendMessageToAll(message);
            this.OnCardStackCutted(new CardStackEventArgs(Guid.Empty, string.Empty));
            return null;
        }

        /// <summary>Distributes the cards.</summary>
        /// <param name="playerId">Player who distributes.</param>
        /// <param name="numOfCardsToDistribute">Number of cards to distribute.</param>
        public override void DistributesCards(Guid playerId, int numOfCardsToDistribute)
        {
            ScoponeCard[] cards, cards2, cards3, cards4;
            if (this.MatchType == MatchType.TwoPlayer)
            {
                this.PlayingCardStack.GetCardSets(out cards, out cards2, numOfCardsToDistribute);
                this.GiveCardSet(OnTablePosition.Nord, cards);
                this.GiveCardSet(OnTablePosition.Est, cards2);
            }
            if (this.MatchType == MatchType.FourPlayer)
            {
                this.PlayingCardStack.GetCardSets(out cards, out cards2, out cards3, out cards4, numOfCardsToDistribute);
                this.GiveCardSet(OnTablePosition.Nord, cards);
                this.GiveCardSet(OnTablePosition.Ovest, cards2);
                this.GiveCardSet(OnTablePosition.Sud, cards3);
                this.GiveCardSet(OnTablePosition.Est, cards4);
            }
            IMessage message = this.messageFactory.CreateEventMessageCardsDistributed(Guid.Empty, numOfCardsToDistribute);
            this.session.SendMessageToAll(message);
            this.OnCardStackDistributed(new CardStackEventArgs(Guid.Empty, string.Empty, this.playingCardStack));
        }

        private void GiveCardSet(OnTablePosition position, ScoponeCard[] cards)
        {
            ServerPlayer player = this.GetPlayerAt(position);
            if (player != null)
            {
                player.ScoponePlayingCardSet = new ScoponeCardSet(cards);
                this.leavedUserCards[(int)position] = player.ScoponePlayingCardSet.Clone();
            }
        }

        /// <summary>Scopone has no pozzetti.</summary>
        public override void CreatesPozzetti(Guid playerId)
        {
        }

        /// <summary>Scopone deals every card at the start of a hand: nobody takes from the stack.</summary>
        public override Card TakeACardFromStack(Guid playerId)
        {
            return null;
        }

        /// <summary>Discard a card: it takes from the table, or stays on it.</summary>
        /// <param name="playerId">Player who discard the card.</param>
        /// <param name="card">Discarded card.</param>
        public override ScoponeCard DiscardCard(Guid playerId, ScoponeCard card)
        {
            ServerPlayer player = (ServerPlayer)this.GetPlayerById(playerId);
            ScoponeCard rtnCard = player.DiscardCard(card);
            player.CanDiscard = false;
            this.leavedUsersCanDiscardStatus[(int)player.TablePosition] = false;
            this.leavedUserCards[(int)player.TablePosition] = player.ScoponePlayingCardSet.Clone();

            IMessage message = this.messageFactory.CreateEventMessageScoponeCardDiscarded(player.PlayerId, card);
            this.session.SendMessageToAll(message);
            this.OnCardDiscarded(new CardEventArgs(player.PlayerId, player.Username, card));

            this.TakeCards(player, card);
            this.CheckClosingCondition(player);
            return rtnCard;
        }

        /// <summary>
        /// The played card takes a table card of equal value, else the first set of table cards
        /// that sum to its value (ScoponeDiscardRule lists the options, equal value first); with no
        /// option it stays on the table. A take that leaves the table empty is a scopa, except with
        /// the last card of the hand.
        /// </summary>
        private void TakeCards(ServerPlayer player, ScoponeCard card)
        {
            List<ScoponeCardSet> takes = ScoponeDiscardRule.CheckDiscard(card, this.discardCardSet.Clone());
            if (takes.Count == 0)
            {
                this.discardCardSet.AddCard(card);
                return;
            }

            ScoponeCardSet pairCardSet = this.GetPairCardSet(player.TablePosition);
            pairCardSet.AddCard(card);
            foreach (ScoponeCard taken in takes[0].ListOfPlayingCards)
            {
                this.discardCardSet.RemoveCard(taken);
                pairCardSet.AddCard(taken);
            }
            if (this.discardCardSet.NumberOfCards == 0 && !this.AllHandsEmpty())
            {
                pairCardSet.Scope.Add(card);
            }
            this.lastTakerPosition = player.TablePosition;
            this.SendCardSetTaken(player, pairCardSet);

            // The client clears the table for the taker: the cards left are put back charged to nobody
            foreach (ScoponeCard left in this.discardCardSet.ListOfPlayingCards)
            {
                IMessage message = this.messageFactory.CreateEventMessageScoponeCardDiscarded(Guid.Empty, left);
                this.session.SendMessageToAll(message);
            }
        }

        /// <summary>Sends the pair's taken cards as a whole and clears the table for the taker.</summary>
        private void SendCardSetTaken(ServerPlayer player, ScoponeCardSet pairCardSet)
        {
            pairCardSet.GetScore();
            IMessage message = this.messageFactory.CreateEventMessageCardSetPulledDown(player.PlayerId, pairCardSet);
            this.session.SendMessageToAll(message);
            IMessage message1 = this.messageFactory.CreateEventMessageDiscardSetTaken(player.PlayerId);
            this.session.SendMessageToAll(message1);
        }

        private void CheckClosingCondition(ServerPlayer currentPlayer)
        {
            ServerPlayer nextPlayer = this.GetNextPlayerInTurn(currentPlayer);
            if (this.AllHandsEmpty())
            {
                // End of the hand: the cards left on the table go to the pair that took last
                if (this.discardCardSet.NumberOfCards > 0)
                {
                    ScoponeCardSet pairCardSet = this.GetPairCardSet(this.lastTakerPosition);
                    foreach (ScoponeCard left in this.discardCardSet.ListOfPlayingCards)
                    {
                        pairCardSet.AddCard(left);
                    }
                    this.discardCardSet.Clear();
                    this.SendCardSetTaken(this.GetPlayerAt(this.lastTakerPosition), pairCardSet);
                }
                this.ComputeFinalScore();
                this.CheckClosingMatchConditions();
            }
            else
            {
                currentPlayer.ChangeMatchStatus(PlayerMatchStatus.IsPlaying);
                this.leavedUsersMatchStatus[(int)currentPlayer.TablePosition] = PlayerMatchStatus.IsPlaying;
                SetPlayerInTurn(nextPlayer);
            }
        }

        private bool AllHandsEmpty()
        {
            foreach (OnTablePosition position in positions)
            {
                if (this.leavedUserCards[(int)position].NumberOfCards > 0)
                {
                    return false;
                }
            }
            return true;
        }

        private ScoponeCardSet GetPairCardSet(OnTablePosition position)
        {
            if (position == OnTablePosition.Nord || position == OnTablePosition.Sud)
            {
                return this.nsCardSetOnTable;
            }
            return this.eoCardSetOnTable;
        }

        private void CheckClosingMatchConditions()
        {
            bool completed;
            if (this.MatchSetType == MatchSetType.To21 || this.MatchSetType == MatchSetType.To31 || this.MatchSetType == MatchSetType.To41)
            {
                completed = this.NordSudScore >= (int)this.MatchSetType || this.EstOvestScore >= (int)this.MatchSetType;
            }
            else
            {
                completed = this.currentSet >= this.numberOfSets;
            }

            if (completed)
            {
                this.MatchStatus = MatchStatus.Completed;
                IMessage eventMessage = this.messageFactory.CreateEventMessageScoponeMatchFinished(this.nordSudScoreTable, this.estOvestScoreTable);
                this.session.SendMessageToAll(eventMessage);
                this.OnMatchCompleted(new MatchEventArgs(this.MatchId, this.MatchName));
            }
            else
            {
                IMessage ssc = this.messageFactory.CreateEventMessageScoponeSetCompleted(this.nordSudScoreTable, this.estOvestScoreTable);
                this.session.SendMessageToAll(ssc);
                this.OnSetSetCompleted(new SetEventArgs(this.MatchId, this.MatchName, this.MatchSetType, this.currentSet));
                this.currentSet++;
                this.currentSetStarted = false;
            }
            this.nordSudScoreTable.Reset();
            this.estOvestScoreTable.Reset();
        }

        private void RecreateMatchStructures()
        {
            this.PlayingCardStack = new ScoponeCardStack();
            this.discardCardSet = new ScoponeCardSet();
            this.nsCardSetOnTable = new ScoponeCardSet();
            this.eoCardSetOnTable = new ScoponeCardSet();
            this.lastTakerPosition = OnTablePosition.None;

            foreach (OnTablePosition position in positions)
            {
                ServerPlayer player = this.GetPlayerAt(position);
                if (player != null)
                {
                    player.ScoponePlayingCardSet.ListOfPlayingCards.Clear();
                    player.ChangeMatchStatus(PlayerMatchStatus.NotSet);
                    player.CanDiscard = false;

                    this.leavedUserCards[(int)position] = new ScoponeCardSet();
                    this.leavedUsersCanDiscardStatus[(int)position] = false;
                    this.leavedUsersMatchStatus[(int)position] = PlayerMatchStatus.NotSet;
                }
            }
        }

        /// <summary>Scopone has no discard set to take: the takes are made by DiscardCard.</summary>
        public override void TakeDiscardCardSet(Guid playerId)
        {
        }

        /// <summary>Scopone has no pozzetti.</summary>
        public override void TakePozzetto(Guid playerId)
        {
        }

        /// <summary>Turn for.</summary>
        /// <param name="playerId">Player that has to discard the card.</param>
        public override void TurnFor(Guid playerId)
        {
            IPlayer p = this.GetPlayerById(playerId);
            this.sideInTurn = p.TablePosition;
            p.TurnFor();
            IMessage message = this.messageFactory.CreateEventMessageTurnFor(playerId);
            this.session.SendMessageToAll(message);
            this.OnPlayerTurnedFor(new PlayerEventArgs(p));
        }

        /// <summary>Ready to play.</summary>
        /// <param name="playerId">Player who is ready to play.</param>
        public override void ReadyToPlay(Guid playerId)
        {
            IPlayer player = this.GetPlayerById(playerId);
            if (((ServerPlayer)player).TablePosition == OnTablePosition.None)
            {
                return;
            }
            player.ReadyToPlay();
            IMessage message = this.messageFactory.CreateEventMessageReadyToPlay(player.PlayerId);
            this.session.SendMessageToAll(message);
            this.OnPlayerReadyToPlay(new PlayerEventArgs(player));

            //If settings are OK and every body is ready to play
            if (!this.AllPlayersReadyToPlay())
            {
                return;
            }
            if (this.currentSet == 0)
            {
                this.currentSet = 1;
                this.nordSudScoreTable.Reset();
                this.nordSudScoreTable.ResetGrandTotal();
                this.estOvestScoreTable.Reset();
                this.estOvestScoreTable.ResetGrandTotal();
                this.MatchStatus = MatchStatus.Started;
                this.OnMatchStarted(new MatchEventArgs(this.MatchId, this.MatchName));
                //Invio messaggio di partita cominciata a tutti i giocatori
                message = this.messageFactory.CreateEventMessageMatchStarted();
                this.session.SendMessageToAll(message);
            }
            //Invio messaggio di mano iniziata a tutti i giocatori
            message = this.messageFactory.CreateEventMessageSetStarted(this.CurrentSet);
            this.session.SendMessageToAll(message);
            this.OnSetStarted(new SetEventArgs(this.MatchId, this.MatchName, this.MatchSetType, this.currentSet));
            this.currentSetStarted = true;
            this.RecreateMatchStructures();
            this.SetNextPlayerWhoStartSet();
            //Faccio partire il gioco
            this.Shuffle(this.NordPlayer.PlayerId);
            this.CutCardStack(this.EstPlayer.PlayerId);
            this.DistributesCards(this.NordPlayer.PlayerId, NUMBER_OF_CARDS);

            //Invio le carte agli utenti
            IMessage command = this.messageFactory.CreateCommandMessageDistributeCards(this.NordPlayer.PlayerId);
            foreach (OnTablePosition position in positions)
            {
                ServerPlayer seated = this.GetPlayerAt(position);
                if (seated != null)
                {
                    IMessage response = this.messageFactory.CreateResponseMessageScoponeDistributeCards(command, seated.PlayerId, seated.ScoponePlayingCardSet);
                    seated.SendMessage(response);
                }
            }
            this.UpdateMatchSteps();
        }

        private bool AllPlayersReadyToPlay()
        {
            bool ret = false;
            if (this.MatchType == MatchType.TwoPlayer)
            {
                ret = this.IsPositionOccupied(OnTablePosition.Nord) &&
                    this.IsPositionOccupied(OnTablePosition.Est) &&
                    this.NordPlayer.IsReadyToPlay &&
                    this.EstPlayer.IsReadyToPlay;
            }
            else if (this.MatchType == MatchType.FourPlayer)
            {
                ret = true;
                foreach (OnTablePosition position in positions)
                {
                    ret = ret && this.IsPositionOccupied(position) && this.GetPlayerAt(position).IsReadyToPlay;
                }
            }
            return ret;
        }

        private ServerPlayer GetRandomFirst(int NUMPLAYERS)
        {
            int total = (NUMPLAYERS == 2) ? 2 : 4;
            Random rndClass = new Random();
            switch (rndClass.Next(total) + 1)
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
            if (this.playerWhoStartSet == null)
            {
                this.playerWhoStartSet = this.GetRandomFirst((int)this.MatchType);
            }
            else
            {
                // The next player in turn order starts the next set
                this.playerWhoStartSet = this.GetNextPlayerInTurn(this.playerWhoStartSet);
            }
            this.SetPlayerInTurn(this.playerWhoStartSet);
        }

        private ServerPlayer GetNextPlayerInTurn(ServerPlayer player)
        {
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
                if (player.TablePosition == OnTablePosition.Est)
                {
                    this.sideInTurn = OnTablePosition.Nord;
                    nextPlayer = this.NordPlayer;
                }
                else
                {
                    this.sideInTurn = OnTablePosition.Est;
                    nextPlayer = this.EstPlayer;
                }
            }
            return nextPlayer;
        }

        private void SetPlayerInTurn(ServerPlayer player)
        {
            player.ChangeMatchStatus(PlayerMatchStatus.IsPlayingInTurn);
            this.leavedUsersMatchStatus[(int)player.TablePosition] = PlayerMatchStatus.IsPlayingInTurn;
            this.sideInTurn = player.TablePosition;
            IMessage message = this.messageFactory.CreateEventMessageTurnFor(player.PlayerId);
            this.session.SendMessageToAll(message);
            this.OnPlayerTurnedFor(new PlayerEventArgs(player.PlayerId, player.Username));
        }

        /// <summary>Change the status of the player.</summary>
        /// <param name="playerId">Player.</param>
        /// <param name="status">New status.</param>
        public override void ChangeStatus(Guid playerId, PlayerPersonalStatus status)
        {
            IPlayer player = this.GetPlayerById(playerId);
            player.ChangeStatus(status);
            IMessage message = this.messageFactory.CreateEventMessagePlayerChangedStatus(player.PlayerId, System.Convert.ToInt32(status));
            this.session.SendMessageToAll(message);
            this.OnPlayerChangedStatus(new PlayerEventArgs(player));
        }

        public override void ObserveMatch(Guid playerId)
        {
            ServerPlayer player = (ServerPlayer)this.GetPlayerById(playerId);
            player.ChangeMatchStatus(PlayerMatchStatus.IsObserving);
            player.TablePosition = OnTablePosition.None;
            if (this.AllowObservers)
            {
                this.numOfObservers++;
                IMessage message = this.messageFactory.CreateEventMessagePlayerObservingMatch(player.PlayerId);
                this.session.SendMessageToAll(message);
                this.OnPlayerObservingMatch(new PlayerEventArgs(player));
            }
        }

        public override void SetPlayerPosition(Guid playerId, OnTablePosition position)
        {
            ServerPlayer player = (ServerPlayer)GetPlayerById(playerId);
            if (!this.CanTakePositionInMatch(player))
            {
                return;
            }
            if (!this.IsPositionOccupied(position) && this.MatchStatus != MatchStatus.Completed)
            {
                this.TakePosition(player, position);
            }
            else
            {
                this.ObserveMatch(playerId);
            }
        }

        private void TakePosition(ServerPlayer player, OnTablePosition position)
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
            this.OnPlayerSetPosition(new PlayerEventArgs(player));
        }

        private bool CanTakePositionInMatch(ServerPlayer player)
        {
            bool returnBool = true;
            bool allowed = true;
            string username = player.Username;

            try
            {
                string utenteDestro = this.MatchName.ToLower().Replace("il tavolo di ", "").Trim();

                if (this.TorneoID > 0)
                {
                    return true;
                }

                foreach (OnTablePosition position in positions)
                {
                    ServerPlayer seated = this.GetPlayerAt(position);
                    if (seated != null && this.players.Contains(seated.PlayerId))
                    {
                        allowed = MatchBlackList.CanTakePosition(username, seated.Username, this.parentMatchChannel.MatchChannelName) && allowed;
                        if (seated.Username.ToLower() == utenteDestro)
                        {
                            returnBool = MatchBlackList.CheckUserBlackList(username, utenteDestro);
                        }
                    }
                }
            }
            catch
            {
            }

            return returnBool && allowed;
        }

        public void SetPlayerPosition(Guid playerId, OnTablePosition position, out MatchSetPositionResult result)
        {
            result = MatchSetPositionResult.Occupato;
            ServerPlayer player = (ServerPlayer)GetPlayerById(playerId);

            bool allowToPutPosition = false;
            this.logger.Warn("PLAYER TRY TO KEEP POSITION : " + player.Username + " WHILE ALLOWOTHERPLAYERS=" + this.allowOtherPlayers);

            // GESTIONE DEI GIOCATORI CHE ABBANDONANO: SE CI SONO GIA' GIOCATORI IN ATTESA DI UN SUBENTRO, I GIOCATORI NON POSSONO PIU' ENTRARE
            if (!this.allowOtherPlayers)
            {
                string k1 = player.Username.ToLower();
                if (this.abandonedPlayers.ContainsKey(k1))
                {
                    allowToPutPosition = this.abandonedPlayers[k1] == position;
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

            if (!this.CanTakePositionInMatch(player))
            {
                result = MatchSetPositionResult.Blacked;
                this.RemoveBannedPlayer(player, PLAYER_FOREVER_BAN_CODE);
            }
            else if (BannedPlayersDirectory.IsBanned(player.Username) && !this.substitutedPlayers.ContainsKey(player.Username.ToLower()))
            {
                result = MatchSetPositionResult.Banned;
                this.RemoveBannedPlayer(player, SUBSTITUTION_BAN_CODE);
            }
            else
            {
                if (BannedPlayersDirectory.IsBanned(player.Username))
                {
                    BannedPlayersDirectory.RemovePlayer(player.Username);
                    this.substitutedPlayers.Remove(player.Username.ToLower());
                }
                if (!this.IsPositionOccupied(position) &&
                    this.MatchStatus != MatchStatus.Completed &&
                    allowToPutPosition)
                {
                    this.logger.Warn("PLAYER HAS SET POSITION : " + player.Username);
                    this.TakePosition(player, position);
                    result = MatchSetPositionResult.Libero;
                }
                else
                {
                    this.logger.Warn("PLAYER NOT HAS SET POSITION : " + player.Username);
                    this.ObserveMatch(playerId);
                }
            }
        }

        private void RemoveBannedPlayer(ServerPlayer player, int code)
        {
            this.session.RemoveUser(player.PlayerId);
            this.numOfUsers--;
            Monitor.Enter(this.players);
            this.players.Remove(player.PlayerId);
            Monitor.Exit(this.players);
            IMessage msg = new Message(MessageTypes.Event, code);
            msg.Body = player.Username;
            this.SendMessageToPlayers(msg);
        }

        #region Match Private Methods

        public void SetMatchSetType(MatchSetType matchSetType)
        {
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

        private ServerPlayer GetPlayerAt(OnTablePosition position)
        {
            switch (position)
            {
                case OnTablePosition.Nord:
                    return this.NordPlayer;
                case OnTablePosition.Ovest:
                    return this.OvestPlayer;
                case OnTablePosition.Sud:
                    return this.SudPlayer;
                case OnTablePosition.Est:
                    return this.EstPlayer;
            }
            return null;
        }

        private IPlayer GetSeatedPlayer(OnTablePosition position)
        {
            return this.IsPositionOccupied(position) ? this.GetPlayerAt(position) : null;
        }

        private void SetPlayerInMatch(ServerPlayer player, OnTablePosition position)
        {
            this.leavedUsers[(int)position] = false;
            this.leavedUsernames[(int)position] = player.Username;
            switch (position)
            {
                case OnTablePosition.Nord:
                    this.NordPlayer = player;
                    break;
                case OnTablePosition.Ovest:
                    this.OvestPlayer = player;
                    break;
                case OnTablePosition.Sud:
                    this.SudPlayer = player;
                    break;
                case OnTablePosition.Est:
                    this.EstPlayer = player;
                    break;
            }
            player.SetPosition(position);
            player.CanDiscard = this.leavedUsersCanDiscardStatus[(int)position];
            player.ChangeMatchStatus(this.leavedUsersMatchStatus[(int)position]);
            if (this.NumberOfPlayers == (int)this.MatchType)
            {
                this.abandonTimer.Enabled = false;
                this.abandonTimer.Stop();
                this.currentPoll = null;
            }
        }

        /// <summary>
        /// Each pair scores its taken cards (ScoponeCardSet.GetScore); the pair with the higher
        /// primiera value gets one point more.
        /// </summary>
        private void ComputeCardsOnTableScore()
        {
            this.nsCardSetOnTable.GetScore();
            this.eoCardSetOnTable.GetScore();
            this.nsCardSetOnTable.PrimieraDone = this.nsCardSetOnTable.PrimieraValue > this.eoCardSetOnTable.PrimieraValue;
            this.eoCardSetOnTable.PrimieraDone = this.eoCardSetOnTable.PrimieraValue > this.nsCardSetOnTable.PrimieraValue;
            if (this.nsCardSetOnTable.PrimieraDone)
            {
                this.nsCardSetOnTable.Score += 1;
            }
            if (this.eoCardSetOnTable.PrimieraDone)
            {
                this.eoCardSetOnTable.Score += 1;
            }
            this.nordSudScoreTable.CardsOnTableScore = this.nsCardSetOnTable.Score;
            this.estOvestScoreTable.CardsOnTableScore = this.eoCardSetOnTable.Score;
        }

        private void ComputeFinalScore()
        {
            ComputeCardsOnTableScore();
            this.nordSudScoreTable.UpdateGrandTotal();
            this.estOvestScoreTable.UpdateGrandTotal();
            this.nordSudScoreTable.VictorPoint = 0;
            this.estOvestScoreTable.VictorPoint = 0;
            if (this.TorneoID > 0)
            {
                int ds = Math.Abs(this.nordSudScoreTable.GrandTotal - this.estOvestScoreTable.GrandTotal);
                int vpRiusciti = Sfida.GetVPByTorneoID(this.TorneoID, ds);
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
            return !this.leavedUsers[(int)position];
        }

        private SortedList<int, string> CreateAllowedResponsesForAbandon()
        {
            SortedList<int, string> allowedResponses = new SortedList<int, string>();
            allowedResponses.Add(0, "Attendi il giocatore");
            allowedResponses.Add(1, "Consenti subentro");
            allowedResponses.Add(3, "Chiudi la partita");
            return allowedResponses;
        }

        private SortedList<int, string> CreateAllowedResponsesForWaitAnother()
        {
            SortedList<int, string> allowedResponses = new SortedList<int, string>();
            allowedResponses.Add(2, "Attendi un subentro");
            allowedResponses.Add(3, "Chiudi la partita");
            return allowedResponses;
        }

        private SortedList<int, string> CreateAllowedResponsesForAbandonRequest()
        {
            SortedList<int, string> allowedResponses = new SortedList<int, string>();
            allowedResponses.Add(4, "Consenti abbandono");
            allowedResponses.Add(5, "Rifiuta abbandono");
            return allowedResponses;
        }

        private SortedList<int, string> CreateAllowedResponsesForTechnicalAbandonRequest()
        {
            SortedList<int, string> allowedResponses = new SortedList<int, string>();
            allowedResponses.Add(8, "Consenti abbandono tecnico");
            allowedResponses.Add(9, "Rifiuta abbandono tecnico");
            return allowedResponses;
        }

        private SortedList<int, string> CreateAllowedResponsesForSuspensionRequest()
        {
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
            this.MatchSteps.Add(ZipLib.GetCompressedString(this.Serialize()));
        }

        public override void SaveMatchModel()
        {
            try
            {
                if (this.MatchStatus != MatchStatus.WaitForStart && this.MatchStatus != MatchStatus.Completed)
                {
                    string[] usernames = new string[(int)this.MatchType];
                    MatchDataGateway matchGateway = new MatchDataGateway();
                    for (int i = 0; i < usernames.Length; i++)
                    {
                        usernames[i] = this.leavedUsernames[i + 1];
                    }
                    string matchData = this.Serialize();
                    if (this.matchID == 0)
                    {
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
                this.logger.Error(e);
            }
        }

        public override void RetrieveMatchModel()
        {
            try
            {
                MatchDataGateway matchGateway = new MatchDataGateway();
                string retrivedMatchData = string.Empty;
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
            return PlayersDirectory.GetPlayers(this.players);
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

        private void SendMessageToPlayers(IMessage message)
        {
            this.SendMessageToPlayers(message, Guid.Empty);
        }

        private void SendMessageToPlayers(IMessage message, Guid playerIdToExclude)
        {
            foreach (OnTablePosition position in positions)
            {
                ServerPlayer player = this.GetPlayerAt(position);
                if (this.IsPositionOccupied(position) && player != null && player.PlayerId != playerIdToExclude)
                {
                    IMessage m = message.Clone();
                    m.SenderId = Guid.Empty;
                    m.DestinationId = player.PlayerId;
                    m.ContainerId = this.MatchId;
                    this.session.SendMessage(m);
                }
            }
        }

        private int GetPoints(int NOS, double diffScore)
        {
            int points = 0;
            switch (NOS)
            {
                case 1:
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
            double ifRow = (NOS == 1) ? diffScore / 200 : diffScore / 100;
            return Convert.ToInt32(Math.Round(ifRow)) + points;
        }

        private int ComputePenaltyForAbandon(OnTablePosition position)
        {
            return this.ComputePenaltyForAbandon(position, false);
        }

        private int ComputePenaltyForAbandon(OnTablePosition position, bool scoresAlreadyComputed)
        {
            if (!scoresAlreadyComputed)
            {
                this.ComputeCardsOnTableScore();
            }
            // Clono le variabili di punteggio
            ScoponeScoreTable nordSud = (ScoponeScoreTable)this.nordSudScoreTable.Clone();
            ScoponeScoreTable estOvest = (ScoponeScoreTable)this.estOvestScoreTable.Clone();
            if (!scoresAlreadyComputed)
            {
                nordSud.UpdateGrandTotal();
                estOvest.UpdateGrandTotal();
            }

            int score = 0;
            double diffScore = 0.0;
            if (position == OnTablePosition.Nord || position == OnTablePosition.Sud)
            {
                diffScore = estOvest.GrandTotal - nordSud.GrandTotal;
            }
            else if (position == OnTablePosition.Est || position == OnTablePosition.Ovest)
            {
                diffScore = nordSud.GrandTotal - estOvest.GrandTotal;
            }
            if (diffScore > 0)
            {
                score = GetPoints(this.numberOfSets, diffScore) * 2;
            }
            return score;
        }

        private string Serialize()
        {
            StringBuilder sb = new StringBuilder();
            sb.AppendFormat("<match name=\"{0}\" type=\"{1}\" setType=\"{2}\" status=\"{3}\" allowObservers=\"{4}\" sideInTurn=\"{5}\" currentSet=\"{6}\" currentSetStarted=\"{7}\" lastTaker=\"{8}\">",
                this.MatchName,
                (int)this.MatchType,
                (int)this.MatchSetType,
                (int)this.MatchStatus,
                this.AllowObservers,
                (int)this.sideInTurn,
                this.CurrentSet,
                this.CurrentSetStarted,
                (int)this.lastTakerPosition);

            sb.AppendFormat("<nordSudScoreTable>{0}</nordSudScoreTable>", this.nordSudScoreTable.Serialize());
            sb.AppendFormat("<estOvestScoreTable>{0}</estOvestScoreTable>", this.estOvestScoreTable.Serialize());
            sb.AppendFormat("<playingCardStack>{0}</playingCardStack>", this.playingCardStack.Serialize());
            sb.AppendFormat("<discardCardSet>{0}</discardCardSet>", this.discardCardSet.Serialize());
            sb.AppendFormat("<nordSudCardSetOnTable>{0}</nordSudCardSetOnTable>", this.nsCardSetOnTable.Serialize());
            sb.AppendFormat("<estOvestCardSetOnTable>{0}</estOvestCardSetOnTable>", this.eoCardSetOnTable.Serialize());

            sb.Append("<players>");
            foreach (OnTablePosition position in positions)
            {
                if (this.leavedUsernames[(int)position].Length > 0)
                {
                    string tag = position.ToString().ToLower();
                    sb.AppendFormat("<{0} username=\"{1}\" canDiscard=\"{2}\" matchStatus=\"{3}\">", tag, this.leavedUsernames[(int)position],
                        this.leavedUsersCanDiscardStatus[(int)position], (int)this.leavedUsersMatchStatus[(int)position]);
                    sb.Append(this.leavedUserCards[(int)position].Serialize());
                    sb.AppendFormat("</{0}>", tag);
                }
            }
            sb.Append("</players>");

            sb.Append("</match>");
            return sb.ToString();
        }

        private void Deserialize(string modelData)
        {
            Regex matchRegex = new Regex("<match name=\"(?<name>[^\"]+)\" type=\"(?<type>[^\"]+)\" setType=\"(?<setType>[^\"]+)\" status=\"(?<status>[^\"]+)\" allowObservers=\"(?<allowObservers>[^\"]+)\" sideInTurn=\"(?<sideInTurn>[^\"]+)\" currentSet=\"(?<currentSet>[^\"]+)\" currentSetStarted=\"(?<currentSetStarted>[^\"]+)\" lastTaker=\"(?<lastTaker>[^\"]+)\">", RegexOptions.IgnoreCase);
            Match mtchFather = matchRegex.Match(modelData);
            if (mtchFather.Success)
            {
                MatchName = mtchFather.Groups["name"].Value;
                MatchType = (MatchType)System.Convert.ToInt32(mtchFather.Groups["type"].Value);
                MatchStatus = (MatchStatus)System.Convert.ToInt32(mtchFather.Groups["status"].Value);
                AllowObservers = System.Convert.ToBoolean(mtchFather.Groups["allowObservers"].Value);
                this.sideInTurn = (OnTablePosition)System.Convert.ToInt32(mtchFather.Groups["sideInTurn"].Value);
                this.currentSet = System.Convert.ToInt32(mtchFather.Groups["currentSet"].Value);
                this.currentSetStarted = System.Convert.ToBoolean(mtchFather.Groups["currentSetStarted"].Value);
                this.lastTakerPosition = (OnTablePosition)System.Convert.ToInt32(mtchFather.Groups["lastTaker"].Value);
                SetMatchSetType((MatchSetType)System.Convert.ToInt32(mtchFather.Groups["setType"].Value));
            }

            string data;
            if (this.ReadElement(modelData, "nordSudScoreTable", out data))
            {
                this.nordSudScoreTable.Deserialize(data);
            }
            if (this.ReadElement(modelData, "estOvestScoreTable", out data))
            {
                this.estOvestScoreTable.Deserialize(data);
            }
            if (this.ReadElement(modelData, "playingCardStack", out data))
            {
                this.playingCardStack.Deserialize(data);
            }
            if (this.ReadElement(modelData, "discardCardSet", out data))
            {
                this.discardCardSet.Deserialize(data);
            }
            if (this.ReadElement(modelData, "nordSudCardSetOnTable", out data))
            {
                this.nsCardSetOnTable.Deserialize(data);
            }
            if (this.ReadElement(modelData, "estOvestCardSetOnTable", out data))
            {
                this.eoCardSetOnTable.Deserialize(data);
            }

            foreach (OnTablePosition position in positions)
            {
                Regex playerRegex = new Regex(string.Format("<{0} username=\"(?<username>[^\"]+)\" canDiscard=\"(?<canDiscard>[^\"]+)\" matchStatus=\"(?<matchStatus>[^\"]+)\">(?<cardSet>.*)</{0}>", position.ToString().ToLower()), RegexOptions.IgnoreCase);
                Match mtchPlayer = playerRegex.Match(modelData);
                if (mtchPlayer.Success)
                {
                    string username = mtchPlayer.Groups["username"].Value;
                    ScoponeCardSet newCardSet = new ScoponeCardSet();
                    newCardSet.Deserialize(mtchPlayer.Groups["cardSet"].Value);
                    this.leavedUsernames[(int)position] = username;
                    this.leavedUserCards[(int)position] = newCardSet;
                    this.leavedUsersCanDiscardStatus[(int)position] = System.Convert.ToBoolean(mtchPlayer.Groups["canDiscard"].Value);
                    this.leavedUsersMatchStatus[(int)position] = (PlayerMatchStatus)System.Convert.ToInt32(mtchPlayer.Groups["matchStatus"].Value);
                    this.abandonedPlayers.Add(username.ToLower(), position);
                }
            }
        }

        private bool ReadElement(string modelData, string name, out string data)
        {
            Match m = new Regex(string.Format("<{0}>(?<data>.*)</{0}>", name), RegexOptions.IgnoreCase).Match(modelData);
            data = m.Groups["data"].Value;
            return m.Success;
        }
    }
}
