using System;
using System.Drawing;
using Ixlarix.GameManagement.Types;
using Ixlarix.LorraNor.PokerCards;

namespace Ixlarix.LorraNor.ClientApplication
{
	/// <summary>
	/// Card size and spacing live in static fields shared by every instance, derived from the
	/// original sizes times ZOOM_FACTOR.
	/// </summary>
	public class CardView
	{
		#region Constants
		public const int ORIGINAL_CARD_WIDTH = 71;
		public const int ORIGINAL_CARD_HEIGHT = 96;
		public const int ORIGINAL_HORIZONTAL_SPACING = 15;
		public const int ORIGINAL_VERTICAL_SPACING = 27;
		#endregion

		#region Static Fields
		public static int CARD_WIDTH = 57;
		public static int CARD_HEIGHT = 77;
		public static int DEFAULT_HORIZONTAL_SPACING = 15;
		public static int DEFAULT_VERTICAL_SPACING = 20;
		public static float ZOOM_FACTOR = 0.8f;
		#endregion

		#region Fields
		private Rectangle currentRectangle;
		private int zIndex;
		private RotateFlipType rotation;
		private Suit suit;
		private CardValue value;
		private CardColor color;

		private bool isDragged;
		private bool isGhost;
		private bool isNew;
		private bool isSelected;
		#endregion

		#region Properties
		public bool IsSelected
		{
			get { return isSelected; }
			set { isSelected = value; }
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
				return this.isNew;
			}
			set 
			{
				this.isNew = value;
			}
		}
		public int Width
		{
			get
			{
				return currentRectangle.Width;
			}
		}
		public int Height
		{
			get
			{
				return currentRectangle.Height;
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
				// Size is set only here and in the constructor, so a card built before a zoom
				// change keeps its old size until Rotation is assigned again.
				switch(rotation)
				{
					case RotateFlipType.RotateNoneFlipNone:
					case RotateFlipType.Rotate180FlipNone:
					case RotateFlipType.RotateNoneFlipX:
					case RotateFlipType.Rotate180FlipX:
						currentRectangle.Width = CardView.CARD_WIDTH;
						currentRectangle.Height = CardView.CARD_HEIGHT;
						break;
					case RotateFlipType.Rotate90FlipNone:
					case RotateFlipType.Rotate270FlipNone:
					case RotateFlipType.Rotate90FlipX:
					case RotateFlipType.Rotate270FlipX:
						// Quarter turns lay the card on its side, so width and height swap; a card
						// at 57x77 occupies 77x57.
						currentRectangle.Width = CardView.CARD_HEIGHT;
						currentRectangle.Height = CardView.CARD_WIDTH;
						break;
					default:
						currentRectangle.Width = CardView.CARD_WIDTH;
						currentRectangle.Height = CardView.CARD_HEIGHT;
						break;
				}
			}
			}
		#endregion

		#region Constructor

		public CardView()
		{
			this.ZIndex = 0;
			this.rotation = RotateFlipType.RotateNoneFlipNone;
			// The constructor recomputes the shared sizes from ZOOM_FACTOR, so the 57x77 and 20
			// initial values hold only until the first card is built; with 0.8, 71x96 becomes
			// 57x77 and 27 becomes 22.
			CardView.CARD_WIDTH = (int)Math.Round(ORIGINAL_CARD_WIDTH * ZOOM_FACTOR);
			CardView.CARD_HEIGHT = (int)Math.Round(ORIGINAL_CARD_HEIGHT * ZOOM_FACTOR);
			CardView.DEFAULT_VERTICAL_SPACING = (int)Math.Round(ORIGINAL_VERTICAL_SPACING * ZOOM_FACTOR);
			this.currentRectangle = new Rectangle(0, 0, CardView.CARD_WIDTH, CardView.CARD_HEIGHT);
			this.isDragged = false;
			this.isGhost = false;
			this.isSelected = false;
			this.isNew = true;
			this.suit = Suit.None;
			this.value = CardValue.Jolly;
			this.color = default(CardColor);
		}

		public CardView(CardColor color) : this()
		{
			// A placeholder keeps the blank suit and joker value from the base constructor and is
			// drawn only by its color.
			this.isGhost = true;
			this.color = color;
			this.isNew = true;
		}

		public CardView(Card c) : this()
		{
			this.suit = c.Suit;
			this.value = c.CardValue;
			this.color = c.CardColor;
			this.isNew = true;
		}

		public CardView(CardValue value, Suit suit, CardColor color) : this()
		{
			this.suit = suit;
			this.value = value;
			this.color = color;
			this.isNew = true;
		}

		#endregion

		#region Methods

		/// <summary>
		/// Determines if a point lies within the boundaries of the card
		/// </summary>
		/// <param name="position">A point in the X,Y coodinate system</param>
		/// <returns>true if the point lies within the boundaries of the card, false otherwise</returns>
		public bool HitTest(Point position)
		{
			bool answer = false;

			// A 1x1 rectangle stands for the point, so a point on the right or bottom edge, which
			// lies outside the rectangle, does not hit.
			Rectangle r = new Rectangle(position.X, position.Y, 1, 1);
			if(this.currentRectangle.IntersectsWith(r))
			{
				answer = true;
			}
			return answer;
		}

		/// <summary>
		/// Moves the card to a new location
		/// </summary>
		/// <param name="x">X coordinate value of the new position</param>
		/// <param name="y">Y coordinate value of the new position</param>
		public void MoveCard(int x, int y)
		{
			this.currentRectangle.X = x;
			this.currentRectangle.Y = y;
		}

		/// <summary>
		/// Moves the card to a new location
		/// </summary>
		/// <param name="newPosition">Point coordinate of the new location</param>
		public void MoveCard(Point newPosition)
		{
			this.currentRectangle.X = newPosition.X;
			this.currentRectangle.Y = newPosition.Y;
		}

		/// <summary>
		/// Draws the card
		/// </summary>
		/// <param name="g">Graphics area where the card is to be drawn</param>
		public void Draw(Graphics g)
		{
			if(this.isGhost)
				DrawGhostCard(g);
			else
				DrawCard(g);
		}

		public Card ToCard()
		{
			// Suit and value are passed as their underlying integers.
			Card c =new Card((int)this.suit,(int)this.value,this.color);
			return c;
		}

		/// <summary>
		/// Modifica il fattore di zoom e ricalcola le dimensioni delle carte
		/// </summary>
		/// <param name="zoomFactor"></param>
		public static void ChangeZoomFactor(float zoomFactor)
		{
			// Changes every card created or rotated afterwards; cards already placed keep their
			// rectangles.
			ZOOM_FACTOR = zoomFactor;
			CardView.CARD_WIDTH = (int)Math.Round(ORIGINAL_CARD_WIDTH * ZOOM_FACTOR);
			CardView.CARD_HEIGHT = (int)Math.Round(ORIGINAL_CARD_HEIGHT * ZOOM_FACTOR);
			// Horizontal spacing is not rescaled and stays at its set value at every zoom.
			CardView.DEFAULT_VERTICAL_SPACING = (int)Math.Round(ORIGINAL_VERTICAL_SPACING * ZOOM_FACTOR);
		}
		#endregion

		#region Helper Methods

		/// <summary>
		/// Carica l'immagine della carta ed eventualmente la ruota
		/// </summary>
		private void DrawCard(Graphics g)
		{
			Image temp =  PokerCardViewManager.GetCard(this.value,this.suit);
			// RotateFlip changes the image in place, so the image is rotated each time it is drawn
			// and disposed afterwards.
			temp.RotateFlip(this.Rotation);
			g.DrawImage(temp, currentRectangle);
			temp.Dispose();
		}

		private void DrawGhostCard(Graphics g)
		{
			Image temp =  PokerCardViewManager.GetGhostCard(this.color);
			temp.RotateFlip(this.Rotation);
			g.DrawImage(temp, currentRectangle);
			temp.Dispose();
		}
		#endregion
	}
}
