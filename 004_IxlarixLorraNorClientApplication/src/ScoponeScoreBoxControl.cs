/*
 * A WinForms control that paints an end-of-hand score box for two teams side by side: N/S in the
 * left 180-pixel block and E/O in the right one. The full constructor scores both card sets and
 * gives the primiera point to the team with the strictly higher primiera value. It then copies the
 * resulting scores into the header labels. On each paint, both blocks draw a header with label and
 * score, then a stack of card backs with the count, the settebello, primiera cards, denari and
 * scope. The parameterless constructor sets up fonts and brushes only.
 */
using System;
using System.Drawing;
using System.Drawing.Text;
using System.ComponentModel;
using System.Windows.Forms;

using Ixlarix.GameManagement.Scopone.Types;

namespace Ixlarix.LorraNor.ClientApplication
{
	/// <summary>
	/// Summary description for ScoponeScoreBoxControl.
	/// </summary>
	public class ScoponeScoreBoxControl : System.Windows.Forms.UserControl
	{
		#region constants

		// Default font family name
		public const string DEFAULT_FONTFAMILY = "Tahoma";

		// Top label area height, default color is yellow
		public const int TOPLABELAREA_HEIGHT   = 35;

		// COnstants used, a block is the basic area that can be NS or EO
		public const int BLOCK_WIDTH = 180;

		//Default Height
		public const int HEIGHT = 300;

		//Default Width
		public const int WIDTH  = 360;

		#endregion


		#region private members

		// Target ScoponeCardSet view, it wraps either N/S or E/O
		private ScoponeCardSetView eoCardset;
		private ScoponeCardSetView nsCardset;

		// Target ScoponeCardSet	
		private ScoponeCardSet eoCS;
		private ScoponeCardSet nsCS;

		// Total points labels
		private string eoTotalPointsLabel;
		private string nsTotalPointsLabel;

		// Top labels
		private string eoTopLabel;
		private int    eoSetPointsLabel;

		private string nsTopLabel;
		private int    nsSetPointsLabel;

		// top label areas
		private Rectangle eoTopLabelArea = new Rectangle();
		private Rectangle eoCardsArea    = new Rectangle();

		private Rectangle nsTopLabelArea = new Rectangle();
		private Rectangle nsCardsArea    = new Rectangle();

		// Brushes used
		private Brush eoTopAreaBrush ;
		private Brush eoCardsAreaBrush;

		private Brush nsTopAreaBrush;
		private Brush nsCardsAreaBrush;

		// Label set points font
		private Brush setFontBrush;

		// Font used for labels
		private Font topLabelFont;
		private Font setPointsLabelFont;
		private Font topCardFont;
		private Font totalPointsLabelFont;
		private FontFamily fontFamily;

		/// <summary>
		/// The two fills alternate between blocks: N/S uses color2 for its header and color1 for
		/// its cards area, and E/O the reverse, giving a checkerboard. Brushes are built from these
		/// fields in the constructors, so changing them afterwards does not change painting.
		/// </summary>
		public Color backgroundColor1 = Color.FromArgb( 255, 102, 0 );
		public Color backgroundColor2 = Color.FromArgb( 255, 204, 0 );
		public Color setFontColor     = Color.FromArgb( 57, 104, 0 );

		public Color headerFontColor = Color.FromArgb( 255, 255, 205 );

		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components;

		#endregion

		/// <summary>
		/// Tries the Tahoma family, falling back to the generic sans serif when FontFamily throws
		/// ArgumentException. The finally block then builds all four fonts from whichever family
		/// was assigned, with sizes in pixels.
		/// </summary>
		private void InitializeFonts()
		{
			try
			{
				fontFamily = new FontFamily( DEFAULT_FONTFAMILY );
			}
			catch( ArgumentException )
			{
				fontFamily = new FontFamily( GenericFontFamilies.SansSerif );
			}
			finally
			{
				topLabelFont = new Font( fontFamily, 9, FontStyle.Bold, GraphicsUnit.Pixel );
				topCardFont = new Font( fontFamily, 20, FontStyle.Bold, GraphicsUnit.Pixel );
				setPointsLabelFont = new Font( fontFamily, 11, FontStyle.Bold, GraphicsUnit.Pixel );
				totalPointsLabelFont = new Font( fontFamily, 11, FontStyle.Bold, GraphicsUnit.Pixel );
			}
		}

		public ScoponeScoreBoxControl()
		{

			// This call is required by the Windows.Forms Designer.
			InitializeComponent();

			InitializeFonts();

			nsTopAreaBrush     = new SolidBrush( backgroundColor2 );
			nsCardsAreaBrush   = new SolidBrush( backgroundColor1 );
			
			eoTopAreaBrush     = new SolidBrush( backgroundColor1 );
			eoCardsAreaBrush   = new SolidBrush( backgroundColor2 );

			setFontBrush       = new SolidBrush( setFontColor );
		}

		/// <summary>
		/// Mutates the card sets passed in: GetScore runs on both before PrimieraValue is compared,
		/// and the winner's Score is raised.
		/// </summary>
		public ScoponeScoreBoxControl(ScoponeCardSetView nsCardset, string nsTopLabel, int nsSetPoints, ScoponeCardSet nsCS, 
			                    ScoponeCardSetView eoCardset, string eoTopLabel, int eoSetPoints, ScoponeCardSet eoCS)
		{
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();

			InitializeFonts();
			
			// Initialize control itself
			this.Width = WIDTH;
			// These run after InitializeComponent, replacing its 250x250 size with 360x300, so the
			// two 180-pixel blocks fill the width exactly.
			this.Height = HEIGHT;
			
			// calculate score
			this.eoCS = eoCS;
			this.nsCS = nsCS;
			this.nsCS.GetScore();
			this.eoCS.GetScore();
			// Both comparisons are strict, so a tie awards the point to neither team. For example,
			// E/O 78 against N/S 75 gives E/O one extra point and sets its PrimieraDone.
			if( this.eoCS.PrimieraValue > this.nsCS.PrimieraValue )
			{
				// E/O got primiera => incremente their score
				this.eoCS.Score += 1;
				this.eoCS.PrimieraDone = true;
			}
			if( this.nsCS.PrimieraValue > this.eoCS.PrimieraValue )
			{
				// N/S got primiera => incremente their score
				this.nsCS.Score += 1;
				this.nsCS.PrimieraDone = true;
			}

			// Initialize EO block
			this.eoCardset = eoCardset;
			this.eoTopLabel = eoTopLabel;
			// The score is copied as an int here, so the header keeps this value even if the set's
			// Score changes later.
			this.eoSetPointsLabel = this.eoCS.Score;
			
			// Initialize NS block
			this.nsCardset = nsCardset;
			this.nsTopLabel = nsTopLabel;
			this.nsSetPointsLabel = this.nsCS.Score;

			nsTopAreaBrush     = new SolidBrush( backgroundColor2 );
			nsCardsAreaBrush   = new SolidBrush( backgroundColor1 );

			eoTopAreaBrush     = new SolidBrush( backgroundColor1 );
			eoCardsAreaBrush   = new SolidBrush( backgroundColor2 );
			setFontBrush       = new SolidBrush( setFontColor );
		}

		/// <summary>
		/// Each draw method recomputes its rectangle from the current Height and fills it before
		/// drawing, so every paint redraws both blocks completely.
		/// </summary>
		protected override void OnPaint(System.Windows.Forms.PaintEventArgs e)
		{
			this.DrawNSTopLabelArea(e.Graphics);
			this.DrawNSCardSet( e.Graphics );
			this.DrawEOTopLabelArea(e.Graphics);
			this.DrawEOCardSet(e.Graphics);
		}

		private void DrawNSCardSet(Graphics g)
		{
			// NS Block
			this.nsCardsArea.X = 0;
			this.nsCardsArea.Y = TOPLABELAREA_HEIGHT;
			this.nsCardsArea.Width = BLOCK_WIDTH;
			// With the default height of 300, the cards area is 300 - 35 = 265 pixels tall.
			this.nsCardsArea.Height = this.Height - TOPLABELAREA_HEIGHT;
			
			g.FillRectangle( this.nsCardsAreaBrush, this.nsCardsArea );

			int t;
			// Draws one 29x48 view per card, each shifted 5 pixels right, forming a fanned stack.
			// Twenty cards start at x 10 through 105, so the last one ends at 134.
			for( t=0; t<this.nsCS.NumberOfCards; t++ )
			{
				ScoponeCardView tsb = new ScoponeCardView( true );
				tsb.Width = 29;
				tsb.Height = 48;
				tsb.MoveCard( this.nsCardsArea.X + 10 + t*5, this.nsCardsArea.Y + 10 );
				tsb.Draw( g );
			}
			// The count is drawn at the block's horizontal centre: x 90 for N/S and 270 for E/O,
			// at y 55.
			g.DrawString( this.nsCS.NumberOfCards.ToString(), this.topCardFont, Brushes.Black, this.nsCardsArea.X+this.nsCardsArea.Width/2, this.nsCardsArea.Y+20 );

			// draw settebello mark
			if( this.nsCS.SetteBelloDone )
			{
				ScoponeCard pc = new ScoponeCard( 0, 7 );
				ScoponeCardView tcv = new ScoponeCardView( pc, true );
				tcv.MoveCard( this.nsCardsArea.X + 10, this.nsCardsArea.Y + 60 );
				tcv.Draw( g );
			}

			// draw primiera
			int i = nsCardsArea.X + 10;
			// Null entries in PrimieraCards are skipped, and the 32-pixel step only advances for
			// drawn cards. Three present cards land at x 10, 42 and 74.
			ScoponeCardSet primiera = new ScoponeCardSet( this.nsCS.PrimieraCards );
			foreach( ScoponeCard pc in primiera.ListOfPlayingCards )
			{
				if( pc != null )
				{
					ScoponeCardView tcv = new ScoponeCardView( pc, true );
					tcv.MoveCard( i, this.nsCardsArea.Y + 110 );
					tcv.Draw( g );
					i += 32;
				}
			}

			// draw denari
			i = nsCardsArea.X + 10;
			// Only cards whose suit is Denari are drawn, in set order, each 20 pixels right of the
			// previous.
			foreach( ScoponeCard pc in this.nsCS.ListOfPlayingCards )
			{
				if( pc.Suit == Suit.Denari )
				{
					ScoponeCardView tcv = new ScoponeCardView( pc, true );
					tcv.MoveCard( i, this.nsCardsArea.Y + 160 );
					tcv.Draw( g );
					i += 20;
				}
			}
			// draw scope
			i = nsCardsArea.X + 10;
			// Every scopa card is drawn on the bottom row at y 245, stepping 25 pixels.
			foreach( ScoponeCard pc in this.nsCS.Scope )
			{
				ScoponeCardView tcv = new ScoponeCardView( pc, true );
				tcv.MoveCard( i, this.nsCardsArea.Y + 210 );
				tcv.Draw( g );
				i += 25;
			}
		}

		private void DrawNSTopLabelArea(Graphics g)
		{
			// Draw top labels
			nsTopLabelArea.X = 0;
			nsTopLabelArea.Y = 0;
			nsTopLabelArea.Width = BLOCK_WIDTH;
			nsTopLabelArea.Height = TOPLABELAREA_HEIGHT;
			g.FillRectangle( nsTopAreaBrush, nsTopLabelArea );
			int labelHeight = Convert.ToInt32( this.topLabelFont.Height );
			// The label starts at x 90 - 60 = 30 and y 7. It shows the top label, " : " and the
			// score captured in the constructor.
			Point nsTopLabelPoint = new Point( nsTopLabelArea.Width/2 - 60, this.nsTopLabelArea.Y+7 );
			g.DrawString( this.nsTopLabel + " : " + this.nsSetPointsLabel, this.topLabelFont, setFontBrush, nsTopLabelPoint );
		}

		private void DrawEOCardSet(Graphics g)
		{
			// EO block
			this.eoCardsArea.X = BLOCK_WIDTH;
			this.eoCardsArea.Y = TOPLABELAREA_HEIGHT;
			this.eoCardsArea.Width = BLOCK_WIDTH;
			this.eoCardsArea.Height = this.Height - TOPLABELAREA_HEIGHT;
			
			g.FillRectangle( this.eoCardsAreaBrush, this.eoCardsArea );

			int t;

			for( t=0; t<this.eoCS.NumberOfCards; t++ )
			{
				ScoponeCardView tsb = new ScoponeCardView( true );
				tsb.Width = 29;
				tsb.Height = 48;
				tsb.MoveCard( this.eoCardsArea.X + 10 + t*5, this.eoCardsArea.Y + 10 );
				tsb.Draw( g );
			}
			g.DrawString( this.eoCS.NumberOfCards.ToString(), this.topCardFont, Brushes.Black, this.eoCardsArea.X+this.eoCardsArea.Width/2, this.eoCardsArea.Y+20 );

			// draw settebello mark
			if( this.eoCS.SetteBelloDone )
			{
				ScoponeCard pc = new ScoponeCard( 0, 7 );
				ScoponeCardView tcv = new ScoponeCardView( pc, true );
				tcv.MoveCard( this.eoCardsArea.X + 10, this.eoCardsArea.Y + 60 );
				tcv.Draw( g );
			}

			// draw primiera
			int i = 10;
			ScoponeCardSet primiera = new ScoponeCardSet( this.eoCS.PrimieraCards );

			foreach( ScoponeCard pc in primiera.ListOfPlayingCards )
			{
				if( pc != null )
				{
					ScoponeCardView tcv = new ScoponeCardView( pc, true );
					tcv.MoveCard( eoCardsArea.X+i, this.eoCardsArea.Y + 110 );
					tcv.Draw( g );
					i += 32;
				}
			}

			// draw denari
			i = eoCardsArea.X + 10;
			foreach( ScoponeCard pc in this.eoCS.ListOfPlayingCards )
			{
				if( pc.Suit == Suit.Denari )
				{
					ScoponeCardView tcv = new ScoponeCardView( pc, true );
					tcv.MoveCard( i, this.eoCardsArea.Y + 160 );
					tcv.Draw( g );
					i += 20;
				}
			}

			// draw scope
			i = eoCardsArea.X + 10;
			foreach( ScoponeCard pc in this.eoCS.Scope )
			{
				ScoponeCardView tcv = new ScoponeCardView( pc, true );
				tcv.MoveCard( i, this.eoCardsArea.Y + 210 );
				tcv.Draw( g );
				i += 25;
			}
		}

		/// <summary>
		/// Maps a card's value to a column offset of one card width per step plus 1. With Width 29,
		/// Asso gives 1 and Tre gives 59. Any value not listed falls through to 0.
		/// </summary>
		private int GetXCard(ScoponeCardView tcv)
		{
			int x = 0;
			switch( tcv.ToCard().CardValue )
			{
				case CardValue.Asso: x = 1;
					break;
				case CardValue.Due: x = tcv.Width+1;
					break;
				case CardValue.Tre: x = 2*tcv.Width+1;
					break;
				case CardValue.Otto: x = 3*tcv.Width+1;
					break;
				case CardValue.Nove: x = 4*tcv.Width+1;
					break;
				case CardValue.Dieci: x = 5*tcv.Width+1;
					break;
			}

			return x;
		}

		/// <summary>
		/// Maps suit to a row in the order Denari, Coppe, Spade, Bastoni. With Height 48, Spade
		/// gives 96. Any other suit stays at 0.
		/// </summary>
		private int GetYCard(ScoponeCardView tcv)
		{
			int y = 0;

			// According to scoponecardset order
			switch( tcv.ToCard().Suit )
			{
				case Suit.Denari: y = 0;
					break;
				case Suit.Coppe: y = tcv.Height;
					break;
				case Suit.Spade: y = 2*tcv.Height;
					break;
				case Suit.Bastoni: y = 3*tcv.Height;
					break;
			}

			return y;
		}

		private void DrawEOTopLabelArea(Graphics g)
		{
			// Draw top labels
			eoTopLabelArea.X = BLOCK_WIDTH;
			eoTopLabelArea.Y = 0;
			eoTopLabelArea.Width = BLOCK_WIDTH;
			eoTopLabelArea.Height = TOPLABELAREA_HEIGHT;
			g.FillRectangle( eoTopAreaBrush, eoTopLabelArea );
			int labelHeight = Convert.ToInt32( this.topLabelFont.Height );
			// Unlike the N/S version, this adds Left, so the label starts at 180 + 90 - 60 = 210.
			Point eoTopLabelPoint = new Point( eoTopLabelArea.Left + eoTopLabelArea.Width/2 - 60, this.eoTopLabelArea.Y+7 );
			g.DrawString( this.eoTopLabel + " : " + this.eoSetPointsLabel, this.topLabelFont, setFontBrush, eoTopLabelPoint );
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// Only the designer's components container is disposed here, and only when disposing
			// is true; the base class is then always called.
			if( disposing )
			{
				if( components != null ) 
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
			this.SuspendLayout();
			// 
			// ScoponeScoreBoxControl
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Name = "ScoponeScoreBoxControl";
			this.Size = new System.Drawing.Size(250, 250);
			this.ResumeLayout(false);

		}
		#endregion
	}
}
