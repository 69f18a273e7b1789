using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using Ixlarix.CommunicationLayer.Client;
using Ixlarix.GameManagement;
using Ixlarix.GameManagement.Client;
using Ixlarix.LorraNor.ClientApplication.Controls;
using log4net;
using GameIdType = Ixlarix.GameManagement.Types.GameIdType;
using TressetteCard = Ixlarix.GameManagement.Tressette.Types.TressetteCard;
using DeclarationType = Ixlarix.GameManagement.Tressette.Types.DeclarationType;
using TressetteDiscardRule = Ixlarix.GameManagement.Tressette.RuleEngine.TressetteDiscardRule;
using ScoponeCard = Ixlarix.GameManagement.Scopone.Types.ScoponeCard;
using ScoponeCardSet = Ixlarix.GameManagement.Scopone.Types.ScoponeCardSet;
using ScoponeScoreTable = Ixlarix.GameManagement.Scopone.Types.ScoponeScoreTable;
using ScoponeDiscardRule = Ixlarix.GameManagement.Scopone.RuleEngine.ScoponeDiscardRule;

namespace Ixlarix.LorraNor.ClientApplication
{
	/// <summary>
	/// The table of a Tressette or Scopone match: the hand, the cards on the table, the seats, the
	/// table chat and the turn timer; the player's moves go through the game's client match, whose
	/// rules decide what may be played.
	/// </summary>
	public class TressetteTableWindow : Form
	{
		private delegate void MatchEventCallback(object e);

		private static readonly ILog logger = LogManager.GetLogger(typeof(TressetteTableWindow));
		private LorraNorMainWnd mainWindow;
		private GameIdType game;
		private ClientPlayer ownerPlayer;
		private ClientEndPoint endPoint;
		private TressetteClientMatch tressetteMatch;
		private ScoponeClientMatch scoponeMatch;

		// the cards as they are drawn: the own hand and the cards on the table
		private TressetteCardSetView tressetteHand = new TressetteCardSetView();
		private TressetteCardSetView tressetteTable = new TressetteCardSetView();
		private ScoponeCardSetView scoponeHand = new ScoponeCardSetView();
		private ScoponeCardSetView scoponeTable = new ScoponeCardSetView();

		// Scopone: the cards each pair took in each hand, and the hands' scores, for the score dialog
		private List<ScoponeCardSet> nordSudCardSetTaken = new List<ScoponeCardSet>();
		private List<ScoponeCardSet> estOvestCardSetTaken = new List<ScoponeCardSet>();
		private List<ScoponeScoreTable> nordSudSetScores = new List<ScoponeScoreTable>();
		private List<ScoponeScoreTable> estOvestSetScores = new List<ScoponeScoreTable>();
		private int[] scope = new int[2];

		// the declarations the player may make with the first card of a trick
		private List<DeclarationType> declarations = new List<DeclarationType>();

		// the turn timer: who is in turn, and the seconds left of the match's turn time
		private string turnUsername;
		private int secondsLeft;
		// the player in turn as the turn events tell it, none once the player has played
		private Guid playerInTurn = Guid.Empty;

		private PictureBox pbTable;
		private Label[] lblSeats = new Label[4];
		private Label lblTurn;
		private Label lblScore;
		private Label lblInfo;
		private Button btnReady;
		private Button btnSuspend;
		private Button btnAbandon;
		private Button btnTechnicalAbandon;
		// the match suspended or the player's abandon allowed: closing is no abandon
		private bool leaveAllowed;
		private ComboBox cboDeclaration;
		private ChatPanel chatPanelTable;
		private Timer turnTimer;

		/// <summary>
		/// Opened by the main window once the player's seat is taken or observation starts.
		/// </summary>
		public TressetteTableWindow(LorraNorMainWnd mainWindow, ClientMatchChannel channel, Guid matchId, GameIdType game, ClientPlayer ownerPlayer, ClientEndPoint endPoint)
		{
			this.mainWindow = mainWindow;
			this.game = game;
			this.ownerPlayer = ownerPlayer;
			this.endPoint = endPoint;
			InitializeComponent();

			foreach (DeclarationType declaration in Enum.GetValues(typeof(DeclarationType)))
			{
				string text = TressetteCard.GetDeclarationStringByValue(declaration);
				if (declaration == DeclarationType.Nessuna || text != string.Empty)
				{
					declarations.Add(declaration);
					cboDeclaration.Items.Add(declaration == DeclarationType.Nessuna ? "Nessuna dichiarazione" : text);
				}
			}
			cboDeclaration.SelectedIndex = 0;
			cboDeclaration.Visible = game == GameIdType.Tressette;

			// the events come from the network threads and are handed to this window's thread
			CreateHandle();
			if (game == GameIdType.Tressette)
			{
				tressetteMatch = (TressetteClientMatch)channel.GetTressetteMatchById(matchId);
				Text = "Tressette - " + tressetteMatch.MatchName;
				tressetteMatch.PlayerSetPosition += new PlayerEventHandler(OnPlayerSetPosition);
				tressetteMatch.PlayerReadyToPlay += new PlayerEventHandler(OnPlayerReadyToPlay);
				tressetteMatch.MatchStarted += new MatchEventHandler(OnMatchStarted);
				tressetteMatch.SetStarted += new SetEventHandler(OnSetStarted);
				tressetteMatch.PlayerTurnedFor += new PlayerEventHandler(OnPlayerTurnedFor);
				tressetteMatch.CardDiscarded += new CardEventHandler(OnCardDiscarded);
				tressetteMatch.CardSetPulledDown += new CardSetEventHandler(OnCardSetPulledDown);
				tressetteMatch.DiscardSetTaken += new CardSetEventHandler(OnDiscardSetTaken);
				tressetteMatch.SetCompleted += new SetEventHandler(OnSetCompleted);
				tressetteMatch.MatchCompleted += new MatchEventHandler(OnMatchCompleted);
				tressetteMatch.ChatMessageReceived += new ChatMessageHandler(OnChatMessageReceived);
				tressetteMatch.PollRequested += new PollEventHandler(OnPollRequested);
				tressetteMatch.PollCompleted += new PollEventHandler(OnPollCompleted);
				tressetteMatch.MatchSuspended += new MatchEventHandler(OnLeaveAllowed);
				tressetteMatch.AbandonRequestAllowed += new EventHandler(OnLeaveAllowed);
				tressetteMatch.TechnicalAbandonRequestAllowed += new EventHandler(OnLeaveAllowed);
			}
			else
			{
				scoponeMatch = (ScoponeClientMatch)channel.GetScoponeMatchById(matchId);
				Text = "Scopone - " + scoponeMatch.MatchName;
				scoponeMatch.PlayerSetPosition += new PlayerEventHandler(OnPlayerSetPosition);
				scoponeMatch.PlayerReadyToPlay += new PlayerEventHandler(OnPlayerReadyToPlay);
				scoponeMatch.MatchStarted += new MatchEventHandler(OnMatchStarted);
				scoponeMatch.SetStarted += new SetEventHandler(OnSetStarted);
				scoponeMatch.PlayerTurnedFor += new PlayerEventHandler(OnPlayerTurnedFor);
				scoponeMatch.CardDiscarded += new CardEventHandler(OnCardDiscarded);
				scoponeMatch.CardSetPulledDown += new CardSetEventHandler(OnCardSetPulledDown);
				scoponeMatch.DiscardSetTaken += new CardSetEventHandler(OnDiscardSetTaken);
				scoponeMatch.SetCompleted += new SetEventHandler(OnSetCompleted);
				scoponeMatch.MatchCompleted += new MatchEventHandler(OnMatchCompleted);
				scoponeMatch.ChatMessageReceived += new ChatMessageHandler(OnChatMessageReceived);
				scoponeMatch.PollRequested += new PollEventHandler(OnPollRequested);
				scoponeMatch.PollCompleted += new PollEventHandler(OnPollCompleted);
				scoponeMatch.MatchSuspended += new MatchEventHandler(OnLeaveAllowed);
				scoponeMatch.AbandonRequestAllowed += new EventHandler(OnLeaveAllowed);
				scoponeMatch.TechnicalAbandonRequestAllowed += new EventHandler(OnLeaveAllowed);
			}
			ownerPlayer.CardsReceived += new CardSetEventHandler(OnCardsReceived);
			// the seats taken before the player came to the table, as the server holds them; in a
			// match under way (a seat taken by a substitute) the table and the turn too
			ClientPlayer inTurn = null;
			if (game == GameIdType.Tressette)
			{
				tressetteMatch.UpdateMatch();
				if (tressetteMatch.HasStarted())
				{
					tressetteMatch.UpdateMatchForObserver();
					inTurn = tressetteMatch.PlayerInTurn;
				}
			}
			else
			{
				scoponeMatch.UpdateMatch();
				if (scoponeMatch.HasStarted())
				{
					scoponeMatch.UpdateMatchForObserver();
					inTurn = scoponeMatch.PlayerInTurn;
				}
			}
			if (inTurn != null)
			{
				playerInTurn = inTurn.PlayerId;
				lblTurn.Text = "Turno di " + inTurn.Username;
			}
			btnReady.Enabled = !ownerPlayer.IsObserver;
			btnSuspend.Enabled = btnAbandon.Enabled = btnTechnicalAbandon.Enabled = !ownerPlayer.IsObserver;
			UpdateSeats();
			UpdateCards();
		}

		#region Network events

		/// <summary>
		/// Runs a match event's work on this window's thread; the network thread does not wait for
		/// it, so it never waits for a window busy in a call to the server.
		/// </summary>
		private void OnUi(MatchEventCallback work, object e)
		{
			if (IsDisposed)
			{
				return;
			}
			if (InvokeRequired)
			{
				BeginInvoke(work, new object[] { e });
				return;
			}
			work(e);
		}

		private void OnPlayerSetPosition(object sender, PlayerEventArgs e)
		{
			OnUi(delegate(object args) { UpdateSeats(); }, e);
		}

		private void OnPlayerReadyToPlay(object sender, PlayerEventArgs e)
		{
			OnUi(delegate(object args) { chatPanelTable.AppendSystemMessage(((PlayerEventArgs)args).Username + " è pronto."); }, e);
		}

		private void OnMatchStarted(object sender, MatchEventArgs e)
		{
			OnUi(delegate(object args) { chatPanelTable.AppendSystemMessage("La partita è iniziata."); }, e);
		}

		private void OnSetStarted(object sender, SetEventArgs e)
		{
			OnUi(delegate(object args)
			{
				btnReady.Enabled = false;
				scope = new int[2];
				chatPanelTable.AppendSystemMessage("Inizia la mano " + ((SetEventArgs)args).CurrentSet + ".");
				if (LorraNorConfiguration.StartSetSoundEnabled)
					SoundManager.PlaySound(SoundManager.STARTSET);
				UpdateCards();
			}, e);
		}

		private void OnCardsReceived(object sender, CardSetEventArgs e)
		{
			OnUi(delegate(object args) { UpdateCards(); }, e);
		}

		private void OnPlayerTurnedFor(object sender, PlayerEventArgs e)
		{
			OnUi(delegate(object args)
			{
				PlayerEventArgs turn = (PlayerEventArgs)args;
				playerInTurn = turn.UserId;
				turnUsername = turn.Username;
				lblTurn.Text = "Turno di " + turnUsername;
				secondsLeft = game == GameIdType.Tressette ? tressetteMatch.DurataTurno : scoponeMatch.DurataTurno;
				turnTimer.Start();
				bool own = turn.UserId == ownerPlayer.PlayerId;
				// a declaration goes with the first card of a trick
				cboDeclaration.Enabled = own && game == GameIdType.Tressette && tressetteMatch.DiscardCardSet.NumberOfCards == 0;
				if (own && LorraNorConfiguration.YourTurnSoundEnabled)
					SoundManager.PlaySound(SoundManager.YOUR_TURN);
				UpdateSeats();
			}, e);
		}

		private void OnCardDiscarded(object sender, CardEventArgs e)
		{
			OnUi(delegate(object args)
			{
				CardEventArgs card = (CardEventArgs)args;
				if (card.PlayerId != Guid.Empty)
				{
					string text = card.Username + " gioca " + (game == GameIdType.Tressette ? card.TressetteCard.CardValue + " di " + card.TressetteCard.Suit
						: card.ScoponeCard.CardValue + " di " + card.ScoponeCard.Suit);
					if (game == GameIdType.Tressette && card.DeclarationValue != DeclarationType.Nessuna && card.DeclarationValue != DeclarationType.Undefined)
						text += ": " + TressetteCard.GetDeclarationStringByValue(card.DeclarationValue);
					chatPanelTable.AppendSystemMessage(text + ".");
					SoundManager.PlaySound(SoundManager.CARD);
				}
				UpdateCards();
			}, e);
		}

		private void OnCardSetPulledDown(object sender, CardSetEventArgs e)
		{
			OnUi(delegate(object args)
			{
				CardSetEventArgs taken = (CardSetEventArgs)args;
				if (game == GameIdType.Tressette)
				{
					chatPanelTable.AppendSystemMessage(taken.Username + " prende la mano.");
				}
				else
				{
					int pair = IsNordSud(scoponeMatch.GetPlayerById(taken.PlayerId).TablePosition) ? 0 : 1;
					chatPanelTable.AppendSystemMessage(taken.Username + " prende.");
					if (taken.ScoponeCardSet.Scope.Count > scope[pair])
						chatPanelTable.AppendSystemMessage("Scopa di " + taken.Username + "!");
					scope[pair] = taken.ScoponeCardSet.Scope.Count;
				}
				UpdateCards();
			}, e);
		}

		private void OnDiscardSetTaken(object sender, CardSetEventArgs e)
		{
			OnUi(delegate(object args) { UpdateCards(); }, e);
		}

		private void OnSetCompleted(object sender, SetEventArgs e)
		{
			OnUi(delegate(object args)
			{
				turnTimer.Stop();
				lblTurn.Text = "Mano finita";
				btnReady.Enabled = !ownerPlayer.IsObserver;
				if (LorraNorConfiguration.EndSetSoundEnabled)
					SoundManager.PlaySound(SoundManager.ENDSET);
				ShowScore(false);
			}, e);
		}

		private void OnMatchCompleted(object sender, MatchEventArgs e)
		{
			OnUi(delegate(object args)
			{
				turnTimer.Stop();
				lblTurn.Text = "Partita finita";
				btnReady.Enabled = false;
				int nordSud = game == GameIdType.Tressette ? tressetteMatch.NordSudScore : scoponeMatch.NordSudScore;
				int estOvest = game == GameIdType.Tressette ? tressetteMatch.EstOvestScore : scoponeMatch.EstOvestScore;
				if (!ownerPlayer.IsObserver)
				{
					bool won = IsNordSud(ownerPlayer.TablePosition) ? nordSud > estOvest : estOvest > nordSud;
					if (won && LorraNorConfiguration.WinnersSoundEnabled)
						SoundManager.PlaySound(SoundManager.WINNERS);
					else if (!won && LorraNorConfiguration.LoosersSoundEnabled)
						SoundManager.PlaySound(SoundManager.LOOSERS);
				}
				ShowScore(true);
			}, e);
		}

		private void OnChatMessageReceived(object sender, ChatMessageEventArgs e)
		{
			OnUi(delegate(object args) { chatPanelTable.AppendUserMessage(((ChatMessageEventArgs)args).Username, ((ChatMessageEventArgs)args).Message); }, e);
		}

		#endregion

		#region Player's moves

		private void OnReadyClick(object sender, EventArgs e)
		{
			btnReady.Enabled = false;
			if (game == GameIdType.Tressette)
				tressetteMatch.ReadyToPlay(endPoint.ID);
			else
				scoponeMatch.ReadyToPlay(endPoint.ID);
		}

		/// <summary>
		/// A click on a card of the hand plays it, when it is the player's turn and the game's rule
		/// allows it.
		/// </summary>
		private void OnTableMouseClick(object sender, MouseEventArgs e)
		{
			int index;
			if (game == GameIdType.Tressette)
			{
				if (!tressetteHand.IsSelected(e.Location, out index) || !IsOwnTurn())
					return;
				TressetteCard card = (TressetteCard)ownerPlayer.TressettePlayingCardSet.ListOfPlayingCards[index];
				if (!TressetteDiscardRule.CheckDiscard(card, tressetteMatch.DiscardCardSet, ownerPlayer.TressettePlayingCardSet))
				{
					WrongMove("Devi rispondere al seme giocato.");
					return;
				}
				DeclarationType declaration = cboDeclaration.Enabled ? declarations[cboDeclaration.SelectedIndex] : DeclarationType.Nessuna;
				cboDeclaration.SelectedIndex = 0;
				cboDeclaration.Enabled = false;
				tressetteMatch.DiscardCard(endPoint.ID, card, declaration);
			}
			else
			{
				if (!scoponeHand.IsSelected(e.Location, out index) || !IsOwnTurn())
					return;
				ScoponeCard card = (ScoponeCard)ownerPlayer.ScoponePlayingCardSet.ListOfPlayingCards[index];
				// the takes the engine offers for the card, the first of which it makes
				List<string> takes = new List<string>();
				foreach (ScoponeCardSet take in ScoponeDiscardRule.CheckDiscard(card, scoponeMatch.DiscardCardSet.Clone()))
				{
					List<string> names = new List<string>();
					foreach (ScoponeCard taken in take.ListOfPlayingCards)
						names.Add(taken.CardValue + " di " + taken.Suit);
					takes.Add(string.Join(" e ", names.ToArray()));
				}
				lblInfo.Text = takes.Count == 0 ? "Nessuna presa." : "Prese possibili: " + string.Join("; ", takes.ToArray());
				scoponeMatch.DiscardCard(endPoint.ID, card);
			}
			playerInTurn = Guid.Empty;
			turnTimer.Stop();
		}

		/// <summary>
		/// The requests to suspend the match, to abandon it and to abandon it for technical
		/// reasons: the others answer the poll, and the table closes when the server allows it.
		/// </summary>
		private void OnSuspendClick(object sender, EventArgs e)
		{
			lblInfo.Text = "Richiesta di sospensione inviata.";
			if (game == GameIdType.Tressette)
				tressetteMatch.RequestToSuspend(endPoint.ID);
			else
				scoponeMatch.RequestToSuspend(endPoint.ID);
		}

		private void OnAbandonClick(object sender, EventArgs e)
		{
			lblInfo.Text = "Richiesta di abbandono inviata.";
			if (game == GameIdType.Tressette)
				tressetteMatch.RequestToAbandon(endPoint.ID);
			else
				scoponeMatch.RequestToAbandon(endPoint.ID);
		}

		private void OnTechnicalAbandonClick(object sender, EventArgs e)
		{
			lblInfo.Text = "Richiesta di abbandono tecnico inviata.";
			if (game == GameIdType.Tressette)
				tressetteMatch.RequestTechnicalAbandon(endPoint.ID);
			else
				scoponeMatch.RequestTechnicalAbandon(endPoint.ID);
		}

		private void OnChatMessageSent(object sender, ChatPanelEventArgs e)
		{
			if (game == GameIdType.Tressette)
				tressetteMatch.SendChatMessage(e.MessageBody);
			else
				scoponeMatch.SendChatMessage(e.MessageBody);
		}

		private void OnTurnTimerTick(object sender, EventArgs e)
		{
			if (secondsLeft > 0)
				secondsLeft--;
			else
				turnTimer.Stop();
			lblTurn.Text = "Turno di " + turnUsername + ": " + secondsLeft + " s";
		}

		private void OnTablePaint(object sender, PaintEventArgs e)
		{
			if (game == GameIdType.Tressette)
			{
				tressetteTable.Draw(e.Graphics);
				tressetteHand.Draw(e.Graphics);
			}
			else
			{
				scoponeTable.Draw(e.Graphics);
				scoponeHand.Draw(e.Graphics);
			}
		}

		private void OnTableWindowClosed(object sender, FormClosedEventArgs e)
		{
			turnTimer.Stop();
			ownerPlayer.CardsReceived -= new CardSetEventHandler(OnCardsReceived);
			if (game == GameIdType.Tressette)
			{
				tressetteMatch.PlayerSetPosition -= new PlayerEventHandler(OnPlayerSetPosition);
				tressetteMatch.PlayerReadyToPlay -= new PlayerEventHandler(OnPlayerReadyToPlay);
				tressetteMatch.MatchStarted -= new MatchEventHandler(OnMatchStarted);
				tressetteMatch.SetStarted -= new SetEventHandler(OnSetStarted);
				tressetteMatch.PlayerTurnedFor -= new PlayerEventHandler(OnPlayerTurnedFor);
				tressetteMatch.CardDiscarded -= new CardEventHandler(OnCardDiscarded);
				tressetteMatch.CardSetPulledDown -= new CardSetEventHandler(OnCardSetPulledDown);
				tressetteMatch.DiscardSetTaken -= new CardSetEventHandler(OnDiscardSetTaken);
				tressetteMatch.SetCompleted -= new SetEventHandler(OnSetCompleted);
				tressetteMatch.MatchCompleted -= new MatchEventHandler(OnMatchCompleted);
				tressetteMatch.ChatMessageReceived -= new ChatMessageHandler(OnChatMessageReceived);
				tressetteMatch.PollRequested -= new PollEventHandler(OnPollRequested);
				tressetteMatch.PollCompleted -= new PollEventHandler(OnPollCompleted);
				tressetteMatch.MatchSuspended -= new MatchEventHandler(OnLeaveAllowed);
				tressetteMatch.AbandonRequestAllowed -= new EventHandler(OnLeaveAllowed);
				tressetteMatch.TechnicalAbandonRequestAllowed -= new EventHandler(OnLeaveAllowed);
			}
			else
			{
				scoponeMatch.PlayerSetPosition -= new PlayerEventHandler(OnPlayerSetPosition);
				scoponeMatch.PlayerReadyToPlay -= new PlayerEventHandler(OnPlayerReadyToPlay);
				scoponeMatch.MatchStarted -= new MatchEventHandler(OnMatchStarted);
				scoponeMatch.SetStarted -= new SetEventHandler(OnSetStarted);
				scoponeMatch.PlayerTurnedFor -= new PlayerEventHandler(OnPlayerTurnedFor);
				scoponeMatch.CardDiscarded -= new CardEventHandler(OnCardDiscarded);
				scoponeMatch.CardSetPulledDown -= new CardSetEventHandler(OnCardSetPulledDown);
				scoponeMatch.DiscardSetTaken -= new CardSetEventHandler(OnDiscardSetTaken);
				scoponeMatch.SetCompleted -= new SetEventHandler(OnSetCompleted);
				scoponeMatch.MatchCompleted -= new MatchEventHandler(OnMatchCompleted);
				scoponeMatch.ChatMessageReceived -= new ChatMessageHandler(OnChatMessageReceived);
				scoponeMatch.PollRequested -= new PollEventHandler(OnPollRequested);
				scoponeMatch.PollCompleted -= new PollEventHandler(OnPollCompleted);
				scoponeMatch.MatchSuspended -= new MatchEventHandler(OnLeaveAllowed);
				scoponeMatch.AbandonRequestAllowed -= new EventHandler(OnLeaveAllowed);
				scoponeMatch.TechnicalAbandonRequestAllowed -= new EventHandler(OnLeaveAllowed);
			}
			// leaving the table, as the Burraco table does: mid-match with no leave allowed, an abandon
			try
			{
				if (game == GameIdType.Tressette)
				{
					if (!ownerPlayer.IsObserver && tressetteMatch.HasStarted() && !leaveAllowed)
						tressetteMatch.NoReasonAbandon(endPoint.ID);
					tressetteMatch.LeaveMatch(endPoint.ID);
				}
				else
				{
					if (!ownerPlayer.IsObserver && scoponeMatch.HasStarted() && !leaveAllowed)
						scoponeMatch.NoReasonAbandon(endPoint.ID);
					scoponeMatch.LeaveMatch(endPoint.ID);
				}
			}
			catch (Exception exc)
			{
				logger.Error("LeaveMatch", exc);
			}
		}

		/// <summary>
		/// The table's polls are answered in the main window, and their results shown there.
		/// </summary>
		private void OnPollRequested(object sender, PollEventArgs e)
		{
			if (game == GameIdType.Tressette)
				mainWindow.AnswerPoll(tressetteMatch, e);
			else
				mainWindow.AnswerPoll(scoponeMatch, e);
		}

		private void OnPollCompleted(object sender, PollEventArgs e)
		{
			mainWindow.ShowPollResult(e);
		}

		/// <summary>
		/// The match suspended, or the player's abandon allowed: the table closes.
		/// </summary>
		private void OnLeaveAllowed(object sender, EventArgs e)
		{
			leaveAllowed = true;
			BeginInvoke(new MethodInvoker(Close));
		}

		#endregion

		#region Private methods

		private bool IsOwnTurn()
		{
			if (playerInTurn == ownerPlayer.PlayerId)
				return true;
			WrongMove("Non è il tuo turno.");
			return false;
		}

		private void WrongMove(string message)
		{
			lblInfo.Text = message;
			if (LorraNorConfiguration.WrongMoveSoundEnabled)
				SoundManager.PlaySound(SoundManager.WRONGMOVE);
		}

		private static bool IsNordSud(OnTablePosition position)
		{
			return position == OnTablePosition.Nord || position == OnTablePosition.Sud;
		}

		/// <summary>
		/// The seats turn with the player, who sits at the bottom; each shows its player, the one
		/// in turn in bold.
		/// </summary>
		private void UpdateSeats()
		{
			OnTablePosition own = ownerPlayer.IsObserver || ownerPlayer.TablePosition == OnTablePosition.None ? OnTablePosition.Sud : ownerPlayer.TablePosition;
			string[] names = { "Nord", "Est", "Sud", "Ovest" };
			ClientPlayer[] players = game == GameIdType.Tressette
				? new ClientPlayer[] { tressetteMatch.NordPlayer, tressetteMatch.EstPlayer, tressetteMatch.SudPlayer, tressetteMatch.OvestPlayer }
				: new ClientPlayer[] { scoponeMatch.NordPlayer, scoponeMatch.EstPlayer, scoponeMatch.SudPlayer, scoponeMatch.OvestPlayer };
			for (int i = 0; i < 4; i++)
			{
				Label seat = lblSeats[(i - ((int)own - (int)OnTablePosition.Nord) + 4) % 4];
				seat.Text = names[i] + ": " + (players[i] == null ? "libero" : players[i].Username);
				// a new font only when the style changes (each turn made four, left to the finalizer)
				FontStyle style = players[i] != null && players[i].IsInTurn ? FontStyle.Bold : FontStyle.Regular;
				if (seat.Font.Style != style)
				{
					seat.Font = new Font(seat.Font, style);
				}
			}
		}

		/// <summary>
		/// The hand and the table as the match holds them, and the score.
		/// </summary>
		private void UpdateCards()
		{
			int tableY = pbTable.Height / 2 - 60;
			int handY = pbTable.Height - 110;
			if (game == GameIdType.Tressette)
			{
				tressetteHand.Clear();
				foreach (TressetteCard card in ownerPlayer.TressettePlayingCardSet.ListOfPlayingCards.ToArray())
					tressetteHand.AddCard(card);
				tressetteHand.TileHorizontally(20, handY, Spacing(tressetteHand.Count));
				tressetteTable.Clear();
				foreach (TressetteCard card in tressetteMatch.DiscardCardSet.ListOfPlayingCards.ToArray())
					tressetteTable.AddCard(card);
				tressetteTable.TileHorizontally(pbTable.Width / 2 - 80, tableY, 60);
				lblScore.Text = "Punteggio: Nord-Sud " + tressetteMatch.NordSudScore + ", Est-Ovest " + tressetteMatch.EstOvestScore
					+ "\nCarte prese: Nord-Sud " + tressetteMatch.NSCardSetOnTable.NumberOfCards + ", Est-Ovest " + tressetteMatch.EOCardSetOnTable.NumberOfCards;
			}
			else
			{
				scoponeHand.Clear();
				foreach (ScoponeCard card in ownerPlayer.ScoponePlayingCardSet.ListOfPlayingCards.ToArray())
					scoponeHand.AddCard(card);
				scoponeHand.TileHorizontally(20, handY, Spacing(scoponeHand.Count));
				scoponeTable.Clear();
				foreach (ScoponeCard card in scoponeMatch.DiscardCardSet.ListOfPlayingCards.ToArray())
					scoponeTable.AddCard(card);
				scoponeTable.TileHorizontally(20, tableY, Spacing(scoponeTable.Count));
				lblScore.Text = "Punteggio: Nord-Sud " + scoponeMatch.NordSudScore + ", Est-Ovest " + scoponeMatch.EstOvestScore
					+ "\nCarte prese: Nord-Sud " + scoponeMatch.NSCardSetOnTable.NumberOfCards + ", Est-Ovest " + scoponeMatch.EOCardSetOnTable.NumberOfCards;
			}
			pbTable.Invalidate();
		}

		/// <summary>
		/// Cards side by side, closer when they would not fit the table.
		/// </summary>
		private int Spacing(int count)
		{
			return count < 2 ? 0 : Math.Min(60, (pbTable.Width - 40 - TressetteCardView.CARD_WIDTH) / (count - 1));
		}

		/// <summary>
		/// The hand's score at its end, and the match's at the end of the match: Tressette's in a
		/// TressetteScoreBoxControl, Scopone's in ScoponeScoreDialogNew with the hands played.
		/// </summary>
		private void ShowScore(bool matchCompleted)
		{
			if (game == GameIdType.Tressette)
			{
				TressetteCardSetView nordSud = new TressetteCardSetView();
				foreach (TressetteCard card in tressetteMatch.NSCardSetOnTable.ListOfPlayingCards)
					nordSud.AddCard(card);
				TressetteCardSetView estOvest = new TressetteCardSetView();
				foreach (TressetteCard card in tressetteMatch.EOCardSetOnTable.ListOfPlayingCards)
					estOvest.AddCard(card);
				Form scoreForm = new Form();
				scoreForm.Text = matchCompleted ? "Punteggio finale" : "Punteggio della mano";
				scoreForm.FormBorderStyle = FormBorderStyle.FixedDialog;
				scoreForm.ClientSize = new Size(TressetteScoreBoxControl.WIDTH, TressetteScoreBoxControl.HEIGHT + 30);
				scoreForm.Controls.Add(new TressetteScoreBoxControl(nordSud, "Nord - Sud", tressetteMatch.NordSudScoreTable.TotalScore,
					estOvest, "Est - Ovest", tressetteMatch.EstOvestScoreTable.TotalScore));
				Label total = new Label();
				total.Text = "Totale: Nord - Sud " + tressetteMatch.NordSudScore + ", Est - Ovest " + tressetteMatch.EstOvestScore;
				total.SetBounds(5, TressetteScoreBoxControl.HEIGHT + 5, TressetteScoreBoxControl.WIDTH - 10, 20);
				scoreForm.Controls.Add(total);
				scoreForm.Show(this);
			}
			else
			{
				nordSudCardSetTaken.Add(scoponeMatch.NSCardSetOnTable.Clone());
				estOvestCardSetTaken.Add(scoponeMatch.EOCardSetOnTable.Clone());
				nordSudSetScores.Add((ScoponeScoreTable)scoponeMatch.NordSudScoreTable.Clone());
				estOvestSetScores.Add((ScoponeScoreTable)scoponeMatch.EstOvestScoreTable.Clone());
				ScoponeScoreDialogNew scoreDialog = new ScoponeScoreDialogNew(matchCompleted);
				scoreDialog.nordSudSetScores = nordSudSetScores;
				scoreDialog.estOvestSetScores = estOvestSetScores;
				scoreDialog.nsTopLabel = "Nord - Sud";
				scoreDialog.eoTopLabel = "Est - Ovest";
				scoreDialog.nsTotalScore = scoponeMatch.NordSudScore;
				scoreDialog.eoTotalScore = scoponeMatch.EstOvestScore;
				scoreDialog.SetCardSetTaken(nordSudCardSetTaken, estOvestCardSetTaken);
				scoreDialog.Show(this);
			}
		}

		private void InitializeComponent()
		{
			this.pbTable = new PictureBox();
			this.lblTurn = new Label();
			this.lblScore = new Label();
			this.lblInfo = new Label();
			this.btnReady = new Button();
			this.btnSuspend = new Button();
			this.btnAbandon = new Button();
			this.btnTechnicalAbandon = new Button();
			this.cboDeclaration = new ComboBox();
			this.chatPanelTable = new ChatPanel();
			this.turnTimer = new Timer();
			this.SuspendLayout();
			// 
			// pbTable
			// 
			this.pbTable.BackColor = Color.FromArgb(54, 103, 2);
			this.pbTable.Location = new Point(0, 0);
			this.pbTable.Name = "pbTable";
			this.pbTable.Size = new Size(600, 560);
			this.pbTable.Paint += new PaintEventHandler(this.OnTablePaint);
			this.pbTable.MouseClick += new MouseEventHandler(this.OnTableMouseClick);
			// 
			// lblSeats: bottom, left, top, right of the table
			// 
			Point[] seats = { new Point(20, 530), new Point(5, 230), new Point(20, 5), new Point(460, 230) };
			for (int i = 0; i < 4; i++)
			{
				this.lblSeats[i] = new Label();
				this.lblSeats[i].BackColor = Color.Transparent;
				this.lblSeats[i].ForeColor = Color.White;
				this.lblSeats[i].Location = seats[i];
				this.lblSeats[i].Name = "lblSeat" + i;
				this.lblSeats[i].Size = new Size(135, 20);
				this.pbTable.Controls.Add(this.lblSeats[i]);
			}
			// 
			// lblTurn, lblScore, lblInfo
			// 
			this.lblTurn.Location = new Point(610, 10);
			this.lblTurn.Name = "lblTurn";
			this.lblTurn.Size = new Size(280, 20);
			this.lblTurn.Font = new Font("Tahoma", 9F, FontStyle.Bold);
			this.lblScore.Location = new Point(610, 35);
			this.lblScore.Name = "lblScore";
			this.lblScore.Size = new Size(280, 35);
			this.lblInfo.Location = new Point(610, 75);
			this.lblInfo.Name = "lblInfo";
			this.lblInfo.Size = new Size(280, 35);
			// 
			// btnReady
			// 
			this.btnReady.Location = new Point(610, 115);
			this.btnReady.Name = "btnReady";
			this.btnReady.Size = new Size(90, 24);
			this.btnReady.Text = "Pronto";
			this.btnReady.Click += new EventHandler(this.OnReadyClick);
			// 
			// btnSuspend, btnAbandon, btnTechnicalAbandon
			// 
			Button[] leaveButtons = { this.btnSuspend, this.btnAbandon, this.btnTechnicalAbandon };
			string[] leaveNames = { "btnSuspend", "btnAbandon", "btnTechnicalAbandon" };
			string[] leaveTexts = { "Sospendi", "Abbandona", "Abbandono tecnico" };
			EventHandler[] leaveClicks = { this.OnSuspendClick, this.OnAbandonClick, this.OnTechnicalAbandonClick };
			for (int i = 0; i < 3; i++)
			{
				leaveButtons[i].Location = new Point(610 + 85 * i, 145);
				leaveButtons[i].Name = leaveNames[i];
				leaveButtons[i].Size = new Size(i == 2 ? 110 : 80, 24);
				leaveButtons[i].Text = leaveTexts[i];
				leaveButtons[i].Click += leaveClicks[i];
				this.Controls.Add(leaveButtons[i]);
			}
			// 
			// cboDeclaration
			// 
			this.cboDeclaration.DropDownStyle = ComboBoxStyle.DropDownList;
			this.cboDeclaration.Enabled = false;
			this.cboDeclaration.Location = new Point(710, 115);
			this.cboDeclaration.Name = "cboDeclaration";
			this.cboDeclaration.Size = new Size(180, 21);
			// 
			// chatPanelTable
			// 
			this.chatPanelTable.Location = new Point(610, 175);
			this.chatPanelTable.Name = "chatPanelTable";
			this.chatPanelTable.Size = new Size(280, 380);
			this.chatPanelTable.MessageSent += new ChatPanelEventHandler(this.OnChatMessageSent);
			// 
			// turnTimer
			// 
			this.turnTimer.Interval = 1000;
			this.turnTimer.Tick += new EventHandler(this.OnTurnTimerTick);
			// 
			// TressetteTableWindow
			// 
			this.ClientSize = new Size(900, 560);
			this.Controls.Add(this.pbTable);
			this.Controls.Add(this.lblTurn);
			this.Controls.Add(this.lblScore);
			this.Controls.Add(this.lblInfo);
			this.Controls.Add(this.btnReady);
			this.Controls.Add(this.cboDeclaration);
			this.Controls.Add(this.chatPanelTable);
			this.FormBorderStyle = FormBorderStyle.FixedSingle;
			this.MaximizeBox = false;
			this.Name = "TressetteTableWindow";
			this.FormClosed += new FormClosedEventHandler(this.OnTableWindowClosed);
			this.ResumeLayout(false);
		}

		#endregion
	}
}
