/*
 * Lists game tables in an XPTable grid, one row per table with a name/set cell, a lock icon cell,
 * four seat buttons (Nord, Est, Sud, Ovest) and an Osserva button, and turns button clicks into
 * per-seat events. Each row keeps the table's Guid in Row.Tag and a stored-game key in the first
 * cell's Tag; GetIndexOf finds rows by that Guid, and the update, seat, remove and query methods
 * all go through it. Public mutators check InvokeRequired and re-run themselves on the UI thread
 * through Invoke with a matching private delegate. A seat counts as free while its button cell is
 * enabled: SetTablePosition writes a name and disables it, UnsetTablePosition restores "Gioca" and
 * enables it again.
 */
using System;
using System.Resources;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Threading;

using XPTable.Models;
using XPTable.Editors;
using XPTable.Events;

namespace Ixlarix.LorraNor.ClientApplication.Controls
{
    public class TablesListView : System.Windows.Forms.UserControl
    {
        #region Fields
        private System.ComponentModel.IContainer components;

        private XPTable.Models.Table tblTables;
        private XPTable.Models.TableModel tblModelTables;
        private XPTable.Models.ColumnModel colModelTables;

        #endregion Fields

        #region Custom Members
        /// <summary>
        /// These values are the column indices built in InitTablesListView (0 table, 1 lock, 2
        /// Nord, 3 Est, 4 Sud, 5 Ovest, 6 Osserva), so they double as Cells indices for a row and
        /// as the e.Column values switched on in OnCellButtonClicked.
        /// </summary>
        public const int BUTTON_NORTH = 2;
        public const int BUTTON_EAST = 3;
        public const int BUTTON_SOUTH = 4;
        public const int BUTTON_WEST = 5;
        const int BUTTON_OBSERVE = 6;

        /// <summary>
        /// Each of these is raised only from OnCellButtonClicked, through the matching protected On
        /// method, when the button in that seat's column is clicked.
        /// </summary>
        public event TablesListEventHandler NorthClicked;
        public event TablesListEventHandler EastClicked;
        public event TablesListEventHandler SouthClicked;
        public event TablesListEventHandler WestClicked;
        public event TablesListEventHandler ObserveClicked;

        /// <summary>
        /// Static, so one lock object is shared by every TablesListView instance; only GetIndexOf
        /// takes it.
        /// </summary>
        private static object syncRoot = new object();
        #endregion

        #region Constructors
        /// <summary>
        /// Initializes a new instance of the <see cref="TablesListView"/> class.
        /// </summary>
        public TablesListView()
        {
            // InitializeComponent must run first because InitTablesListView adds columns to
            // colModelTables and hooks tblTables, both created there.
            InitializeComponent();

            InitTablesListView();
        }

        #endregion Constructors

        #region Dispose
        /// <summary>
        /// Cleans up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // Only on an explicit Dispose are the managed components released; the finalizer path
            // goes straight to the base class.
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }
        #endregion

        #region Designer
        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.tblTables = new XPTable.Models.Table();
            this.colModelTables = new XPTable.Models.ColumnModel();
            this.tblModelTables = new XPTable.Models.TableModel();
            ((System.ComponentModel.ISupportInitialize)(this.tblTables)).BeginInit();
            this.SuspendLayout();

            this.tblTables.AlternatingRowColor = System.Drawing.Color.FromArgb(((int)(((byte)(247)))), ((int)(((byte)(249)))), ((int)(((byte)(253)))));
            this.tblTables.ColumnModel = this.colModelTables;
            this.tblTables.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tblTables.FullRowSelect = true;
            this.tblTables.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable;
            this.tblTables.Location = new System.Drawing.Point(0, 0);
            this.tblTables.Name = "tblTables";
            this.tblTables.NoItemsText = "Per creare una partita fai clic su Azioni > Crea una partita";
            this.tblTables.Size = new System.Drawing.Size(375, 367);
            this.tblTables.TabIndex = 1;
            this.tblTables.TableModel = this.tblModelTables;
            this.tblModelTables.RowHeight = 30;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6, 13);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.tblTables);
            this.Name = "TablesListView";
            this.Size = new System.Drawing.Size(375, 367);
            ((System.ComponentModel.ISupportInitialize)(this.tblTables)).EndInit();
            this.ResumeLayout(false);
        }
        #endregion

        #endregion Designer

        #region Properties
        /// <summary>
        /// Returns the Guid stored in Row.Tag of the first selected row, or Guid.Empty when nothing
        /// is selected; rows added by AddStoredTable also give Guid.Empty, so callers cannot tell
        /// those apart from no selection by this value alone.
        /// </summary>
        public Guid SelectedTable
        {
            get
            {
                Guid selectedTable = Guid.Empty;
                if (this.tblModelTables.Selections.SelectedItems.Length > 0)
                {
                    Row row = this.tblModelTables.Selections.SelectedItems[0];
                    selectedTable = (Guid)row.Tag;
                }
                return selectedTable;
            }
        }

        /// <summary>
        /// Reads the int kept in the first cell's Tag of the first selected row, or -1 with no
        /// selection. Rows from AddTable store -1 there, so only stored-game rows give a real key.
        /// </summary>
        public int SelectedTableKey
        {
            get
            {
                int selectedTableKey = -1;
                if (this.tblModelTables.Selections.SelectedItems.Length > 0)
                {
                    Row row = this.tblModelTables.Selections.SelectedItems[0];
                    selectedTableKey = (int)row.Cells[0].Tag;
                }
                return selectedTableKey;
            }
        }

        #endregion Properties

        #region Member Methods
        public void AddTable(Guid tableId, string tableName, int numOfPlayers, int numOfSets, bool allowObservers, string passwordTavolo)
        {
            // Delegates to the full overload with a default of 120 seconds, so the caption always
            // gets the " - 120 sec" suffix on this path.
            AddTable(tableId, tableName, numOfPlayers, numOfSets, allowObservers, passwordTavolo, 120);
        }


        /// <summary>
        /// Builds a live-table row and inserts it at the top of the list; passwordTavolo must be
        /// non-null because it is trimmed before being tested.
        /// </summary>
        public void AddTable(Guid tableId, string tableName, int numOfPlayers, int numOfSets, bool allowObservers, string passwordTavolo, int timeMoreTenCards)
        {
            if (this.tblTables.InvokeRequired)
            {
                AddTableCallback del = new AddTableCallback(AddTable);
                // Invoke is synchronous: the calling thread waits until this same method has run
                // on the UI thread, where InvokeRequired is false and the else branch executes.
                this.Invoke(del, tableId, tableName, numOfPlayers, numOfSets, allowObservers, passwordTavolo, timeMoreTenCards);
            }
            else
            {
                Row newRow = new Row();
                newRow.Tag = tableId;
                newRow.Alignment = RowAlignment.MiddleLeft;

                // Negative numOfSets values and 21 pick named formats; anything else is shown as a
                // count, e.g. 3 gives "3 set" and -2 gives "Libera a 31".
                string setName = "";
                if (numOfSets == -1)
                {
                    setName = "Libera";
                }
                else if (numOfSets == -2)
                {
                    setName = "Libera a 31";
                }
                else if (numOfSets == -3)
                {
                    setName = "Libera a 41";
                }
                else if (numOfSets == 21)
                {
                    setName = "Libera a 21";
                }
                else
                {
                    setName = String.Format("{0} set", numOfSets);
                }

                string tableNameAndSetName = String.Format("{0} \r\n{1}", tableName, setName);
                // With a positive time the caption becomes, for example, "Tavolo1 \r\nLibera - 120
                // sec"; zero or negative leaves just the name and set lines.
                if (timeMoreTenCards > 0)
                    tableNameAndSetName = String.Format("{0} \r\n{1} - {2} sec", tableName, setName, timeMoreTenCards);

                Cell cellTable = new Cell(tableNameAndSetName);
                // -1 marks a live table in the first cell's Tag; SelectedTableKey and
                // OnCellButtonClicked read this slot as an int, so it must stay set.
                cellTable.Tag = -1;
                newRow.Cells.Add(cellTable);


                Cell cellLockStatus = new Cell();
                cellLockStatus.Text = " ";

                // A password of "|****|" or blank (after trimming) means no lock icon; otherwise a
                // value containing both "|**socio" and "**|" gets the partner lock, and any other
                // value gets the plain lock.
                if (passwordTavolo.Trim() != "|****|" && passwordTavolo.Trim() != "")
                {
                    if (passwordTavolo.Contains("|**socio") && passwordTavolo.Contains("**|"))
                    {
                        cellLockStatus.Image = Properties.Resources.Lock_User;
                        cellLockStatus.ToolTipText = "Per giocare come socio con chi ha aperto il tavolo è richiesta una password";
                    }
                    else
                    {
                        cellLockStatus.Image = Properties.Resources.Lock;
                        cellLockStatus.ToolTipText = "Per giocare a questo tavolo è richiesta una password";
                    }
                }

                newRow.Cells.Add(cellLockStatus);


                Cell cellNorth = new Cell();
                Cell cellEast = new Cell();
                Cell cellSouth = new Cell();
                Cell cellWest = new Cell();

                // Two-player tables open only Nord and Est; for a numOfPlayers other than 2 or 4
                // no seat text or Enabled value is set here.
                if (numOfPlayers == 2)
                {
                    cellNorth.Text = "Gioca";
                    cellNorth.Enabled = true;
                    cellEast.Text = "Gioca";
                    cellEast.Enabled = true;
                    cellSouth.Enabled = false;
                    cellWest.Enabled = false;
                }
                else if (numOfPlayers == 4)
                {
                    cellNorth.Text = "Gioca";
                    cellNorth.Enabled = true;
                    cellEast.Text = "Gioca";
                    cellEast.Enabled = true;
                    cellSouth.Text = "Gioca";
                    cellSouth.Enabled = true;
                    cellWest.Text = "Gioca";
                    cellWest.Enabled = true;
                }

                newRow.Cells.Add(cellNorth);
                newRow.Cells.Add(cellEast);
                newRow.Cells.Add(cellSouth);
                newRow.Cells.Add(cellWest);

                Cell cellObserve = new Cell("Osserva");
                // The Osserva button is clickable only when the table allows observers, which
                // IsObserverAllowed later reads back.
                cellObserve.Enabled = allowObservers;
                newRow.Cells.Add(cellObserve);

                // Inserting at index 0 puts the newest live table first, while AddStoredTable
                // appends at the end, so stored games stay below live ones.
                tblModelTables.Rows.Insert(0, newRow);
            }
        }


        public void AddStoredTable(int tableKey, string tableName, int numOfPlayers, int numOfSets, DateTime date, string[] playerNames, int playerPosition)
        {
            if (this.tblTables.InvokeRequired)
            {
                AddStoredTableCallback del = new AddStoredTableCallback(AddStoredTable);
                this.Invoke(del, tableKey, tableName, numOfPlayers, numOfSets, date, playerNames, playerPosition);
            }
            else
            {
                Row newRow = new Row();
                // Stored games have no live Guid, so the key that identifies them goes into
                // cellTable.Tag instead.
                newRow.Tag = Guid.Empty;
                newRow.Alignment = RowAlignment.MiddleLeft;
                // Here 2005 is the marker for the "libera" label; any other value is shown as a
                // set count.
                string setName = numOfSets == 2005 ? "libera" : String.Format("{0} set", numOfSets);
                string tableNameAndSetName = String.Format("{0} ({1})\n(salvata il {2})", tableName, setName, date);
                Cell cellTable = new Cell(tableNameAndSetName);
                cellTable.Tag = tableKey;
                newRow.Cells.Add(cellTable);
                newRow.Cells.Add(new Cell(" "));

                Cell cellNorth = new Cell();
                Cell cellEast = new Cell();
                Cell cellSouth = new Cell();
                Cell cellWest = new Cell();

                // Seats are filled from playerNames by position (0 Nord, 1 Est, 2 Sud, 3 Ovest)
                // and all disabled before the caller's own seat is enabled below, so the array
                // needs at least numOfPlayers entries.
                if (numOfPlayers == 2)
                {
                    cellNorth.Text = playerNames[0];
                    cellNorth.Enabled = false;
                    cellEast.Text = playerNames[1];
                    cellEast.Enabled = false;
                    cellSouth.Enabled = false;
                    cellWest.Enabled = false;
                }
                else if (numOfPlayers == 4)
                {
                    cellNorth.Text = playerNames[0];
                    cellNorth.Enabled = false;
                    cellEast.Text = playerNames[1];
                    cellEast.Enabled = false;
                    cellSouth.Text = playerNames[2];
                    cellSouth.Enabled = false;
                    cellWest.Text = playerNames[3];
                    cellWest.Enabled = false;
                }

                newRow.Cells.Add(cellNorth);
                newRow.Cells.Add(cellEast);
                newRow.Cells.Add(cellSouth);
                newRow.Cells.Add(cellWest);

                // Only the caller's own seat becomes clickable: playerPosition is its BUTTON_ index.
                newRow.Cells[playerPosition].Enabled = true;

                Cell cellObserve = new Cell("Osserva");
                cellObserve.Enabled = false;
                newRow.Cells.Add(cellObserve);

                tblModelTables.Rows.Add(newRow);
            }
        }

        /// <summary>
        /// Enables seats by player count: 2 opens Nord and Est, 3 adds Sud, 4 adds Ovest. This only
        /// sets Enabled and does not touch names already written by SetTablePosition; an unknown
        /// tableId does nothing.
        /// </summary>
        public void UpdateTable(Guid tableId, int numOfPlayers)
        {
            if (this.tblTables.InvokeRequired)
            {
                UpdateTableCallback del = new UpdateTableCallback(UpdateTable);
                this.Invoke(del, tableId, numOfPlayers);
            }
            else
            {
                int rowIndex = GetIndexOf(tableId);
                if (rowIndex != -1)
                {
                    Row row = tblModelTables.Rows[rowIndex];
                    Cell cell = null;

                    cell = row.Cells[2];     //Nord
                    cell.Enabled = numOfPlayers >= 2;
                    cell = row.Cells[3];     //Est
                    cell.Enabled = numOfPlayers >= 2;
                    cell = row.Cells[4];     //Sud
                    cell.Enabled = numOfPlayers >= 3;
                    cell = row.Cells[5];     //Ovest
                    cell.Enabled = numOfPlayers >= 4;
                }
            }
        }

        /// <summary>
        /// position is a column index, normally one of the BUTTON_ constants; disabling the cell is
        /// what makes IsPositionAvailable report the seat as taken.
        /// </summary>
        public void SetTablePosition(Guid tableId, int position, string username)
        {
            if (this.tblTables.InvokeRequired)
            {
                SetTablePositionCallback del = new SetTablePositionCallback(SetTablePosition);
                this.Invoke(del, tableId, position, username);
            }
            else
            {
                int rowIndex = GetIndexOf(tableId);
                if (rowIndex != -1)
                {
                    Row row = tblModelTables.Rows[rowIndex];
                    Cell cell = null;
                    cell = row.Cells[position];
                    cell.Text = username;
                    cell.Enabled = false;
                }
            }
        }

        /// <summary>
        /// The seat is reset only if it still shows exactly this username (case-sensitive), so a
        /// stale leave message for a seat someone else now holds leaves it alone.
        /// </summary>
        public void UnsetTablePosition(Guid tableId, int position, string username)
        {
            if (this.tblTables.InvokeRequired)
            {
                UnsetTablePositionCallback del = new UnsetTablePositionCallback(UnsetTablePosition);
                this.Invoke(del, tableId, position, username);
            }
            else
            {
                int rowIndex = GetIndexOf(tableId);
                if (rowIndex != -1)
                {
                    Row row = tblModelTables.Rows[rowIndex];
                    Cell cell = null;
                    cell = row.Cells[position];
                    if (cell.Text == username)
                    {
                        cell.Text = "Gioca";
                        cell.Enabled = true;
                    }
                }
            }
        }

        /// <summary>
        /// Unknown ids are ignored because GetIndexOf returns -1 for them.
        /// </summary>
        public void RemoveTable(Guid tableId)
        {
            if (this.tblTables.InvokeRequired)
            {
                RemoveTableCallback del = new RemoveTableCallback(RemoveTable);
                this.Invoke(del, tableId);
            }
            else
            {
                int rowIndex = GetIndexOf(tableId);
                if (rowIndex != -1)
                {
                    tblModelTables.Rows.RemoveAt(rowIndex);
                }
            }
        }

        public void Clear()
        {
            // Checked before InvokeRequired so no Invoke is attempted on a control that is being
            // or has been disposed; in that case the call silently does nothing.
            if ((!this.Disposing) && (!this.IsDisposed))
            {
                if (this.tblTables.InvokeRequired)
                {
                    ClearTablesCallback d = new ClearTablesCallback(Clear);

                    this.Invoke(d);
                }
                else
                {
                    this.tblModelTables.Rows.Clear();
                }
            }
        }

        /// <summary>
        /// Compares names case-insensitively against the four seat cells of each row, in row order,
        /// and returns the Row.Tag Guid of the first match or Guid.Empty if no seat holds the name.
        /// It reads the rows directly without marshalling to the UI thread.
        /// </summary>
        public Guid FindUserInTables(string username)
        {
            Guid tableId = Guid.Empty;
            Cell cell = null;
            string currentUsername = username.ToLower();
            string tableUsername = string.Empty;

            foreach (Row row in this.tblModelTables.Rows)
            {
                cell = row.Cells[2];    //Nord
                if (cell.Text != null)
                {
                    tableUsername = cell.Text.ToLower();
                    if (currentUsername == tableUsername)
                    {
                        tableId = (Guid)row.Tag;
                        // break leaves only the foreach over rows, which is the intended exit
                        // since the first match is the result.
                        break;
                    }
                }

                cell = row.Cells[3];    //Est
                if (cell.Text != null)
                {
                    tableUsername = cell.Text.ToLower();
                    if (currentUsername == tableUsername)
                    {
                        tableId = (Guid)row.Tag;
                        break;
                    }
                }

                cell = row.Cells[4];    //Sud
                if (cell.Text != null)
                {
                    tableUsername = cell.Text.ToLower();
                    if (currentUsername == tableUsername)
                    {
                        tableId = (Guid)row.Tag;
                        break;
                    }
                }

                cell = row.Cells[5];    //Ovest
                if (cell.Text != null)
                {
                    tableUsername = cell.Text.ToLower();
                    if (currentUsername == tableUsername)
                    {
                        tableId = (Guid)row.Tag;
                        break;
                    }
                }
            }

            return tableId;
        }

        /// <summary>
        /// True only when the table exists and the cell at that column index is enabled; an unknown
        /// tableId gives false.
        /// </summary>
        public bool IsPositionAvailable(Guid tableId, int position)
        {
            bool disponibile = false;

            int rowIndex = GetIndexOf(tableId);
            if (rowIndex != -1)
            {
                Row row = tblModelTables.Rows[rowIndex];
                Cell cell = null;

                cell = row.Cells[position];
                disponibile = cell.Enabled;
            }

            return disponibile;
        }

        /// <summary>
        /// Reads the Enabled state of the Osserva cell set in AddTable; unknown tables report
        /// false.
        /// </summary>
        public bool IsObserverAllowed(Guid tableId)
        {
            bool allowed = false;

            int rowIndex = GetIndexOf(tableId);
            if (rowIndex != -1)
            {
                Row row = tblModelTables.Rows[rowIndex];
                Cell cell = null;
                cell = row.Cells[6];
                allowed = cell.Enabled;
            }

            return allowed;
        }

        #endregion Member Methods

        #region Event Handlers
        /// <summary>
        /// Raises the
        /// <see cref="NorthClicked"/>
        /// event.
        /// </summary>
        protected virtual void OnNorthClicked(TablesListEventArgs e)
        {
            // The null check skips raising when no handler is subscribed.
            if (NorthClicked != null)
            {
                NorthClicked(this, e);
            }
        }

        /// <summary>
        /// Raises the
        /// <see cref="EastClicked"/>
        /// event.
        /// </summary>
        protected virtual void OnEastClicked(TablesListEventArgs e)
        {
            if (EastClicked != null)
            {
                EastClicked(this, e);
            }
        }

        /// <summary>
        /// Raises the
        /// <see cref="SouthClicked"/>
        /// event.
        /// </summary>
        protected virtual void OnSouthClicked(TablesListEventArgs e)
        {
            if (SouthClicked != null)
            {
                SouthClicked(this, e);
            }
        }

        /// <summary>
        /// Raises the
        /// <see cref="WestClicked"/>
        /// event.
        /// </summary>
        protected virtual void OnWestClicked(TablesListEventArgs e)
        {
            if (WestClicked != null)
            {
                WestClicked(this, e);
            }
        }

        /// <summary>
        /// Raises the
        /// <see cref="ObserveClicked"/>
        /// event.
        /// </summary>
        protected virtual void OnObserveClicked(TablesListEventArgs e)
        {
            if (ObserveClicked != null)
            {
                ObserveClicked(this, e);
            }
        }
        #endregion

        #region Private Methods
        //Init
        private void InitTablesListView()
        {
            // Repeats the model assignments from InitializeComponent and subscribes the single
            // click handler that routes every button column.
            this.tblTables.TableModel = this.tblModelTables;
            this.tblTables.ColumnModel = this.colModelTables;
            this.tblTables.CellButtonClicked += new CellButtonEventHandler(this.OnCellButtonClicked);

            TextColumn colTables = new TextColumn("Tavolo #");
            colTables.Editable = false;
            colTables.Width = 160;
            this.colModelTables.Columns.Add(colTables);

            // The order of these seven columns fixes every cell index used in this class and the
            // BUTTON_ constants, so inserting or reordering a column shifts them all.
            ImageColumn colLockStatus = new ImageColumn("", Properties.Resources.Lock, 18);
            this.colModelTables.Columns.Add(colLockStatus);
            this.colModelTables.Columns.Add(new ButtonColumn("Nord"));
            this.colModelTables.Columns.Add(new ButtonColumn("Est"));
            this.colModelTables.Columns.Add(new ButtonColumn("Sud"));
            this.colModelTables.Columns.Add(new ButtonColumn("Ovest"));
            this.colModelTables.Columns.Add(new ButtonColumn("Osserva"));
        }

        //Event Handlers
        private void OnCellButtonClicked(object sender, CellButtonEventArgs e)
        {
            // Both casts rely on the add methods always setting Row.Tag to a Guid and the first
            // cell's Tag to an int. The table name passed on is the full caption text, including
            // the set line.
            Guid tableId = (Guid)e.Cell.Row.Tag;
            string tableName = e.Cell.Row.Cells[0].Text;
            int tableKey = (int)e.Cell.Row.Cells[0].Tag;
            TablesListEventArgs args = new TablesListEventArgs(tableId, tableName, tableKey);

            // Columns 0 and 1 carry no button, so clicks there reach the default branch and raise
            // nothing.
            switch (e.Column)
            {
                case BUTTON_NORTH:
                    OnNorthClicked(args);
                    break;
                case BUTTON_EAST:
                    OnEastClicked(args);
                    break;
                case BUTTON_SOUTH:
                    OnSouthClicked(args);
                    break;
                case BUTTON_WEST:
                    OnWestClicked(args);
                    break;
                case BUTTON_OBSERVE:
                    OnObserveClicked(args);
                    break;
                default:
                    break;
            }
        }
        #endregion

        #region Lookup Methods
        /// <summary>
        /// Linear scan from the top comparing Row.Tag to tableId; returns the first matching index
        /// or -1. Several stored rows all carry Guid.Empty, so looking up Guid.Empty returns the
        /// first of them.
        /// </summary>
        public int GetIndexOf(Guid tableId)
        {
            int index = -1;

            lock (syncRoot)
            {
                for (int i = 0; i < this.tblModelTables.Rows.Count; i++)
                {
                    Row row = this.tblModelTables.Rows[i];
                    Guid rowTableId = (Guid)row.Tag;
                    if (rowTableId == tableId)
                    {
                        index = i;
                        break;
                    }
                }
            }

            return index;
        }
        #endregion Lookup Methods

        #region Delegates
        /// <summary>
        /// Each delegate's signature matches its public method exactly, so Invoke can pass the same
        /// argument list back into that method on the UI thread.
        /// </summary>
        private delegate void ClearTablesCallback();

        private delegate void AddTableCallback(
            Guid tableId,
            string tableName,
            int numOfPlayers,
            int numOfSets,
            bool allowObservers,
            string passwordTavolo,
            int timeMoreTenCards);

        private delegate void AddStoredTableCallback(
            int tableKey,
            string tableName,
            int numOfPlayers,
            int numOfSets,
            DateTime date,
            string[] playerNames,
            int playerPosition);

        private delegate void UpdateTableCallback(Guid tableId, int numOfPlayers);

        private delegate void SetTablePositionCallback(Guid tableId, int position, string username);

        private delegate void UnsetTablePositionCallback(Guid tableId, int position, string username);

        private delegate void RemoveTableCallback(Guid tableId);
        #endregion Delegates
    }
}
