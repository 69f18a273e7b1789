/*
 * Shows the list of chat rooms as a four-column XPTable: image, name, player count and match
 * count. Each row is tagged with the room's Guid, and a double-click or the context-menu item
 * turns into leaving and joining events. Callers on any thread add, update, remove, mark or clear
 * rooms through public methods. Each of these first moves itself onto the UI thread with Invoke,
 * then finds the row with a linear Guid scan in GetIndexOf. The current room is held in
 * selectedChannelKey and selectedChannelName, which OnJoinChannel and SetCurrentChannel both
 * overwrite, so the next join knows which room to report as left.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using XPTable.Models;

namespace Ixlarix.LorraNor.ClientApplication.Controls
{
    public class ChannelsListView:UserControl
    {
        #region constants

        /// <summary>
        /// Cell indexes within a row: they must match both the order in which AddChannel adds cells
        /// and the column model's order, with index 0 being the image cell.
        /// </summary>
        private static int CELL_NAME = 1;
        private static int CELL_PLAYERS = 2;
        private static int CELL_MATCHES = 3;

        #endregion

        #region inner components

        private IContainer components;
        private ContextMenuStrip ctxMenuChannels;
        private ToolStripMenuItem joinChannelToolStripMenuItem;
        private TableModel tblModelChannels;
        private ColumnModel colModelChannels;
        private XPTable.Models.Table tblChannels;
        private TextColumn colChannelName;
        private NumberColumn colChannelUsers;
        private NumberColumn colChannelMatches;
        private ImageColumn colChannelImage;

        #endregion

        #region members

        /// <summary>
        /// Current room: Guid.Empty and an empty name mean there is none, and OnJoinChannel uses
        /// the empty name to skip the leaving event.
        /// </summary>
        private Guid selectedChannelKey;
        private string selectedChannelName;

        #endregion

        #region delegates

        /// <summary>
        /// Each delegate matches a public method's signature, so that method can pass itself to
        /// Invoke when it is called off the UI thread.
        /// </summary>
        private delegate void AddChannelCallback(Guid roomId, string roomName, int numPlayers, int numGames, Image roomImage);
        private delegate void ClearChannelsCallback();
        private delegate void RemoveChannelCallback(Guid roomId);
        private delegate void SetCurrentChannelCallback(Guid roomId);
        private delegate void UpdateChannelCallback(Guid roomId, int numPlayers, int numGames);

        #endregion

        #region events

        public event ChannelsListEventHandler UserJoiningChannel;
        public event ChannelsListEventHandler UserLeavingChannel;

        #endregion

        #region properties

        public Guid SelectedChannelKey { get { return selectedChannelKey; } }
        public string SelectedChannelName { get { return selectedChannelName; } }

        #endregion

        #region constructors

        public ChannelsListView()
        {
            // needed by design environment
            InitializeComponent();

            selectedChannelKey = Guid.Empty;
            selectedChannelName = string.Empty;

            // Double-clicking a row joins that room just as the context-menu item does, since both
            // end in OnJoinChannel.
            this.tblChannels.DoubleClick += delegate(System.Object sender, System.EventArgs e) { OnJoinChannel(); } ;
        }

        #endregion

        #region protected

        /// <summary>
        /// The components container owns the context menu, so disposing it releases the menu along
        /// with the control.
        /// </summary>
        protected  override void Dispose(bool disposing)
        {
            if (disposing && components != null)
                components.Dispose();

            base.Dispose(disposing);
        }

        protected virtual void OnUserJoiningChannel(ChannelsListEventArgs e)
        {
            if (UserJoiningChannel != null)
                UserJoiningChannel(this, e);
        }
        protected virtual void OnUserLeavingChannel(ChannelsListEventArgs e)
        {
            if (UserLeavingChannel != null)
                UserLeavingChannel(this, e);
        }

        /// <summary>
        /// Gives the name column whatever width is left after the fixed columns, less 10 pixels.
        /// With the designer sizes (table 301, image 20, players 60, matches 60) that is 301 - 140
        /// - 10 = 161. A result of zero or less leaves the width unchanged, and base.OnLayout still
        /// runs if the calculation throws.
        /// </summary>
        protected override void OnLayout(LayoutEventArgs e)
        {
            try
            {
                int width = tblChannels.Width - (colChannelImage.Width + colChannelMatches.Width + colChannelUsers.Width) - 10;
                if (width > 0)
                    colChannelName.Width = width;
            }
            finally
            {
                base.OnLayout(e);
            }
        }

        /// <summary>
        /// Uses the same calculation as OnLayout but takes off a further 10, so at width 301 the
        /// name column becomes 151 after a resize.
        /// </summary>
        protected override void OnResize(EventArgs e)
        {
            try
            {
                int width = tblChannels.Width - (colChannelImage.Width + colChannelMatches.Width + colChannelUsers.Width) - 10;
                if (width > 0)
                    colChannelName.Width = width - 10;
            }
            finally
            {
                base.OnResize(e);
            }
        }

        #endregion

        #region private

        #region UI events

        private void OnJoinChannel(object sender, EventArgs e)
        {
            OnJoinChannel();
        }

        /// <summary>
        /// Acts only when a row is selected; the room's Guid comes from the row Tag set in
        /// AddChannel.
        /// </summary>
        private void OnJoinChannel()
        {
            if (tblModelChannels.Selections.SelectedItems.Length > 0)
            {
                string roomName = tblChannels.SelectedItems[0].Cells[CELL_NAME].Text;
                Guid roomId = (Guid)tblChannels.SelectedItems[0].Tag;

                // Whether a room is being left is decided by name, not by Guid. Choosing the
                // current room again raises only the joining event, and with no current room
                // nothing is reported as left.
                if (roomName != this.selectedChannelName && this.selectedChannelName != string.Empty)
                {
                    ChannelsListEventArgs args2 = new ChannelsListEventArgs(SelectedChannelKey, SelectedChannelName);
                    OnUserLeavingChannel(args2);
                }

                // Subscribers are notified before the selection fields change, so during
                // UserJoiningChannel, SelectedChannelKey and SelectedChannelName still give the
                // previous room.
                ChannelsListEventArgs e = new ChannelsListEventArgs(roomId, roomName);
                OnUserJoiningChannel(e);
                selectedChannelName = roomName;
                selectedChannelKey = roomId;
            }
        }

        #endregion

        #region private methods

        /// <summary>
        /// Searches the rows one by one, comparing Tag Guids, and returns the matching row index or
        /// -1. The lock is on a static object, so every instance of this control shares it.
        /// </summary>
        private int GetIndexOf(Guid roomId)
        {
            int index = -1;

            lock (syncRoot)
            {
                for (int i = 0; i < tblModelChannels.Rows.Count; i++)
                {
                    Row row = tblModelChannels.Rows[i];
                    Guid chanKey = (Guid)row.Tag;

                    if (chanKey == roomId)
                    {
                        index = i;
                        break;
                    }
                }
            }
            return index;
        }

        #endregion

        #endregion

        #region public methods

        public void AddChannel(Guid roomId, string roomName)
        {
            AddChannel(roomId, roomName, 0, 0);
        }
        public void AddChannel(Guid roomId, string roomName, int numPlayers, int numGames)
        {
            AddChannel(roomId, roomName, numPlayers, numGames, null);
        }
        /// <summary>
        /// Off the UI thread, the call is re-sent through Invoke, which blocks until the UI thread
        /// has run it. A room whose Guid is already listed is ignored. Otherwise a row is built
        /// with its cells in CELL_ order, and the table is re-sorted by name in ascending order.
        /// </summary>
        public void AddChannel(Guid roomId, string roomName, int numPlayers, int numGames, Image roomImage)
        {
            if (this.tblChannels.InvokeRequired)
            {
                AddChannelCallback d = new AddChannelCallback(AddChannel);
                this.Invoke(d, new object[] { roomId, roomName, numPlayers, numGames, roomImage });
            }
            else
            {
                int index = GetIndexOf(roomId);
                if (index == -1)
                {
                    Row row = new Row();
                    row.Tag = roomId;
                    row.Alignment = RowAlignment.Center;

                    // The image cell is added even when there is no image, so the later cells keep
                    // their indexes.
                    Cell cell = new Cell();
                    if (roomImage != null)
                    {
                        cell.Image = roomImage;
                        cell.ImageSizeMode = ImageSizeMode.Normal;
                        cell.ToolTipText = roomName;
                    }
                    row.Cells.Add(cell);

                    row.Cells.Add(new Cell(roomName));
                    row.Cells.Add(new Cell(numPlayers));
                    row.Cells.Add(new Cell(numGames));

                    row.Cells[CELL_NAME].ToolTipText = "Fare doppio clic per accedere alla stanza";

                    tblModelChannels.Rows.Add(row);
                    tblChannels.Sort(CELL_NAME, SortOrder.Ascending);
                }
            }
        }

        /// <summary>
        /// Overwrites the player and match counts in place; a Guid that is not listed is ignored.
        /// </summary>
        public void UpdateChannel(Guid roomId, int numPlayers, int numGames)
        {
            if (this.tblChannels.InvokeRequired)
            {
                UpdateChannelCallback d = new UpdateChannelCallback(UpdateChannel);
                this.Invoke(d, new object[] { roomId, numPlayers, numGames});
            }
            else
            {
                int index = GetIndexOf(roomId);
                if (index != -1)
                {
                    tblModelChannels.Rows[index].Cells[CELL_PLAYERS].Data = numPlayers;
                    tblModelChannels.Rows[index].Cells[CELL_MATCHES].Data = numGames;
                }
            }
        }

        public void RemoveChannel(Guid roomId)
        {
            if (this.tblChannels.InvokeRequired)
            {
                RemoveChannelCallback d = new RemoveChannelCallback(RemoveChannel);
                this.Invoke(d, new object[] { roomId });
            }
            else
            {
                int index = GetIndexOf(roomId);
                if (index != -1)
                    tblModelChannels.Rows.RemoveAt(index);
            }
        }

        /// <summary>
        /// Marks a room as current by making its row bold and every other row regular, then stores
        /// its name and Guid without raising any event. A Guid that is not listed changes nothing.
        /// </summary>
        public void SetCurrentChannel(Guid roomId)
        {
            if (this.tblChannels.InvokeRequired)
            {
                SetCurrentChannelCallback d = new SetCurrentChannelCallback(SetCurrentChannel);
                this.Invoke(d, new object[] { roomId });
            }
            else
            {
                int index = GetIndexOf(roomId);
                if (index != -1)
                {
                    foreach (Row row in tblModelChannels.Rows)
                        row.Font = new Font("Tahoma", 8F, FontStyle.Regular);

                    tblModelChannels.Rows[index].Font = new Font("Tahoma", 8F, FontStyle.Bold);

                    selectedChannelName = tblModelChannels.Rows[index].Cells[CELL_NAME].Text;
                    selectedChannelKey = roomId;
                }
            }
        }

        /// <summary>
        /// Removes every row but keeps the stored current room.
        /// </summary>
        public void Clear()
        {
            if (this.tblChannels.InvokeRequired)
            {
                ClearChannelsCallback d = new ClearChannelsCallback(Clear);
                this.Invoke(d);
            }
            else
                tblModelChannels.Rows.Clear();
        }

        /// <summary>
        /// Applies the OnResize width calculation on demand.
        /// </summary>
        public void ResizeList()
        {
            int width = tblChannels.Width - (colChannelImage.Width + colChannelMatches.Width + colChannelUsers.Width) - 10;
            if (width > 0)
                colChannelName.Width = width - 10;
        }
        #endregion

        private static object syncRoot = new object();
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.ctxMenuChannels = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.joinChannelToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.tblModelChannels = new XPTable.Models.TableModel();
            this.colModelChannels = new XPTable.Models.ColumnModel();
            this.colChannelImage = new XPTable.Models.ImageColumn();
            this.colChannelName = new XPTable.Models.TextColumn();
            this.colChannelUsers = new XPTable.Models.NumberColumn();
            this.colChannelMatches = new XPTable.Models.NumberColumn();
            this.tblChannels = new XPTable.Models.Table();
            this.ctxMenuChannels.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.tblChannels)).BeginInit();
            this.SuspendLayout();
            // 
            // ctxMenuChannels
            // 
            this.ctxMenuChannels.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.joinChannelToolStripMenuItem});
            this.ctxMenuChannels.Name = "ctxMenuChannels";
            this.ctxMenuChannels.Size = new System.Drawing.Size(171, 26);
            // 
            // joinChannelToolStripMenuItem
            // 
            this.joinChannelToolStripMenuItem.Name = "joinChannelToolStripMenuItem";
            this.joinChannelToolStripMenuItem.Size = new System.Drawing.Size(170, 22);
            this.joinChannelToolStripMenuItem.Text = "Accedi alla stanza";
            this.joinChannelToolStripMenuItem.Click += new System.EventHandler(this.OnJoinChannel);
            // 
            // tblModelChannels
            // 
            this.tblModelChannels.RowHeight = 20;
            // 
            // colModelChannels
            // 
            this.colModelChannels.Columns.AddRange(new XPTable.Models.Column[] {
            this.colChannelImage,
            this.colChannelName,
            this.colChannelUsers,
            this.colChannelMatches});
            // 
            // colChannelImage
            // 
            this.colChannelImage.Width = 20;
            // 
            // colChannelName
            // 
            this.colChannelName.Editable = false;
            this.colChannelName.Text = "Stanza";
            // 
            // colChannelUsers
            // 
            this.colChannelUsers.Editable = false;
            this.colChannelUsers.Text = "Giocatori";
            this.colChannelUsers.Width = 60;
            // 
            // colChannelMatches
            // 
            this.colChannelMatches.Editable = false;
            this.colChannelMatches.Text = "Partite";
            this.colChannelMatches.Width = 60;
            // 
            // tblChannels
            // 
            this.tblChannels.AlternatingRowColor = System.Drawing.Color.FromArgb(((int)(((byte)(247)))), ((int)(((byte)(249)))), ((int)(((byte)(253)))));
            this.tblChannels.ColumnModel = this.colModelChannels;
            this.tblChannels.ContextMenuStrip = this.ctxMenuChannels;
            this.tblChannels.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tblChannels.EditStartAction = XPTable.Editors.EditStartAction.CustomKey;
            this.tblChannels.EnableHeaderContextMenu = false;
            this.tblChannels.EnableToolTips = true;
            this.tblChannels.Font = new System.Drawing.Font("Tahoma", 8.25F);
            this.tblChannels.FullRowSelect = true;
            this.tblChannels.HeaderFont = new System.Drawing.Font("Tahoma", 8.25F);
            this.tblChannels.Location = new System.Drawing.Point(0, 0);
            this.tblChannels.Name = "tblChannels";
            this.tblChannels.NoItemsText = "Non ci sono stanze da visualizzare.";
            this.tblChannels.Size = new System.Drawing.Size(301, 181);
            this.tblChannels.SortedColumnBackColor = System.Drawing.Color.Transparent;
            this.tblChannels.TabIndex = 1;
            this.tblChannels.TableModel = this.tblModelChannels;
            this.tblChannels.Text = "table1";
            this.tblChannels.Click += new System.EventHandler(this.tblChannels_Click);
            // 
            // ChannelsListView
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 14F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.tblChannels);
            this.Font = new System.Drawing.Font("Tahoma", 9F);
            this.Name = "ChannelsListView";
            this.Size = new System.Drawing.Size(301, 181);
            this.ctxMenuChannels.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.tblChannels)).EndInit();
            this.ResumeLayout(false);

        }

        private void tblChannels_Click(object sender, EventArgs e)
        {
            
        }
    }

}
