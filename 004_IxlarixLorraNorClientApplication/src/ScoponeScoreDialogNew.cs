/*
 * Shows a scopone match's score: one score box per hand, laid out in rows of four inside the
 * scrolling `scores` panel, with row captions at the left and the match total in the header. The
 * caller fills the public score fields and calls SetCardSetTaken before the form first paints,
 * because OnPaint builds every control from them once. A timer closes the form by itself after 20
 * seconds.
 */
namespace Ixlarix.LorraNor.ClientApplication 
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Drawing.Drawing2D;
    using System.Windows.Forms;

    using Ixlarix.GameManagement.Scopone.Types;
	
	public partial class ScoponeScoreDialogNew : System.Windows.Forms.Form
	{
		public List<ScoponeScoreTable> nordSudSetScores;
		public List<ScoponeScoreTable> estOvestSetScores;

		public string nsTopLabel;
		public int nsTotalScore;

		public string eoTopLabel;
		public int eoTotalScore;

		private System.Windows.Forms.Timer closureTimer;

		List<ScoponeCardSet> nordSudCardSetTaken = new List<ScoponeCardSet>();
		List<ScoponeCardSet> estOvestCardSetTaken = new List<ScoponeCardSet>();
		List<Rectangle> rects = new List<Rectangle>();

		private bool scoresBuilt = false;

		private int SPACE_LABEL = 50;
		private int CLOSURE_TIME = 20;

		/// <summary>
		/// Takes untyped arguments and casts them, so anything other than a
		/// List&lt;ScoponeCardSet&gt; throws InvalidCastException here rather than at paint time.
		/// </summary>
		public void SetCardSetTaken(object nordSudCardSetTaken, object estOvestCardSetTaken)
		{
			this.nordSudCardSetTaken = (List<ScoponeCardSet>)nordSudCardSetTaken;
			this.estOvestCardSetTaken = (List<ScoponeCardSet>)estOvestCardSetTaken;
		}

		public ScoponeScoreDialogNew(bool matchCompleted)
		{
			InitializeComponent();

			Color greenTable = Color.FromArgb(54, 103, 2);
			this.BackColor = greenTable;

			Color goodColor = Color.FromArgb(255, 102, 0);
			this.header.BackColor = goodColor;

			this.totalPoints.ForeColor = Color.White;

			// 50 + 40 + 1089 gives a width of 1179.
			this.Width = SPACE_LABEL + 40 + 1089;

			closureTimer = new Timer();
			closureTimer.Tick += new EventHandler(this.closureTimer_Tick);
			// 20 × 1000 gives a one-shot 20000 ms delay; the tick handler disables and unhooks
			// itself, so Close runs only once.
			closureTimer.Interval = CLOSURE_TIME * 1000;
			closureTimer.Enabled = true;

		}

		private void scoreScroll_Scroll(object sender, ScrollEventArgs e)
		{
			int value = e.NewValue;

			// Moves the panel opposite to the scroll position: NewValue 100 puts its left edge at
			// -99.
			scores.Left = -1 * value + 1;
		}

		private void closureTimer_Tick(object sender, System.EventArgs e)
		{
			closureTimer.Enabled = false;
			closureTimer.Tick -= new EventHandler(this.closureTimer_Tick);
			this.Close();
		}

		/// <summary>
		/// Adds the five row captions, 50 pixels apart, to the `scores` panel. Row 0 puts them at
		/// tops 65 through 265; a nonzero line adds 300.
		/// </summary>
		private void CreateLabels(int line)
		{
			FontFamily family = new FontFamily("Tahoma");
			Font boldFont = new Font(family, 11, FontStyle.Bold, GraphicsUnit.Pixel);


			int top = 15;
			int left = 5;

			if (line > 0)
			{
				top += 300;
			}

			Label scopaLabel = new Label();
			scopaLabel.Text = "N° Prese";
			scopaLabel.Font = boldFont;
			scopaLabel.ForeColor = Color.White;
			scopaLabel.Top = top + 50;
			scopaLabel.Left = left;
			scopaLabel.AutoSize = true;
			this.scores.Controls.Add(scopaLabel);

			scopaLabel = new Label();
			scopaLabel.Text = "7 oro";
			scopaLabel.Font = boldFont;
			scopaLabel.ForeColor = Color.White;
			scopaLabel.Top = top + 100;
			scopaLabel.Left = left;
			scopaLabel.AutoSize = true;
			this.scores.Controls.Add(scopaLabel);

			scopaLabel = new Label();
			scopaLabel.Text = "Primiera";
			scopaLabel.Font = boldFont;
			scopaLabel.ForeColor = Color.White;
			scopaLabel.Top = top + 150;
			scopaLabel.Left = left;
			scopaLabel.AutoSize = true;
			this.scores.Controls.Add(scopaLabel);

			scopaLabel = new Label();
			scopaLabel.Text = "Denari";
			scopaLabel.Font = boldFont;
			scopaLabel.ForeColor = Color.White;
			scopaLabel.Top = top + 200;
			scopaLabel.Left = left;
			scopaLabel.AutoSize = true;
			this.scores.Controls.Add(scopaLabel);

			scopaLabel = new Label();
			scopaLabel.Text = "Scope";
			scopaLabel.Font = boldFont;
			scopaLabel.ForeColor = Color.White;
			scopaLabel.Top = top + 250;
			scopaLabel.Left = left;
			scopaLabel.AutoSize = true;
			this.scores.Controls.Add(scopaLabel);
		}

		protected override void OnPaint(PaintEventArgs e)
		{
			// Controls are added on the first paint only; later paints just run the default
			// painting.
			if (scoresBuilt)
			{
				return;
			}
			scoresBuilt = true;

			Bitmap bmp = new Bitmap(this.Width, this.Height, e.Graphics);

			Graphics gr = Graphics.FromImage(bmp);

			int line = 0;
			int col = 0;

			ScoponeCardSetView viewNS;
			ScoponeCardSetView viewEO;

			ScoponeCardSet tcsNS;
			ScoponeCardSet tcsEO;

			int winPointsNS = 0;
			int winPointsEO = 0;

			CreateLabels(0);

			// Runs on the first paint only. Entry i of each card-set list is one hand, so the east-west
			// list needs at least as many entries as the north-south list.
			for (int i = 0; i <this.nordSudCardSetTaken.Count; i++)
			{
				viewNS = this.FillCardSetView(this.nordSudCardSetTaken[i]);
				viewEO = this.FillCardSetView(this.estOvestCardSetTaken[i]);

				// A hand with no score entry counts as 0 points.
				if (i < this.nordSudSetScores.Count)
				{
					winPointsNS = this.nordSudSetScores[i].TotalScore;
				}

				else
				{
					winPointsNS = 0;
				}

				if (i < this.estOvestSetScores.Count)
				{
					winPointsEO = this.estOvestSetScores[i].TotalScore;
				}

				else
				{
					winPointsEO = 0;
				}

				// The score box gets clones of the sets, which FillCardSetView has already sorted.
				tcsNS = this.nordSudCardSetTaken[i].Clone();
				tcsEO = this.estOvestCardSetTaken[i].Clone();

				ScoponeScoreBoxControl gameMatch = new ScoponeScoreBoxControl(viewNS, this.nsTopLabel,
					winPointsNS, tcsNS, viewEO, this.eoTopLabel, winPointsEO, tcsEO);

				gameMatch.Top = line * (gameMatch.Height + 1);
				gameMatch.Left = this.SPACE_LABEL + col * (gameMatch.Width + 3) + this.header.Left;
				this.scores.Controls.Add(gameMatch);
				
				// The column is not advanced after the last hand, so with exactly four hands col
				// stays 3 and no empty fifth row is started.
				if(i != (this.nordSudCardSetTaken.Count - 1))
				{
					col++;
				}

				// With five hands, hand index 3 brings col to 4, so line becomes 1 and hand 4
				// lands at row 1, column 0 with its own captions.
				if (col == 4)
				{
					line++;
					col = 0;
					CreateLabels(line);
				}				
			}

			this.totalPoints.Text = "Punteggio : " + nsTopLabel + " " + nsTotalScore + " / " + eoTotalScore + " " + eoTopLabel;

			// Each row takes 301 pixels: for five hands line is 1, so the panel is 2 × 301 + 20 =
			// 622 high and the form 602 + 10 + 40 + 60 = 712.
			scores.Height = ((line + 1) * 301) + 20;
			this.Height = ((line + 1) * 301) + this.header.Top + this.header.Height + 60;			

			this.header.Width = this.Width - 40;
			this.scores.Width = this.Width - 40;
			this.scores.HorizontalScroll.Visible = true;

			this.totalPoints.Width = this.header.Width - 10;

			scores.Refresh();
		}

		/// <summary>
		/// Lays the cards out left to right, card i at x = i × card width + area.Width and y =
		/// area.Height, so the rectangle's size acts as an offset before the set draws itself.
		/// </summary>
		private void DrawCardSetTaken(Graphics g, Rectangle area, ScoponeCardSetView cardsetView)
		{
			for (int i = 0; i < cardsetView.Count; i++)
			{
				ScoponeCardView cv = cardsetView.GetCardAt(i);
				cv.MoveCard(i * cv.Width + area.Width, area.Height);
			}

			cardsetView.Draw(g);
		}

		private void ScoponeScoreDialogNew_Load(object sender, System.EventArgs e)
		{
		}

		#region Private Method

		private ScoponeCardSetView FillCardSetView(ScoponeCardSet tcs)
		{
			// Sorts the set passed in, which is the caller's own list entry, so the order change
			// also shows in the cloned copies.
			tcs.SortByValue();

			ScoponeCardSetView cardSetView = new ScoponeCardSetView();

			foreach(ScoponeCard playingCard in tcs.ListOfPlayingCards)
			{
				// dalle carte prese devono uscire solo le carte che
				// non fanno punteggio
				if((int)playingCard.CardValue > 7)
				{
					cardSetView.AddCard(playingCard);
				}
			}

			return cardSetView;
		}

		#endregion
	}
}
