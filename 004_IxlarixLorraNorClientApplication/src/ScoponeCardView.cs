/*
 * Holds the screen state of one playing card and paints it into a Graphics: its suit and value, a
 * bounding rectangle, a rotation, a z-index and selection, drag, ghost, new and small flags. Card
 * size comes from static fields shared by every instance, which each constructor and
 * ChangeZoomFactor recompute from the ORIGINAL constants and ZOOM_FACTOR. Callers position the
 * card with MoveCard, test mouse points with HitTest and call Draw. Draw fetches a bitmap for the
 * configured card type from OtherCardViewManager, rotates it and stretches it into the rectangle.
 */
using System;
using Ixlarix.GameManagement;
using Ixlarix.GameManagement.Scopone;
using Ixlarix.GameManagement.Scopone.Types;
using System.Drawing;
using Ixlarix.LorraNor.OtherCards;

namespace Ixlarix.LorraNor.ClientApplication
{
	public class ScoponeCardView
	{
		private Rectangle currentRectangle;
		/// <summary>
		/// These start at the sizes the default zoom gives, but every constructor and
		/// ChangeZoomFactor overwrite them, so a change affects all cards sized afterwards.
		/// </summary>
		public static int CARD_WIDTH = 46;
		public static int CARD_HEIGHT = 77;
		public const int ORIGINAL_CARD_WIDTH = 58;
		public const int ORIGINAL_CARD_HEIGHT = 96;
		public const int SMALL_CARD_WIDTH = 29;
		public const int SMALL_CARD_HEIGHT = 48;
		
		public static int DEFAULT_HORIZONTAL_SPACING = 30;
		public static int DEFAULT_VERTICAL_SPACING = 45;
		public const int ORIGINAL_HORIZONTAL_SPACING = 30;
		public const int ORIGINAL_VERTICAL_SPACING = 50;
		public static float ZOOM_FACTOR = 0.8F;
		
		private int zIndex;
		private RotateFlipType rotation;
		private Suit suit;
		private CardValue value;
		private bool isDragged;
		private bool isGhost;
		private bool isNew;
		private bool isSmall;
		private OnTablePosition cardPosition;

		private bool isSelected;

		#region Properties Definition
		public OnTablePosition CardPosition
		{
			get
			{
				return cardPosition;
			}
			set
			{
				cardPosition = value;
			}
		}
		
		public bool IsSelected
		{
			get
			{
				return isSelected;
			}
			set
			{
				isSelected = value;
			}
		}
		
		public bool IsDragged
		{
			get
			{
				return isDragged;
			}
			set
			{
				isDragged = value;
			}
		}
		
		public bool IsNew
		{
			get
			{
				return isNew;
			}
			set
			{
				isNew = value;
			}
		}
		
		public int Width
		{
			get
			{
				return currentRectangle.Width;
			}
			set
			{
				 currentRectangle.Width = value;
			}
		}
		
		public int Height
		{
			get
			{
				return currentRectangle.Height;
			}
			set
			{
				currentRectangle.Height = value;
			}
		}
		
		public int Top
		{
			get
			{
				return currentRectangle.Y;
			}
		}
		
		public int Left
		{
			get
			{
				return currentRectangle.X;
			}
		}
		
		public int ZIndex
		{
			get
			{
				return zIndex;
			}
			set
			{
				zIndex = value;
			}
		}
		
		public RotateFlipType Rotation
		{
			get
			{
				return rotation;
			}
			set
			{
				rotation = value;
				// Quarter-turn rotations swap width and height so the rectangle matches the turned
				// bitmap; at zoom 0.8, 46x77 becomes 77x46. Every case uses the full CARD_WIDTH
				// and CARD_HEIGHT, so setting Rotation on a small card replaces its 29x48 size.
				switch (rotation)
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
		#endregion
		
		
		#region constructors
		public ScoponeCardView()
		{
			ZIndex = 0;
			rotation = RotateFlipType.RotateNoneFlipNone;
			// At the default zoom of 0.8, 58*0.8=46.4 rounds to 46 and 96*0.8=76.8 rounds to 77.
			// The vertical spacing becomes 40, replacing its starting value of 45.
			CARD_WIDTH = (int)Math.Round(ORIGINAL_CARD_WIDTH * ZOOM_FACTOR);
			CARD_HEIGHT = (int)Math.Round(ORIGINAL_CARD_HEIGHT * ZOOM_FACTOR);
			DEFAULT_VERTICAL_SPACING = (int)Math.Round(ORIGINAL_VERTICAL_SPACING * ZOOM_FACTOR);
			currentRectangle = new Rectangle(0, 0, CARD_WIDTH, CARD_HEIGHT);

			isDragged = false;
			isGhost = false;
			isSelected = false;
			isNew = true;
			isSmall = false;
			// Bastoni and Otto are only defaults; the ghost constructor keeps them, and drawing a
			// ghost ignores them.
			suit = Suit.Bastoni;
			value = CardValue.Otto;
		}
	
		public ScoponeCardView(bool isGhost):this()
		{
			this.isGhost = isGhost;
			isNew = true;
			isSmall = false;
		}
	
		public ScoponeCardView (ScoponeCard c):this()
		{
			suit = c.Suit;
			value = c.CardValue;
			isNew = true;
			isSmall = false;
		}

		/// <summary>
		/// Costruttore per le carte in mano e quelle nei mazzi
		/// </summary>
		public ScoponeCardView (ScoponeCard c, bool isSmall):this()
		{
			// The rectangle takes the small size whatever isSmall holds; isSmall only decides
			// whether Draw fetches the small bitmap.
			currentRectangle = new Rectangle(0, 0, SMALL_CARD_WIDTH, SMALL_CARD_HEIGHT);
			suit = c.Suit;
			value = c.CardValue;
			isNew = true;
			this.isSmall = isSmall;
		}
		
		public ScoponeCardView(CardValue value, Suit suit):this()
		{
			this.suit = suit;
			this.value = value;
			isNew = true;
			isSmall = false;
		}
		#endregion
		
		#region methods
		public bool HitTest(Point position)
		{
			bool bTest = false;
			// A 1x1 rectangle makes IntersectsWith act as a point test with exclusive right and
			// bottom edges. For a card at X=10 with width 46, x=10 and x=55 hit, but x=56 misses.
			Rectangle r = new Rectangle(position.X, position.Y, 1, 1);
			if (currentRectangle.IntersectsWith(r))
			{
				bTest = true;
			}
			return bTest;
		}
		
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
		
		public void Draw(Graphics g)
		{
			// The ghost flag wins over the small flag, so a ghost card is always drawn with the
			// ghost bitmap.
			if (isGhost)
				DrawGhostCard(g);
			else if(isSmall)
			  	DrawSmallCard(g);
			else DrawCard(g);
		}

		public ScoponeCard ToCard()
		{
			// Suit and value are passed as their integer enum values.
			ScoponeCard c = new ScoponeCard ((int)suit, (int)value);
			return c;
		}
		
		/// <summary>
		/// Changes the size of cards built or rotated later; existing rectangles keep their size
		/// until then.
		/// </summary>
		public static void ChangeZoomFactor(float zoomFactor)
		{
			ZOOM_FACTOR = zoomFactor;
			CARD_WIDTH = (int) Math.Round(ORIGINAL_CARD_WIDTH * ZOOM_FACTOR);
			CARD_HEIGHT = (int) Math.Round(ORIGINAL_CARD_HEIGHT * ZOOM_FACTOR);
			DEFAULT_VERTICAL_SPACING = (int)Math.Round(ORIGINAL_VERTICAL_SPACING * ZOOM_FACTOR);
		}
		
		private void DrawCard(Graphics g)
		{
			// RotateFlip turns the bitmap in place before it is stretched into currentRectangle,
			// and the bitmap is disposed once drawn.
			Bitmap source = OtherCardViewManager.GetCard(value, suit, LorraNorConfiguration.OtherCardsType);
			source.RotateFlip(Rotation);
			g.DrawImage(source, currentRectangle);		
			source.Dispose();
		}
		
		private void DrawSmallCard(Graphics g)
		{
			Bitmap source = OtherCardViewManager.GetSmallCard(value, suit, LorraNorConfiguration.OtherCardsType);
			source.RotateFlip(Rotation);
			g.DrawImage(source, currentRectangle);
			source.Dispose();
		}
		
		private void DrawGhostCard(Graphics g)
		{
			Bitmap source = OtherCardViewManager.GetGhostCard(LorraNorConfiguration.OtherCardsType);
			source.RotateFlip(Rotation);
			g.DrawImage(source, currentRectangle);	
			source.Dispose();
		}
		
		#endregion
	}
}
