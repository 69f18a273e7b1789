/*
 * Keeps an ordered list of on-screen card views for one card set. It adds, removes and finds views
 * by suit and value, lays them out, and draws them with System.Drawing. The list order is the
 * drawing order: Draw walks the list from first to last, and the hit tests walk it from last to
 * first, so the card found for a point is the last one drawn there. UpdateCards brings the view in
 * line with a ScoponeCardSet model, and the Tile and Align methods then reposition the cards and
 * reset each ZIndex to the card's list index.
 */
#region Usings

using System;
using System.Collections.Generic;
using System.Collections;
using System.Drawing;

using Ixlarix.GameManagement;
using Ixlarix.GameManagement.Scopone.Types;

#endregion

namespace Ixlarix.LorraNor.ClientApplication
{
    // ------------------------------------------------------------------

    public class ScoponeCardSetView
    {
        #region Fields

        /// <summary>
        /// Gap in pixels that AlignHorizontally keeps between neighbouring cards when asked to
        /// check spacing; it is static and not readonly, so one value is shared by every instance.
        /// </summary>
        private static int MIN_SPACING = 5;
        /// <summary>
        /// Holds the card views in drawing order; index 0 is drawn first and is hit-tested last.
        /// </summary>
        private List<ScoponeCardView> cards;        
        /// <summary>
        /// Only stored and exposed through BurracoType; no method in this class reads it.
        /// </summary>
        private BurracoTypeEnum burracoType;
        /// <summary>
        /// Obtained from the runtime type, so a subclass logs under its own type name.
        /// </summary>
        private log4net.ILog logger;

        #endregion

        #region Properties

        public BurracoTypeEnum BurracoType
        {
            get { return burracoType; }
            set { burracoType = value; }
        }

        public int Count
        {
            get { return cards.Count; }
        }

        /// <summary>
        /// The card at the specified index
        /// </summary>
        public ScoponeCardView this[int index]
        {
            get
            {
                // Bounds are checked here so both an index below zero and one at Count raise
                // IndexOutOfRangeException, rather than the exception List would throw.
                if (index >= 0 && index < this.Count)
                {
                    return cards[index];
                }
                else
                {
                    throw new IndexOutOfRangeException();
                }
            }

            set
            {
                if (index >= 0 && index < this.Count)
                {
                    cards[index] = value;
                }
                else
                {
                    throw new IndexOutOfRangeException();
                }
            }
        }

        #endregion

        // ------------------------------------------------------------------

        #region Constructors & Destructors

        public ScoponeCardSetView()
        {
            this.cards = new List<ScoponeCardView>();
            // Uses the default-constructed value of the type when no value is given.
            this.burracoType = new BurracoTypeEnum();
            this.logger = log4net.LogManager.GetLogger(this.GetType());
        }

        public ScoponeCardSetView(BurracoTypeEnum burracoType)
        {
            this.cards = new List<ScoponeCardView>();
            this.burracoType = burracoType;
            this.logger = log4net.LogManager.GetLogger(this.GetType());
        }

        #endregion

        // ------------------------------------------------------------------

        #region Public Methods

        /// <summary>
        /// Adds the specified card at the specified position
        /// </summary>
        public void AddCard(int position, ScoponeCardView c)
        {
            // ZIndex is set to the insert position, but cards already after that position keep
            // their old ZIndex until a Tile or Align call renumbers them. List.Insert accepts
            // positions from 0 up to Count, inclusive.
            c.ZIndex = position;
            cards.Insert(position, c);
        }

        /// <summary>
        /// Adds the specified card at the specified position
        /// </summary>
        public void AddCard(int position, ScoponeCard c)
        {
            ScoponeCardView cv = new ScoponeCardView(c);
            cv.ZIndex = position;
            cards.Insert(position, cv);
        }

        /// <summary>
        /// Adds the specified card at the specified position
        /// </summary>
        public void AddCard(int position, ScoponeCard c, int x, int y)
        {
            ScoponeCardView cv = new ScoponeCardView(c);
            cv.ZIndex = position;
            // The card is placed before it enters the list, so the first Draw after this call
            // already shows it at (x, y).
            cv.MoveCard(x, y);
            cards.Insert(position, cv);
        }

        public void AddCard(OnTablePosition CardPosition, ScoponeCard c, int x, int y)
        {
            ScoponeCardView cv = new ScoponeCardView(c);
            // Unlike the position-based overloads, this one leaves ZIndex unset and always
            // appends, so the card's order comes only from being last in the list.
            cv.CardPosition = CardPosition;
            cv.MoveCard(x, y);
            cards.Insert(cards.Count, cv);
        }

        /// <summary>
        /// Creates a new card and adds it at the specified position
        /// </summary>
        public void AddCard(int position)
        {
            // Builds the view from a bare flag instead of a model card.
            ScoponeCardView c = new ScoponeCardView(true);
            c.ZIndex = position;
            cards.Insert(position, c);
        }

        /// <summary>
        /// Creates a new card with the specified value and suit and adds it 
        /// at the specified position
        /// </summary>
        public void AddCard(int position, CardValue value, Suit suit)
        {
            ScoponeCardView c = new ScoponeCardView(value, suit);
            c.ZIndex = position;
            cards.Insert(position, c);
        }

        /// <summary>
        /// Adds the specified card at the end
        /// </summary>
        public void AddCard(ScoponeCardView c)
        {
            // Passing Count as the position makes the card both the last one in the list and the
            // one with the highest new ZIndex.
            AddCard(this.Count, c);
        }

        /// <summary>
        /// Adds the specified card at the end
        /// </summary>
        public void AddCard(ScoponeCard c)
        {
            AddCard(this.Count, c);
        }

        /// <summary>
        /// Adds the specified card at the end
        /// </summary>
        public void AddCard(ScoponeCard c, int x, int y)
        {
            AddCard(this.Count, c, x, y);
        }

        /// <summary>
        /// Creates a new card and adds it at the end
        /// </summary>
        public void AddCard()
        {
            AddCard(this.Count);
        }

        /// <summary>
        /// Creates a new card with the specified value and suit and adds it 
        /// at the end
        /// </summary>
        public void AddCard(CardValue value, Suit suit)
        {
            AddCard(this.Count, value, suit);
        }

        /// <summary>
        /// Ensure position's cards value and suit
        /// </summary>
        public void UpdateCards(ScoponeCardSet cs, int baseX, int baseY)
        {
            // Cards to drop are collected first and removed in a second pass, because removing
            // inside the index loop would shift later entries down and skip the card that follows
            // each removed one.
            ArrayList removed = new ArrayList();

            // check if there is some card to remove from visible card set
            for (int i = 0; i < this.cards.Count; i++)
            {
                ScoponeCard card = this.cards[i].ToCard();

                // if this cardset doesn't contains card, then store it
                // in the removed list in order to remove it after
                if (!cs.ContainsCard(card))
                {
                    removed.Add(card);
                }
            }

            // remove old cards
            for (int i = 0; i < removed.Count; i++)
            {
                ScoponeCard card = (ScoponeCard)removed[i];
                // RemoveCard drops only the first view that matches, so if two views hold equal
                // cards, one of them survives this pass.
                this.RemoveCard(card);
            }

            // check if there is some card to add to visible cardset
            int idx = 0;
            foreach (ScoponeCard card in cs.ListOfPlayingCards)
            {
                // if card is not already in this cardset, then add it
                if (!this.ContainsCard(card)) 
                {
                    int x = baseX + ScoponeCardView.DEFAULT_HORIZONTAL_SPACING * idx;

                    // add the card
                    this.AddCard(card, x, baseY);

                    idx++;
                }
            }
        }

        /// <summary>
        /// Removes all cards from this view
        /// </summary>
        public void Clear()
        {
            this.cards.Clear();
        }

        /// <summary>
        /// Checks if visible cardset contains specified card.
        /// </summary>
        public bool ContainsCard(ScoponeCard card)
        {
            // Linear scan; returns false for an empty view.
            bool found = false;

            for (int i = 0; i < this.cards.Count; i++)
            {
                ScoponeCard c = this.cards[i].ToCard();

                // check equality of cards
                if (CompareCards(c, card)) 
                {
                    found = true;
                    break;
                }
            }

            return found;
        }

        /// <summary>
        /// Removes a card from the end of this view
        /// </summary>
        public void RemoveCard() 
        {
            // Does nothing on an empty view instead of throwing.
            if (this.cards.Count > 0) 
            {
                this.cards.RemoveAt(this.cards.Count - 1);
            }
        }

        /// <summary>
        /// Removes the first view whose card has the same suit and value; does nothing if no view
        /// matches.
        /// </summary>
        public void RemoveCard(ScoponeCard card)
        {
            int idx = -1;
            for (int j = 0; j < this.cards.Count; j++)
            {
                if (CompareCards(card, this.cards[j].ToCard()))
                {
                    idx = j;
                    break;
                }
            }

            if (idx != -1)
            {
                this.cards.RemoveAt(idx);
            }
        }

        /// <summary>
        /// Removes the card at the specified position
        /// </summary>
        /// <param name="position"></param>
        public void RemoveAt(int position)
        {
            // Out-of-range positions are ignored silently, unlike the indexer, which throws.
            if (position >= 0 && position < this.cards.Count)
            {
                this.cards.RemoveAt(position);
            }
        }

        /// <summary>
        /// Draws cards with the specified graphic context
        /// </summary>
        public void Draw(Graphics g)
        {
            // Iterating a copy means that a change to the card list while drawing is under way
            // cannot invalidate the enumerator and make the foreach throw.
            List<ScoponeCardView> ccpy = new List<ScoponeCardView>(this.cards);
            foreach (ScoponeCardView c in ccpy)
            {
                c.Draw(g);
            }
            ccpy.Clear();
        }

        public bool IsSelected(Point position, out ScoponeCardView selectedCard)
        {
            bool selected = false;
            selectedCard = null; 
            // Walking from the end checks the last-drawn card first, so where cards overlap, the
            // one drawn last is chosen. Returns false with a null card when nothing is hit.
            for (int i = this.cards.Count - 1; i >= 0; i--)
            {
                if (cards[i].HitTest(position))
                {
                    selectedCard = cards[i];
                    selected = true;
                    break;
                }
            }
            return selected;
        }

        /// <summary>
        /// Same back-to-front search as the overload above, but it returns the list index, or -1
        /// when no card is hit.
        /// </summary>
        public bool IsSelected(Point position, out int selectedIndex)
        {
            bool selected = false;
            selectedIndex = -1; 
            for (int i = this.cards.Count - 1; i >= 0; i--)
            {
                if (cards[i].HitTest(position))
                {
                    selectedIndex = i;
                    selected = true;
                    break;
                }
            }
            return selected;
        }

        public ScoponeCardView GetCardAt(int position)
        {
            // No bounds check here, so an invalid position raises List's
            // ArgumentOutOfRangeException; SelectCard and DeselectCard behave the same way.
            ScoponeCardView cardView = this.cards[position];
            return cardView;
        }

        public void SelectCard(int position)
        {
            this.cards[position].IsSelected = true;
        }

        public void DeselectCard(int position)
        {
            this.cards[position].IsSelected = false;
        }

        #region Layout

        /// <summary>
        /// Tiles this card set horizontally
        /// </summary>
        public void TileHorizontally(int x, int y)
        {
            TileHorizontally(x, y, ScoponeCardView.DEFAULT_HORIZONTAL_SPACING, RotateFlipType.RotateNoneFlipNone);
        }

        /// <summary>
        /// Tiles this card set horizontally with the specified spacing
        /// </summary>
        public void TileHorizontally(int x, int y, int space)
        {
            TileHorizontally(x, y, space, RotateFlipType.RotateNoneFlipNone);
        }

        public void TileHorizontally(int x, int y, RotateFlipType rotation)
        {
            TileHorizontally(x, y, ScoponeCardView.DEFAULT_HORIZONTAL_SPACING, rotation);
        }

        public void TileHorizontally(int x, int y, int space, RotateFlipType rotation)
        {
            // Each card is placed at its list index times space, and its ZIndex is reset to that
            // index. For example, x = 10 and space = 20 put three cards at 10, 30 and 50.
            for (int i = 0; i < cards.Count; i++)
            {
                cards[i].MoveCard(x + space * i, y);
                cards[i].ZIndex = i;
                cards[i].Rotation = rotation;
            }
        }

        public void AlignHorizontally(int y, RotateFlipType rotation)
        {
            AlignHorizontally(y, false, rotation);
        }

        /// <summary>
        /// Keeps each card's current horizontal position and moves it to row y. When
        /// checkMinSpacing is true, it also pushes the next card right if the two cards are too
        /// close.
        /// </summary>
        public void AlignHorizontally(int y, bool checkMinSpacing, RotateFlipType rotation)
        {
            // After this sort, cards whose IsNew is true come first, and each group is ordered by
            // Left ascending; the list order, and so the ZIndex set below, follows that order.
            cards.Sort(CompareCardsByTopLeft);

            for (int i = 0; i < cards.Count; i++)
            {
                int x = cards[i].Left;

                if (checkMinSpacing)
                {
                    if (i < cards.Count - 1)
                    {
                        // check space between current and next card
                        int nextX = cards[i + 1].Left;
                        int d = Math.Abs(x - nextX);
                        // The next card is moved to nextX + (MIN_SPACING - d), which is x +
                        // MIN_SPACING when it lies to the right. For example, x = 100 and nextX =
                        // 102 give d = 2, and the next card moves to 105. Because it is moved
                        // before its own turn in the loop, that turn reads the new Left.
                        if (d <= ScoponeCardSetView.MIN_SPACING)
                        {
                            int xx = ScoponeCardSetView.MIN_SPACING - d;
                            cards[i + 1].MoveCard(nextX + xx, y);
                        }
                    }
                }

                cards[i].MoveCard(x, y);
                cards[i].ZIndex = i;
                cards[i].Rotation = rotation;
            }
        }

        public void TileVertically(int x, int y)
        {
            TileVertically(x, y, ScoponeCardView.DEFAULT_VERTICAL_SPACING, RotateFlipType.RotateNoneFlipNone);
        }

        public void TileVertically(int x, int y, int space)
        {
            TileVertically(x, y, space, RotateFlipType.RotateNoneFlipNone);
        }

        public void TileVertically(int x, int y, RotateFlipType rotation)
        {
            TileVertically(x, y, ScoponeCardView.DEFAULT_VERTICAL_SPACING, rotation);
        }

        /// <summary>
        /// Same as TileHorizontally but along the y axis: the cards are placed at y + space * i,
        /// and both ZIndex and rotation are reset on every card.
        /// </summary>
        public void TileVertically(int x, int y, int space, RotateFlipType rotation)
        {
            for (int i = 0; i < cards.Count; i++)
            {
                cards[i].MoveCard(x, y + space * i);
                cards[i].ZIndex = i;
                cards[i].Rotation = rotation;
            }
        }

        #endregion

        #endregion
        
        #region Private Methods
        
        /// <summary>
        /// Two cards are equal when both suit and value match; no other field of the card takes
        /// part.
        /// </summary>
        private static bool CompareCards(ScoponeCard x, ScoponeCard y)
        {
            bool result = false;

            result = (x.Suit == y.Suit && x.CardValue == y.CardValue);

            return result;
        }

        /// <summary>
        /// Orders views by ascending ZIndex and returns -1, 0 or 1.
        /// </summary>
        private static int CompareCardsByZIndex(ScoponeCardView x, ScoponeCardView y)
        {
            int result = 0;

            if (x.ZIndex == y.ZIndex)
            {
                result = 0;
            }
            else if (x.ZIndex > y.ZIndex)
            {
                result = 1;
            }
            else
            {
                result = -1;
            }

            return result;
        }

        /// <summary>
        /// Orders views with IsNew true before those without it. Within the same IsNew group, views
        /// are ordered by Left, with 0 for equal Left values.
        /// </summary>
        private static int CompareCardsByTopLeft(ScoponeCardView x, ScoponeCardView y)
        {
            int result = 0;

            if (x.IsNew == y.IsNew)
            {
                if (x.Left == y.Left)
                {
                    result = 0;
                }
                else if (x.Left > y.Left)
                {
                    result = 1;
                }
                else if (x.Left < y.Left)
                {
                    result = -1;
                }
            }
            else
            if (!x.IsNew && y.IsNew)
            {
                result = 1;
            }
            else if (x.IsNew && !y.IsNew)
            {
                result = -1;
            }
            else
            {
                result = -1;
            }

            return result;
        }

        #endregion
    }

    // ------------------------------------------------------------------
}
