// Stands in for the XPTable library (XPTable.Events): the event data of the table's events.
using System;
using System.Windows.Forms;
using XPTable.Models;

namespace XPTable.Events
{
    public delegate void CellButtonEventHandler(object sender, CellButtonEventArgs e);
    public delegate void CellMouseEventHandler(object sender, CellMouseEventArgs e);
    public delegate void SelectionEventHandler(object sender, SelectionEventArgs e);

    /// <summary>A button cell was clicked.</summary>
    public class CellButtonEventArgs : EventArgs
    {
        private Cell cell;
        private int column;

        public CellButtonEventArgs(Cell cell, int column)
        {
            this.cell = cell;
            this.column = column;
        }

        public Cell Cell { get { return cell; } }
        public int Column { get { return column; } }
    }

    /// <summary>A mouse event over a cell (cell is null where the row has no cell there).</summary>
    public class CellMouseEventArgs : MouseEventArgs
    {
        private Cell cell;
        private int row;
        private int column;

        public CellMouseEventArgs(Cell cell, int row, int column, MouseEventArgs e)
            : base(e.Button, e.Clicks, e.X, e.Y, e.Delta)
        {
            this.cell = cell;
            this.row = row;
            this.column = column;
        }

        public Cell Cell { get { return cell; } }
        public int Row { get { return row; } }
        public int Column { get { return column; } }
    }

    /// <summary>The selected rows changed; the indexes are those of the table model's rows.</summary>
    public class SelectionEventArgs : EventArgs
    {
        private int[] newSelectedIndicies;

        public SelectionEventArgs(int[] newSelectedIndicies)
        {
            this.newSelectedIndicies = newSelectedIndicies;
        }

        public int[] NewSelectedIndicies { get { return newSelectedIndicies; } }
    }
}
