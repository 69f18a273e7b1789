/*
 * Keeps a client-side model of one card match in step with messages arriving over a ClientSession.
 * The model covers seats, per-seat card counts, the discard pile, melds on the table, pozzetto
 * flags and the two team score tables. After Initialize subscribes to the session, incoming event,
 * command and document messages each go through a switch-based processor that first updates this
 * shared state and then raises the matching event for listeners. Most player actions go the other
 * way as one outgoing message, and their effect comes back later as an incoming event. A few
 * methods (seat request, pozzetto, match refresh, observer refresh, substitution) instead block on
 * a reply matched by the sent message's id.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;
using System.Runtime.CompilerServices;
using Ixlarix.CommunicationLayer;
using Ixlarix.CommunicationLayer.Client;
using Ixlarix.GameManagement.Types;
using log4net;
using log4net.Config;

namespace Ixlarix.GameManagement.Client
{
	/// <summary>
	/// Card counts and pozzetto ownership are stored twice: on each seated ClientPlayer and in
	/// five-slot arrays indexed by (int)OnTablePosition. Event handlers update both copies. A
	/// player who takes a seat later is given the values the arrays hold for that seat.
	/// </summary>
	public class ClientMatch : BaseMatch
	{


		/// <summary>
		/// Raised for command 2033 with the poll's transaction id and the allowed responses. A vote
		/// is sent back with SendResponseToPoll.
		/// </summary>
		public event PollEventHandler PollRequested;
		/// <summary>
		/// Raised for poll results (event 1026) and also when a player is granted an abandon
		/// (events 1027 and 2040).
		/// </summary>
		public event PollEventHandler PollCompleted;
		/// <summary>
		/// These six events report the yes/no reply to RequestToAbandon, RequestTechnicalAbandon
		/// and RequestToSuspend. They are raised only from ProcessDocumentMessage, and each carries
		/// EventArgs.Empty.
		/// </summary>
		public event EventHandler AbandonRequestAllowed;
		public event EventHandler AbandonRequestRefused;
		public event EventHandler TechnicalAbandonRequestAllowed;
		public event EventHandler TechnicalAbandonRequestRefused;
		public event EventHandler SuspensionRequestAllowed;
		public event EventHandler SuspensionRequestRefused;
		/// <summary>
		/// Raised for event 1032 with the raw message body as text, an empty Guid as sender and an
		/// empty string as third argument.
		/// </summary>
		public event BlackListDeniedEventHandler BlackListDenied;
		/// <summary>
		/// Show and hide carry no cards. They are raised by the two pozzetto commands in
		/// ProcessCommandMessage.
		/// </summary>
		public event System.EventHandler ShowPozzetto;
		public event System.EventHandler HidePozzetto;

		protected void OnBlackListDenied(ChatMessageEventArgs e)
		{
			if (BlackListDenied != null)
			{
				BlackListDenied(this, e);
			}
		}

		public CardSet TopPozzetto
		{
			get { return topPozzetto; }
			set { topPozzetto = value; }
		}

		public CardSet BottomPozzetto
		{
			get { return bottomPozzetto; }
			set { bottomPozzetto = value; }
		}

		// Instances fields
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
		/// Local count of cards left in the stack. It starts at CARDSTACK_NUMBER, is recomputed at
		/// each set start or end by RecreateMatchStructures, drops by one on each event 1007, and
		/// is overwritten by UpdateMatchForObserver.
		/// </summary>
		public int PlayingCardStackNumber
		{
			get { return playingCardStackNumber; }
		}
		/// <summary>
		/// The backing field is public and is replaced with a new CardSet at each set boundary. A
		/// reference taken earlier stops following the live pile.
		/// </summary>
		public CardSet DiscardCardSet
		{
			get { return discardCardSet; }
			set { discardCardSet = value; }
		}
		/// <summary>
		/// Melds on the table for the Nord/Sud side, keyed by CardSetId with CardSet values. A
		/// pulled-down set with a known id replaces the stored one, and the side's
		/// CardsOnTableScore is then re-summed over all values.
		/// </summary>
		public Hashtable NSCardSetOnTable
		{
			get { return nsCardSetOnTable; }
			set { nsCardSetOnTable = value; }
		}
		public Hashtable EOCardSetOnTable
		{
			get { return eoCardSetOnTable; }
			set { eoCardSetOnTable = value; }
		}
		/// <summary>
		/// Reset to false by RecreateMatchStructures. TakePozzetto reads these two flags to decide
		/// whether to wait for the server's pozzetto reply.
		/// </summary>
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
		/// <summary>
		/// Team flags are set by event 1022 when either seat of the team takes a pozzetto, and are
		/// overwritten by UpdateMatchForObserver.
		/// </summary>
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
		/// These read the per-seat array rather than the ClientPlayer, so they describe the seat
		/// whoever currently sits there.
		/// </summary>
		public bool NordPozzettoTaken
		{
			get { return playersPozzettoTaken[(int) OnTablePosition.Nord]; }
		}
		public bool EstPozzettoTaken
		{
			get { return playersPozzettoTaken[(int) OnTablePosition.Est]; }
		}
		public bool SudPozzettoTaken
		{
			get { return playersPozzettoTaken[(int) OnTablePosition.Sud]; }
		}
		public bool OvestPozzettoTaken
		{
			get { return playersPozzettoTaken[(int) OnTablePosition.Ovest]; }
		}
		/// <summary>
		/// Seat fields are set only through SetPlayerInMatch and are nulled by UpdateMatch before
		/// reseating. A player leaving marks the seat empty in leavedUsers but leaves this field
		/// assigned.
		/// </summary>
		public ClientPlayer NordPlayer
		{
			get { return nordPlayer; }
			set { nordPlayer = value; }
		}
		public ClientPlayer OvestPlayer
		{
			get { return ovestPlayer; }
			set { ovestPlayer = value; }
		}
		public ClientPlayer SudPlayer
		{
			get { return sudPlayer; }
			set { sudPlayer = value; }
		}
		public ClientPlayer EstPlayer
		{
			get { return estPlayer; }
			set { estPlayer = value; }
		}
		public ClientPlayer PlayerInTurn
		{
			get
			{
				// Seats are checked in the order Nord, Est, Ovest, Sud, and the first non-null
				// seat whose player IsInTurn wins. The result is null when no seated player is in
				// turn.
				ClientPlayer playerInTurn = null;

				if (NordPlayer != null && NordPlayer.IsInTurn)
				{
					playerInTurn = NordPlayer;
				}
				else if (EstPlayer != null && EstPlayer.IsInTurn)
				{
					playerInTurn = EstPlayer;
				}
				else if (OvestPlayer != null && OvestPlayer.IsInTurn)
				{
					playerInTurn = OvestPlayer;
				}
				else if (SudPlayer != null && SudPlayer.IsInTurn)
				{
					playerInTurn = SudPlayer;
				}
				return playerInTurn;
			}
		}
		public int NordSudScore
		{
			// GrandTotal is read from whatever table is current. Events 1004 and 1020 and
			// UpdateMatchForObserver replace the table object, so a ScoreTable reference held
			// elsewhere can go stale.
			get { return nordSudScoreTable.GrandTotal; }
		}
		public ScoreTable NordSudScoreTable
		{
			get { return nordSudScoreTable; }
			set { nordSudScoreTable = value; }
		}
		public int EstOvestScore
		{
			get { return estOvestScoreTable.GrandTotal; }
		}
		public ScoreTable EstOvestScoreTable
		{
			get { return estOvestScoreTable; }
		}
		public bool CurrentSetStarted
		{
			get { return currentSetStarted; }
		}
		public ClientMatchChannel ParentMatchChannel
		{
			// The first constructor does not assign parentMatchChannel, so this cast only yields a
			// channel when the second constructor was used or the field was set elsewhere.
			get { return (ClientMatchChannel) parentMatchChannel; }
		}
		public OnTablePosition CurrentPlayerPosition
		{
			get { return currentPlayerPosition; }
		}
		public override int NumberOfPlayers
		{
			get
			{
				// Counts seats whose leavedUsers slot is false, not the numOfPlayers counter.
				// Example: Nord and Sud seated, Est and Ovest empty gives 1 + 0 + 0 + 1 = 2.
				int nop = 0;

				nop += Convert.ToInt32(IsPositionOccupied(OnTablePosition.Nord));
				nop += Convert.ToInt32(IsPositionOccupied(OnTablePosition.Est));
				nop += Convert.ToInt32(IsPositionOccupied(OnTablePosition.Ovest));
				nop += Convert.ToInt32(IsPositionOccupied(OnTablePosition.Sud));

				return nop;
			}
		}
		public bool IsMatchSuspended
		{
			get
			{
				// Compares the seat count with the integer value of MatchType. If that value is 4
				// and three seats are occupied, 3 < 4 makes this true. This is separate from the
				// IsSuspended method, which reads MatchStatus.
				bool isSuspended = (NumberOfPlayers < (int) MatchType);
				return isSuspended;
			}
		}
		public CardStack PlayingCardStack
		{
			get { return playingCardStack; }
			set { playingCardStack = value; }
		}
		public ArrayList MatchSteps
		{
			get { return matchSteps; }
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
		/// <summary>
		/// DurataTurno and the three time fields start at 120. Both UpdateMatch overloads overwrite
		/// them, and nothing else in this class changes them.
		/// </summary>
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

		// Events
		public event LastTurnRoundEventHandler TurnLastRound;
		/// <summary>
		/// Raised only from event 1031 with the match guid and the mapped seat position.
		/// </summary>
		protected void OnTurnLastRound(Ixlarix.CommunicationLayer.LeavedMatchEventArgs e)
		{
			if (TurnLastRound != null)
			{
				TurnLastRound(this, e);
			}
		}

		// Instanced fields
		private CardStack playingCardStack = new CardStack(true);
		private ArrayList matchSteps = new ArrayList();
		private int durataTurno = 120;
		private int timeLessFourCards = 120;
		private int timeLessTenCards = 120;
		private int timeMoreTenCards = 120;

		// Constructors
		public ClientMatch(ClientSession session)
		{

			// Both constructors do the same setup, and only the second also stores
			// parentMatchChannel. The session's id and name become the match id and name, and the
			// status starts at WaitForStart.
			firstPozzettoTaken = false;
			secondPozzettoTaken = false;
			nordSudPozzettoTaken = false;
			estOvestPozzettoTaken = false;

			this.session = session;

			MatchId = this.session.SessionId;
			MatchName = this.session.SessionName;
			MatchType = MatchType.NotSpecified;
			matchStatus = MatchStatus.WaitForStart;
			numOfPlayers = 0;
			numOfObservers = 0;
			// The stack count starts at the full CARDSTACK_NUMBER (108) until the first set start
			// recomputes it.
			playingCardStackNumber = CARDSTACK_NUMBER;

			logger = LogManager.GetLogger(GetType());

			discardCardSet = new CardSet();
			nsCardSetOnTable = new Hashtable();
			eoCardSetOnTable = new Hashtable();

			nordSudScoreTable = new ScoreTable();
			estOvestScoreTable = new ScoreTable();

			currentPlayerPosition = OnTablePosition.None;

			// Sized 5 and indexed by (int)OnTablePosition, so any position cast used as an index
			// must stay within 0..4.
			playersNumberOfCards = new int[5];
			playersPozzettoTaken = new bool[5];
			leavedUsers = new bool[5];

			// Filled by events 1027 and 2040 and queried by IsAllowedToExit.
			playersAllowedToAbandon = new List<Guid>();

			// Every slot starts marked as left, so NumberOfPlayers is 0 until SetPlayerInMatch
			// claims a seat.
			for (int i = 0; i < 5; i++)
			{
				leavedUsers[i] = true;
			}
		}
		public ClientMatch(ClientSession session, ClientMatchChannel parentMatchChannel)
		{

			firstPozzettoTaken = false;
			secondPozzettoTaken = false;
			nordSudPozzettoTaken = false;
			estOvestPozzettoTaken = false;

			this.session = session;

			MatchId = this.session.SessionId;
			MatchName = this.session.SessionName;
			MatchType = MatchType.NotSpecified;
			matchStatus = MatchStatus.WaitForStart;
			numOfPlayers = 0;
			numOfObservers = 0;
			playingCardStackNumber = CARDSTACK_NUMBER;

			logger = LogManager.GetLogger(GetType());

			discardCardSet = new CardSet();
			nsCardSetOnTable = new Hashtable();
			eoCardSetOnTable = new Hashtable();

			nordSudScoreTable = new ScoreTable();
			estOvestScoreTable = new ScoreTable();

			this.parentMatchChannel = parentMatchChannel;

			currentPlayerPosition = OnTablePosition.None;

			playersNumberOfCards = new int[5];
			playersPozzettoTaken = new bool[5];
			leavedUsers = new bool[5];

			playersAllowedToAbandon = new List<Guid>();

			for (int i = 0; i < 5; i++)
			{
				leavedUsers[i] = true;
			}
		}

		// Methods
		public override void Initialize()
		{
			// No incoming message reaches this match until Initialize runs, because the
			// constructors subscribe nothing. Handlers are added with +=, so a second call would
			// deliver each message twice.
			session.CommandMessageReceived += new MessageEventHandler(session_CommandMessageReceived);
			session.DocumentMessageReceived += new MessageEventHandler(session_DocumentMessageReceived);
			session.EventMessageReceived += new MessageEventHandler(session_EventMessageReceived);
			session.ErrorMessageReceived += new MessageEventHandler(session_ErrorMessageReceived);
			session.UserJoinedSession += new UserEventHandler(session_UserJoinedSession);
			session.UserLeavedSession += new UserEventHandler(session_UserLeavedSession);
		}
		public override void Destroy()
		{
			// Clears the local player list, destroys the session and empties the abandon
			// permissions.
			players.Clear();
			session.Destroy();

			playersAllowedToAbandon.Clear();
		}

		// Events management
		protected void session_UserJoinedSession(object sender, UserEventArgs e)
		{
			// Turns session user events into player events, keeping the admin and hidden-observer
			// flags. The leave path also copies Role.
			PlayerEventArgs e2 = new PlayerEventArgs(e.UserId, e.Username, e.IsAdmin, e.IsHiddenObserver);
			OnPlayerJoinedMatch(e2);
		}
		protected void session_UserLeavedSession(object sender, UserEventArgs e)
		{
			PlayerEventArgs e2 = new PlayerEventArgs(e.UserId, e.Username, e.IsAdmin, e.IsHiddenObserver);
			e2.Role = e.Role;
			OnPlayerLeavedMatch(e2);
		}

		/// <summary>
		/// Each On… raiser checks for subscribers first, so raising with no listeners does nothing.
		/// </summary>
		protected void OnPollRequested(PollEventArgs e)
		{
			if (PollRequested != null)
			{
				PollRequested(this, e);
			}
		}
		protected void OnShowPozzetto(EventArgs e)
		{
			if (null != ShowPozzetto)
			{
				ShowPozzetto(this, e);
			}
		}
		protected void OnHidePozzetto(EventArgs e)
		{
			if (null != HidePozzetto)
			{
				HidePozzetto(this, e);
			}
		}
		protected void OnPollCompleted(PollEventArgs e)
		{
			if (PollCompleted != null)
			{
				PollCompleted(this, e);
			}
		}
		protected void OnTechnicalAbandonRequestAllowed()
		{
			if (TechnicalAbandonRequestAllowed != null)
			{
				TechnicalAbandonRequestAllowed(this, EventArgs.Empty);
			}
		}
		protected void OnTechnicalAbandonRequestRefused()
		{
			if (TechnicalAbandonRequestRefused != null)
			{
				TechnicalAbandonRequestRefused(this, EventArgs.Empty);
			}
		}
		protected void OnAbandonRequestAllowed()
		{
			if (AbandonRequestAllowed != null)
			{
				AbandonRequestAllowed(this, EventArgs.Empty);
			}
		}
		protected void OnAbandonRequestRefused()
		{
			if (AbandonRequestRefused != null)
			{
				AbandonRequestRefused(this, EventArgs.Empty);
			}
		}
		protected void OnSuspensionRequestAllowed()
		{
			if (SuspensionRequestAllowed != null)
			{
				SuspensionRequestAllowed(this, EventArgs.Empty);
			}
		}
		protected void OnSuspensionRequestRefused()
		{
			if (SuspensionRequestRefused != null)
			{
				SuspensionRequestRefused(this, EventArgs.Empty);
			}
		}

		protected override void OnPlayerJoinedMatch(PlayerEventArgs e)
		{
			// A repeated join of the same id is ignored, so numOfUsers counts each user once. The
			// base handler still runs for every join.
			if (!players.Contains(e.UserId))
			{
				players.Add(e.UserId);

				numOfUsers++;
			}

			base.OnPlayerJoinedMatch(e);
		}
		protected override void OnPlayerLeavedMatch(PlayerEventArgs e)
		{
			// Only ids already in players adjust the counters. The player must be resolvable in
			// PlayersDirectory, because the cast result is dereferenced right away.
			if (players.Contains(e.UserId))
			{
				ClientPlayer player = (ClientPlayer) PlayersDirectory.GetPlayerById(e.UserId);

				if (!player.IsObserver)
				{
					// A leaving non-observer frees its seat, so NumberOfPlayers drops by one.
					// Observers only reduce the observer counter.
					leavedUsers[(int) player.TablePosition] = true;

					numOfUsers--;
					numOfPlayers--;
				}
				else
				{
					numOfUsers--;
					numOfObservers--;
				}

				players.Remove(e.UserId);

				// Set event parameter properties
				e.MatchStatus = player.PlayerMatchStatus;
			}
			// Runs even for ids not in players, so listeners hear about every leave.
			base.OnPlayerLeavedMatch(e);
		}

		// Stream Communication Delegates
		protected void session_CommandMessageReceived(object sender, MessageEventArgs e)
		{
			// Each session handler unwraps the message and hands it to the matching processor. The
			// error handler forwards nothing.
			IMessage msg = e.Message;
			this.ProcessCommandMessage(msg);
		}
		protected void session_DocumentMessageReceived(object sender, MessageEventArgs e)
		{
			IMessage msg = e.Message;
			this.ProcessDocumentMessage(msg);
		}
		protected void session_EventMessageReceived(object sender, MessageEventArgs e)
		{
			IMessage msg = e.Message;
			this.ProcessEventMessage(msg);
		}
		protected void session_ErrorMessageReceived(object sender, MessageEventArgs e)
		{
			IMessage msg = e.Message;
		}

		// Protocol messages manager
		protected override void ProcessEventMessage(IMessage eventMessage)
		{
			// Locals are shared by all cases. In C# a variable declared in one switch section is
			// in scope for the whole switch block, which is why e1 from case 1026 can be assigned
			// and used in cases 1027 and 2040.
			Guid senderId = Guid.Empty, matchSessionId = Guid.Empty;
			string username = string.Empty;
			string matchSessionName = string.Empty;
			int tmpPosition = 0, tmpPersonalStatus = 0;
			int cardsToDistribute = 0;
			Card discardedCard = null;
			MatchStatus suspensionStatus = MatchStatus.ArbitrationRequired;
			CardEventArgs cardEventArgs = null;
			CardStackEventArgs cardStackEventArgs = null;
			CardSetEventArgs cardSetEventArgs = null;
			PlayerEventArgs playerEventArgs = null;
			MatchEventArgs matchEventArgs = null;
			SetEventArgs setEventArgs = null;
			IPlayer player = null;
			int responseCode = -1;

			switch (eventMessage.Code)
			{
				case ProtocolCodes.EVT_MSG_MATCHCHANNEL_PLAYER_CHANGED_STATUS://1002

					GameProtocolMessageInterpreter.ParseEventMessagePlayerChangedStatus(eventMessage, out senderId, out tmpPersonalStatus);

					PlayerPersonalStatus playerPersonalStatus = PlayerPersonalStatus.Online;
					// The status arrives as an int and is cast directly to PlayerPersonalStatus.
					playerPersonalStatus = (PlayerPersonalStatus) tmpPersonalStatus;

					player = GetPlayerById(senderId);
					player.ChangeStatus(playerPersonalStatus);

					playerEventArgs = new PlayerEventArgs(senderId, player.Username);
					OnPlayerChangedStatus(playerEventArgs);

					break;

				case ProtocolCodes.EVT_MSG_PLAYER_SET_POSITION://1015

					// The position arrives as an int. The sender must be known to
					// PlayersDirectory, since SetPosition is called on the lookup result.
					GameProtocolMessageInterpreter.ParseEventMessagePlayerPositionSet(eventMessage, out senderId, out tmpPosition);

					OnTablePosition matchPosition = OnTablePosition.None;
					matchPosition = (OnTablePosition) tmpPosition;

					player = GetPlayerById(senderId);
					player.SetPosition(matchPosition);

					// Seating happens before the counts below are copied from the seat arrays. A
					// player who joins mid-set, such as a substitute, then shows the seat's
					// current card count and pozzetto state.
					SetPlayerInMatch(player, matchPosition);

					((ClientPlayer) player).NumberOfCards = playersNumberOfCards[(int) matchPosition];
					((ClientPlayer) player).HasPozzetto = playersPozzettoTaken[(int) matchPosition];

					// numOfPlayers is a separate counter from the seat flags that NumberOfPlayers
					// reads.
					numOfPlayers++;

					playerEventArgs = new PlayerEventArgs(senderId, player.Username);
					OnPlayerSetPosition(playerEventArgs);

					break;

				case ProtocolCodes.EVT_MSG_PLAYING_CARD_STACK_SHUFFLED://1010

					GameProtocolMessageInterpreter.ParseEventMessageCardStackShuffled(eventMessage, out senderId);

					player = GetPlayerById(senderId);

					// The username comes from the looked-up player, so the shuffler must be known.
					// The cut event in the next case passes an empty username instead.
					cardStackEventArgs = new CardStackEventArgs(player.PlayerId, player.Username);
					OnCardStackShuffled(cardStackEventArgs);

					break;

				case ProtocolCodes.EVT_MSG_PLAYING_CARD_STACK_CUTTED://1011

					GameProtocolMessageInterpreter.ParseEventMessageCardStackCutted(eventMessage, out senderId);

					cardStackEventArgs = new CardStackEventArgs(senderId, string.Empty);
					OnCardStackCutted(cardStackEventArgs);

					break;

				case ProtocolCodes.EVT_MSG_PLAYING_CARDS_DISTRIBUTED://1012

					// The dealt count replaces, rather than adds to, every non-observer's count
					// and seat slot. For example, a value of 11 sets each seated player to 11.
					GameProtocolMessageInterpreter.ParseEventMessageCardsDistributed(eventMessage, out senderId, out cardsToDistribute);

					// GetPlayers rebuilds the players field from the session users as a side
					// effect. This local hides that field for the rest of the switch block.
					PlayersCollection players = GetPlayers();

					foreach (ClientPlayer p in players)
					{
						if (!p.IsObserver)
						{
							p.NumberOfCards = cardsToDistribute;
							playersNumberOfCards[(int) p.TablePosition] = cardsToDistribute;
						}
					}

					cardStackEventArgs = new CardStackEventArgs(senderId, string.Empty);
					OnCardStackDistributed(cardStackEventArgs);

					break;

				case ProtocolCodes.EVT_MSG_PLAYING_DISCARD_SET_TAKEN://1009

					// The pile size is added before the pile is cleared. The reverse order would
					// add 0. Example: a player holding 3 cards who takes a 7-card pile ends with
					// 10.
					GameProtocolMessageInterpreter.ParseEventMessageDiscardSetTaken(eventMessage, out senderId);

					player = GetPlayerById(senderId);
					((ClientPlayer) player).NumberOfCards += DiscardCardSet.NumberOfCards;
					playersNumberOfCards[(int) player.TablePosition] += DiscardCardSet.NumberOfCards;
					DiscardCardSet.ListOfPlayingCards.Clear();

					cardSetEventArgs = new CardSetEventArgs(senderId, player.Username);
					OnDiscardSetTaken(cardSetEventArgs);

					break;

				case ProtocolCodes.EVT_MSG_PLAYING_POZZETTI_MAKED://1013

					// Raises the event with only the sender id and an empty username. No local
					// counts change.
					GameProtocolMessageInterpreter.ParseEventMessagePozzettiMaked(eventMessage, out senderId, out tmpPosition);

					cardStackEventArgs = new CardStackEventArgs(senderId, string.Empty);
					OnPozzettiMaked(cardStackEventArgs);

					break;

				case ProtocolCodes.EVT_MSG_PLAYING_POZZETTO_TAKEN://1022

					GameProtocolMessageInterpreter.ParseEventMessagePozzettoTaken(eventMessage, out senderId);

					player = GetPlayerById(senderId);

					// The pozzetto adds 11 cards for any type other than ThreePlayer and 18 for
					// ThreePlayer. Example: Sud holding 0 cards in a four-player match goes to 11,
					// and the Nord/Sud flag is set.
					if (MatchType != Ixlarix.GameManagement.Types.MatchType.ThreePlayer)
					{
						((ClientPlayer) player).NumberOfCards += POZZETTO_TWO_FOUR_PLAYER;
						playersNumberOfCards[(int) player.TablePosition] += POZZETTO_TWO_FOUR_PLAYER;
					}
					else
					{
						((ClientPlayer) player).NumberOfCards += POZZETTO_THREE_PLAYER;
						playersNumberOfCards[(int) player.TablePosition] += POZZETTO_THREE_PLAYER;
					}

					// Only the seat and team flags change here. FirstPozzettoTaken and
					// SecondPozzettoTaken are left untouched.
					playersPozzettoTaken[(int) player.TablePosition] = true;

					if ((player.TablePosition == OnTablePosition.Nord) ||
						(player.TablePosition == OnTablePosition.Sud))
					{
						nordSudPozzettoTaken = true;
					}
					if ((player.TablePosition == OnTablePosition.Est) ||
						(player.TablePosition == OnTablePosition.Ovest))
					{
						estOvestPozzettoTaken = true;
					}

					cardSetEventArgs = new CardSetEventArgs(senderId, player.Username);
					OnPozzettoTaken(cardSetEventArgs);

					break;

				case ProtocolCodes.EVT_MSG_PLAYING_CARD_TAKEN_FROM_STACK://1007

					GameProtocolMessageInterpreter.ParseEventMessageCardTakenFromStack(eventMessage, out senderId);

					// Every stack draw lowers the local stack count by one and raises the drawer's
					// count by one.
					playingCardStackNumber--;

					player = GetPlayerById(senderId);
					((ClientPlayer) player).NumberOfCards += 1;
					playersNumberOfCards[(int) player.TablePosition]++;

					cardStackEventArgs = new CardStackEventArgs(senderId, player.Username);
					OnCardTakenFromStack(cardStackEventArgs);

					break;

				case ProtocolCodes.EVT_MSG_PLAYING_CARD_DISCARDED://1008

					int numberOfCardsForPlayer = 0;
					// The server may also send the player's remaining card count. A value of 0 or
					// less means no count was given.
					GameProtocolMessageInterpreter.ParseEventMessageCardDiscarded(eventMessage, out senderId, out discardedCard, out numberOfCardsForPlayer);

					// The card goes on the pile before any player check, so it is recorded even
					// when the sender is empty or unknown. An unknown sender breaks out with no
					// event raised.
					discardCardSet.AddCard(discardedCard);

					if (senderId != Guid.Empty)
					{
						player = GetPlayerById(senderId);
						if (player == null)
						{
							break;
						}
						((ClientPlayer) player).NumberOfCards -= 1;

						// A positive server count overrides the decrement on the player object
						// only; the seat array is still decremented by one. Example: a player
						// holding 9 with a server value of 5 ends at 5, while the array goes from
						// 9 to 8.
						if (numberOfCardsForPlayer > 0)
						{
							((ClientPlayer) player).NumberOfCards = numberOfCardsForPlayer;
						}

						playersNumberOfCards[(int) player.TablePosition]--;

						if (player != null)
						{
							player.DiscardCard(discardedCard);
						}
						else
						{
							break;
						}

						((ClientPlayer) player).CanDiscard = false;

						cardEventArgs = new CardEventArgs(senderId, player.Username, discardedCard);
						OnCardDiscarded(cardEventArgs);
					}
					else
					{
						// A discard with no sender, such as one made by the server, is still
						// announced, with a single space as username.
						cardEventArgs = new CardEventArgs(senderId, " ", discardedCard);
						OnCardDiscarded(cardEventArgs);
					}

					break;

				case ProtocolCodes.EVT_MSG_MATCHCHANNEL_PLAYER_SET_READY_TO_PLAY://1017

					GameProtocolMessageInterpreter.ParseEventMessagePlayerReadyToPlay(eventMessage, out senderId);

					player = GetPlayerById(senderId);
					player.ChangeMatchStatus(PlayerMatchStatus.ReadyToPlay);

					playerEventArgs = new PlayerEventArgs(senderId, player.Username);
					OnPlayerReadyToPlay(playerEventArgs);

					break;

				case ProtocolCodes.EVT_MSG_MATCHCHANNEL_PLAYER_SET_OBSERVING://1018

					GameProtocolMessageInterpreter.ParseEventMessagePlayerObservingMatch(eventMessage, out senderId);

					player = GetPlayerById(senderId);
					// Each observer event bumps numOfObservers whether or not that player was
					// already observing.
					player.ChangeMatchStatus(PlayerMatchStatus.IsObserving);

					numOfObservers++;

					playerEventArgs = new PlayerEventArgs(senderId, player.Username, player.IsAdmin, player.IsHiddenObserver);
					OnPlayerObservingMatch(playerEventArgs);

					break;

				case ProtocolCodes.EVT_MSG_PLAYING_MATCCH_STARTED://1003

					MatchStatus = MatchStatus.Started;

					// matchSessionId and matchSessionName are never parsed in this method, so the
					// event carries Guid.Empty and an empty string.
					matchEventArgs = new MatchEventArgs(matchSessionId, matchSessionName, MatchType, MatchSetType);
					OnMatchStarted(matchEventArgs);

					break;

				case ProtocolCodes.EVT_MSG_PLAYING_MATCH_FINISHED://1004

					// The parsed tables replace both team score tables before the status becomes
					// Completed.
					GameProtocolMessageInterpreter.ParseEventMessageMatchFinished(eventMessage, out nordSudScoreTable, out estOvestScoreTable);

					MatchStatus = MatchStatus.Completed;

					matchEventArgs = new MatchEventArgs(matchSessionId, matchSessionName);
					OnMatchCompleted(matchEventArgs);

					break;

				case ProtocolCodes.EVT_MSG_PLAYING_MATCH_SUSPENDED://1005

					GameProtocolMessageInterpreter.ParseEventMessageMatchSuspended(eventMessage, out suspensionStatus);

					break;

				case ProtocolCodes.EVT_MSG_PLAYING_SET_STARTED://1019

					int newMatchSet = 0;
					GameProtocolMessageInterpreter.ParseEventMessageSetStarted(eventMessage, out newMatchSet);
					// The set number is stored first so that the SetEventArgs built below report
					// the new set.
					currentSet = newMatchSet;

					// Per-set state is reset while hands are kept (false), because the new hand
					// may already have arrived.
					RecreateMatchStructures(false);

					setEventArgs = new SetEventArgs(MatchId, MatchName, MatchSetType, CurrentSet);
					OnSetStarted(setEventArgs);

					// Set after the event is raised, so handlers still see CurrentSetStarted as
					// false while handling the set start.
					currentSetStarted = true;

					break;
				case ProtocolCodes.EVT_MSG_PLAYING_SET_COMPLETED://1020

					// Final scores replace the tables before the reset, and hands are cleared
					// (true) at the end of a set.
					GameProtocolMessageInterpreter.ParseEventMessageSetCompleted(eventMessage, out nordSudScoreTable, out estOvestScoreTable);

					RecreateMatchStructures(true);

					setEventArgs = new SetEventArgs(MatchId, MatchName, MatchSetType, CurrentSet);
					OnSetSetCompleted(setEventArgs);

					// Cleared after the event, so set-completed handlers still see
					// CurrentSetStarted as true.
					currentSetStarted = false;

					break;
				case ProtocolCodes.EVT_MSG_PLAYING_TURN_FOR://1016

					GameProtocolMessageInterpreter.ParseEventMessagePlayerTurnedFor(eventMessage, out senderId);

					// The previous player in turn is demoted before the new one is promoted, so
					// PlayerInTurn finds only one. If the same player is named again, that player
					// is demoted and then promoted.
					if (PlayerInTurn != null)
					{
						PlayerInTurn.ChangeMatchStatus(PlayerMatchStatus.IsPlaying);
					}

					player = GetPlayerById(senderId);
					player.ChangeMatchStatus(PlayerMatchStatus.IsPlayingInTurn);

					currentPlayerPosition = player.TablePosition;

					playerEventArgs= new PlayerEventArgs(senderId, player.Username);
					OnPlayerTurnedFor(playerEventArgs);

					break;

				case ProtocolCodes.EVT_MSG_MATCHCHANNEL_POLL_COMPLETED://1026

					GameProtocolMessageInterpreter.ParseEventMessagePollCompleted(eventMessage, out responseCode);
					PollEventArgs e1 = null;

					// Known result codes get fixed user-facing text and unknown codes get empty
					// text. Only RSP_MSG_ALLOW_TECHNICAL_MATCH_END also changes MatchStatus, to
					// Completed.
					switch (responseCode)
					{
						case ProtocolCodes.RSP_MSG_ALLOW_SUBSTITUTION:
							e1 = new PollEventArgs(responseCode, "Si è deciso di consentire il subentro di un altro giocatore.");
							break;

						case ProtocolCodes.RSP_MSG_REFUSE_SUBSTITUTION:
							e1 = new PollEventArgs(responseCode, "Si è deciso di attendere ancora il subentro di un altro giocatore.");
							break;

						case ProtocolCodes.RSP_MSG_REFUSE_TECHNICAL_PLAYER_LEAVE:
							e1 = new PollEventArgs(responseCode, "Si è deciso di attendere ancora il giocatore che ha abbandonato il tavolo.");
							break;

						case ProtocolCodes.RSP_MSG_ALLOW_TECHNICAL_MATCH_END:
							MatchStatus = MatchStatus.Completed;
							e1 = new PollEventArgs(responseCode, "Si è deciso di chiudere anticipatamente la partita. E' possibile chiudere il tavolo.");
							break;

						case ProtocolCodes.RSP_MSG_REFUSE_TECHNICAL_MATCH_END:
							e1 = new PollEventArgs(responseCode, "Si è deciso di rifiutare l'abbandono anticipato.");
							break;

						case ProtocolCodes.RSP_MSG_REFUSE_MATCH_SUSPENSION:
							e1 = new PollEventArgs(responseCode, "Si è deciso di rifiutare la sospensione della partita.");
							break;

						case ProtocolCodes.RSP_MSG_REFUSE_TECHNICAL_END_ABANDON_REQUEST:
							e1 = new PollEventArgs(responseCode, "Si è deciso di rifiutare l'abbandono anticipato per motivi tecnici.");
							break;

						default:
							e1 = new PollEventArgs(responseCode, string.Empty);
							break;
					}

					OnPollCompleted(e1);

					break;

				case ProtocolCodes.EVT_MSG_PLAYING_ABANDON_REQUEST_ALLOWED://1027

					GameProtocolMessageInterpreter.ParseEventMessageAbandonRequestAllowed(eventMessage, out senderId);

					player = GetPlayerById(senderId);
					// The id is recorded even when the player cannot be found. The poll event is
					// raised only for a known player, and carries responseCode at its initial -1
					// because this case does not parse one.
					playersAllowedToAbandon.Add(senderId);

					if (player != null)
					{
						e1 = new PollEventArgs(responseCode, "Si è deciso di consentire l'abbandono anticipato di " + player.Username);
						OnPollCompleted(e1);
					}
					else
					{
						break;
					}

					break;

				case ProtocolCodes.EVT_MSG_PLAYING_TECHNICAL_ABANDON_REQUEST_ALLOWED://2040

					GameProtocolMessageInterpreter.ParseEventMessageTechnicalAbandonRequestAllowed(eventMessage, out senderId);

					player = GetPlayerById(senderId);
					// Same handling as event 1027. The permission is recorded first, and the event
					// is raised only for a known player, with responseCode -1.
					playersAllowedToAbandon.Add(senderId);

					if (player != null)
					{
						e1 = new PollEventArgs(responseCode, "Si è deciso di acconsetire l'abbandono per motivi tecnici di " + player.Username + ". Il giocatore non verrà penalizzato.");
						OnPollCompleted(e1);
					}
					else
					{
						break;
					}

					break;

				case ProtocolCodes.EVT_MSG_PLAYING_MATCCH_SUSPENDED_WITH_SCORE://1028

					// A suspension with score ends the match locally as Completed, and the
					// suspended event carries empty id and name values.
					MatchStatus = MatchStatus.Completed;

					matchEventArgs = new MatchEventArgs(matchSessionId, matchSessionName);
					OnMatchSuspended(matchEventArgs);

					break;

				case ProtocolCodes.EVT_MSG_PLAYING_LAST_ROUND://1031

					Guid LastRoundMatchGuid = Guid.Empty;
					// IgnoreCase lets the opening and closing tag names differ in case. With no
					// match the guid stays Guid.Empty. A match that is not a valid GUID makes the
					// Guid constructor throw FormatException.
					Regex rMatchGuid = new Regex(@"<matchguid>(?<MatchGuid>.+)</matchGuid>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
					Regex rPosition = new Regex(@"<position>(?<Position>.+)</position>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
					Match m = rMatchGuid.Match(eventMessage.Body);
					if (m.Success)
					{
						LastRoundMatchGuid = new Guid(m.Groups["MatchGuid"].Value);
					}

					string tablePosition = "";
					m = rPosition.Match(eventMessage.Body);
					if (m.Success)
					{
						tablePosition = m.Groups["Position"].Value;
					}
					OnTablePosition currPosition;
					// Maps the text position to a seat. Example: <position>2</position> yields
					// Sud. Anything other than 1 to 4, including a missing tag, yields None.
					switch (tablePosition)
					{
						case "1":
							currPosition = OnTablePosition.Est;
							break;
						case "2":
							currPosition = OnTablePosition.Sud;
							break;
						case "3":
							currPosition = OnTablePosition.Ovest;
							break;
						case "4":
							currPosition = OnTablePosition.Nord;
							break;
						default:
							currPosition = OnTablePosition.None;
							break;
					}

					LeavedMatchEventArgs e2 = new LeavedMatchEventArgs();
					e2.MatchGuid = LastRoundMatchGuid;
					// The seat is passed on as its integer value, not as text.
					e2.Position = (int) currPosition;
					OnTurnLastRound(e2);
					break;

				case ProtocolCodes.EVT_MSG_MATCHCHANNEL_BLACK_LIST_DENIED://1032

					string Message = eventMessage.Body;
					// new Guid() equals Guid.Empty, so listeners get no sender id.
					OnBlackListDenied(new ChatMessageEventArgs(new Guid(), Message, ""));
					break;

				// A C# default label can sit anywhere in a switch without affecting matching, so
				// code 1034 below is still handled by its own case.
				default:

					break;

				case ProtocolCodes.EVT_MSG_SEND_WHO_START_TURN://1034
					GameProtocolMessageInterpreter.ParseEventMessagePlayerWhoStartTurn(eventMessage, out senderId);

					// The starter must be known to PlayersDirectory because its Username is read.
					player = GetPlayerById(senderId);

					playerEventArgs = new PlayerEventArgs(senderId, player.Username);
					OnPlayerWhoStartTurn(playerEventArgs);
					break;
			}
		}
		protected override void ProcessCommandMessage(IMessage commandMessage)
		{
			Guid senderId = Guid.Empty;
			string transactionId = string.Empty;

			switch (commandMessage.Code)
			{
				case ProtocolCodes.CMD_MSG_REQUEST_POLL://2033

					SortedList<int, string> responses;
					GameProtocolMessageInterpreter.ParseCommandMessagePollRequest(commandMessage, out transactionId, out responses);

					PollEventArgs e = new PollEventArgs(transactionId);
					// Responses are copied in SortedList key order into the args before listeners
					// are notified.
					foreach (KeyValuePair<int, string> response in responses)
					{
						e.AllowedResponses.Add(response.Key, response.Value);
					}
					OnPollRequested(e);

					break;

				case ProtocolCodes.CMD_MSG_SHOW_POZZETTO:
					// Only the event is raised; no pozzetto state changes here.
					OnShowPozzetto(new System.EventArgs());
					break;

				case ProtocolCodes.CMD_MSG_HIDE_POZZETTO:
					OnHidePozzetto(new System.EventArgs());
					break;

				default:
					break;
			}
		}
		protected override void ProcessDocumentMessage(IMessage documentMessage)
		{
			Guid senderId = Guid.Empty;
			string username = string.Empty;
			CardSet playingCardSet = null;
			CardSetEventArgs cardSetEventArgs;
			ChatMessageEventArgs chatEventArgs;
			IPlayer player = null;

			switch (documentMessage.Code)
			{
				case ProtocolCodes.RSP_MSG_ABANDON_REQUEST://34

					bool allowed = false;

					// The reply is a single allowed flag, mapped to the allowed or refused event.
					GameProtocolMessageInterpreter.ParseResponseMessageAbandonRequest(documentMessage, out allowed);

					if (allowed)
					{
						OnAbandonRequestAllowed();
					}
					else
					{
						OnAbandonRequestRefused();
					}

					break;

				case ProtocolCodes.RSP_MSG_TECHNICAL_ABANDON_REQUEST://39

					allowed = false;

					GameProtocolMessageInterpreter.ParseResponseMessageTechnicalAbandonRequest(documentMessage, out allowed);

					if (allowed)
					{
						OnTechnicalAbandonRequestAllowed();
					}
					else
					{
						OnTechnicalAbandonRequestRefused();
					}

					break;

				case ProtocolCodes.RSP_MSG_SUSPENSION_REQUEST:

					bool status = false;

					// Suspension replies use the same true/false pattern as the abandon replies
					// above.
					GameProtocolMessageInterpreter.ParseResponseMessageSuspensionRequest(documentMessage, out status);

					if (status)
					{
						OnSuspensionRequestAllowed();
					}
					else
					{
						OnSuspensionRequestRefused();
					}

					break;

				case ProtocolCodes.DOC_MSG_CHAT_MESSAGE://3008

					player = GetPlayerById(documentMessage.SenderId);

					// An unknown sender still gets its message through, with an empty username.
					chatEventArgs = new ChatMessageEventArgs(documentMessage.SenderId, player != null ? player.Username : String.Empty, documentMessage.Body); 
					OnChatMessageReceived(chatEventArgs);

					break;

				case ProtocolCodes.RSP_MSG_PULLED_DOWN_CARD_SET://3004

					GameProtocolMessageInterpreter.ParseResponseMessageCardSetPulledDown(documentMessage, out senderId, out playingCardSet);

					int reducedCards = 0;

					// The sender must be resolvable, since its card list and TablePosition are
					// read below.
					player = (ClientPlayer) GetPlayerById(senderId);

					// The local hand is updated only when this player's card list is not empty.
					// Players whose list is empty still get their counts adjusted below.
					if (((ClientPlayer) player).PlayingCardSet.ListOfPlayingCards.Count != 0)
					{
						player.PullDownCardSet(playingCardSet);
					}

					// Teams are split by seat as Nord/Sud versus Est/Ovest. Each branch maintains
					// its own meld table and score.
					if (((player.TablePosition == OnTablePosition.Nord) ||
						(player.TablePosition == OnTablePosition.Sud)))
					{
						// For a meld already on the table, only the cards that were not in the
						// stored version leave the hand. Example: stored {A,B,C} and received
						// {A,B,C,D,E} removes 2. The stored set is then replaced.
						if (NSCardSetOnTable.Contains(playingCardSet.CardSetId))
						{
							CardSet oldPlayingCardSet = (CardSet) NSCardSetOnTable[playingCardSet.CardSetId];

							foreach (Card card in playingCardSet.ListOfPlayingCards)
							{
								if (!oldPlayingCardSet.ContainsCard(card))
								{
									reducedCards++;
								}
							}
							NSCardSetOnTable[playingCardSet.CardSetId] = playingCardSet;
							((ClientPlayer) player).NumberOfCards -= reducedCards;
							playersNumberOfCards[(int) player.TablePosition] -= reducedCards;
						}
						else
						{
							// A new meld id means every card in the set came from the hand, so the
							// whole NumberOfCards is subtracted.
							NSCardSetOnTable.Add(playingCardSet.CardSetId, playingCardSet);
							((ClientPlayer) player).NumberOfCards -= playingCardSet.NumberOfCards;
							playersNumberOfCards[(int) player.TablePosition] -= playingCardSet.NumberOfCards;
						}
						
						// The score is reset and re-summed over all the side's melds, so a
						// replaced meld is never counted twice.
						nordSudScoreTable.CardsOnTableScore = 0;
						foreach (CardSet cardSet in NSCardSetOnTable.Values)
						{
							nordSudScoreTable.CardsOnTableScore += cardSet.Score;
						}
					}
					else
					{
						// Only Est and Ovest update the meld table here. A seat of None matches
						// neither side's table but still re-sums the Est/Ovest score below.
						if ((player.TablePosition == OnTablePosition.Est) ||
							(player.TablePosition == OnTablePosition.Ovest))
						{
							if (EOCardSetOnTable.Contains(playingCardSet.CardSetId))
							{
								CardSet oldPlayingCardSet = (CardSet) EOCardSetOnTable[playingCardSet.CardSetId];
								foreach (Card card in playingCardSet.ListOfPlayingCards)
								{
									if (!oldPlayingCardSet.ContainsCard(card))
									{
										reducedCards++;
									}
								}
								EOCardSetOnTable[playingCardSet.CardSetId] = playingCardSet;
								((ClientPlayer) player).NumberOfCards -= reducedCards;
								playersNumberOfCards[(int) player.TablePosition] -= reducedCards;
							}
							else
							{
								EOCardSetOnTable.Add(playingCardSet.CardSetId, playingCardSet);
								((ClientPlayer) player).NumberOfCards -= playingCardSet.NumberOfCards;
								playersNumberOfCards[(int) player.TablePosition] -= playingCardSet.NumberOfCards;
							}
						}

						estOvestScoreTable.CardsOnTableScore = 0;
						foreach (CardSet cardSet in EOCardSetOnTable.Values)
						{
							estOvestScoreTable.CardsOnTableScore += cardSet.Score;
						}
					}

					// The event carries the set as received, not the merged result.
					cardSetEventArgs = new CardSetEventArgs(senderId, player.Username, playingCardSet);
					OnCardSetPulledDown(cardSetEventArgs);

					break;

				default:
					break;
			}
		}

		// Commands
		public override void JoinMatch(Guid playerId, string username)
		{
			// Joining and leaving go straight to the session. Seat and counter changes follow from
			// the session's user events.
			session.JoinSession(playerId, username);
		}
		public override void LeaveMatch(Guid playerId)
		{
			session.LeaveSession(playerId);
		}
		public override void Shuffle(Guid playerId)
		{
			IPlayer player = GetPlayerById(playerId);

			// Sends and returns at once. The shuffle shows up locally only when event 1010
			// arrives.
			IMessage message = messageFactory.CreateCommandMessageShuffling(playerId);
			session.SendMessage(message);
		}
		public override Card[] CutCardStack(Guid playerId)
		{
			IPlayer player = GetPlayerById(playerId);

			IMessage message = messageFactory.CreateCommandMessageCutCardStack(playerId);
			session.SendMessage(message);

			// Always returns null. The cut is reported by event 1011.
			Card[] cards = null;
			return cards;
		}
		public override void DistributesCards(Guid playerId, int numOfCardsToDistribute)
		{
			IPlayer player = GetPlayerById(playerId);

			// The message carries only the player id. Dealt counts arrive through event 1012.
			IMessage message = messageFactory.CreateCommandMessageDistributeCards(playerId);
			session.SendMessage(message);
		}
		public override void CreatesPozzetti(Guid playerId)
		{
			IPlayer player = GetPlayerById(playerId);

			// Pozzetti creation is reported back as event 1013.
			IMessage message = messageFactory.CreateCommandMessageMakePozzetti(playerId);
			session.SendMessage(message);
		}
		public override Card TakeACardFromStack(Guid playerId)
		{
			Card cardTaken = null;
			string transactionId = string.Empty;

			IPlayer player = GetPlayerById(playerId);

			IMessage message = messageFactory.CreateCommandMessageTakeCardFromStack(playerId);
			session.SendMessage(message);

			// Always returns null. The drawn card's effect on counts arrives through event 1007.
			return cardTaken;
		}
		public override Card DiscardCard(Guid playerId, Card card)
		{
			Card cardDiscarded = null;
			Guid newPlayerInTurnId = Guid.Empty;
			string transactionId = string.Empty;

			IPlayer player = GetPlayerById(playerId);

			IMessage message = messageFactory.CreateCommandMessageDiscardCard(playerId, card);
			session.SendMessage(message);

			// Always returns null. Pile and counts change when event 1008 arrives.
			return cardDiscarded;
		}
		public override void TakeDiscardCardSet(Guid playerId)
		{
			IPlayer player = GetPlayerById(playerId);

			// The pile is moved into the player's count when event 1009 arrives.
			IMessage message = messageFactory.CreateCommandMessageTakeDiscardSet(playerId);
			session.SendMessage(message);
		}
		public override void PullDownCardSet(Guid playerId, CardSet cardSet)
		{
			IPlayer player = GetPlayerById(playerId);

			// The meld is merged into the table when document 3004 comes back.
			IMessage message = messageFactory.CreateCommandMessagePullDownCardSet(playerId, cardSet);
			session.SendMessage(message);
		}
		public override void TakePozzetto(Guid playerId)
		{
			IPlayer player = GetPlayerById(playerId);

			IMessage message = messageFactory.CreateCommandMessageTakePozzetto(playerId);
			session.SendMessage(message);

			// It waits only when the player has no pozzetto and at least one of the two pozzetto
			// flags is still false. The blocking receive returns the pozzetto cards, which are
			// handed to the player, and the seat is flagged. Otherwise the message is sent and no
			// reply is read.
			if (!player.HasPozzetto)
			{
				if (!FirstPozzettoTaken)
				{
					IMessage receivedMessage = session.ReceiveMessageByCorrelationId(message.MessageId);
					CardSet pozzettoCs = null;
					GameProtocolMessageInterpreter.ParseCommandMessageTakePozzetto(
						receivedMessage, out pozzettoCs);
					player.TakePozzetto(pozzettoCs);
					playersPozzettoTaken[(int) player.TablePosition] = true;
				}
				else if (!SecondPozzettoTaken)
				{
					IMessage receivedMessage = session.ReceiveMessageByCorrelationId(message.MessageId);
					CardSet pozzettoCs = null;
					GameProtocolMessageInterpreter.ParseCommandMessageTakePozzetto(
						receivedMessage, out pozzettoCs);
					player.TakePozzetto(pozzettoCs);
					playersPozzettoTaken[(int) player.TablePosition] = true;
				}
			}
		}
		public override void TurnFor(Guid playerId)
		{
			IPlayer player = GetPlayerById(playerId);

			IMessage message = messageFactory.CreateCommandMessageTurnFor(playerId);
			session.SendMessage(message);

			// Unlike the other commands, this updates the local player right after sending,
			// without waiting for the server.
			player.TurnFor();
		}
		public override void ReadyToPlay(Guid playerId)
		{
			IPlayer player = GetPlayerById(playerId);

			IMessage message = messageFactory.CreateCommandMessageReadyToPlay(playerId);
			session.SendMessage(message);
		}
		public void StartToPlay(Guid playerId)
		{
			// Sends a start request for the given player. Start is confirmed by event 1003.
			IMessage message = messageFactory.CreateCommandMessageStartToPlay(playerId);
			session.SendMessage(message);
		}

		public override void ChangeStatus(Guid playerId, PlayerPersonalStatus status)
		{
			IPlayer player = GetPlayerById(playerId);

			// The status enum is sent as its integer value, matching how event 1002 casts it back.
			IMessage message =
				messageFactory.CreateCommandMessagePlayerChangeStatus(playerId, Convert.ToInt32(status));
			session.SendMessage(message);
		}
		public override void ObserveMatch(Guid playerId)
		{
			IPlayer player = GetPlayerById(playerId);

			IMessage message = messageFactory.CreateCommandMessagePlayerObserveMatch(playerId);
			session.SendMessage(message);
		}
		public override void SetPlayerPosition(Guid playerId, OnTablePosition position)
		{
			IPlayer player = GetPlayerById(playerId);

			// Sends without waiting. The seat is applied locally when event 1015 arrives.
			IMessage message =
				messageFactory.CreateCommandMessageSetMatchPosition(playerId, Convert.ToInt32(position));
			session.SendMessage(message);
		}

		public void SetPlayerPosition(Guid playerId, OnTablePosition position,
										out MatchSetPositionResult result)
		{
			IPlayer player = GetPlayerById(playerId);

			IMessage message =
				messageFactory.CreateCommandMessageSetMatchPosition(playerId, Convert.ToInt32(position));
			session.SendMessage(message);

			// Blocks until the reply matched to this message's id arrives.
			IMessage receivedMessage = session.ReceiveMessageByCorrelationId(message.MessageId);

			try
			{
				// The body is read as the integer of MatchSetPositionResult. Any parse or
				// conversion failure is treated as Occupato.
				result = (MatchSetPositionResult) Convert.ToInt32(receivedMessage.Body);
			}
			catch
			{
				result = MatchSetPositionResult.Occupato;
			}

			if (result == MatchSetPositionResult.Libero)
			{
				// Only a Libero result seats the player locally and right away.
				SetPlayerInMatch(player, position);
			}
		}
	
		public void SendResponseToPoll(int responseCode)
		{
			// The vote carries only the response code.
			IMessage message = messageFactory.CreateDocumentMessageResponseToPoll(responseCode);
			session.SendMessage(message);
		}
		public void RequestToAbandon(Guid playerId)
		{
			// The server answers with RSP_MSG_ABANDON_REQUEST, handled in ProcessDocumentMessage.
			IMessage message = messageFactory.CreateCommandMessageAbandonRequest(playerId);
			session.SendMessage(message);
		}
		public void RequestTechnicalAbandon(Guid playerId)
		{
			IMessage message = messageFactory.CreateCommandMessageTechnicalAbandonRequest(playerId);
			session.SendMessage(message);
		}
		public void NoReasonAbandon(Guid playerId)
		{
			// Sends the no-reason abandon command. No reply handling for it exists in this class.
			IMessage message = messageFactory.CreateCommandMessageNoReasonAbandon(playerId);
			session.SendMessage(message);
		}
		public void RequestToSuspend(Guid playerId)
		{
			IMessage message = messageFactory.CreateCommandMessageSuspensionRequest(playerId);
			session.SendMessage(message);
		}

		private void SetPlayerInMatch(IPlayer player, OnTablePosition position)
		{
			// The slot is marked occupied before the switch. A position with no case still marks
			// its slot but assigns no seat field.
			leavedUsers[(int) position] = false;

			switch (position)
			{
				case OnTablePosition.Nord:
					NordPlayer = (ClientPlayer) player;
					NordPlayer.SetPosition(position);
					break;
				case OnTablePosition.Ovest:
					OvestPlayer = (ClientPlayer) player;
					OvestPlayer.SetPosition(position);
					break;
				case OnTablePosition.Sud:
					SudPlayer = (ClientPlayer) player;
					SudPlayer.SetPosition(position);
					break;
				case OnTablePosition.Est:
					EstPlayer = (ClientPlayer) player;
					EstPlayer.SetPosition(position);
					break;
				default:
					break;
			}
		}
		/// <summary>
		/// Resets per-set state between sets; clearPlayerCards is false at set start and true at
		/// set end.
		/// </summary>
		private void RecreateMatchStructures(Boolean clearPlayerCards)
		{
			firstPozzettoTaken = false;
			secondPozzettoTaken = false;
			nordSudPozzettoTaken = false;
			estOvestPozzettoTaken = false;
			if (MatchType == MatchType.ThreePlayer)
			{
				// For ThreePlayer this subtracts one pozzetto of each size. If MatchType's value
				// is 3: 108 - (3*11 + 11 + 18 + 1) = 45.
				playingCardStackNumber = CARDSTACK_NUMBER -((int) MatchType * NUMBER_OF_CARDS + POZZETTO_TWO_FOUR_PLAYER +POZZETTO_THREE_PLAYER + 1);
			}
			else
			{
				// Other types subtract two 11-card pozzetti. If MatchType's value is 4: 108 -
				// (4*11 + 22 + 1) = 41. With value 2: 108 - (22 + 22 + 1) = 63.
				playingCardStackNumber = CARDSTACK_NUMBER -((int) MatchType * NUMBER_OF_CARDS + POZZETTO_TWO_FOUR_PLAYER*2 + 1);
			}
			
			// New objects replace the pile and both meld tables, so references obtained earlier
			// stop tracking the match.
			discardCardSet = new CardSet();
			nsCardSetOnTable = new Hashtable();
			eoCardSetOnTable = new Hashtable();

			// Each occupied seat gets status NotSet, loses its pozzetto and has its seat flag
			// cleared. Empty seats are skipped.
			if (NordPlayer != null)
			{
				if (clearPlayerCards)
				{
					NordPlayer.PlayingCardSet.ListOfPlayingCards.Clear();
				}
				NordPlayer.ChangeMatchStatus(PlayerMatchStatus.NotSet);
				NordPlayer.HasPozzetto = false;
				playersPozzettoTaken[(int) OnTablePosition.Nord] = false;
			}
			if (OvestPlayer != null)
			{
				if (clearPlayerCards)
				{
					OvestPlayer.PlayingCardSet.ListOfPlayingCards.Clear();
				}
				OvestPlayer.ChangeMatchStatus(PlayerMatchStatus.NotSet);
				OvestPlayer.HasPozzetto = false;
				playersPozzettoTaken[(int) OnTablePosition.Ovest] = false;
			}
			if (SudPlayer != null)
			{
				if (clearPlayerCards)
				{
					SudPlayer.PlayingCardSet.ListOfPlayingCards.Clear();
				}
				SudPlayer.ChangeMatchStatus(PlayerMatchStatus.NotSet);
				SudPlayer.HasPozzetto = false;
				playersPozzettoTaken[(int) OnTablePosition.Sud] = false;
			}
			if (EstPlayer != null)
			{
				if (clearPlayerCards)
				{
					EstPlayer.PlayingCardSet.ListOfPlayingCards.Clear();
				}
				EstPlayer.ChangeMatchStatus(PlayerMatchStatus.NotSet);
				EstPlayer.HasPozzetto = false;
				playersPozzettoTaken[(int) OnTablePosition.Est] = false;
			}
		}

		// Match methods

		public override bool HasStarted()
		{
			// These predicates read only MatchStatus, which events, poll results and UpdateMatch
			// set.
			return (MatchStatus == MatchStatus.Started);
		}

		public override bool IsAborted()
		{
			return (MatchStatus == MatchStatus.Aborted);
		}
		public override bool IsCompleted()
		{
			return (MatchStatus == MatchStatus.Completed);
		}
		public override bool IsSuspended()
		{
			return (MatchStatus == MatchStatus.Completed);
		}
		public override void SaveMatchModel()
		{
			throw new Exception("The method or operation is not implemented.");
		}
		public override void RetrieveMatchModel()
		{
			throw new Exception("The method or operation is not implemented.");
		}

		public override IPlayer GetPlayerById(Guid playerId)
		{
			// Lookup goes through the global PlayersDirectory, so it can return a player who is
			// not in this match.
			return PlayersDirectory.GetPlayerById(playerId);
		}
		public override Guid GetPlayerId(string username)
		{
			return PlayersDirectory.GetPlayerId(username);
		}

		public override PlayersCollection GetPlayers()
		{
			// Rebuilds players from the session's users, which also changes what IsPlayerInMatch
			// and the join dedupe see.
			players.Clear();
			UserCollection sessionUsers = session.GetUsers();
			foreach (IUser su in sessionUsers)
			{
				if (!players.Contains(su.UserId))
				{
					players.Add(su.UserId);
				}
			}
			return PlayersDirectory.GetPlayers(players);
		}

		public override bool IsPlayerInMatch(Guid playerId)
		{
			// Reads the players list as last built by joins, leaves or GetPlayers.
			return players.Contains(playerId);
		}

		// Match methods
		public void UpdateMatch()
		{
			// Update status for current match instance
			IMessage message = messageFactory.CreateCommandMessageUpdateMatch();
			// Blocks for the match-details reply. The parser writes torneoID and the four timing
			// fields directly into their fields.
			session.SendMessage(message);

			IMessage receivedMessage = session.ReceiveMessageByCorrelationId(message.MessageId);

			MatchType readMatchType = MatchType.NotSpecified;
			MatchSetType readMatchSetType = MatchSetType.NotSpecified;
			MatchStatus readMatchStatus = MatchStatus.Created;
			SortedList<Guid, OnTablePosition> usersOnTable = new SortedList<Guid, OnTablePosition>();
			bool allowObservers = true;
			int numOfSets = -1;
			int curSet = -1;
			int numberOfPlayers = 0;
			int numberOfObservers = 0;

			GameProtocolMessageInterpreter.ParseResponseMessageGetMatchDetails(receivedMessage,
											out readMatchType, out readMatchSetType,
											out readMatchStatus,
											out allowObservers,
											out numOfSets, out curSet,
											out numberOfPlayers,
											out numberOfObservers,
											out usersOnTable, out torneoID,
											out durataTurno,
											out timeLessFourCards,
											out timeLessTenCards,
											out timeMoreTenCards);

			// All seats are emptied and marked left before reseating, so seats missing from the
			// reply end up empty.
			nordPlayer = null;
			estPlayer = null;
			sudPlayer = null;
			ovestPlayer = null;

			for (int j = 0; j < 5; j++)
			{
				leavedUsers[j] = true;
			}

			foreach (KeyValuePair<Guid, OnTablePosition> p in usersOnTable)
			{
				IPlayer tmpPlayer = null;

				// Both branches resolve through PlayersDirectory, since GetPlayerById delegates to
				// it. Ids it cannot find are skipped without notice here.
				if (!players.Contains(p.Key))
				{
					tmpPlayer = PlayersDirectory.GetPlayerById(p.Key);
				}
				else
				{
					tmpPlayer = GetPlayerById(p.Key);
				}
				if (tmpPlayer != null)
				{
					SetPlayerInMatch(tmpPlayer, p.Value);
				}
			}

			// Scalar values are applied after seating. numOfPlayers takes the server's count
			// rather than being recomputed from the seats.
			MatchType = readMatchType;
			MatchSetType = readMatchSetType;
			MatchStatus = readMatchStatus;
			AllowObservers = allowObservers;
			numberOfSets = numOfSets;
			currentSet = curSet;
			numOfPlayers = numberOfPlayers;
			numOfObservers = numberOfObservers;

		}
		/// <summary>
		/// Applies already-parsed match details the same way as the blocking overload. The
		/// parameters shadow the fields, hence the this. qualifiers.
		/// </summary>
		public void UpdateMatch(MatchType readMatchType, MatchSetType readMatchSetType,
							MatchStatus status, bool allowObservers, int numberOfSets,
							int currentSet, int numberOfPlayers, int numberOfObservers,
							SortedList<Guid, OnTablePosition> usersOnTable, int torneoID,
							int durataTurno, int timeLessFourCards,
							int timeLessTenCards, int timeMoreTenCards)
		{
			nordPlayer = null;
			estPlayer = null;
			sudPlayer = null;
			ovestPlayer = null;

			for (int j = 0; j < 5; j++)
			{
				leavedUsers[j] = true;
			}

			foreach (KeyValuePair<Guid, OnTablePosition> p in usersOnTable)
			{
				IPlayer tmpPlayer = null;

				if (!players.Contains(p.Key))
				{
					tmpPlayer = PlayersDirectory.GetPlayerById(p.Key);
				}
				else
				{
					tmpPlayer = GetPlayerById(p.Key);
				}
				if (tmpPlayer != null)
				{
					SetPlayerInMatch(tmpPlayer, p.Value);
				}
				else
				{
					// Format order: {2} is the match name, {0} the user id and {1} the seat.
					logger.WarnFormat("{2} - User {0} in position {1} not found", p.Key, p.Value, this.MatchName);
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
		public void UpdateMatchForObserver()
		{
			//Update status for current match instance
			IMessage message = messageFactory.CreateCommandMessageUpdateMatchForObserver();
			session.SendMessage(message);

			// Blocks for the observer snapshot. The parser writes the pile, both meld tables, the
			// stack count and currentSetStarted directly into the fields.
			IMessage receivedMessage = session.ReceiveMessageByCorrelationId(message.MessageId);

			// Place for update data of every players etc.
			int nsCurrentScore = 0;
			int eoCurrentScore = 0;
			bool nsPozzettoOk = false;
			bool eoPozzettoOk = false;
			int nordPlayerCards, estPlayerCards, ovestPlayerCards;
			int sudPlayerCards = 0;
			bool nordPlayerCanDiscard, estPlayerCanDiscard, sudPlayerCanDiscard, ovestPlayerCanDiscard;
			bool nordPlayerPozzettoTaken, estPlayerPozzettoTaken, sudPlayerPozzettoTaken, ovestPlayerPozzettoTaken;
			OnTablePosition inTurnPlayerPosition = OnTablePosition.None;

			GameProtocolMessageInterpreter.ParseDiscardCardSetData(receivedMessage.Body,
										out discardCardSet, out nsCurrentScore,
										out nsCardSetOnTable, out eoCurrentScore,
										out eoCardSetOnTable, out playingCardStackNumber,
										MatchType, out nordPlayerCards,
										out sudPlayerCards, out estPlayerCards,
										out ovestPlayerCards, out nsPozzettoOk,
										out eoPozzettoOk, out inTurnPlayerPosition,
										out nordPlayerCanDiscard, out sudPlayerCanDiscard,
										out estPlayerCanDiscard, out ovestPlayerCanDiscard,
										out nordPlayerPozzettoTaken, 
										out sudPlayerPozzettoTaken, out estPlayerPozzettoTaken,
										out ovestPlayerPozzettoTaken,
										out currentSetStarted);

			// Only the in-turn seat is promoted. Other seats keep whatever status they had.
			if (inTurnPlayerPosition == OnTablePosition.Nord && nordPlayer != null)
			{
				nordPlayer.ChangeMatchStatus(PlayerMatchStatus.IsPlayingInTurn);
			}
			if (inTurnPlayerPosition == OnTablePosition.Sud && sudPlayer != null)
			{
				sudPlayer.ChangeMatchStatus(PlayerMatchStatus.IsPlayingInTurn);
			}
			if (inTurnPlayerPosition == OnTablePosition.Ovest && ovestPlayer != null)
			{
				ovestPlayer.ChangeMatchStatus(PlayerMatchStatus.IsPlayingInTurn);
			}
			if (inTurnPlayerPosition == OnTablePosition.Est && estPlayer != null)
			{
				estPlayer.ChangeMatchStatus(PlayerMatchStatus.IsPlayingInTurn);
			}
			currentPlayerPosition = inTurnPlayerPosition;

			NordSudPozzettoTaken = nsPozzettoOk;
			EstOvestPozzettoTaken = eoPozzettoOk;
			
			// Player objects are updated only for TwoPlayer (Nord and Est) and FourPlayer (all
			// four seats). Other types leave them as they were, while the seat arrays below are
			// written in every case.
			if (MatchType == MatchType.TwoPlayer)
			{
				if (nordPlayer != null)
				{
					nordPlayer.NumberOfCards = nordPlayerCards;
					nordPlayer.CanDiscard = nordPlayerCanDiscard;
					nordPlayer.HasPozzetto = nordPlayerPozzettoTaken;
				}
				if (estPlayer != null)
				{
					estPlayer.NumberOfCards = estPlayerCards;
					estPlayer.CanDiscard = estPlayerCanDiscard;
					estPlayer.HasPozzetto = estPlayerPozzettoTaken;
				}
			}
			else if (MatchType == MatchType.FourPlayer)
			{
				if (nordPlayer != null)
				{
					nordPlayer.NumberOfCards = nordPlayerCards;
					nordPlayer.CanDiscard = nordPlayerCanDiscard;
					nordPlayer.HasPozzetto = nordPlayerPozzettoTaken;
				}
				if (estPlayer != null)
				{
					estPlayer.NumberOfCards = estPlayerCards;
					estPlayer.CanDiscard = estPlayerCanDiscard;
					estPlayer.HasPozzetto = estPlayerPozzettoTaken;
				}
				if (sudPlayer != null)
				{
					sudPlayer.NumberOfCards = sudPlayerCards;
					sudPlayer.CanDiscard = sudPlayerCanDiscard;
					sudPlayer.HasPozzetto = sudPlayerPozzettoTaken;
				}
				if (ovestPlayer != null)
				{
					ovestPlayer.NumberOfCards = ovestPlayerCards;
					ovestPlayer.CanDiscard = ovestPlayerCanDiscard;
					ovestPlayer.HasPozzetto = ovestPlayerPozzettoTaken;
				}
			}

			// store cards on each player
			playersNumberOfCards[(int) OnTablePosition.Nord] = nordPlayerCards;
			playersNumberOfCards[(int) OnTablePosition.Est] = estPlayerCards;
			playersNumberOfCards[(int) OnTablePosition.Sud] = sudPlayerCards;
			playersNumberOfCards[(int) OnTablePosition.Ovest] = ovestPlayerCards;

			// Seat arrays are overwritten for all four positions, so a player seated later picks
			// up these snapshot values.
			playersPozzettoTaken[(int) OnTablePosition.Nord] = nordPlayerPozzettoTaken;
			playersPozzettoTaken[(int) OnTablePosition.Est] = estPlayerPozzettoTaken;
			playersPozzettoTaken[(int) OnTablePosition.Sud] = sudPlayerPozzettoTaken;
			playersPozzettoTaken[(int) OnTablePosition.Ovest] = ovestPlayerPozzettoTaken;


			// Each table is seeded with the side's current score, and then CardsOnTableScore is
			// summed over the melds parsed above. Example: two Nord/Sud melds scoring 50 and 30
			// give 80.
			nordSudScoreTable = new ScoreTable(nsCurrentScore);
			estOvestScoreTable = new ScoreTable(eoCurrentScore);

			foreach (CardSet cs in NSCardSetOnTable.Values)
			{
				nordSudScoreTable.CardsOnTableScore += cs.Score;
			}

			foreach (CardSet cs in EOCardSetOnTable.Values)
			{
				estOvestScoreTable.CardsOnTableScore += cs.Score;
			}

		}
		public void GetAllCardStack()
		{
			IMessage message = messageFactory.CreateCommandMessageGetAllCardStack();
			session.SendMessage(message);

			IMessage receivedMessage = session.ReceiveMessageByCorrelationId(message.MessageId);

			// Replaces playingCardStack with the parsed reply.
			GameProtocolMessageInterpreter.ParseMessageGetAllCardStack(receivedMessage.Body, out playingCardStack);
		}
		public string GetMatchSteps()
		{
			IMessage message = messageFactory.CreateCommandMessageGetMatchSteps();
			session.SendMessage(message);

			IMessage receivedMessage = session.ReceiveMessageByCorrelationId(message.MessageId);
			// Returns the reply body after passing it through
			// pelvibex.ZipLib.GetDecompressedString.
			return pelvibex.ZipLib.GetDecompressedString(receivedMessage.Body.ToString());
		}
		public void SetAsSubstitute(OnTablePosition position)
		{
			IMessage message = messageFactory.CreateCommandMessageForSubstitution(position);
			session.SendMessage(message);

			IMessage receivedMessage = session.ReceiveMessageByCorrelationId(message.MessageId);

			CardSet cs = new CardSet();
			GameProtocolMessageInterpreter.ParseMessageForSubstitution(receivedMessage.Body, out cs);

			// The seat count becomes the size of the received hand. The seat field for that
			// position must already hold a ClientPlayer, because it is dereferenced.
			playersNumberOfCards[(int) position] = cs.ListOfPlayingCards.Count;
			if (position == OnTablePosition.Nord)
			{
				nordPlayer.PlayingCardSet = cs;
				nordPlayer.NumberOfCards = cs.ListOfPlayingCards.Count;
			}
			if (position == OnTablePosition.Est)
			{
				estPlayer.PlayingCardSet = cs;
				estPlayer.NumberOfCards = cs.ListOfPlayingCards.Count;
			}
			if (position == OnTablePosition.Sud)
			{
				sudPlayer.PlayingCardSet = cs;
				sudPlayer.NumberOfCards = cs.ListOfPlayingCards.Count;
			}
			if (position == OnTablePosition.Ovest)
			{
				ovestPlayer.PlayingCardSet = cs;
				ovestPlayer.NumberOfCards = cs.ListOfPlayingCards.Count;
			}
		}

		public override void SendChatMessage(string message)
		{
			// Plain text goes out as a document message with the same code that
			// ProcessDocumentMessage handles for incoming chat.
			Message msg = new Message(MessageTypes.Document, ProtocolCodes.DOC_MSG_CHAT_MESSAGE);
			msg.Body = message;

			session.SendMessage(msg);
		}

		public void SetMatchSetType(MatchSetType matchSetType)
		{
			MatchSetType = matchSetType;
			// UnSet to CinqueSet map to 1 to 5 sets, and any other value to 0.
			switch (MatchSetType)
			{
				case MatchSetType.UnSet:
					numberOfSets = 1;
					break;
				case MatchSetType.DueSet:
					numberOfSets = 2;
					break;
				case MatchSetType.TreSet:
					numberOfSets = 3;
					break;
				case MatchSetType.QuattroSet:
					numberOfSets = 4;
					break;
				case MatchSetType.CinqueSet:
					numberOfSets = 5;
					break;
				default:
					numberOfSets = 0;
					break;
			}
		}

		public bool IsAllowedToExit(Guid playerId)
		{
			// True only for ids recorded by events 1027 or 2040 since the last Destroy.
			return (playersAllowedToAbandon.Contains(playerId));
		}

		private bool IsPositionOccupied(OnTablePosition position)
		{
			// A seat is occupied exactly when its leavedUsers slot is false.
			bool positionOccupied = (leavedUsers[(int) position] == false);

			return positionOccupied;
		}

		// Instances fields
		private ILog logger;
		private int matchID;
		private MatchStatus matchStatus;
		private int playingCardStackNumber;
		/// <summary>
		/// These fields are public as well as exposed through properties, so both paths read and
		/// write the same value.
		/// </summary>
		public CardSet discardCardSet;
		public Hashtable nsCardSetOnTable;
		public Hashtable eoCardSetOnTable;
		public bool firstPozzettoTaken;
		public bool nordSudPozzettoTaken;
		public bool secondPozzettoTaken;
		public bool estOvestPozzettoTaken;

		private ClientPlayer nordPlayer;
		private ClientPlayer ovestPlayer;
		private ClientPlayer sudPlayer;
		private ClientPlayer estPlayer;

		private ScoreTable nordSudScoreTable;
		public ScoreTable estOvestScoreTable;

		/// <summary>
		/// Set by events 1019 and 1020 and by the observer snapshot.
		/// </summary>
		public bool currentSetStarted = false;

		private OnTablePosition currentPlayerPosition = OnTablePosition.None;

		// Constants
		private static int CARDSTACK_NUMBER = 108;
		/// <summary>
		/// Pozzetti hold 11 cards each outside ThreePlayer and 18 for ThreePlayer's second one.
		/// NUMBER_OF_CARDS is the per-player deal used in the stack count.
		/// </summary>
		private static int POZZETTO_TWO_FOUR_PLAYER = 11;
		private static int POZZETTO_THREE_PLAYER = 18;
		private static int NUMBER_OF_CARDS = 11;

		// Private fields

		private int[] playersNumberOfCards;
		/// <summary>
		/// A true slot means the seat is empty. It is read by NumberOfPlayers and written by
		/// seating, leaving and UpdateMatch.
		/// </summary>
		private bool[] leavedUsers;
		private bool[] playersPozzettoTaken;
		private List<Guid> playersAllowedToAbandon;


		protected ClientSession session;

		private CardSet topPozzetto;
		private CardSet bottomPozzetto;
		private int torneoID;
		private int sfidaID;

		/// <summary>
		/// Handler signatures for BlackListDenied and TurnLastRound.
		/// </summary>
		public delegate void BlackListDeniedEventHandler(object sender, ChatMessageEventArgs e);

		public delegate void LastTurnRoundEventHandler(object sender, Ixlarix.CommunicationLayer.LeavedMatchEventArgs e);
	}
}
