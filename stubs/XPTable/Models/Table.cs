// Stands in for the XPTable library (XPTable.Models.Table): a control that draws the rows and
// cells of its TableModel under the headers of its ColumnModel, sorts them, selects a row on a
// click (or the arrow keys) and raises the cell-button, double-click and selection events.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using XPTable.Editors;
using XPTable.Events;

namespace XPTable.Models
{
    public class Table : Control, ISupportInitialize
    {
        private TableModel tableModel;
        private ColumnModel columnModel;
        private int sortingColumn = -1;
        private SortOrder sortOrder = SortOrder.None;
        private int topIndex;
        private Cell pressedCell;
        private int pressedColumn = -1;
        private VScrollBar scrollBar;
        private ToolTip toolTip;
        private string toolTipShown;

        public event CellButtonEventHandler CellButtonClicked;
        public event CellMouseEventHandler CellDoubleClick;
        public event SelectionEventHandler SelectionChanged;

        public Table()
        {
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer |
                     ControlStyles.ResizeRedraw | ControlStyles.UserPaint | ControlStyles.Selectable, true);
            BackColor = SystemColors.Window;
            HeaderStyle = ColumnHeaderStyle.Clickable;
            AlternatingRowColor = Color.Empty;
            SortedColumnBackColor = Color.Transparent;
            NoItemsText = string.Empty;

            scrollBar = new VScrollBar();
            scrollBar.Dock = DockStyle.Right;
            scrollBar.Visible = false;
            scrollBar.ValueChanged += delegate { topIndex = scrollBar.Value; Invalidate(); };
            Controls.Add(scrollBar);
            toolTip = new ToolTip();
        }

        #region properties

        public TableModel TableModel
        {
            get { return tableModel; }
            set
            {
                if (tableModel != null)
                    tableModel.table = null;
                tableModel = value;
                if (tableModel != null)
                    tableModel.table = this;
                ModelChanged();
            }
        }

        public ColumnModel ColumnModel
        {
            get { return columnModel; }
            set
            {
                if (columnModel != null)
                    columnModel.table = null;
                columnModel = value;
                if (columnModel != null)
                    columnModel.table = this;
                Invalidate();
            }
        }

        public Color AlternatingRowColor { get; set; }
        public Color SortedColumnBackColor { get; set; }
        public Font HeaderFont { get; set; }
        public ColumnHeaderStyle HeaderStyle { get; set; }
        public string NoItemsText { get; set; }
        public bool EnableToolTips { get; set; }
        /// <summary>Kept only: a click always selects the whole row.</summary>
        public bool FullRowSelect { get; set; }
        /// <summary>Kept only: the stand-in has no header context menu.</summary>
        public bool EnableHeaderContextMenu { get; set; }
        /// <summary>Kept only: the stand-in edits no cells.</summary>
        public EditStartAction EditStartAction { get; set; }

        /// <summary>The column last sorted, -1 before any sort.</summary>
        public int SortingColumn { get { return sortingColumn; } }

        public Row[] SelectedItems
        {
            get { return tableModel == null ? new Row[0] : tableModel.Selections.SelectedItems; }
        }

        public int[] SelectedIndicies
        {
            get { return tableModel == null ? new int[0] : tableModel.Selections.SelectedIndicies; }
        }

        #endregion

        #region methods

        /// <summary>
        /// Sorts the rows on the column's cells: by Data where both cells hold comparable data of
        /// one type, else by Text.
        /// </summary>
        public void Sort(int column, SortOrder order)
        {
            sortingColumn = column;
            sortOrder = order;
            if (tableModel == null)
                return;
            int sign = order == SortOrder.Descending ? -1 : 1;
            tableModel.Rows.Sort(Comparer<Row>.Create((a, b) => sign * CompareCells(CellOf(a, column), CellOf(b, column))));
        }

        public void BeginInit()
        {
        }

        public void EndInit()
        {
            Invalidate();
        }

        /// <summary>The rectangle of a cell in client coordinates (as the table is scrolled now).</summary>
        public Rectangle CellRect(int row, int column)
        {
            int x = 0;
            for (int c = 0; c < column; c++)
                if (columnModel.Columns[c].Visible)
                    x += columnModel.Columns[c].Width;
            int width = columnModel.Columns[column].Visible ? columnModel.Columns[column].Width : 0;
            return new Rectangle(x, HeaderHeight + (row - topIndex) * tableModel.RowHeight, width, tableModel.RowHeight);
        }

        internal void ModelChanged()
        {
            if (tableModel != null)
            {
                int visibleRows = Math.Max(1, (ClientSize.Height - HeaderHeight) / Math.Max(1, tableModel.RowHeight));
                bool scroll = tableModel.Rows.Count > visibleRows;
                topIndex = scroll ? Math.Min(topIndex, tableModel.Rows.Count - visibleRows) : 0;
                scrollBar.Maximum = Math.Max(0, tableModel.Rows.Count - 1);
                scrollBar.LargeChange = visibleRows;
                scrollBar.Value = topIndex;
                scrollBar.Visible = scroll;
            }
            Invalidate();
        }

        #endregion

        #region drawing

        private int HeaderHeight
        {
            get { return HeaderStyle == ColumnHeaderStyle.None ? 0 : (HeaderFont ?? Font).Height + 6; }
        }

        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);
            ModelChanged();
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            Graphics g = e.Graphics;
            if (columnModel == null)
                return;

            if (HeaderStyle != ColumnHeaderStyle.None)
            {
                for (int c = 0; c < columnModel.Columns.Count; c++)
                {
                    Column column = columnModel.Columns[c];
                    if (!column.Visible)
                        continue;
                    Rectangle rect = CellRect(topIndex, c);
                    rect.Y = 0;
                    rect.Height = HeaderHeight;
                    ControlPaint.DrawButton(g, rect, ButtonState.Normal);
                    int textX = rect.X + 3;
                    if (column.Image != null)
                    {
                        g.DrawImage(column.Image, rect.X + 2, rect.Y + (rect.Height - column.Image.Height) / 2, column.Image.Width, column.Image.Height);
                        textX += column.Image.Width + 2;
                    }
                    TextRenderer.DrawText(g, column.Text, HeaderFont ?? Font, new Rectangle(textX, rect.Y, rect.Right - textX, rect.Height),
                        ForeColor, TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis);
                }
            }

            if (tableModel == null || tableModel.Rows.Count == 0)
            {
                TextRenderer.DrawText(g, NoItemsText, Font, new Rectangle(0, HeaderHeight, ClientSize.Width, ClientSize.Height - HeaderHeight),
                    SystemColors.GrayText, TextFormatFlags.HorizontalCenter | TextFormatFlags.Top | TextFormatFlags.WordBreak);
                return;
            }

            int[] selected = SelectedIndicies;
            for (int r = topIndex; r < tableModel.Rows.Count; r++)
            {
                Row row = tableModel.Rows[r];
                bool isSelected = Array.IndexOf(selected, r) >= 0;
                Color back = isSelected ? SystemColors.Highlight
                    : !row.BackColor.IsEmpty ? row.BackColor
                    : (r % 2 == 1 && !AlternatingRowColor.IsEmpty) ? AlternatingRowColor : BackColor;
                Color fore = isSelected ? SystemColors.HighlightText : ForeColor;
                Font font = row.Font ?? Font;
                TextFormatFlags align = TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis |
                    (row.Alignment == RowAlignment.Center ? TextFormatFlags.HorizontalCenter : TextFormatFlags.Left);

                for (int c = 0; c < columnModel.Columns.Count; c++)
                {
                    Column column = columnModel.Columns[c];
                    if (!column.Visible)
                        continue;
                    Rectangle rect = CellRect(r, c);
                    if (rect.Y > ClientSize.Height)
                        return;
                    using (Brush brush = new SolidBrush(c == sortingColumn && !SortedColumnBackColor.IsEmpty && SortedColumnBackColor.A > 0 && !isSelected ? SortedColumnBackColor : back))
                        g.FillRectangle(brush, rect);

                    Cell cell = CellOf(row, c);
                    if (cell == null)
                        continue;
                    if (column is ImageColumn)
                    {
                        if (cell.Image != null)
                            g.DrawImage(cell.Image, rect.X + Math.Max(0, (rect.Width - cell.Image.Width) / 2),
                                rect.Y + Math.Max(0, (rect.Height - cell.Image.Height) / 2), cell.Image.Width, cell.Image.Height);
                    }
                    else if (column is ButtonColumn)
                    {
                        if (!string.IsNullOrEmpty(cell.Text))
                        {
                            Rectangle button = Rectangle.Inflate(rect, -2, -2);
                            ControlPaint.DrawButton(g, button, !cell.Enabled ? ButtonState.Inactive
                                : cell == pressedCell ? ButtonState.Pushed : ButtonState.Normal);
                            TextRenderer.DrawText(g, cell.Text, font, button, cell.Enabled ? SystemColors.ControlText : SystemColors.GrayText,
                                TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis);
                        }
                    }
                    else
                    {
                        string text = column is NumberColumn && cell.Data != null ? Convert.ToString(cell.Data) : cell.Text;
                        TextRenderer.DrawText(g, text, font, rect, cell.Enabled ? fore : SystemColors.GrayText, align);
                    }
                }
            }
        }

        #endregion

        #region mouse and keys

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            Focus();
            int row, column;
            HitTest(e.Location, out row, out column);
            if (e.Y < HeaderHeight)
            {
                if (column != -1 && HeaderStyle == ColumnHeaderStyle.Clickable)
                    Sort(column, column == sortingColumn && sortOrder == SortOrder.Ascending ? SortOrder.Descending : SortOrder.Ascending);
                return;
            }
            if (row == -1)
                return;

            SelectRow(row);
            Cell cell = CellOf(tableModel.Rows[row], column);
            if (cell != null && columnModel.Columns[column] is ButtonColumn && cell.Enabled && !string.IsNullOrEmpty(cell.Text))
            {
                pressedCell = cell;
                pressedColumn = column;
                Invalidate();
            }
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            if (pressedCell == null)
                return;
            Cell cell = pressedCell;
            int column = pressedColumn;
            pressedCell = null;
            pressedColumn = -1;
            Invalidate();

            int row, hitColumn;
            HitTest(e.Location, out row, out hitColumn);
            if (row != -1 && hitColumn == column && CellOf(tableModel.Rows[row], column) == cell && CellButtonClicked != null)
                CellButtonClicked(this, new CellButtonEventArgs(cell, column));
        }

        protected override void OnMouseDoubleClick(MouseEventArgs e)
        {
            base.OnMouseDoubleClick(e);
            int row, column;
            HitTest(e.Location, out row, out column);
            if (row != -1 && CellDoubleClick != null)
                CellDoubleClick(this, new CellMouseEventArgs(CellOf(tableModel.Rows[row], column), row, column, e));
        }

        protected override void OnMouseWheel(MouseEventArgs e)
        {
            base.OnMouseWheel(e);
            if (scrollBar.Visible)
                scrollBar.Value = Math.Max(0, Math.Min(scrollBar.Maximum - scrollBar.LargeChange + 1, topIndex - Math.Sign(e.Delta) * 3));
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            if (!EnableToolTips)
                return;
            int row, column;
            HitTest(e.Location, out row, out column);
            string text = null;
            if (column != -1 && e.Y < HeaderHeight)
                text = columnModel.Columns[column].ToolTipText;
            else if (row != -1)
            {
                Cell cell = CellOf(tableModel.Rows[row], column);
                text = cell == null ? null : cell.ToolTipText;
            }
            if (text != toolTipShown)
            {
                toolTipShown = text;
                toolTip.SetToolTip(this, text);
            }
        }

        protected override bool IsInputKey(Keys keyData)
        {
            return keyData == Keys.Up || keyData == Keys.Down || base.IsInputKey(keyData);
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            if (tableModel == null || tableModel.Rows.Count == 0 || (e.KeyCode != Keys.Up && e.KeyCode != Keys.Down))
                return;
            int[] selected = SelectedIndicies;
            int current = selected.Length > 0 ? selected[0] : -1;
            int next = Math.Max(0, Math.Min(tableModel.Rows.Count - 1, current + (e.KeyCode == Keys.Down ? 1 : -1)));
            SelectRow(next);
            e.Handled = true;
        }

        #endregion

        #region helpers

        private void SelectRow(int row)
        {
            int[] old = SelectedIndicies;
            if (old.Length == 1 && old[0] == row)
                return;
            tableModel.Selections.SelectRow(tableModel.Rows[row]);
            if (SelectionChanged != null)
                SelectionChanged(this, new SelectionEventArgs(new int[] { row }));
        }

        private void HitTest(Point p, out int row, out int column)
        {
            row = -1;
            column = -1;
            if (columnModel == null || tableModel == null)
                return;
            int x = 0;
            for (int c = 0; c < columnModel.Columns.Count; c++)
            {
                if (!columnModel.Columns[c].Visible)
                    continue;
                if (p.X >= x && p.X < x + columnModel.Columns[c].Width)
                {
                    column = c;
                    break;
                }
                x += columnModel.Columns[c].Width;
            }
            if (p.Y >= HeaderHeight)
            {
                int r = topIndex + (p.Y - HeaderHeight) / Math.Max(1, tableModel.RowHeight);
                if (r < tableModel.Rows.Count)
                    row = r;
            }
        }

        private static Cell CellOf(Row row, int column)
        {
            return column >= 0 && column < row.Cells.Count ? row.Cells[column] : null;
        }

        private static int CompareCells(Cell a, Cell b)
        {
            object x = a == null ? null : a.Data;
            object y = b == null ? null : b.Data;
            if (x is IComparable && y != null && x.GetType() == y.GetType())
                return ((IComparable)x).CompareTo(y);
            return string.Compare(a == null ? null : a.Text, b == null ? null : b.Text, StringComparison.CurrentCultureIgnoreCase);
        }

        #endregion

        protected override void Dispose(bool disposing)
        {
            if (disposing)
                toolTip.Dispose();
            base.Dispose(disposing);
        }
    }
}
