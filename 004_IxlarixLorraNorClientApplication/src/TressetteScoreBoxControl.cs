/*
 * Paints a fixed 360 by 230 pixel score box split into two 180-pixel columns, North-South on the
 * left and East-West on the right. Each column has a 35-pixel header showing its label and set
 * points, with the collected cards drawn below it. Cards are laid out in a grid with one column
 * per card value and one row per suit. The layout rectangles are recomputed on every paint, so
 * size and position depend only on the constants and the control's current Height.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using Ixlarix.GameManagement.Tressette.Types;

namespace Ixlarix.LorraNor.ClientApplication 
{
	/// <summary>
	/// Summary description for TressetteScoreBoxControl.
	/// </summary>
	public class TressetteScoreBoxControl : System.Windows.Forms.UserControl
	{
		/// <summary>
		/// WIDTH equals two BLOCK_WIDTH columns (2 × 180 = 360); HEIGHT leaves 195 pixels under the
		/// 35-pixel header for four 48-pixel card rows.
		/// </summary>
		public const string DEFAULT_FONTFAMILY = "Tahoma";
		public const int TOPLABELAREA_HEIGHT = 35;
		public const int BLOCK_WIDTH = 180;
		public const int HEIGHT = 230;
		public const int WIDTH = 360;

		/// <summary> 
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components;

		//--------
		// Private Data

		//	East-West set
		private TressetteCardSetView eoCardset;
		//	North-South set
		private TressetteCardSetView nsCardset;

		//	For previous games
		private string eoTotalPointsLabel;
		private string nsTotalPointsLabel;
		//	The right upper corner label
		private string eoTopLabel;
		//	The score of the set
		private int eoSetPointsLabel;
		private string nsTopLabel;
		private int nsSetPointsLabel;
		/// <summary>
		/// Filled in by the Draw methods on each paint rather than in the constructor.
		/// </summary>
		private Rectangle eoTopLabelArea;
		private Rectangle eoCardsArea;
		private Rectangle nsTopLabelArea;
		private Rectangle nsCardsArea;

		/// <summary>
		/// The two columns swap the two background colours between header and card area, so the
		/// four blocks alternate like a checkerboard.
		/// </summary>
		private Brush eoTopAreaBrush;
		private Brush eoCardsAreaBrush;
		private Brush nsTopAreaBrush;
		private Brush nsCardsAreaBrush;
		private Brush setFontBrush;

		private Font topLabelFont;
		private Font setPointsLabelFont;
		private Font totalPointsLabelFont;
		private FontFamily fontFamily;

		public Color backgroundColor1;
		public Color backgroundColor2;
		public Color setFontColor;
		public Color headerFontColor;

		
		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Component Designer generated code
		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			// 
			// TressetteScoreBoxControl
			// 
            this.SuspendLayout();
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Name = "TressetteScoreBoxControl";
            this.Size = new System.Drawing.Size(250, 250);
            this.ResumeLayout(false);
		}		

		/// <summary>
		/// Tries the Tahoma family first and falls back to the generic sans-serif family if Tahoma
		/// cannot be created; the finally block then builds all three fonts from whichever family
		/// was set.
		/// </summary>
		private void InitializeFonts()
		{
			try 
			{
				fontFamily = new FontFamily(DEFAULT_FONTFAMILY);
			} 
			catch (System.ArgumentException) 
			{
				fontFamily = new FontFamily(System.Drawing.Text.GenericFontFamilies.SansSerif);
			} 
			finally 
			{
				// Sizes are in pixels, so the text height does not depend on the screen DPI.
				topLabelFont = new Font(fontFamily, 14, FontStyle.Bold, GraphicsUnit.Pixel);
				setPointsLabelFont = new Font(fontFamily, 11, FontStyle.Bold, GraphicsUnit.Pixel);
				totalPointsLabelFont = new Font(fontFamily, 11, FontStyle.Bold, GraphicsUnit.Pixel);
			}

		}
		#endregion

		/// <summary>
		/// Sets up only the designer-managed state; the fonts, brushes, labels and card sets are
		/// assigned by the other constructor.
		/// </summary>
		public TressetteScoreBoxControl()
		{
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();
		}

		public TressetteScoreBoxControl (
			TressetteCardSetView nsCardset, 
			string nsTopLabel, 
            int nsSetPoints, 
			TressetteCardSetView eoCardset, 
			string eoTopLabel, 
			int eoSetPoints)
		{
			InitializeComponent();
			InitializeFonts();

			// Fixes the control at the size the two block layouts are computed for.
			this.Width = WIDTH;
			this.Height = HEIGHT;

			this.eoCardset = eoCardset;
			this.eoTopLabel = eoTopLabel;
			this.eoSetPointsLabel = eoSetPoints;
			this.nsCardset = nsCardset;
			this.nsTopLabel = nsTopLabel;
			this.nsSetPointsLabel = nsSetPoints;

			this.eoTopLabelArea = new Rectangle();
			this.eoCardsArea = new Rectangle();
			this.backgroundColor1 = Color.FromArgb(0xff,0x66,00);
			this.backgroundColor2 = Color.FromArgb(0xff,0xcc,00);

			this.setFontColor = Color.FromArgb(0x39,0x68,0x00);
			this.headerFontColor = Color.FromArgb(0xff,0xff,0xcd);
			// Each brush captures the colour at construction time, so changing the public colour
			// fields later does not recolour the blocks.
			this.nsTopAreaBrush = new SolidBrush(backgroundColor2);
			this.nsCardsAreaBrush = new SolidBrush(backgroundColor1);
			this.eoTopAreaBrush = new SolidBrush(backgroundColor1);
			this.eoCardsAreaBrush = new SolidBrush(backgroundColor2);
			this.setFontBrush = new SolidBrush(setFontColor);
		}


		/// <summary>
		/// Paints each header before its card area; the two columns do not overlap, so the order
		/// between columns does not matter.
		/// </summary>
		protected override void OnPaint(PaintEventArgs e)
		{
			Graphics g = e.Graphics;

			DrawNSTopLabelArea (g);
			DrawNSCardSet (g);
			DrawEOTopLabelArea (g);
			DrawEOCardSet (g);
		}

		/// <summary>
		/// Besides drawing, this prunes the card set: any card whose value compares below Due is
		/// removed from nsCardset itself.
		/// </summary>
		private void DrawNSCardSet (Graphics g)
		{
			nsCardsArea.X = 0;
			nsCardsArea.Y = TOPLABELAREA_HEIGHT;
			nsCardsArea.Width = BLOCK_WIDTH;
			nsCardsArea.Height = this.Height - TOPLABELAREA_HEIGHT;
			
			g.FillRectangle(nsCardsAreaBrush, nsCardsArea);

			int count = 0;
			int rowNumber = 0;
			
			// Walks from the last index down so that a removal shifts only entries that have
			// already been visited.
			for (int index = nsCardset.Count - 1; index >= 0 ; index--) 
			{
				TressetteCardView cardView = nsCardset.GetCardAt(index);
				TressetteCard card = cardView.ToCard();

				if (card.CardValue < CardValue.Due) 
				{
					nsCardset.RemoveCard(card);
				}
				else 
				{
					// At 29 × 48 pixels, six columns end at 5 × 29 + 1 + 29 = 175, inside the
					// 180-pixel block, and four rows end at 37 + 3 × 48 + 48 = 229, inside the
					// 230-pixel height.
					cardView.Width = 29;
					cardView.Height = 48;
					// The position comes from the card itself (value picks the column, suit picks
					// the row), not from the loop order; 2 pixels are added below the header.
					cardView.MoveCard(GetXCard(cardView), (this.nsCardsArea.Top + 2/*TOPMARGIN*/) + GetYCard(cardView));
					cardView.Draw (g);

					count++;

					if (count == 6) 
					{
						rowNumber++;
						count = 0;
					}
				}
			}


		}

		private void DrawNSTopLabelArea (Graphics g)
		{
			nsTopLabelArea.X = 0;
			nsTopLabelArea.Y = 0;
			nsTopLabelArea.Width = BLOCK_WIDTH;
			nsTopLabelArea.Height = TOPLABELAREA_HEIGHT;
			
			g.FillRectangle(nsTopAreaBrush, nsTopLabelArea);

			int topLabelHeight = Convert.ToInt32(topLabelFont.Height);

			// Text starts 60 pixels left of the block centre: 180 / 2 − 60 = 30 pixels from the
			// left and 7 pixels from the top.
			Point location = new Point(
				nsTopLabelArea.Width / 2 - 60,
				nsTopLabelArea.Y + 7);

			g.DrawString(nsTopLabel + " : " + nsSetPointsLabel, topLabelFont, setFontBrush, location);
		}

		/// <summary>
		/// Works the same way as DrawNSCardSet, including removing cards below Due from eoCardset,
		/// but in the right-hand block.
		/// </summary>
		private void DrawEOCardSet (Graphics g)
		{
			eoCardsArea.X = BLOCK_WIDTH;
			eoCardsArea.Y = TOPLABELAREA_HEIGHT;
			eoCardsArea.Width = BLOCK_WIDTH;
			eoCardsArea.Height = this.Height - TOPLABELAREA_HEIGHT;
			
			g.FillRectangle(eoCardsAreaBrush, eoCardsArea);

			int count = 0;
			int rowNumber = 0;
			
			for (int index = eoCardset.Count - 1; index >= 0 ; index--) 
			{
				TressetteCardView cardView = eoCardset.GetCardAt(index);
				TressetteCard card = cardView.ToCard();

				if (card.CardValue < CardValue.Due) 
				{
					eoCardset.RemoveCard(card);
				}
				else 
				{
					cardView.Width = 29;
					cardView.Height = 48;
					// Adds eoCardsArea.Left (180), because GetXCard returns offsets relative to
					// the block.
					cardView.MoveCard(GetXCard(cardView) + eoCardsArea.Left, (this.eoCardsArea.Top + 2/*TOPMARGIN*/) + GetYCard(cardView));
					cardView.Draw (g);

					count++;
					if (count == 6) 
					{
						rowNumber++;
						count = 0;
					}
				}
			}
		}

		/// <summary>
		/// Maps the card value to a column offset of n × Width + 1: for example, Dieci at width 29
		/// gives 2 × 29 + 1 = 59. Values with no case return 0.
		/// </summary>
		private int GetXCard(TressetteCardView tcv)
		{
			int x = 0;

			switch (tcv.ToCard().CardValue) 
			{
				case CardValue.Otto:
					x = 1;
					break;
				case CardValue.Nove:
					x = tcv.Width + 1;
					break;
				case CardValue.Dieci:
					x = (2*tcv.Width) + 1;
					break;
				case CardValue.Due:
					x = (3*tcv.Width) + 1;
					break;
				case CardValue.Tre:
					x = (4*tcv.Width) + 1;
					break;
				case CardValue.Quattro:
					x = (5*tcv.Width) + 1;
					break;
			}
			return x;
		}

		/// <summary>
		/// Maps the suit to a row offset of n × Height: Spade 0, Denari 48, Coppe 96 and Bastoni
		/// 144 at height 48. Any other suit returns 0.
		/// </summary>
		private int GetYCard(TressetteCardView tcv)
		{
			int y = 0;

			switch (tcv.ToCard().Suit) 
			{
				case Suit.Spade:
					y = 0;
					break;
				case Suit.Denari:
					y = tcv.Height;
					break;
				case Suit.Coppe:
					y = (2*tcv.Height);
					break;
				case Suit.Bastoni:
					y = (3*tcv.Height);
					break;
			}
			return y;
		}

		private void DrawEOTopLabelArea (Graphics g)
		{
			eoTopLabelArea.X = BLOCK_WIDTH;
			eoTopLabelArea.Y = 0;
			eoTopLabelArea.Width = BLOCK_WIDTH;
			eoTopLabelArea.Height = TOPLABELAREA_HEIGHT;
			
			g.FillRectangle(eoTopAreaBrush, eoTopLabelArea);

			int topLabelHeight = Convert.ToInt32(topLabelFont.Height);

			// Centred the same way as the left header, but offset by the block's Left: 180 + 90 −
			// 60 = 210.
			Point location = new Point(
				eoTopLabelArea.Left + eoTopLabelArea.Width / 2 - 60,
				eoTopLabelArea.Y + 7);

			g.DrawString(eoTopLabel + " : " + eoSetPointsLabel, topLabelFont, setFontBrush, location);
		}
	}
}
