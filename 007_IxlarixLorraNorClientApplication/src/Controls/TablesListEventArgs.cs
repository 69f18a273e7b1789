namespace Ixlarix.LorraNor.ClientApplication.Controls
{
    using System;

    /// <summary>
    /// The table a seat or Observe button was clicked on: its id (Guid.Empty for a stored table),
    /// the text of its name cell and its key (-1 for a live table).
    /// </summary>
    public class TablesListEventArgs : EventArgs
    {
        private Guid tableId;
        private string tableName;
        private int tableKey;

        public Guid TableId
        {
            get
            {
                return tableId;
            }
        }

        public string TableName
        {
            get
            {
                return tableName;
            }
        }

        public int TableKey
        {
            get
            {
                return tableKey;
            }
        }

        public TablesListEventArgs(Guid tableId, string tableName, int tableKey)
        {
            this.tableId = tableId;
            this.tableName = tableName;
            this.tableKey = tableKey;
        }
    }
}
