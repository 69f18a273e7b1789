using System;
using System.Drawing;
using System.Drawing.Imaging;

using Ixlarix.GameManagement;
using Ixlarix.GameManagement.Tressette;
using Ixlarix.GameManagement.Tressette.Types;
using Ixlarix.LorraNor.OtherCards;

namespace Ixlarix.LorraNor.ClientApplication
{
	/// <summary>
	/// Represents a view of a tressette card
	/// </summary>
	public class TressetteCardView
	{
		/// <summary>
		/// Unscaled card size and spacing; the scaled statics below are always recomputed from
		/// these times ZOOM_FACTOR.
		/// </summary>
		public const int ORIGINAL_CARD_WIDTH = 58;
		public const int ORIGINAL_CARD_HEIGHT = 96;
		public const int ORIGINAL_HORIZONTAL_SPACING = 40;
		public const int ORIGINAL_VERTICAL_SPACING = 50;

		/// <summary>
		/// Shared by every instance and overwritten by each constructor call and by
		/// ChangeZoomFactor, so a new card resizes the statics for all cards. Example: 58*0.8 =
		/// 46.4 rounds to 46, and 96*0.8 = 76.8 rounds to 77.
		/// </summary>
		public static int CARD_WIDTH = 46;
		public static int CARD_HEIGHT = 77;
		/// <summary>
		/// Neither the constructor nor ChangeZoomFactor recomputes this one, so it keeps its
		/// starting value whatever the zoom.
		/// </summary>
		public static int DEFAULT_HORIZONTAL_SPACING = 40;
		public static int DEFAULT_VERTICAL_SPACING = 45;
		public static float ZOOM_FACTOR = 0.8F;

		Rectangle currentRectangle;

		/// <summary>
		/// z-index of the card
		/// </summary>
		int zIndex;

		/// <summary>
		/// Clockwise rotation in degrees
		/// </summary>
		RotateFlipType rotation;

		Suit suit;
		CardValue value;
		bool isDragged;
		bool isGhost;
		bool isTrasparent;
		bool isNew;
		OnTablePosition cardPosition;
		bool isSelected;

		public OnTablePosition CardPosition
		{
			get{ return cardPosition; }
			set{ cardPosition = value; }
		}
		public bool IsSelected
		{
			get{ return isSelected; }
			set{ isSelected = value; }
		}
		public bool IsDragged
		{
			get{ return isDragged; }
			set{ isDragged = value; }
		}
		public bool IsNew
		{
			get{ return isNew; }
			set{ isNew = value; }
		}

		public int Width
		{
			get{ return currentRectangle.Width; }
			set{ currentRectangle.Width = value; }
		}
		public int Height
		{
			get{ return currentRectangle.Height; }
			set{ currentRectangle.Height = value; }
		}
		public int Top
		{
			get{ return currentRectangle.Y; }
		}
		public int Left
		{
			get{ return currentRectangle.X; }
		}
		public int ZIndex
		{
			get{ return zIndex; }
			set{ zIndex = value; }
		}
		public RotateFlipType Rotation
		{
			get{ return rotation; }
			// Setting the rotation resets the size from the current CARD_WIDTH/CARD_HEIGHT, so a
			// Width or Height set earlier is lost. This is also the way to pick up a new zoom on
			// an existing card.
			set
			{
				rotation = value;
				switch(rotation)
				{
					case RotateFlipType.RotateNoneFlipNone:
					case RotateFlipType.Rotate180FlipNone:
					case RotateFlipType.RotateNoneFlipX:
					case RotateFlipType.Rotate180FlipX:
					{
						currentRectangle.Width = CARD_WIDTH;
						currentRectangle.Height = CARD_HEIGHT;
						break;
					}
					// Quarter turns swap the sides: at zoom 0.8 the rectangle becomes 77 wide and
					// 46 high.
					case RotateFlipType.Rotate90FlipNone:
					case RotateFlipType.Rotate270FlipNone:
					case RotateFlipType.Rotate90FlipX:
					case RotateFlipType.Rotate270FlipX:
					{
						currentRectangle.Width = CARD_HEIGHT;
						currentRectangle.Height = CARD_WIDTH;
						break;
					}
					default:
					{
						currentRectangle.Width = CARD_WIDTH;
						currentRectangle.Height = CARD_HEIGHT;
						break;
					}
				}
			}
		}

		#region Constructors
		/// <summary>
		/// Default constructor
		/// </summary>
		public TressetteCardView()
		{
			ZIndex = 0;
			// The field is set rather than the property, so the rectangle built below supplies the
			// size.
			rotation = RotateFlipType.RotateNoneFlipNone;
			// Each new instance rewrites the shared sizes from the current ZOOM_FACTOR before
			// sizing its own rectangle.
			CARD_WIDTH = (int)Math.Round(ORIGINAL_CARD_WIDTH*ZOOM_FACTOR);
			CARD_HEIGHT = (int)Math.Round(ORIGINAL_CARD_HEIGHT*ZOOM_FACTOR);
			DEFAULT_VERTICAL_SPACING = (int)Math.Round(ORIGINAL_VERTICAL_SPACING*ZOOM_FACTOR);
			currentRectangle = new Rectangle(0,0,CARD_WIDTH,CARD_HEIGHT);
			isDragged = false;
			isGhost = false;
			isSelected = false;
			isNew = true;
			isTrasparent = false;
			suit = Suit.None;
			value = CardValue.Undefined;
		}

		/// <summary>
		/// Ghost card constructor
		/// </summary>
		public TressetteCardView(bool isGhost) : this()
		{
			this.isGhost = isGhost;
			isNew = true;
			isTrasparent = false;
		}

		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="c">Card to represent</param>
		public TressetteCardView(TressetteCard c) : this()
		{
			// c must not be null; Suit and CardValue are read from it with no check.
			suit = c.Suit;
			value = c.CardValue;
			isNew = true;
			isTrasparent = false;
		}

		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="c">Card to represent</param>
		/// <param name="isTrasparent">true to make the created instance trasparent</param>
		public TressetteCardView(TressetteCard c, bool isTrasparent) : this()
		{
			suit = c.Suit;
			value = c.CardValue;
			isNew = true;
			this.isTrasparent = isTrasparent;
		}

		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="value">Card value</param>
		/// <param name="suit">Card suit</param>
		public TressetteCardView(CardValue value, Suit suit ) : this()
		{
			this.suit = suit;
			this.value = value;
			isNew = true;
		}
		#endregion

		#region Public Methods
		/// <summary>
		/// Determines if the point is over this rectangle
		/// </summary>
		/// <param name="position">Point</param>
		/// <returns>true if the point intersects the rectangle</returns>
		public bool HitTest(Point position) 
		{
			bool intersects = false;
			// A 1x1 rectangle turns the point test into an intersection. The right and bottom
			// edges (X+Width, Y+Height) fall outside the card.
			Rectangle r = new Rectangle(position.X, position.Y, 1, 1);
            
			if (currentRectangle.IntersectsWith(r))
			{
				intersects = true;
			}
			return intersects;
		}

		/// <summary>
		/// Draws the actual card on the indicated position
		/// </summary>
		/// <param name="x">x-position</param>
		/// <param name="y">y-position</param>
		public void MoveCard(int x, int y)
		{
			currentRectangle.X = x;
			currentRectangle.Y = y;
		}

		public void MoveCard(Point newPosition)
		{
			currentRectangle.X = newPosition.X;
			currentRectangle.Y = newPosition.Y;
		}

		/// <summary>
		/// Draws the actual card
		/// </summary>
		/// <param name="g">Graphics object</param>
		public void Draw(Graphics g)
		{
			// Ghost drawing comes before transparency, so a ghost card never draws
			// half-transparent.
			if(isGhost)
			{
				DrawGhostCard(g);
				return;
			}

			if(isTrasparent)
			{
				DrawTrasparentCard(g);
				return;
			}

			DrawCard(g);
		}
        
		/// <summary>
		/// Returns a <see cref="TressetteCard"/> instance that represent this card
		/// </summary>
		public TressetteCard ToCard()
		{
			// The enum values are passed as ints, so their numbers must match what TressetteCard
			// expects for suit and value.
			TressetteCard c = new TressetteCard((int)suit,(int)value);
			return c;
		}
		#endregion
	
		/// <summary>
		/// Changes the default zoom factor that affects all instances in the application.
		/// </summary>
		/// <param name="zoomFactor"></param>
		/// <remarks>
		/// You can not set each single card zoom factor
		/// </remarks>
		public static void ChangeZoomFactor(float zoomFactor)
		{
			ZOOM_FACTOR = zoomFactor;
			CARD_WIDTH = (int)Math.Round(ORIGINAL_CARD_WIDTH*ZOOM_FACTOR);
			CARD_HEIGHT = (int)Math.Round(ORIGINAL_CARD_HEIGHT*ZOOM_FACTOR);
			DEFAULT_VERTICAL_SPACING = (int)Math.Round(ORIGINAL_VERTICAL_SPACING*ZOOM_FACTOR);
		}

		#region Private Methods
		/// <summary>
		/// Draws the actual card
		/// </summary>
		/// <param name="g">Graphics object</param>
		void DrawCard(Graphics g)
		{
			Bitmap bitmap = OtherCardViewManager.GetCard(value,suit,LorraNorConfiguration.OtherCardsType);
			// RotateFlip changes the bitmap itself, and the bitmap is disposed after drawing.
			// GetCard must therefore hand back a bitmap that no other code still uses, or later
			// draws would see it already rotated or disposed.
			bitmap.RotateFlip(Rotation);
			g.DrawImage(bitmap,currentRectangle);
			bitmap.Dispose();
		}

		void DrawTrasparentCard(Graphics g)
		{
			Bitmap bitmap = OtherCardViewManager.GetCard(value,suit,LorraNorConfiguration.OtherCardsType);;
			bitmap.RotateFlip(Rotation);
			ColorMatrix colorMatrix = new ColorMatrix();
			// Matrix33 scales the alpha channel, so 0.5 draws the card at half its opacity and
			// leaves the colours unchanged.
			colorMatrix.Matrix33=0.5F;
			ImageAttributes imageAttributes = new ImageAttributes();
			imageAttributes.SetColorMatrix(colorMatrix,ColorMatrixFlag.Default,ColorAdjustType.Bitmap);
			// The whole source bitmap is stretched into currentRectangle, so the on-screen size
			// follows the zoom and not the image size.
			g.DrawImage(bitmap,currentRectangle,0,0,bitmap.Width,bitmap.Height,GraphicsUnit.Pixel,imageAttributes);
			bitmap.Dispose();
		}

		void DrawGhostCard(Graphics g)
		{
			Bitmap bitmap = OtherCardViewManager.GetGhostCard(LorraNorConfiguration.OtherCardsType);
			bitmap.RotateFlip(Rotation);
			g.DrawImage(bitmap,currentRectangle);
			bitmap.Dispose();
		}
		#endregion
	}
}
