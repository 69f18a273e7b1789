using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using log4net;
using Ixlarix.CommunicationLayer.Client;
using Ixlarix.GameManagement;
using Ixlarix.GameManagement.Client;
using Ixlarix.GameManagement.RuleEngine;
using Ixlarix.GameManagement.Types;
using Ixlarix.LorraNor.ClientApplication.Controls;

namespace Ixlarix.LorraNor.ClientApplication
{
	/// <summary>
	/// The table of a Burraco match: the hand (CardView over 010's poker cards), the sets of the
	/// two sides (CardsOnTable), the discard pile and the stack, the seats, the table chat and the
	/// turn timer. The player's moves go through the ClientMatch as 002 takes them, the sets
	/// through 002's ApplicatedRule; the score dialog opens at the end of each hand and of the
	/// match. An observer sees the table and plays nothing.
	/// </summary>
	public class BurracoTableWindow : Form
	{
		private static readonly ILog logger = LogManager.GetLogger(typeof(BurracoTableWindow));

		// where the cards lie on the table
		private const int OTHER_SETS_TOP = 5;
		private const int DISCARDS_TOP = 210;
		private const int OWN_SETS_TOP = 295;
		private const int HAND_TOP = 520;
		private const int SELECTED_RISE = 15;
		private const int SET_SPACING = 10;

		private LorraNorMainWnd mainWindow;
		private ClientMatch match;
		private ClientPlayer ownerPlayer;
		private ClientEndPoint endPoint;
		private bool isObserver;

		/// <summary>
		/// The server's answer to the player's request allowed the abandon (the match's
		/// IsAllowedToExit reads the event to the table, which may come after the window closes).
		/// </summary>
		private bool leaveAllowed;

		private bool isInTurn;
		private bool hasDrawn;
		private int turnSeconds;
		private int turnLimit;

		/// <summary>
		/// The discards the player took this turn, which 002's rules read.
		/// </summary>
		private CardSet lastCardsTaken = new CardSet();

		/// <summary>
		/// The hand as it is drawn, a view for each card, and the sets of the player's side (with
		/// their ids, for adding to one) and of the other side.
		/// </summary>
		private List<Card> handCards = new List<Card>();
		private List<CardView> handViews = new List<CardView>();
		private CardsOnTable ownSets = new CardsOnTable();
		private List<Guid> ownSetIds = new List<Guid>();
		private CardsOnTable otherSets = new CardsOnTable();
		private Guid selectedSetId = Guid.Empty;

		/// <summary>
		/// Each hand's score tables, for the score dialog.
		/// </summary>
		private List<ScoreTable> nordSudScores = new List<ScoreTable>();
		private List<ScoreTable> estOvestScores = new List<ScoreTable>();

		private Panel pnlTable;
		private Label lblNord;
		private Label lblEst;
		private Label lblSud;
		private Label lblOvest;
		private Label lblStatus;
		private Label lblTimer;
		private Label lblScore;
		private Button btnReady;
		private Button btnStart;
		private Button btnDraw;
		private Button btnTakeDiscards;
		private Button btnPutDown;
		private Button btnAddToSet;
		private Button btnDiscard;
		private Button btnSuspend;
		private Button btnAbandon;
		private Button btnTechnicalAbandon;
		private ChatPanel chatPanelTable;
		private Timer turnTimer;
		private Font boldFont;

		#region .Ctor

		/// <summary>
		/// Opened by the main window once the player's seat is taken or observation starts; the
		/// table's polls are answered there.
		/// </summary>
		public BurracoTableWindow(LorraNorMainWnd mainWindow, ClientMatchChannel channel, Guid matchId, ClientPlayer ownerPlayer, ClientEndPoint endPoint)
		{
			InitializeComponent();
			this.mainWindow = mainWindow;
			this.match = (ClientMatch)channel.GetMatchById(matchId);
			this.ownerPlayer = ownerPlayer;
			this.endPoint = endPoint;
			this.isObserver = ownerPlayer.TablePosition == OnTablePosition.None;
			Text = "Burraco - " + match.MatchName;

			// the events of the network threads come to the window's thread through its handle
			CreateHandle();
			match.PlayerSetPosition += new PlayerEventHandler(OnSeatsChanged);
			match.PlayerObservingMatch += new PlayerEventHandler(OnSeatsChanged);
			match.PlayerLeavedMatch += new PlayerEventHandler(OnSeatsChanged);
			match.PlayerReadyToPlay += new PlayerEventHandler(OnPlayerReadyToPlay);
			match.MatchStarted += new MatchEventHandler(OnMatchStarted);
			match.PlayerWhoStartTurn += new PlayerEventHandler(OnPlayerWhoStartTurn);
			match.SetStarted += new SetEventHandler(OnSetStarted);
			match.PlayerTurnedFor += new PlayerEventHandler(OnPlayerTurnedFor);
			match.CardTakenFromStack += new CardStackEventHandler(OnCardTakenFromStack);
			match.DiscardSetTaken += new CardSetEventHandler(OnDiscardSetTaken);
			match.CardDiscarded += new CardEventHandler(OnCardDiscarded);
			match.CardSetPulledDown += new CardSetEventHandler(OnCardSetPulledDown);
			match.PozzettoTaken += new CardSetEventHandler(OnPozzettoTaken);
			match.SetCompleted += new SetEventHandler(OnSetCompleted);
			match.MatchCompleted += new MatchEventHandler(OnMatchCompleted);
			match.ChatMessageReceived += new ChatMessageHandler(OnTableChatMessageReceived);
			match.PollRequested += new PollEventHandler(OnPollRequested);
			match.PollCompleted += new PollEventHandler(OnPollCompleted);
			match.MatchSuspended += new MatchEventHandler(OnLeaveAllowed);
			match.AbandonRequestAllowed += new EventHandler(OnLeaveAllowed);
			match.TechnicalAbandonRequestAllowed += new EventHandler(OnLeaveAllowed);
			ownerPlayer.CardsReceived += new CardSetEventHandler(OnHandChanged);
			ownerPlayer.CardReceivedFromStack += new CardEventHandler(OnCardReceivedFromStack);
			ownerPlayer.DiscardSetReceived += new CardSetEventHandler(OnDiscardSetReceived);
			ownerPlayer.PozzettoReceived += new CardSetEventHandler(OnHandChanged);
			chatPanelTable.MessageSent += new ChatPanelEventHandler(OnTableChatMessageSent);

			btnReady.Enabled = !isObserver;
			// the dealer is told when the match starts
			btnStart.Enabled = false;
			btnSuspend.Enabled = btnAbandon.Enabled = btnTechnicalAbandon.Enabled = !isObserver;
			lblStatus.Text = isObserver ? "Stai osservando la partita." : "Premi Pronto per iniziare.";
			// the seats taken before the player came to the table, as the server holds them; in a
			// match under way (observed, or a seat taken again) the table, the stack and the turn too
			match.UpdateMatch();
			if (match.HasStarted())
			{
				match.UpdateMatchForObserver();
				isInTurn = !isObserver && ownerPlayer.IsInTurn;
				hasDrawn = isInTurn && ownerPlayer.CanDiscard;
				btnReady.Enabled = false;
				if (isInTurn)
					lblStatus.Text = hasDrawn ? "Cala o scarta una carta." : "Tocca a te: pesca una carta o raccogli gli scarti.";
			}
			// a seat taken again comes with its hand
			ShowHand();
			ShowButtons();
		}

		private void InitializeComponent()
		{
			this.pnlTable = new Panel();
			this.lblNord = new Label();
			this.lblEst = new Label();
			this.lblSud = new Label();
			this.lblOvest = new Label();
			this.lblStatus = new Label();
			this.lblTimer = new Label();
			this.lblScore = new Label();
			this.btnReady = new Button();
			this.btnStart = new Button();
			this.btnDraw = new Button();
			this.btnTakeDiscards = new Button();
			this.btnPutDown = new Button();
			this.btnAddToSet = new Button();
			this.btnDiscard = new Button();
			this.btnSuspend = new Button();
			this.btnAbandon = new Button();
			this.btnTechnicalAbandon = new Button();
			this.chatPanelTable = new ChatPanel();
			this.turnTimer = new Timer();
			this.SuspendLayout();

			this.pnlTable.BackgroundImage = global::Ixlarix.LorraNor.ClientApplication.Properties.Resources.TableTexture;
			this.pnlTable.Location = new Point(0, 0);
			this.pnlTable.Name = "pnlTable";
			this.pnlTable.Size = new Size(760, 610);
			this.pnlTable.Paint += new PaintEventHandler(this.pnlTable_Paint);
			this.pnlTable.MouseDown += new MouseEventHandler(this.pnlTable_MouseDown);

			Label[] labels = { lblNord, lblEst, lblSud, lblOvest, lblStatus, lblTimer, lblScore };
			string[] names = { "lblNord", "lblEst", "lblSud", "lblOvest", "lblStatus", "lblTimer", "lblScore" };
			for (int i = 0; i < labels.Length; i++)
			{
				labels[i].Name = names[i];
				labels[i].Location = new Point(770, 5 + i * 22);
				labels[i].Size = new Size(230, 20);
			}
			this.lblStatus.Size = new Size(230, 42);
			this.lblTimer.Location = new Point(770, 159);
			this.lblScore.Location = new Point(770, 181);

			Button[] buttons = { btnReady, btnStart, btnDraw, btnTakeDiscards, btnPutDown, btnAddToSet, btnDiscard, btnSuspend, btnAbandon, btnTechnicalAbandon };
			string[] buttonNames = { "btnReady", "btnStart", "btnDraw", "btnTakeDiscards", "btnPutDown", "btnAddToSet", "btnDiscard", "btnSuspend", "btnAbandon", "btnTechnicalAbandon" };
			string[] texts = { "Pronto", "Distribuisci", "Pesca", "Raccogli gli scarti", "Cala", "Aggiungi", "Scarta", "Sospendi", "Abbandona", "Abbandono tecnico" };
			EventHandler[] clicks = { btnReady_Click, btnStart_Click, btnDraw_Click, btnTakeDiscards_Click, btnPutDown_Click, btnAddToSet_Click, btnDiscard_Click, btnSuspend_Click, btnAbandon_Click, btnTechnicalAbandon_Click };
			int left = 5;
			for (int i = 0; i < buttons.Length; i++)
			{
				// the requests to leave the match on a second row
				if (i == 7)
					left = 5;
				buttons[i].Name = buttonNames[i];
				buttons[i].Text = texts[i];
				buttons[i].Location = new Point(left, i < 7 ? 618 : 649);
				buttons[i].Size = new Size(i == 3 || i == 9 ? 130 : 95, 26);
				buttons[i].Click += clicks[i];
				left += buttons[i].Width + 5;
			}

			this.chatPanelTable.Location = new Point(770, 210);
			this.chatPanelTable.Name = "chatPanelTable";
			this.chatPanelTable.Size = new Size(230, 440);

			this.turnTimer.Interval = 1000;
			this.turnTimer.Tick += new EventHandler(this.turnTimer_Tick);

			this.boldFont = new Font(this.Font, FontStyle.Bold);
			this.ClientSize = new Size(1005, 680);
			this.Controls.Add(this.pnlTable);
			this.Controls.AddRange(labels);
			this.Controls.AddRange(buttons);
			this.Controls.Add(this.chatPanelTable);
			this.FormBorderStyle = FormBorderStyle.FixedSingle;
			this.MaximizeBox = false;
			this.Name = "BurracoTableWindow";
			this.StartPosition = FormStartPosition.CenterScreen;
			this.FormClosed += new FormClosedEventHandler(this.BurracoTableWindow_FormClosed);
			this.ResumeLayout(false);
		}

		/// <summary>
		/// Leaving the table: its events are let go and the player leaves the match; a player who
		/// leaves a match under way without the others' consent abandons it with no reason.
		/// </summary>
		private void BurracoTableWindow_FormClosed(object sender, FormClosedEventArgs e)
		{
			turnTimer.Stop();
			match.PlayerSetPosition -= new PlayerEventHandler(OnSeatsChanged);
			match.PlayerObservingMatch -= new PlayerEventHandler(OnSeatsChanged);
			match.PlayerLeavedMatch -= new PlayerEventHandler(OnSeatsChanged);
			match.PlayerReadyToPlay -= new PlayerEventHandler(OnPlayerReadyToPlay);
			match.MatchStarted -= new MatchEventHandler(OnMatchStarted);
			match.PlayerWhoStartTurn -= new PlayerEventHandler(OnPlayerWhoStartTurn);
			match.SetStarted -= new SetEventHandler(OnSetStarted);
			match.PlayerTurnedFor -= new PlayerEventHandler(OnPlayerTurnedFor);
			match.CardTakenFromStack -= new CardStackEventHandler(OnCardTakenFromStack);
			match.DiscardSetTaken -= new CardSetEventHandler(OnDiscardSetTaken);
			match.CardDiscarded -= new CardEventHandler(OnCardDiscarded);
			match.CardSetPulledDown -= new CardSetEventHandler(OnCardSetPulledDown);
			match.PozzettoTaken -= new CardSetEventHandler(OnPozzettoTaken);
			match.SetCompleted -= new SetEventHandler(OnSetCompleted);
			match.MatchCompleted -= new MatchEventHandler(OnMatchCompleted);
			match.ChatMessageReceived -= new ChatMessageHandler(OnTableChatMessageReceived);
			match.PollRequested -= new PollEventHandler(OnPollRequested);
			match.PollCompleted -= new PollEventHandler(OnPollCompleted);
			match.MatchSuspended -= new MatchEventHandler(OnLeaveAllowed);
			match.AbandonRequestAllowed -= new EventHandler(OnLeaveAllowed);
			match.TechnicalAbandonRequestAllowed -= new EventHandler(OnLeaveAllowed);
			ownerPlayer.CardsReceived -= new CardSetEventHandler(OnHandChanged);
			ownerPlayer.CardReceivedFromStack -= new CardEventHandler(OnCardReceivedFromStack);
			ownerPlayer.DiscardSetReceived -= new CardSetEventHandler(OnDiscardSetReceived);
			ownerPlayer.PozzettoReceived -= new CardSetEventHandler(OnHandChanged);
			try
			{
				if (!isObserver && match.HasStarted() && !leaveAllowed)
				{
					match.NoReasonAbandon(endPoint.ID);
				}
				match.LeaveMatch(endPoint.ID);
			}
			catch (Exception exc)
			{
				logger.Error("LeaveMatch", exc);
			}
		}

		#endregion

		#region The player's moves

		private void btnReady_Click(object sender, EventArgs e)
		{
			btnReady.Enabled = false;
			lblStatus.Text = "In attesa degli altri giocatori...";
			match.ReadyToPlay(endPoint.ID);
		}

		/// <summary>
		/// The dealer starts the hand: the server cuts, deals and makes the pozzetti.
		/// </summary>
		private void btnStart_Click(object sender, EventArgs e)
		{
			btnStart.Enabled = false;
			match.StartToPlay(endPoint.ID);
		}

		private void btnDraw_Click(object sender, EventArgs e)
		{
			if (!isInTurn || hasDrawn)
			{
				return;
			}
			hasDrawn = true;
			ShowButtons();
			match.TakeACardFromStack(endPoint.ID);
		}

		private void btnTakeDiscards_Click(object sender, EventArgs e)
		{
			if (!isInTurn || hasDrawn)
			{
				return;
			}
			hasDrawn = true;
			ShowButtons();
			match.TakeDiscardCardSet(endPoint.ID);
		}

		/// <summary>
		/// A new set of the selected cards, as 002's rule makes it.
		/// </summary>
		private void btnPutDown_Click(object sender, EventArgs e)
		{
			if (!isInTurn || !hasDrawn)
			{
				return;
			}
			PullDown(new ApplicatedRule(OwnSideSets, SelectedCards(), ownerPlayer.PlayingCardSet, OwnSidePozzettoTaken, lastCardsTaken));
		}

		/// <summary>
		/// The selected cards added to the chosen set of the player's side.
		/// </summary>
		private void btnAddToSet_Click(object sender, EventArgs e)
		{
			if (!isInTurn || !hasDrawn)
			{
				return;
			}
			if (selectedSetId == Guid.Empty)
			{
				WrongMove("Scegli la combinazione a cui aggiungere le carte.");
				return;
			}
			PullDown(new ApplicatedRule(OwnSideSets, SelectedCards(), selectedSetId, ownerPlayer.PlayingCardSet, OwnSidePozzettoTaken, lastCardsTaken));
		}

		private void PullDown(ApplicatedRule rule)
		{
			if (!rule.IsCorrect())
			{
				WrongMove(rule.GetErrorMessage());
				return;
			}
			selectedSetId = Guid.Empty;
			match.PullDownCardSet(endPoint.ID, rule.GetNewCardSet());
		}

		/// <summary>
		/// The one selected card discarded; the last card of a hand whose pozzetto is taken closes
		/// it, as the server decides.
		/// </summary>
		private void btnDiscard_Click(object sender, EventArgs e)
		{
			if (!isInTurn || !hasDrawn)
			{
				return;
			}
			CardSet selected = SelectedCards();
			if (selected.NumberOfCards != 1)
			{
				WrongMove("Scegli una carta da scartare.");
				return;
			}
			Card card = selected.GetCard(0);
			if (!DiscardRule.CheckDiscard(card, lastCardsTaken, ownerPlayer.PlayingCardSet))
			{
				WrongMove("Non è possibile scartare l’unica carta presa dagli scarti");
				return;
			}
			isInTurn = false;
			lastCardsTaken = new CardSet();
			ShowButtons();
			match.DiscardCard(endPoint.ID, card);
		}

		/// <summary>
		/// The requests to suspend the match, to abandon it and to abandon it for technical
		/// reasons: the others answer the poll, and the table closes when the server allows it.
		/// </summary>
		private void btnSuspend_Click(object sender, EventArgs e)
		{
			lblStatus.Text = "Richiesta di sospensione inviata.";
			match.RequestToSuspend(endPoint.ID);
		}

		private void btnAbandon_Click(object sender, EventArgs e)
		{
			lblStatus.Text = "Richiesta di abbandono inviata.";
			match.RequestToAbandon(endPoint.ID);
		}

		private void btnTechnicalAbandon_Click(object sender, EventArgs e)
		{
			lblStatus.Text = "Richiesta di abbandono tecnico inviata.";
			match.RequestTechnicalAbandon(endPoint.ID);
		}

		private void WrongMove(string message)
		{
			lblStatus.Text = message;
			if (LorraNorConfiguration.WrongMoveSoundEnabled)
				SoundManager.PlaySound(SoundManager.WRONGMOVE);
		}

		private bool IsNordSud
		{
			get { return ownerPlayer.TablePosition != OnTablePosition.Est && ownerPlayer.TablePosition != OnTablePosition.Ovest; }
		}

		private Hashtable OwnSideSets
		{
			get { return IsNordSud ? match.NSCardSetOnTable : match.EOCardSetOnTable; }
		}

		private bool OwnSidePozzettoTaken
		{
			get { return IsNordSud ? match.NordSudPozzettoTaken : match.EstOvestPozzettoTaken; }
		}

		private CardSet SelectedCards()
		{
			CardSet selected = new CardSet();
			for (int i = 0; i < handViews.Count; i++)
			{
				if (handViews[i].IsSelected)
					selected.AddCard(handCards[i]);
			}
			return selected;
		}

		private void OnTableChatMessageSent(object sender, ChatPanelEventArgs e)
		{
			match.SendChatMessage(e.MessageBody);
		}

		#endregion

		#region The table on screen

		/// <summary>
		/// A click on a card of the hand selects or leaves it; on a set of the player's side, chooses
		/// the set to add to.
		/// </summary>
		private void pnlTable_MouseDown(object sender, MouseEventArgs e)
		{
			for (int i = handViews.Count - 1; i >= 0; i--)
			{
				if (handViews[i].HitTest(e.Location))
				{
					handViews[i].IsSelected = !handViews[i].IsSelected;
					ArrangeHand();
					pnlTable.Invalidate();
					return;
				}
			}
			for (int column = 0; column < ownSets.Columns; column++)
			{
				Rectangle area = new Rectangle(SetLeft(column), OWN_SETS_TOP, CardView.CARD_WIDTH,
					CardView.CARD_HEIGHT + (ownSets[column].NumberOfCards - 1) * SET_SPACING);
				if (area.Contains(e.Location))
				{
					selectedSetId = ownSetIds[column] == selectedSetId ? Guid.Empty : ownSetIds[column];
					pnlTable.Invalidate();
					return;
				}
			}
		}

		private static int SetLeft(int column)
		{
			return 5 + column * (CardView.CARD_WIDTH + 4);
		}

		private void pnlTable_Paint(object sender, PaintEventArgs e)
		{
			Graphics g = e.Graphics;
			DrawSets(g, otherSets, OTHER_SETS_TOP, null);
			DrawSets(g, ownSets, OWN_SETS_TOP, ownSetIds);

			// the stack, face down, and the discards
			if (match.PlayingCardStackNumber > 0)
			{
				CardView stack = new CardView(CardColor.Blue);
				stack.MoveCard(5, DISCARDS_TOP);
				stack.Draw(g);
				g.DrawString(match.PlayingCardStackNumber.ToString(), Font, Brushes.White, 8, DISCARDS_TOP + CardView.CARD_HEIGHT - 16);
			}
			int left = 15 + CardView.CARD_WIDTH;
			foreach (Card card in new ArrayList(match.DiscardCardSet.ListOfPlayingCards))
			{
				CardView discard = new CardView(card);
				discard.MoveCard(left, DISCARDS_TOP);
				discard.Draw(g);
				left += CardView.DEFAULT_HORIZONTAL_SPACING;
			}

			foreach (CardView view in handViews)
			{
				view.Draw(g);
			}
		}

		private void DrawSets(Graphics g, CardsOnTable sets, int top, List<Guid> setIds)
		{
			for (int column = 0; column < sets.Columns; column++)
			{
				int y = top;
				foreach (Card card in sets[column].ListOfPlayingCards)
				{
					CardView view = new CardView(card);
					view.MoveCard(SetLeft(column), y);
					view.Draw(g);
					y += SET_SPACING;
				}
				if (setIds != null && setIds[column] == selectedSetId)
				{
					g.DrawRectangle(Pens.Yellow, SetLeft(column) - 1, top - 1, CardView.CARD_WIDTH + 1, y - top - SET_SPACING + CardView.CARD_HEIGHT + 1);
				}
			}
		}

		/// <summary>
		/// The hand as the player holds it now, one view per card, none selected.
		/// </summary>
		private void ShowHand()
		{
			handCards.Clear();
			handViews.Clear();
			if (ownerPlayer.PlayingCardSet != null)
			{
				foreach (Card card in new ArrayList(ownerPlayer.PlayingCardSet.ListOfPlayingCards))
				{
					handCards.Add(card);
					handViews.Add(new CardView(card));
				}
			}
			ArrangeHand();
			ShowSeats();
			pnlTable.Invalidate();
		}

		private void ArrangeHand()
		{
			int spacing = CardView.CARD_WIDTH / 2;
			for (int i = 0; i < handViews.Count; i++)
			{
				handViews[i].MoveCard(5 + i * spacing, handViews[i].IsSelected ? HAND_TOP - SELECTED_RISE : HAND_TOP);
				handViews[i].ZIndex = i;
			}
		}

		/// <summary>
		/// The sets of the two sides as the match holds them.
		/// </summary>
		private void ShowSets()
		{
			ownSets.Clear();
			ownSetIds.Clear();
			otherSets.Clear();
			Hashtable own = OwnSideSets;
			Hashtable other = IsNordSud ? match.EOCardSetOnTable : match.NSCardSetOnTable;
			foreach (CardSet set in new ArrayList(own.Values))
			{
				ownSetIds.Add(set.CardSetId);
				AddColumn(ownSets, set);
			}
			foreach (CardSet set in new ArrayList(other.Values))
			{
				AddColumn(otherSets, set);
			}
			pnlTable.Invalidate();
		}

		private static void AddColumn(CardsOnTable sets, CardSet set)
		{
			sets.AddColumn();
			foreach (Card card in set.ListOfPlayingCards)
			{
				sets.AddCard(card, sets.Columns - 1);
			}
		}

		/// <summary>
		/// Each seat with its player and the cards in the player's hand.
		/// </summary>
		private void ShowSeats()
		{
			ShowSeat(lblNord, "Nord", match.NordPlayer);
			ShowSeat(lblEst, "Est", match.EstPlayer);
			ShowSeat(lblSud, "Sud", match.SudPlayer);
			ShowSeat(lblOvest, "Ovest", match.OvestPlayer);
		}

		private void ShowSeat(Label label, string seat, ClientPlayer player)
		{
			label.Text = seat + ": " + (player == null ? "-" : player.Username + " (" + player.NumberOfCards + " carte)");
			label.Font = player != null && player.IsInTurn ? boldFont : Font;
		}

		private void ShowButtons()
		{
			bool playing = !isObserver && isInTurn;
			btnDraw.Enabled = playing && !hasDrawn;
			btnTakeDiscards.Enabled = playing && !hasDrawn;
			btnPutDown.Enabled = playing && hasDrawn;
			btnAddToSet.Enabled = playing && hasDrawn;
			btnDiscard.Enabled = playing && hasDrawn;
		}

		private void ShowScore()
		{
			lblScore.Text = "Nord-Sud " + match.NordSudScore + " - Est-Ovest " + match.EstOvestScore;
		}

		/// <summary>
		/// The score dialog with each hand played so far, modal as its "OK" makes it, once the
		/// match's event has returned. Closed modeless, its web view turned off Mono's stand-in
		/// browser before the table's own had loaded, and the next poll's dialog failed.
		/// </summary>
		private void ShowScoreDialog(bool matchCompleted)
		{
			BeginInvoke(new MethodInvoker(delegate
			{
				using (ScoreDialog scoreDialog = new ScoreDialog(matchCompleted))
				{
					for (int i = 0; i < nordSudScores.Count; i++)
					{
						scoreDialog.AddNordSudSetScore(nordSudScores[i]);
						scoreDialog.AddEstOvestSetScore(estOvestScores[i]);
					}
					scoreDialog.ShowDialog(this);
				}
			}));
		}

		/// <summary>
		/// The turn timer: the seconds left of the turn time the match gives for the cards in hand,
		/// or, with none given, the seconds gone.
		/// </summary>
		private void turnTimer_Tick(object sender, EventArgs e)
		{
			if (turnLimit <= 0)
			{
				turnSeconds++;
				lblTimer.Text = "Turno: " + turnSeconds + " s";
				return;
			}
			if (turnSeconds > 0)
			{
				turnSeconds--;
			}
			lblTimer.Text = "Tempo rimasto: " + turnSeconds + " s";
		}

		#endregion

		#region Match events

		/// <summary>
		/// Runs a handler of the match's events on the window's thread.
		/// </summary>
		private void OnTable(MethodInvoker handler)
		{
			try
			{
				if (InvokeRequired)
					Invoke(handler);
				else
					handler();
			}
			catch (Exception exc)
			{
				logger.Error("BurracoTableWindow", exc);
			}
		}

		private void OnSeatsChanged(object sender, PlayerEventArgs e)
		{
			OnTable(delegate { ShowSeats(); });
		}

		private void OnPlayerReadyToPlay(object sender, PlayerEventArgs e)
		{
			OnTable(delegate { chatPanelTable.AppendSystemMessage(e.Username + " è pronto."); });
		}

		private void OnMatchStarted(object sender, MatchEventArgs e)
		{
			OnTable(delegate { lblStatus.Text = "La partita è iniziata."; });
		}

		private void OnPlayerWhoStartTurn(object sender, PlayerEventArgs e)
		{
			OnTable(delegate
			{
				bool dealer = e.UserId == ownerPlayer.PlayerId && !isObserver;
				btnStart.Enabled = dealer;
				lblStatus.Text = dealer ? "Distribuisci le carte." : e.Username + " distribuisce le carte.";
			});
		}

		private void OnSetStarted(object sender, SetEventArgs e)
		{
			OnTable(delegate
			{
				lastCardsTaken = new CardSet();
				selectedSetId = Guid.Empty;
				ShowSets();
				ShowSeats();
				chatPanelTable.AppendSystemMessage("Inizia la mano " + e.CurrentSet + ".");
				if (LorraNorConfiguration.StartSetSoundEnabled)
					SoundManager.PlaySound(SoundManager.STARTSET);
			});
		}

		private void OnPlayerTurnedFor(object sender, PlayerEventArgs e)
		{
			OnTable(delegate
			{
				isInTurn = e.UserId == ownerPlayer.PlayerId && !isObserver;
				hasDrawn = false;
				IPlayer player = match.GetPlayerById(e.UserId);
				int cards = player == null ? 0 : ((ClientPlayer)player).NumberOfCards;
				turnLimit = cards > 10 ? match.TimeMoreTenCards : (cards < 4 ? match.TimeLessFourCards : match.TimeLessTenCards);
				turnSeconds = turnLimit > 0 ? turnLimit : 0;
				turnTimer.Stop();
				turnTimer.Start();
				lblStatus.Text = isInTurn ? "Tocca a te: pesca una carta o raccogli gli scarti." : "Tocca a " + e.Username + ".";
				ShowSeats();
				ShowButtons();
				if (isInTurn && LorraNorConfiguration.YourTurnSoundEnabled)
					SoundManager.PlaySound(SoundManager.YOUR_TURN);
			});
		}

		private void OnCardTakenFromStack(object sender, CardStackEventArgs e)
		{
			OnTable(delegate { ShowSeats(); pnlTable.Invalidate(); });
		}

		private void OnDiscardSetTaken(object sender, CardSetEventArgs e)
		{
			OnTable(delegate
			{
				chatPanelTable.AppendSystemMessage(e.Username + " raccoglie gli scarti.");
				ShowSeats();
				pnlTable.Invalidate();
			});
		}

		private void OnCardDiscarded(object sender, CardEventArgs e)
		{
			OnTable(delegate
			{
				if (e.PlayerId == ownerPlayer.PlayerId)
					ShowHand();
				else
					ShowSeats();
				pnlTable.Invalidate();
			});
		}

		private void OnCardSetPulledDown(object sender, CardSetEventArgs e)
		{
			OnTable(delegate
			{
				ShowSets();
				if (e.PlayerId == ownerPlayer.PlayerId)
				{
					ShowHand();
					lblStatus.Text = "Cala ancora o scarta una carta.";
				}
				else
					ShowSeats();
				if (e.CardSet.BurracoType != BurracoTypeEnum.none && LorraNorConfiguration.BurracoSoundEnabled)
					SoundManager.PlaySound(SoundManager.BURRACO);
				else if (LorraNorConfiguration.PinellaSoundEnabled && ContainsPinella(e.CardSet))
					SoundManager.PlaySound(SoundManager.PINELLA);
			});
		}

		private static bool ContainsPinella(CardSet set)
		{
			foreach (Card card in set.ListOfPlayingCards)
			{
				if (card.CardValue == CardValue.Jolly || card.CardValue == CardValue.Two)
					return true;
			}
			return false;
		}

		private void OnPozzettoTaken(object sender, CardSetEventArgs e)
		{
			OnTable(delegate
			{
				chatPanelTable.AppendSystemMessage(e.Username + " prende il pozzetto.");
				ShowSeats();
				if (LorraNorConfiguration.PozzettoSoundEnabled)
					SoundManager.PlaySound(SoundManager.POZZETTO);
			});
		}

		/// <summary>
		/// The end of a hand: its scores, and the score dialog.
		/// </summary>
		private void OnSetCompleted(object sender, SetEventArgs e)
		{
			OnTable(delegate
			{
				isInTurn = false;
				turnTimer.Stop();
				nordSudScores.Add(match.NordSudScoreTable);
				estOvestScores.Add(match.EstOvestScoreTable);
				lblStatus.Text = "La mano è finita.";
				ShowHand();
				ShowSets();
				ShowButtons();
				ShowScore();
				if (LorraNorConfiguration.EndSetSoundEnabled)
					SoundManager.PlaySound(SoundManager.ENDSET);
				ShowScoreDialog(false);
			});
		}

		private void OnMatchCompleted(object sender, MatchEventArgs e)
		{
			OnTable(delegate
			{
				isInTurn = false;
				turnTimer.Stop();
				lblStatus.Text = "La partita è finita.";
				// closed with the hand under way (by a tournament round's time): no hand ended, and
				// the dialog gets the hand the server closed
				if (match.CurrentSetStarted)
				{
					nordSudScores.Add(match.NordSudScoreTable);
					estOvestScores.Add(match.EstOvestScoreTable);
				}
				ShowButtons();
				ShowScore();
				bool won = IsNordSud ? match.NordSudScore > match.EstOvestScore : match.EstOvestScore > match.NordSudScore;
				if (won && LorraNorConfiguration.WinnersSoundEnabled)
					SoundManager.PlaySound(SoundManager.WINNERS);
				else if (!won && LorraNorConfiguration.LoosersSoundEnabled)
					SoundManager.PlaySound(SoundManager.LOOSERS);
				ShowScoreDialog(true);
			});
		}

		/// <summary>
		/// The table's polls are answered in the main window, and their results shown there.
		/// </summary>
		private void OnPollRequested(object sender, PollEventArgs e)
		{
			mainWindow.AnswerPoll(match, e);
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

		private void OnTableChatMessageReceived(object sender, ChatMessageEventArgs e)
		{
			OnTable(delegate { chatPanelTable.AppendUserMessage(e.Username, e.Message); });
		}

		private void OnHandChanged(object sender, CardSetEventArgs e)
		{
			OnTable(delegate { ShowHand(); });
		}

		private void OnCardReceivedFromStack(object sender, CardEventArgs e)
		{
			OnTable(delegate
			{
				ShowHand();
				lblStatus.Text = "Cala o scarta una carta.";
			});
		}

		private void OnDiscardSetReceived(object sender, CardSetEventArgs e)
		{
			OnTable(delegate
			{
				lastCardsTaken = e.CardSet;
				ShowHand();
				lblStatus.Text = "Cala o scarta una carta.";
			});
		}

		#endregion
	}
}
