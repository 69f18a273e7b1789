// Stands in for the XPTable library (XPTable.Models): the columns of a table.
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;

namespace XPTable.Models
{
    public class ColumnModel : Component
    {
        private ColumnCollection columns;
        internal Table table;

        public ColumnModel()
        {
            columns = new ColumnCollection(this);
        }

        public ColumnCollection Columns { get { return columns; } }

        internal void Changed()
        {
            if (table != null)
                table.Invalidate();
        }
    }

    public class ColumnCollection : IEnumerable<Column>
    {
        private List<Column> items = new List<Column>();
        private ColumnModel owner;

        internal ColumnCollection(ColumnModel owner)
        {
            this.owner = owner;
        }

        public Column this[int index] { get { return items[index]; } }

        public int Count { get { return items.Count; } }

        public int Add(Column column)
        {
            column.owner = owner;
            items.Add(column);
            owner.Changed();
            return items.Count - 1;
        }

        public void AddRange(Column[] columns)
        {
            foreach (Column column in columns)
                Add(column);
        }

        public IEnumerator<Column> GetEnumerator() { return items.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return items.GetEnumerator(); }
    }

    /// <summary>A column: its header text (and image), width and whether it is shown.</summary>
    public abstract class Column : Component
    {
        private string text;
        private int width = 75;
        private bool visible = true;
        private Image image;
        internal ColumnModel owner;

        protected Column()
        {
        }

        protected Column(string text)
        {
            this.text = text;
        }

        protected Column(string text, Image image, int width)
        {
            this.text = text;
            this.image = image;
            this.width = width;
        }

        public string Text
        {
            get { return text; }
            set { text = value; Changed(); }
        }

        public int Width
        {
            get { return width; }
            set { width = value; Changed(); }
        }

        public bool Visible
        {
            get { return visible; }
            set { visible = value; Changed(); }
        }

        /// <summary>The header image.</summary>
        public Image Image { get { return image; } }

        public string ToolTipText { get; set; }

        /// <summary>Kept only: the stand-in edits no cells.</summary>
        public bool Editable { get; set; }

        private void Changed()
        {
            if (owner != null)
                owner.Changed();
        }
    }

    /// <summary>Shows the cells' Text.</summary>
    public class TextColumn : Column
    {
        public TextColumn() { }
        public TextColumn(string text) : base(text) { }
    }

    /// <summary>Shows the cells' Data (their Text where Data is null).</summary>
    public class NumberColumn : Column
    {
        public NumberColumn() { }
    }

    /// <summary>Shows the cells' Image.</summary>
    public class ImageColumn : Column
    {
        public ImageColumn() { }
        public ImageColumn(string text, Image image, int width) : base(text, image, width) { }
    }

    /// <summary>Shows each cell that has Text as a button; a click raises Table.CellButtonClicked.</summary>
    public class ButtonColumn : Column
    {
        public ButtonColumn(string text) : base(text) { }
    }
}
