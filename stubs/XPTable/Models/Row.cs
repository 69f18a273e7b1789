// Stands in for the XPTable library (XPTable.Models): rows and cells of a table model.
using System.Collections;
using System.Collections.Generic;
using System.Drawing;

namespace XPTable.Models
{
    /// <summary>How a row's cells are placed: centred, or text from the left (both vertically centred).</summary>
    public enum RowAlignment
    {
        Center,
        MiddleLeft
    }

    /// <summary>How a cell's image is drawn: Normal draws it at its own size.</summary>
    public enum ImageSizeMode
    {
        Normal
    }

    public class Row
    {
        private CellCollection cells;
        private Font font;
        private Color backColor = Color.Empty;
        private RowAlignment alignment = RowAlignment.Center;
        internal TableModel owner;

        public Row()
        {
            cells = new CellCollection(this);
        }

        public object Tag { get; set; }

        public CellCollection Cells { get { return cells; } }

        public RowAlignment Alignment
        {
            get { return alignment; }
            set { alignment = value; Changed(); }
        }

        /// <summary>Null draws the row in the table's font.</summary>
        public Font Font
        {
            get { return font; }
            set { font = value; Changed(); }
        }

        /// <summary>Color.Empty draws the row in the table's (alternating) colours.</summary>
        public Color BackColor
        {
            get { return backColor; }
            set { backColor = value; Changed(); }
        }

        internal void Changed()
        {
            if (owner != null)
                owner.Changed();
        }
    }

    public class CellCollection : IEnumerable<Cell>
    {
        private List<Cell> items = new List<Cell>();
        private Row row;

        internal CellCollection(Row row)
        {
            this.row = row;
        }

        public Cell this[int index] { get { return items[index]; } }

        public int Count { get { return items.Count; } }

        public int Add(Cell cell)
        {
            cell.row = row;
            items.Add(cell);
            row.Changed();
            return items.Count - 1;
        }

        public IEnumerator<Cell> GetEnumerator() { return items.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return items.GetEnumerator(); }
    }

    /// <summary>
    /// One cell: Text is what text and button columns show, Data what number columns show
    /// (the two are kept apart), Image what image columns show.
    /// </summary>
    public class Cell
    {
        private string text;
        private object data;
        private Image image;
        private bool enabled = true;
        internal Row row;

        public Cell()
        {
        }

        public Cell(string text)
        {
            this.text = text;
        }

        public Cell(object data)
        {
            this.data = data;
        }

        public string Text
        {
            get { return text; }
            set { text = value; Changed(); }
        }

        public object Data
        {
            get { return data; }
            set { data = value; Changed(); }
        }

        public Image Image
        {
            get { return image; }
            set { image = value; Changed(); }
        }

        /// <summary>A disabled button cell is drawn greyed and raises no click.</summary>
        public bool Enabled
        {
            get { return enabled; }
            set { enabled = value; Changed(); }
        }

        public ImageSizeMode ImageSizeMode { get; set; }

        public string ToolTipText { get; set; }

        public object Tag { get; set; }

        public Row Row { get { return row; } }

        private void Changed()
        {
            if (row != null)
                row.Changed();
        }
    }
}
