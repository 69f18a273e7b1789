// Stands in for the XPTable library (XPTable.Models): the rows of a table and their selection.
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;

namespace XPTable.Models
{
    public class TableModel : Component
    {
        private RowCollection rows;
        private Selection selections;
        private int rowHeight = 16;
        internal Table table;

        public TableModel()
        {
            rows = new RowCollection(this);
            selections = new Selection(this);
        }

        public RowCollection Rows { get { return rows; } }

        public Selection Selections { get { return selections; } }

        public int RowHeight
        {
            get { return rowHeight; }
            set { rowHeight = value; Changed(); }
        }

        internal void Changed()
        {
            if (table != null)
                table.ModelChanged();
        }
    }

    public class RowCollection : IEnumerable<Row>
    {
        private List<Row> items = new List<Row>();
        private TableModel owner;

        internal RowCollection(TableModel owner)
        {
            this.owner = owner;
        }

        public Row this[int index] { get { return items[index]; } }

        public int Count { get { return items.Count; } }

        public int Add(Row row)
        {
            Insert(items.Count, row);
            return items.Count - 1;
        }

        public void Insert(int index, Row row)
        {
            row.owner = owner;
            items.Insert(index, row);
            owner.Changed();
        }

        public void RemoveAt(int index)
        {
            Row row = items[index];
            items.RemoveAt(index);
            row.owner = null;
            owner.Selections.Remove(row);
            owner.Changed();
        }

        public void Clear()
        {
            foreach (Row row in items)
                row.owner = null;
            items.Clear();
            owner.Selections.Clear();
            owner.Changed();
        }

        internal void Sort(IComparer<Row> comparer)
        {
            // A stable sort, so rows that compare equal keep their order.
            Row[] array = items.ToArray();
            int[] order = new int[array.Length];
            for (int i = 0; i < order.Length; i++)
                order[i] = i;
            System.Array.Sort(order, (a, b) =>
            {
                int c = comparer.Compare(array[a], array[b]);
                return c != 0 ? c : a.CompareTo(b);
            });
            items.Clear();
            foreach (int i in order)
                items.Add(array[i]);
            owner.Changed();
        }

        public IEnumerator<Row> GetEnumerator() { return items.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return items.GetEnumerator(); }
    }

    /// <summary>The selected rows (one at a time: a click selects the whole row).</summary>
    public class Selection
    {
        private List<Row> selected = new List<Row>();
        private TableModel owner;

        internal Selection(TableModel owner)
        {
            this.owner = owner;
        }

        /// <summary>The selected rows, in the order of the model's rows.</summary>
        public Row[] SelectedItems
        {
            get
            {
                List<Row> result = new List<Row>();
                foreach (Row row in owner.Rows)
                    if (selected.Contains(row))
                        result.Add(row);
                return result.ToArray();
            }
        }

        public int[] SelectedIndicies
        {
            get
            {
                List<int> result = new List<int>();
                for (int i = 0; i < owner.Rows.Count; i++)
                    if (selected.Contains(owner.Rows[i]))
                        result.Add(i);
                return result.ToArray();
            }
        }

        internal void SelectRow(Row row)
        {
            selected.Clear();
            selected.Add(row);
            owner.Changed();
        }

        internal void Remove(Row row)
        {
            selected.Remove(row);
        }

        internal void Clear()
        {
            selected.Clear();
        }
    }
}
