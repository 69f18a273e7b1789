using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using Ixlarix.GameManagement;
using Ixlarix.GameManagement.Tressette.Types;

using log4net;


namespace Ixlarix.LorraNor.ClientApplication
{
    /// <summary>
    /// A set of TressetteCardViews, used to display a
    /// set of cards.
    /// </summary>
    public class TressetteCardSetView
    {
        private List<TressetteCardView> cards;
        private BurracoTypeEnum burracoType;

        private ILog logger;

        /// <summary>
        /// Type of cards of the set
        /// </summary>
        public BurracoTypeEnum BurracoType
        {
            get
            {
                return this.burracoType;
            }

            set
            {
                this.burracoType = value;
            }
        }


        /// <summary>
        /// Count of elements in the set of cards
        /// </summary>
        public int Count
        {
            get
            {
                return this.cards.Count;
            }
        }
        
        
        /// <summary>
        /// Indexer of element in the set of cards
        /// </summary>
        public TressetteCardView this[int index]
        {
            get
            {
                // Out-of-range indexes raise IndexOutOfRangeException here, while GetCardAt,
                // SelectCard and DeselectCard let List raise ArgumentOutOfRangeException.
                if (index >= 0 && index < this.Count)
                {
                    return this.cards[index];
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
                    this.cards[index] = value;
                }
                else
                {
                    throw new IndexOutOfRangeException();
                }
            }
        }

        /// <summary>
        /// Constructor for TressetteCardSetView.
        /// </summary>
        public TressetteCardSetView()
        {
            this.cards = new List<TressetteCardView>();
            // Without a type argument, the set starts as BurracoTypeEnum.none.
            this.burracoType = BurracoTypeEnum.none;
            this.logger = LogManager.GetLogger(this.GetType());
        }

        /// <summary>
        /// Constructor for TressetteCardSetView.
        /// </summary>
        public TressetteCardSetView(BurracoTypeEnum burracoType)
        {
            this.cards = new List<TressetteCardView>();
            this.burracoType = burracoType;
            this.logger = LogManager.GetLogger(this.GetType());
        }

        /// <summary>
        /// Add a card in the specified position in the set
        /// starting from the end.
        /// </summary>
        public void AddCard(int position, TressetteCardView c)
        {
            // imposto lo z-index
            c.ZIndex = position;
            // Only the inserted card gets a z-index; the cards after it keep their old values
            // until a tile or align call renumbers them. The position must be between 0 and Count,
            // or List.Insert throws.
            this.cards.Insert(position, c);
        }

        /// <summary>
        /// Add a card in the specified position in the set
        /// starting from the end.
        /// </summary>
        public void AddCard(int position, TressetteCard c)
        {
            TressetteCardView temp = new TressetteCardView(c);
            // imposto lo z-index
            temp.ZIndex = position;
            this.cards.Insert(position, temp);
        }

        /// <summary>
        /// Add a card in the specified position in the set
        /// starting from the end.
        /// </summary>
        public void AddCard(int position, TressetteCard c, int x, int y)
        {
            TressetteCardView temp = new TressetteCardView(c);
            // imposto lo z-index
            temp.ZIndex = position;
            temp.MoveCard(x, y);
            this.cards.Insert(position, temp);
        }

        /// <summary>
        /// Add a card in the specified position in the set
        /// starting from the end.
        /// </summary>
        public void AddCard(OnTablePosition CardPosition, TressetteCard c, int x, int y)
        {
            TressetteCardView temp = new TressetteCardView(c);
            temp.CardPosition = CardPosition;
            temp.MoveCard(x, y);
            // This overload sets CardPosition but leaves ZIndex unset, and it always appends at
            // the end whatever the summary says.
            this.cards.Insert(this.cards.Count, temp);
        }

        /// <summary>
        /// Add a back card in the specified position in the set
        /// starting from the end.
        /// </summary>
        public void AddCard(int position)
        {
            // The true argument builds a back card, one that shows no value or suit.
            TressetteCardView c = new TressetteCardView(true);
            // imposto lo z-index
            c.ZIndex = position;
            this.cards.Insert(position, c);
        }
        
        /// <summary>
        /// Add a card with selected value and suit in the specified position in the set
        /// starting from the end.
        /// </summary>
        public void AddCard(int position, CardValue value, Suit suit)
        {
            TressetteCardView c = new TressetteCardView(value, suit);
            // imposto lo z-index
            c.ZIndex = position;
            this.cards.Insert(position, c);
        }

        /// <summary>
        /// Add a card in the last position of the set.
        /// </summary>
        public void AddCard(TressetteCardView c)
        {
            // Appending at Count gives the new card a z-index equal to its index.
            this.AddCard(this.cards.Count, c);
        }
        
        /// <summary>
        /// Add a card in the last position of the set.
        /// </summary>
        public void AddCard(TressetteCard c)
        {
            this.AddCard(this.cards.Count, c);
        }

        /// <summary>
        /// Add a card in the last position of the set.
        /// </summary>
        public void AddCard(TressetteCard c, int x, int y)
        {
            this.AddCard(this.cards.Count, c, x, y);
        }

        /// <summary>
        /// Add a card in the last position of the set.
        /// </summary>
        public void AddCard()
        {
            this.AddCard(this.cards.Count);
        }
        
        /// <summary>
        /// Add a card in the last position of the set.
        /// </summary>
        public void AddCard(CardValue value, Suit suit)
        {
            this.AddCard(this.cards.Count, value, suit);
        }

        /// <summary>
        /// Update the card view set with the card set.
        /// </summary>
        public void UpdateCards(TressetteCardSet cs, int baseX, int baseY)
        {
            ArrayList tempList = new ArrayList();

            // rimuovo le carte che non ci sono più nel set di riferimento
            // (ad esempio se tolgo la briscola nell'ultimo%20turno)
            for (int i = 0; i < this.cards.Count; i++)
            {
                // Views are compared through ToCard, that is by suit and value only, not by
                // reference.
                TressetteCard nextCard = this.cards[i].ToCard();
                // Matches are collected first and removed in a second pass, because removing
                // inside this index loop would shift the later cards down and skip the one after
                // each removal.
                if(!cs.ContainsCard(nextCard))
                    tempList.Add(nextCard);
            }

            // RemoveCard drops only the first view equal by suit and value, so each collected
            // entry removes one view, and duplicate views of one card are removed one per entry.
            for (int i = 0; i < tempList.Count; i++)
            {
                TressetteCard card = (TressetteCard)tempList[i];
                this.RemoveCard(card);
            }

            // aggiungo le carte mancanti
            int position = 0;
            // Cards already shown keep their place; only missing ones are added, at the end of the
            // list and so drawn on top.
            foreach (TressetteCard card in cs.ListOfPlayingCards)
            {
                if (!this.ContainsCard(card))
                {
                    // The position counts only the cards added in this call, not the whole set.
                    // With three cards missing, they land at baseX, baseX +
                    // DEFAULT_HORIZONTAL_SPACING and baseX + 2 * DEFAULT_HORIZONTAL_SPACING, all
                    // at baseY.
                    int x = baseX + TressetteCardView.DEFAULT_HORIZONTAL_SPACING * position;
                    this.AddCard(card, x, baseY);
                    position++;
                }
            }
        }

        /// <summary>
        /// Clear the card list.
        /// </summary>
        public void Clear()
        {
            this.cards.Clear();
        }
        
        /// <summary>
        /// Return true if the set of cards 
        /// contains the card c.
        /// </summary>
        public bool ContainsCard(TressetteCard card)
        {
            bool ret = false;
            
            for (int i = 0; i < this.cards.Count; i++)
            {
                TressetteCard temp = this.cards[i].ToCard();
                if (TressetteCardSetView.CompareCards(temp, card))
                {
                    ret = true;
                    break;
                }
            }

            return ret;
        }

        /// <summary>
        /// Remove the last card of the set.
        /// </summary>
        public void RemoveCard()
        {
            // On an empty set this does nothing.
            if (this.cards.Count > 0)
            {
                this.cards.RemoveAt(this.cards.Count - 1);
            }
        }

        /// <summary>
        /// Remove a specific card from the set.
        /// </summary>
        public void RemoveCard(TressetteCard c)
        {
            int index = -1;
            for (int i = 0; i < this.cards.Count; i++)
            {
                if (TressetteCardSetView.CompareCards(c, this.cards[i].ToCard()))
                {
                    index = i;
                    break;
                }
            }

            if (index != -1)
            {
                this.cards.RemoveAt(index);
            }
        }
        
        /// <summary>
        /// Remove a specific card at specified position of the set.
        /// </summary>
        public void RemoveAt(int position)
        {
            // An out-of-range position is ignored rather than raising an error.
            if (position >= 0 && position < this.cards.Count)
            {
                this.cards.RemoveAt(position);
            }
        }
        
        /// <summary>
        /// Draw the set of cards.
        /// </summary>
        public void Draw(Graphics g)
        {
            // Drawing runs over a copy, so a change to the set during a card's Draw does not break
            // the enumeration.
            List<TressetteCardView> temp = new List<TressetteCardView>(this.cards);
            foreach (TressetteCardView c in temp)
            {
                c.Draw(g);
            }
            temp.Clear();
        }
        
        /// <summary>
        /// Return true if and only if has been specified a valid position
        /// and a card in this position is selected. In this case selectedCard
        /// is filled with a pointer to the selected card. 
        /// </summary>
        public bool IsSelected(Point position, out TressetteCardView selectedCard)
        {
            bool ret = false;
            selectedCard = null;

            // la ciclo al contrario perché le carte
            // dall'ultimo sono sopra, quindi devo prima
            // controllare se è stata selezionata la carta
            // più in alto
            for (int i = this.cards.Count - 1; i >= 0; i--)
            {
                // On a miss, selectedCard stays null and the result is false.
                if (this.cards[i].HitTest(position))
                {
                    selectedCard = this.cards[i];
                    ret = true;
                    break;
                }
            }

            return ret;
        }

        /// <summary>
        /// Return true if and only if has been specified a valid position
        /// and a card in this position is selected. In this case selectedIndex
        /// is filled with the index of selected card in the set. 
        /// </summary>
        public bool IsSelected(Point position, out int selectedIndex)
        {
            bool ret = false;
            selectedIndex = -1;

            // la ciclo al contrario perché le carte
            // dall'ultimo sono sopra, quindi devo prima
            // controllare se è stata selezionata la carta
            // più in alto
            for (int i = this.cards.Count - 1; i >= 0; i--)
            {
                // On a miss, selectedIndex stays -1 and the result is false.
                if (this.cards[i].HitTest(position))
                {
                    selectedIndex = i;
                    ret = true;
                    break;
                }
            }

            return ret;
        }
        
        
        /// <summary>
        /// Return the card at specified position.
        /// </summary>
        public TressetteCardView GetCardAt(int position)
        {
            TressetteCardView card = this.cards[position];
            return card;
        }
        
        /// <summary>
        /// Select the card at specified position.
        /// </summary>
        public void SelectCard(int position)
        {
            this.cards[position].IsSelected = true;
        }
        
        /// <summary>
        /// Deselect the card at specified position.
        /// </summary>
        public void DeselectCard(int position)
        {
            this.cards[position].IsSelected = false;
        }
        
        /// <summary>
        /// Tile the card horizontally.
        /// </summary>
        public void TileHorizontally(int x, int y)
        {
            this.TileHorizontally(x, y, TressetteCardView.DEFAULT_HORIZONTAL_SPACING, 
                RotateFlipType.RotateNoneFlipNone);
        }
        
/// <summary>
/// Tile the card horizontally.
/// </summary>
        public void TileHorizontally(int x, int y, int space)
        {
            this.TileHorizontally(x, y, space, RotateFlipType.RotateNoneFlipNone);
        }
        
/// <summary>
/// Tile the card horizontally.
/// </summary>
        public void TileHorizontally(int x, int y, RotateFlipType rotation)
        {
            this.TileHorizontally(x, y, TressetteCardView.DEFAULT_HORIZONTAL_SPACING, rotation);
        }

        /// <summary>
        /// Tile the card horizontally.
        /// </summary>
        public void TileHorizontally(int x, int y, int space, RotateFlipType rotation)
        {
            for (int i = 0; i < this.cards.Count; i++)
            {
                // The first card sits at x, and card i at x + space * i. A space smaller than a
                // card width makes the cards overlap, with later cards on top.
                this.cards[i].MoveCard(x + space * i, y);
                // The z-index is reset to the list index so that drawing order matches hit-test
                // order.
                this.cards[i].ZIndex = i;
                this.cards[i].Rotation = rotation;
            }
        }

        /// <summary>
        /// Align horizontally the cards. Space between card is 
        /// DEFAULT_HORIZONTAL_SPACING.
        /// </summary>
        public void AlignHorizontally(int y, RotateFlipType rotation)
        {
            this.AlignHorizontally(y, false, rotation);
        }

        /// <summary>
        /// Align horizontally the cards. Space between card is 
        /// DEFAULT_HORIZONTAL_SPACING. checkMinSpacing specify a minimum space between
        /// the card. 
        /// </summary>
        public void AlignHorizontally(int y, bool checkMinSpacing, RotateFlipType rotation)
        {
            // prima le ordino da sinistra a destra
            this.cards.Sort(new Comparison<TressetteCardView>(CompareCardsByTopLeft));

            for (int i = 0; i < this.cards.Count; i++)
            {
                // The sort places the next card at or right of this one within a group. Because
                // this card may have been pushed right in the previous step, x is read only now.
                int x = this.cards[i].Left;

                if (checkMinSpacing)
                {
                    // uno spazio minimo tra le carte deve essere rispettato 
                    // - per evitare che nascondano il pulsante "piazza"
                    // - per evitare che il mouse sia impegnato tra due carte adiacenti
                    if (i < this.cards.Count - 1)
                    {
                        // prendo la x della prossima carta
                        int xNextCard = this.cards[i + 1].Left;
                        // For example, with MIN_SPACING 5, lefts of 100 and 103 give a distance of
                        // 3. The next card moves right by 2, to 105. A distance of exactly 5 gives
                        // a shift of 0.
                        int distance = Math.Abs(x - xNextCard);
                        if (distance <= TressetteCardSetView.MIN_SPACING)
                        {
                            // adesso sto sovrapposto tra la corrente e la successiva,
                            // devo spostare ancora a destra la successiva
                            int space = TressetteCardSetView.MIN_SPACING - distance;
                            // Each shift only moves the next card. Its new Left is then the x for
                            // the following comparison, so a run of overlapping cards is spread
                            // out one card at a time.
                            this.cards[i + 1].MoveCard(xNextCard + space, y);
                        }
                    }
                }

                // Cards keep their own Left; only y, the drawing order and the rotation are forced
                // here.
                this.cards[i].MoveCard(x, y);
                // The z-index is renumbered to the list order after sorting, so it matches the
                // draw and hit-test order.
                this.cards[i].ZIndex = i;
                this.cards[i].Rotation = rotation;
            }
        }

/// <summary>
/// Tile the card Vertically.
/// </summary>
        public void TileVertically(int x, int y)
        {
            this.TileVertically(x, y, TressetteCardView.DEFAULT_VERTICAL_SPACING, RotateFlipType.RotateNoneFlipNone);
        }

        /// <summary>
        /// Tile the card vertically.
        /// </summary>
        public void TileVertically(int x, int y, int space)
        {
            this.TileVertically(x, y, space, RotateFlipType.RotateNoneFlipNone);
        }

        /// <summary>
        /// Tile the card vertically.
        /// </summary>
        public void TileVertically(int x, int y, RotateFlipType rotation)
        {
            this.TileVertically(x, y, TressetteCardView.DEFAULT_VERTICAL_SPACING, rotation);
        }
        
        /// <summary>
        /// Tile the card vertically.
        /// </summary>
        public void TileVertically(int x, int y, int space, RotateFlipType rotation)
        {
            for (int i = 0; i < this.cards.Count; i++)
            {
                // The first card sits at y, and card i at y + space * i, with later cards drawn
                // over earlier ones.
                this.cards[i].MoveCard(x, y + space * i);
                this.cards[i].ZIndex = i;
                this.cards[i].Rotation = rotation;
            }
        }
        
        /// <summary>
        /// Return true if two cards have the same type (value and suit).
        /// </summary>
        private static bool CompareCards(TressetteCard x, TressetteCard y)
        {
            bool ret = false;
            
            // Two cards are equal when suit and value match. A null argument throws.
            ret = x.Suit == y.Suit && x.CardValue == y.CardValue;

            return ret;
        }
        
        private static int CompareCardsByZIndex(TressetteCardView x, TressetteCardView y)
        {
            int ret = 0;
            if (x.ZIndex == y.ZIndex)
            {
                ret = 0;
            }
            else if (x.ZIndex > y.ZIndex)
            {
                ret = 1;
            }
            else // x.zIndex < y.zIndex
            {
                ret = -1;
            }
            
            return ret;
        }

        private static int CompareCardsByTopLeft(TressetteCardView x, TressetteCardView y)
        {
            int ret = 0;
            // A card with IsNew set sorts before one without it; otherwise the smaller Left comes
            // first.
            if (x.IsNew == y.IsNew)
            {
                if (x.Left == y.Left)
                {
                    ret = 0;
                }
                else if (x.Left > y.Left)
                {
                    ret = 1;
                }
                else if (x.Left < y.Left)
                {
                    ret = -1;
                }
            }
            else if (!x.IsNew && y.IsNew)
            {
                ret = 1;
            }
            else if (x.IsNew && !y.IsNew)
            {
                ret = -1;
            }
            else
            {
                ret = -1;
            }
            
            return ret;
        }

        
        /// <summary>
        /// This is the least horizontal gap, in the same units as Left, kept between neighbours
        /// when AlignHorizontally is asked to check spacing.
        /// </summary>
        private static int MIN_SPACING = 5;
    }
}
