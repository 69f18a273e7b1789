/*
 * Shows players in an XPTable grid and turns selections, double clicks and context-menu choices
 * into UsersListEventArgs events for the host. Each row keeps the Guid in Row.Tag, the user key in
 * the status cell's Tag and the role as text in a hidden column; the handlers read these back from
 * the first selected row. The public add, update, remove and clear methods check InvokeRequired
 * and re-enter themselves on the UI thread, then find rows by Guid with a linear scan. The CELL_
 * indices must match both the column model order and the order in which AddPlayer adds cells.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

using XPTable.Models;
using XPTable.Events;

namespace Ixlarix.LorraNor.ClientApplication.Controls
{
    public class UsersListView : UserControl
    {
        /// <summary>
        /// Cell positions within a row; each one is the index of a column in colModelUsers and of a
        /// cell appended in AddPlayer, so reordering either side breaks every reader below.
        /// </summary>
        static int CELL_IMAGE_STATUS = 0;
        static int CELL_USERNAME = 1;
        static int CELL_LEVEL = 2;
        static int CELL_SCORE = 3;
        static int CELL_PLAYEDMATCHES = 4;
        static int CELL_SEX = 5;
        static int CELL_PROVINCE = 6;
        static int CELL_ROLE = 7;

        /// <summary>
        /// Being static, this lock object is shared by every instance of the control, not only this
        /// one.
        /// </summary>
        static object syncRoot = new object();			//per la sincronizzazione sulla ListView

        private System.ComponentModel.IContainer components;
        private ContextMenuStrip ctxMenuUsers;
        private ToolStripMenuItem sendPrivateMessageMenuItem;
        private ToolStripSeparator toolStripMenuItem3;
        private ToolStripMenuItem addToFavouritesMenuItem;
        private ToolStripMenuItem removeFromFavouritesMenuItem;
        private ToolStripSeparator toolStripMenuItem2;
        private ToolStripMenuItem addToBlackListMenuItem;
        private ToolStripMenuItem removeFromBlackListMenuItem;
        private ToolStripSeparator toolStripMenuItem1;
        private ToolStripMenuItem showProfileMenuItem;
        private ToolStripMenuItem sendTrillMenuItem;
        private XPTable.Models.Table tblUsers;
        private ColumnModel colModelUsers;
        private TableModel tblModelUsers;
        private ImageColumn colUserImage;
        private TextColumn colUserName;
        private NumberColumn colScore;
        private NumberColumn colPlayedMatches;
        private ImageColumn colSex;
        private TextColumn colProvince;
        private ToolStripSeparator toolStripMenuItem4;
        private ToolStripMenuItem joinUserTableMenuItem;
        private ToolStripMenuItem ShowStatisticMenuItem;
        private TextColumn colLevel;
        private ToolStripMenuItem SendUserMessageMenuItem;
        private TextColumn Role;
        private ToolStripSeparator toolStripMenuItem5;
        private ToolStripMenuItem invitaAlTavoloToolStripMenuItem;

        #region eventi

        #region delegati

        /// <summary>
        /// Each signature mirrors the public method of the same role, so that method can pass
        /// itself to Invoke; the object[] built at each call site must list arguments in exactly
        /// this order.
        /// </summary>
        delegate void AddPlayerCallback( Guid userId, string userName, int userKey
                                                        , int score, int playedMatches, float fidelityIndex
                                                        , UserSex sex, string province, UserStatus status, string levelName, int role );
        delegate void UpdatePlayerInfoCallback( Guid userId, int userKey, int score, int playedMatches, float fidelityIndex, UserSex sex, string province, string levelName, int role );
        delegate void UpdatePlayerCallback( Guid userId, int score, int playedMatches, float fidelityIndex, UserStatus status, string levelName, int role );
        delegate void UpdatePlayerStatusCallback( Guid userId, UserStatus status );
        delegate void RemovePlayerCallback( Guid userId );
        delegate void ClearPlayersCallback();
        #endregion



		/// <summary>
		/// Each event is raised with the id, name, key and role read from the first selected row;
		/// handlers that are not attached are skipped.
		/// </summary>
		public event UsersListEventHandler SendPrivateMessageClick;
        public event UsersListEventHandler SendTrillClick;
        public event UsersListEventHandler AddToFavouritesClick;
        public event UsersListEventHandler RemoveFromFavouritesClick;    
        public event UsersListEventHandler AddToBlackListClick;
        public event UsersListEventHandler RemoveFromBlackListClick;
        public event UsersListEventHandler ShowProfileClick;
        public event UsersListEventHandler ShowStatisticClick;
        public event UsersListEventHandler JoinUserTableClick;
        public event UsersListEventHandler CellClick;
        public event UsersListEventHandler SendUserMessageClick;
        public event UsersListEventHandler InviteUserToTable;


        #endregion

        #region proprieta

        /// <summary>
        /// Returns Guid.Empty when nothing is selected; otherwise it casts the first selected row's
        /// Tag, which AddPlayer always sets to a Guid.
        /// </summary>
        public Guid SelectedUserId
        {
            get
            {
                Guid retVal = Guid.Empty;
                if ( tblModelUsers.Selections.SelectedItems.Length > 0 )
                {
                    Row selRow = tblModelUsers.Selections.SelectedItems[0];
                    retVal = ( Guid )selRow.Tag;
                }
                return retVal;
            }
        }

        /// <summary>
        /// Returns -1 with no selection; otherwise it converts the status cell's Tag, which holds
        /// the userKey given to AddPlayer or UpdatePlayerInfo (-1 from the two-argument AddPlayer).
        /// </summary>
        public int SelectedUserKey
        {
            get
            {
                int retVal = -1;
                if ( tblModelUsers.Selections.SelectedItems.Length > 0 )
                {
                    retVal = Convert.ToInt32( tblUsers.SelectedItems[ 0 ].Cells[ CELL_IMAGE_STATUS ].Tag );
                }
                return retVal;
            }
        }

        /// <summary>
        /// Returns 20 with no selection; otherwise it parses the hidden role column's text back to
        /// an int, because AddPlayer stores the role as a string there.
        /// </summary>
        public int SelectedUserRole
        {
            get
            {
                int retVal = 20;
                if ( tblModelUsers.Selections.SelectedItems.Length > 0 )
                {
                    retVal = Convert.ToInt32( tblUsers.SelectedItems[ 0 ].Cells[ CELL_ROLE ].Text );
                }
                return retVal;
            }
        }

        /// <summary>
        /// These toggles only enable or disable the matching context-menu item; the click handlers
        /// themselves do not check them.
        /// </summary>
        public bool SendPrivateMessageEnabled
        {
            get { return sendPrivateMessageMenuItem.Enabled; }
            set { sendPrivateMessageMenuItem.Enabled = value; }
        }

        public bool SendTrillEnabled
        {
            get { return sendTrillMenuItem.Enabled; }
            set { sendTrillMenuItem.Enabled = value; }
        }

        public bool AddToFavouritesEnabled
        {
            get { return addToFavouritesMenuItem.Enabled; }
            set { addToFavouritesMenuItem.Enabled = value; }
        }

        public bool RemoveFromFavouritesEnabled
        {
            get { return removeFromFavouritesMenuItem.Enabled; }
            set { removeFromFavouritesMenuItem.Enabled = value; }
        }

        public bool AddToBlackListEnabled
        {
            get { return addToBlackListMenuItem.Enabled; }
            set { addToBlackListMenuItem.Enabled = value; }
        }

        public bool RemoveFromBlackListEnabled
        {
            get { return removeFromBlackListMenuItem.Enabled; }
            set { removeFromBlackListMenuItem.Enabled = value; }
        }

        public bool ShowProfileEnabled
        {
            get { return showProfileMenuItem.Enabled; }
            set { showProfileMenuItem.Enabled = value; }
        }

        public bool JoinUserTableEnabled
        {
            get { return joinUserTableMenuItem.Enabled; }
            set { joinUserTableMenuItem.Enabled = value; }
        }

        #endregion

        #region costruttori e distruttori

        /// <summary>
        /// The designer setup must run first, because the three subscriptions below attach to
        /// controls it creates.
        /// </summary>
        public UsersListView()
        {
            // Necessario per supportare la finestra progettazione di Windows.Forms
            InitializeComponent();
            // A selection change raises CellClick, and a double click on a cell raises
            // SendUserMessageClick.
            tblUsers.SelectionChanged+=new XPTable.Events.SelectionEventHandler(OnCellClick);
            tblUsers.CellDoubleClick+=new CellMouseEventHandler(CellDoubleClick);
            // This menu item gets its handler here rather than in InitializeComponent, so removing
            // this line leaves the item with no effect.
            SendUserMessageMenuItem.Click+=new EventHandler(SendUserMessageMenuItemClick);



        }
        
        /// <summary>
        /// Disposing the components container also disposes the context menu, which was created
        /// with it.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            if ( disposing )
            {
                if ( components != null )
                {
                    components.Dispose();
                }
            }
            base.Dispose( disposing );

           

        }

        #endregion

        #region codice generato da Progettazione

        /// <summary>
        /// Builds the context menu in display order and an eight-column model whose order matches
        /// the CELL_ constants. The level, score, province and role columns start hidden, so the
        /// role that the handlers read travels in an invisible cell.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.ctxMenuUsers = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.sendPrivateMessageMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.SendUserMessageMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.sendTrillMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem5 = new System.Windows.Forms.ToolStripSeparator();
            this.invitaAlTavoloToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem3 = new System.Windows.Forms.ToolStripSeparator();
            this.addToFavouritesMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.removeFromFavouritesMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem2 = new System.Windows.Forms.ToolStripSeparator();
            this.addToBlackListMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.removeFromBlackListMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem1 = new System.Windows.Forms.ToolStripSeparator();
            this.showProfileMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.ShowStatisticMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem4 = new System.Windows.Forms.ToolStripSeparator();
            this.joinUserTableMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.tblUsers = new XPTable.Models.Table();
            this.colModelUsers = new XPTable.Models.ColumnModel();
            this.colUserImage = new XPTable.Models.ImageColumn();
            this.colUserName = new XPTable.Models.TextColumn();
            this.colLevel = new XPTable.Models.TextColumn();
            this.colScore = new XPTable.Models.NumberColumn();
            this.colPlayedMatches = new XPTable.Models.NumberColumn();
            this.colSex = new XPTable.Models.ImageColumn();
            this.colProvince = new XPTable.Models.TextColumn();
            this.Role = new XPTable.Models.TextColumn();
            this.tblModelUsers = new XPTable.Models.TableModel();
            this.ctxMenuUsers.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.tblUsers)).BeginInit();
            this.SuspendLayout();
            // 
            // ctxMenuUsers
            // 
            this.ctxMenuUsers.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.sendPrivateMessageMenuItem,
            this.SendUserMessageMenuItem,
            this.sendTrillMenuItem,
            this.toolStripMenuItem5,
            this.invitaAlTavoloToolStripMenuItem,
            this.toolStripMenuItem3,
            this.addToFavouritesMenuItem,
            this.removeFromFavouritesMenuItem,
            this.toolStripMenuItem2,
            this.addToBlackListMenuItem,
            this.removeFromBlackListMenuItem,
            this.toolStripMenuItem1,
            this.showProfileMenuItem,
            this.ShowStatisticMenuItem,
            this.toolStripMenuItem4,
            this.joinUserTableMenuItem});
            this.ctxMenuUsers.Name = "ctxMenuUsers";
            this.ctxMenuUsers.Size = new System.Drawing.Size(235, 298);
            // 
            // sendPrivateMessageMenuItem
            // 
            this.sendPrivateMessageMenuItem.Name = "sendPrivateMessageMenuItem";
            this.sendPrivateMessageMenuItem.Size = new System.Drawing.Size(234, 22);
            this.sendPrivateMessageMenuItem.Text = "Invia un messaggio istantaneo";
            this.sendPrivateMessageMenuItem.Click += new System.EventHandler(this.OnSendPrivateMessageMenuItemClick);
            // 
            // SendUserMessageMenuItem
            // 
            this.SendUserMessageMenuItem.Name = "SendUserMessageMenuItem";
            this.SendUserMessageMenuItem.Size = new System.Drawing.Size(234, 22);
            this.SendUserMessageMenuItem.Text = "Invia un messaggio privato";
            // 
            // sendTrillMenuItem
            // 
            this.sendTrillMenuItem.Name = "sendTrillMenuItem";
            this.sendTrillMenuItem.Size = new System.Drawing.Size(234, 22);
            this.sendTrillMenuItem.Text = "Invia un trillo";
            this.sendTrillMenuItem.Click += new System.EventHandler(this.OnSendTrillMenuItemClick);
            // 
            // toolStripMenuItem5
            // 
            this.toolStripMenuItem5.Name = "toolStripMenuItem5";
            this.toolStripMenuItem5.Size = new System.Drawing.Size(231, 6);
            // 
            // invitaAlTavoloToolStripMenuItem
            // 
            this.invitaAlTavoloToolStripMenuItem.Name = "invitaAlTavoloToolStripMenuItem";
            this.invitaAlTavoloToolStripMenuItem.Size = new System.Drawing.Size(234, 22);
            this.invitaAlTavoloToolStripMenuItem.Text = "Invita al tavolo";
            this.invitaAlTavoloToolStripMenuItem.Click += new System.EventHandler(this.invitaAlTavoloToolStripMenuItem_Click);
            // 
            // toolStripMenuItem3
            // 
            this.toolStripMenuItem3.Name = "toolStripMenuItem3";
            this.toolStripMenuItem3.Size = new System.Drawing.Size(231, 6);
            // 
            // addToFavouritesMenuItem
            // 
            this.addToFavouritesMenuItem.Name = "addToFavouritesMenuItem";
            this.addToFavouritesMenuItem.Size = new System.Drawing.Size(234, 22);
            this.addToFavouritesMenuItem.Text = "Aggiungi ai preferiti";
            this.addToFavouritesMenuItem.Click += new System.EventHandler(this.OnAddToFavouritesMenuItemClick);
            // 
            // removeFromFavouritesMenuItem
            // 
            this.removeFromFavouritesMenuItem.Name = "removeFromFavouritesMenuItem";
            this.removeFromFavouritesMenuItem.Size = new System.Drawing.Size(234, 22);
            this.removeFromFavouritesMenuItem.Text = "Rimuovi dai preferiti";
            this.removeFromFavouritesMenuItem.Click += new System.EventHandler(this.OnRemoveFromFavouritesMenuItemClick);
            // 
            // toolStripMenuItem2
            // 
            this.toolStripMenuItem2.Name = "toolStripMenuItem2";
            this.toolStripMenuItem2.Size = new System.Drawing.Size(231, 6);
            // 
            // addToBlackListMenuItem
            // 
            this.addToBlackListMenuItem.Name = "addToBlackListMenuItem";
            this.addToBlackListMenuItem.Size = new System.Drawing.Size(234, 22);
            this.addToBlackListMenuItem.Text = "Aggiungi alla lista nera";
            this.addToBlackListMenuItem.Click += new System.EventHandler(this.OnAddToBlackListMenuItemClick);
            // 
            // removeFromBlackListMenuItem
            // 
            this.removeFromBlackListMenuItem.Name = "removeFromBlackListMenuItem";
            this.removeFromBlackListMenuItem.Size = new System.Drawing.Size(234, 22);
            this.removeFromBlackListMenuItem.Text = "Rimuovi dalla lista nera";
            this.removeFromBlackListMenuItem.Click += new System.EventHandler(this.OnRemoveFromBlackListMenuItemClick);
            // 
            // toolStripMenuItem1
            // 
            this.toolStripMenuItem1.Name = "toolStripMenuItem1";
            this.toolStripMenuItem1.Size = new System.Drawing.Size(231, 6);
            // 
            // showProfileMenuItem
            // 
            this.showProfileMenuItem.Name = "showProfileMenuItem";
            this.showProfileMenuItem.Size = new System.Drawing.Size(234, 22);
            this.showProfileMenuItem.Text = "Visualizza profilo";
            this.showProfileMenuItem.Click += new System.EventHandler(this.OnShowProfileMenuItemClick);
            // 
            // ShowStatisticMenuItem
            // 
            this.ShowStatisticMenuItem.Name = "ShowStatisticMenuItem";
            this.ShowStatisticMenuItem.Size = new System.Drawing.Size(234, 22);
            this.ShowStatisticMenuItem.Text = "Visualizza statistiche";
            this.ShowStatisticMenuItem.Click += new System.EventHandler(this.ShowStatisticMenuItem_Click);
            // 
            // toolStripMenuItem4
            // 
            this.toolStripMenuItem4.Name = "toolStripMenuItem4";
            this.toolStripMenuItem4.Size = new System.Drawing.Size(231, 6);
            // 
            // joinUserTableMenuItem
            // 
            this.joinUserTableMenuItem.Name = "joinUserTableMenuItem";
            this.joinUserTableMenuItem.Size = new System.Drawing.Size(234, 22);
            this.joinUserTableMenuItem.Text = "Unisciti al tavolo";
            this.joinUserTableMenuItem.Click += new System.EventHandler(this.OnJoinUserTableMenuItemClick);
            // 
            // tblUsers
            // 
            this.tblUsers.AlternatingRowColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(240)))), ((int)(((byte)(234)))));
            this.tblUsers.ColumnModel = this.colModelUsers;
            this.tblUsers.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tblUsers.EnableHeaderContextMenu = false;
            this.tblUsers.EnableToolTips = true;
            this.tblUsers.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.tblUsers.FullRowSelect = true;
            this.tblUsers.HeaderFont = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.tblUsers.Location = new System.Drawing.Point(0, 0);
            this.tblUsers.Name = "tblUsers";
            this.tblUsers.NoItemsText = "Non ci sono utenti da visualizzare.";
            this.tblUsers.Size = new System.Drawing.Size(330, 168);
            this.tblUsers.SortedColumnBackColor = System.Drawing.Color.Transparent;
            this.tblUsers.TabIndex = 1;
            this.tblUsers.TableModel = this.tblModelUsers;
            this.tblUsers.Text = "table1";
            // 
            // colModelUsers
            // 
            this.colModelUsers.Columns.AddRange(new XPTable.Models.Column[] {
            this.colUserImage,
            this.colUserName,
            this.colLevel,
            this.colScore,
            this.colPlayedMatches,
            this.colSex,
            this.colProvince,
            this.Role});
            // 
            // colUserImage
            // 
            this.colUserImage.ToolTipText = "Stato del giocatore";
            this.colUserImage.Width = 20;
            // 
            // colUserName
            // 
            this.colUserName.Editable = false;
            this.colUserName.Text = "Nickname";
            this.colUserName.ToolTipText = "Nickname";
            this.colUserName.Width = 65;
            // 
            // colLevel
            // 
            this.colLevel.Editable = false;
            this.colLevel.Text = "Titolo";
            this.colLevel.ToolTipText = "Titolo";
            this.colLevel.Visible = false;
            this.colLevel.Width = 85;
            // 
            // colScore
            // 
            this.colScore.Editable = false;
            this.colScore.Text = "Punti";
            this.colScore.ToolTipText = "Punti";
            this.colScore.Visible = false;
            this.colScore.Width = 40;
            // 
            // colPlayedMatches
            // 
            this.colPlayedMatches.Editable = false;
            this.colPlayedMatches.Text = "PG";
            this.colPlayedMatches.ToolTipText = "Partite giocate";
            this.colPlayedMatches.Width = 40;
            // 
            // colSex
            // 
            this.colSex.Text = "S";
            this.colSex.ToolTipText = "Sesso";
            this.colSex.Width = 20;
            // 
            // colProvince
            // 
            this.colProvince.Editable = false;
            this.colProvince.Text = "PR";
            this.colProvince.ToolTipText = "Provincia";
            this.colProvince.Visible = false;
            this.colProvince.Width = 25;
            // 
            // Role
            // 
            this.Role.Text = "Role";
            this.Role.Visible = false;
            // 
            // tblModelUsers
            // 
            this.tblModelUsers.RowHeight = 20;
            // 
            // UsersListView
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.BurlyWood;
            this.ContextMenuStrip = this.ctxMenuUsers;
            this.Controls.Add(this.tblUsers);
            this.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.Margin = new System.Windows.Forms.Padding(0);
            this.Name = "UsersListView";
            this.Size = new System.Drawing.Size(330, 168);
            this.ctxMenuUsers.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.tblUsers)).EndInit();
            this.ResumeLayout(false);

        }
        #endregion

        #region metodi privati ed ereditati

        /// <summary>
        /// Raises SendUserMessageClick for the first selected row, without going through
        /// OnSendUserMessageClick.
        /// </summary>
        protected virtual void CellDoubleClick( object sender, System.Windows.Forms.MouseEventArgs e )
        {
            // With no subscriber it returns before reading the row at all.
            if ( SendUserMessageClick == null )
                return;
            // Any exception while reading or converting the row is discarded, so in that case the
            // event is simply not raised.
            try
            {
                if ( tblUsers.SelectedIndicies.Length == 0 )
                    return;

                Int32 nIndex = ( int )tblUsers.SelectedIndicies[ 0 ];
                String nick = Convert.ToString( tblModelUsers.Rows[ nIndex ].Cells[ CELL_USERNAME ].Text );
                int userKey = Convert.ToInt32( tblModelUsers.Rows[ nIndex ].Cells[ CELL_IMAGE_STATUS ].Tag );
                // This handler rebuilds the Guid by formatting and parsing the Tag, whereas the
                // menu handlers cast it directly; both give the same value for a Guid tag.
                Guid userId = new Guid( tblModelUsers.Rows[ nIndex ].Tag.ToString() );
                int role = Convert.ToInt32( tblModelUsers.Rows[ nIndex ].Cells[ CELL_ROLE ].Text );
                
                UsersListEventArgs lvEventArg = new UsersListEventArgs( userId, nick, userKey, role );
                SendUserMessageClick( this, lvEventArg );
            }
            catch 
            {
            }
        }

        /// <summary>
        /// Handles the table's SelectionChanged and raises CellClick for the first newly selected
        /// row; a change that clears the selection raises nothing.
        /// </summary>
        protected virtual void OnCellClick( object sender, SelectionEventArgs e )
        {
            if ( e.NewSelectedIndicies.Length == 0 )
                return;

            int nIndex = e.NewSelectedIndicies[ 0 ];
            
            // Unlike the double-click handler, this has no try block, so a conversion failure here
            // propagates to the caller.
            if ( CellClick != null )
            {
                String nick = Convert.ToString( tblModelUsers.Rows[ nIndex ].Cells[ CELL_USERNAME ].Text );
                int userKey = Convert.ToInt32( tblModelUsers.Rows[ nIndex ].Cells[ CELL_IMAGE_STATUS ].Tag );
                Guid userId = new Guid( tblModelUsers.Rows[ nIndex ].Tag.ToString() );
                int role = Convert.ToInt32( tblModelUsers.Rows[ nIndex ].Cells[ CELL_ROLE ].Text );

                UsersListEventArgs lvEventArg = new UsersListEventArgs( userId, nick, userKey, role );
                CellClick( this, lvEventArg );
            }
        }

        /// <summary>
        /// The On methods below only forward a ready-made argument object to their event;
        /// overriding one changes how that single action is dispatched.
        /// </summary>
        protected virtual void OnSendUserMessageClick(UsersListEventArgs e)
        {
            if (this.SendUserMessageClick != null)
            {
                this.SendUserMessageClick(this, e);
            }
        }

        protected virtual void OnSendPrivateMessageClick( UsersListEventArgs e )
        {
            if ( SendPrivateMessageClick != null )
                SendPrivateMessageClick( this, e );
        }

        protected virtual void OnSendTrillClick( UsersListEventArgs e )
        {
            if ( SendTrillClick != null )
                SendTrillClick( this, e );
        }

        protected virtual void OnAddToFavouritesClick( UsersListEventArgs e )
        {
            if ( AddToFavouritesClick != null )
                AddToFavouritesClick( this, e );
        }

        protected virtual void OnRemoveFromFavouritesClick( UsersListEventArgs e )
        {
            if ( RemoveFromFavouritesClick != null )
                RemoveFromFavouritesClick( this, e );
        }

        protected virtual void OnAddToBlackListClick( UsersListEventArgs e )
        {
            if ( AddToBlackListClick != null )
                AddToBlackListClick( this, e );
        }

        protected virtual void OnRemoveFromBlackListClick( UsersListEventArgs e )
        {
            if ( RemoveFromBlackListClick != null )
                RemoveFromBlackListClick( this, e );
        }

        protected virtual void OnShowProfileClick( UsersListEventArgs e )
        {
            if ( ShowProfileClick != null )
                ShowProfileClick( this, e );
        }

        protected virtual void OnShowStatisticClick( UsersListEventArgs e )
        {
            if ( ShowStatisticClick != null )
                ShowStatisticClick( this, e );
        }

        protected virtual void OnJoinUserTableClick( UsersListEventArgs e )
        {
            if ( JoinUserTableClick != null )
                JoinUserTableClick( this, e );
        }

        /// <summary>
        /// Stretches the nickname column to take up the remaining width; base.OnLayout runs in
        /// finally, so it still runs if the arithmetic throws.
        /// </summary>
        protected override void OnLayout( System.Windows.Forms.LayoutEventArgs e )
        {
            try
            {
                // The widths subtracted are those of the image, played-matches, sex and level
                // columns, plus a 20-pixel margin. At design sizes this gives 330 - (20 + 40 + 20
                // + 85) - 20 = 145. The hidden level column's 85 counts here, but the hidden score
                // and province widths do not.
                int x = this.tblUsers.Width - ( this.colUserImage.Width + this.colPlayedMatches.Width + this.colSex.Width + this.colLevel.Width ) - 20;
                // A table narrower than the fixed columns would give zero or a negative width, so
                // the column then keeps its previous width.
                if ( x > 0 )
                    this.colUserName.Width = x;
            }
            finally
            {
                base.OnLayout( e );
            }
        }

        /// <summary>
        /// Uses the same width calculation as OnLayout, so a resize updates the nickname column
        /// even when no layout pass follows.
        /// </summary>
        protected override void OnResize( System.EventArgs e )
        {
            try
            {
                int x = this.tblUsers.Width - ( this.colUserImage.Width + this.colPlayedMatches.Width + this.colSex.Width + this.colLevel.Width ) - 20;
                if ( x > 0 )
                    this.colUserName.Width = x;
            }
            finally
            {
                base.OnResize( e );
            }
        }

        /// <summary>
        /// Raises InviteUserToTable; the invite menu item reaches it through
        /// invitaAlTavoloToolStripMenuItem_Click.
        /// </summary>
        protected virtual void OnInviteToTable( UsersListEventArgs e )
        {
            if ( InviteUserToTable != null )
                InviteUserToTable( this, e );
        }

        /// <summary>
        /// Handles the private-message menu item attached in the constructor. It builds the
        /// argument from the first selected row and dispatches through OnSendUserMessageClick, so a
        /// subclass override of that method applies here but not to double clicks.
        /// </summary>
        protected virtual void SendUserMessageMenuItemClick(object sender, EventArgs e)
        {
            // With no selected row the click does nothing; every menu handler below applies the
            // same check.
            if ( tblUsers.SelectedItems.Length > 0 )
            {
                // The cast relies on AddPlayer having stored a Guid in Row.Tag; a row with any
                // other tag would throw InvalidCastException here.
                Guid userId = ( Guid )tblUsers.SelectedItems[ 0 ].Tag;
                string userName = tblUsers.SelectedItems[ 0 ].Cells[ CELL_USERNAME ].Text;
                // Convert.ToInt32 on the boxed int key; the role on the next line is parsed from
                // the text stored by Convert.ToString(role).
                int userKey = Convert.ToInt32( tblUsers.SelectedItems[ 0 ].Cells[ CELL_IMAGE_STATUS ].Tag );
                int role = Convert.ToInt32( tblUsers.SelectedItems[ 0 ].Cells[ CELL_ROLE ].Text );

                UsersListEventArgs userListArgs = new UsersListEventArgs( userId, userName, userKey, role );
                OnSendUserMessageClick( userListArgs );
            }
        }
        
        /// <summary>
        /// Raises SendPrivateMessageClick for the first selected row through
        /// OnSendPrivateMessageClick.
        /// </summary>
        private void OnSendPrivateMessageMenuItemClick( object sender, System.EventArgs e )
        {
            if ( tblUsers.SelectedItems.Length > 0 )
            {
                Guid userId = ( Guid )tblUsers.SelectedItems[ 0 ].Tag;
                string userName = tblUsers.SelectedItems[ 0 ].Cells[ CELL_USERNAME ].Text;
                int userKey = Convert.ToInt32( tblUsers.SelectedItems[ 0 ].Cells[ CELL_IMAGE_STATUS ].Tag );
                int role = Convert.ToInt32( tblUsers.SelectedItems[ 0 ].Cells[ CELL_ROLE ].Text );

                UsersListEventArgs userListArgs = new UsersListEventArgs( userId, userName, userKey, role );
                OnSendPrivateMessageClick( userListArgs );
            }
        }

        /// <summary>
        /// Raises SendTrillClick for the first selected row through OnSendTrillClick.
        /// </summary>
        private void OnSendTrillMenuItemClick( object sender, System.EventArgs e )
        {
            if ( tblUsers.SelectedItems.Length > 0 )
            {
                Guid userId = ( Guid )tblUsers.SelectedItems[ 0 ].Tag;
                string userName = tblUsers.SelectedItems[ 0 ].Cells[ CELL_USERNAME ].Text;
                int userKey = Convert.ToInt32( tblUsers.SelectedItems[ 0 ].Cells[ CELL_IMAGE_STATUS ].Tag );
                int role = Convert.ToInt32( tblUsers.SelectedItems[ 0 ].Cells[ CELL_ROLE ].Text );


                UsersListEventArgs userListArgs = new UsersListEventArgs( userId, userName, userKey, role );
                OnSendTrillClick( userListArgs );
            }
        }

        /// <summary>
        /// Raises AddToFavouritesClick for the first selected row through OnAddToFavouritesClick.
        /// </summary>
        private void OnAddToFavouritesMenuItemClick( object sender, System.EventArgs e )
        {
            if ( tblUsers.SelectedItems.Length > 0 )
            {
                Guid userId = ( Guid )tblUsers.SelectedItems[ 0 ].Tag;
                string userName = tblUsers.SelectedItems[ 0 ].Cells[ CELL_USERNAME ].Text;
                int userKey = Convert.ToInt32( tblUsers.SelectedItems[ 0 ].Cells[ CELL_IMAGE_STATUS ].Tag );
                int role = Convert.ToInt32( tblUsers.SelectedItems[ 0 ].Cells[ CELL_ROLE ].Text );

                UsersListEventArgs userListArgs = new UsersListEventArgs( userId, userName, userKey, role );
                OnAddToFavouritesClick( userListArgs );
            }
        }

        /// <summary>
        /// Raises RemoveFromFavouritesClick for the first selected row through
        /// OnRemoveFromFavouritesClick.
        /// </summary>
        private void OnRemoveFromFavouritesMenuItemClick( object sender, System.EventArgs e )
        {
            if ( tblUsers.SelectedItems.Length > 0 )
            {
                Guid userId = ( Guid )tblUsers.SelectedItems[ 0 ].Tag;
                string userName = tblUsers.SelectedItems[ 0 ].Cells[ CELL_USERNAME ].Text;
                int userKey = Convert.ToInt32( tblUsers.SelectedItems[ 0 ].Cells[ CELL_IMAGE_STATUS ].Tag );
                int role = Convert.ToInt32( tblUsers.SelectedItems[ 0 ].Cells[ CELL_ROLE ].Text );

                UsersListEventArgs userListArgs = new UsersListEventArgs( userId, userName, userKey, role );
                OnRemoveFromFavouritesClick( userListArgs );
            }
        }

        /// <summary>
        /// Raises AddToBlackListClick for the first selected row through OnAddToBlackListClick.
        /// </summary>
        private void OnAddToBlackListMenuItemClick( object sender, System.EventArgs e )
        {
            if ( tblUsers.SelectedItems.Length > 0 )
            {
                Guid userId = ( Guid )tblUsers.SelectedItems[ 0 ].Tag;
                string userName = tblUsers.SelectedItems[ 0 ].Cells[ CELL_USERNAME ].Text;
                int userKey = Convert.ToInt32( tblUsers.SelectedItems[ 0 ].Cells[ CELL_IMAGE_STATUS ].Tag );
                int role = Convert.ToInt32( tblUsers.SelectedItems[ 0 ].Cells[ CELL_ROLE ].Text );

                UsersListEventArgs userListArgs = new UsersListEventArgs( userId, userName, userKey, role );
                OnAddToBlackListClick( userListArgs );
            }
        }

        /// <summary>
        /// Raises RemoveFromBlackListClick for the first selected row through
        /// OnRemoveFromBlackListClick.
        /// </summary>
        private void OnRemoveFromBlackListMenuItemClick( object sender, System.EventArgs e )
        {
            if ( tblUsers.SelectedItems.Length > 0 )
            {
                Guid userId = ( Guid )tblUsers.SelectedItems[ 0 ].Tag;
                string userName = tblUsers.SelectedItems[ 0 ].Cells[ CELL_USERNAME ].Text;
                int userKey = Convert.ToInt32( tblUsers.SelectedItems[ 0 ].Cells[ CELL_IMAGE_STATUS ].Tag );
                int role = Convert.ToInt32( tblUsers.SelectedItems[ 0 ].Cells[ CELL_ROLE ].Text );

                UsersListEventArgs userListArgs = new UsersListEventArgs( userId, userName, userKey,role );
                OnRemoveFromBlackListClick( userListArgs );
            }
        }

        /// <summary>
        /// Raises ShowProfileClick for the first selected row through OnShowProfileClick.
        /// </summary>
        private void OnShowProfileMenuItemClick( object sender, System.EventArgs e )
        {
            if ( tblUsers.SelectedItems.Length > 0 )
            {
                Guid userId = ( Guid )tblUsers.SelectedItems[ 0 ].Tag;
                string userName = tblUsers.SelectedItems[ 0 ].Cells[ CELL_USERNAME ].Text;
                int userKey = Convert.ToInt32( tblUsers.SelectedItems[ 0 ].Cells[ CELL_IMAGE_STATUS ].Tag );
                int role = Convert.ToInt32( tblUsers.SelectedItems[ 0 ].Cells[ CELL_ROLE ].Text );

                UsersListEventArgs userListArgs = new UsersListEventArgs( userId, userName, userKey, role );
                OnShowProfileClick( userListArgs );
            }
        }

        /// <summary>
        /// Raises ShowStatisticClick for the first selected row through OnShowStatisticClick.
        /// </summary>
        private void ShowStatisticMenuItem_Click(object sender, EventArgs e)
        {
            if (tblUsers.SelectedItems.Length > 0)
            {
                var userId = (Guid)tblUsers.SelectedItems[0].Tag;
                var userName = tblUsers.SelectedItems[0].Cells[CELL_USERNAME].Text;
                int userKey = Convert.ToInt32(tblUsers.SelectedItems[0].Cells[CELL_IMAGE_STATUS].Tag);
                int role = Convert.ToInt32(tblUsers.SelectedItems[0].Cells[CELL_ROLE].Text);

                UsersListEventArgs userListArgs = new UsersListEventArgs(userId, userName, userKey, role);
                this.OnShowStatisticClick(userListArgs);
            }
        }

        /// <summary>
        /// Raises InviteUserToTable for the first selected row through OnInviteToTable.
        /// </summary>
        private void invitaAlTavoloToolStripMenuItem_Click(object sender, EventArgs e)
        {
            if ( tblUsers.SelectedItems.Length > 0 )
            {
                Guid userId = ( Guid )tblUsers.SelectedItems[ 0 ].Tag;
                string userName = tblUsers.SelectedItems[ 0 ].Cells[ CELL_USERNAME ].Text;
                int userKey = Convert.ToInt32( tblUsers.SelectedItems[ 0 ].Cells[ CELL_IMAGE_STATUS ].Tag );
                int role = Convert.ToInt32( tblUsers.SelectedItems[ 0 ].Cells[ CELL_ROLE ].Text );

                UsersListEventArgs userListArgs = new UsersListEventArgs( userId, userName, userKey, role );
                this.OnInviteToTable( userListArgs );
            }
        }

        /// <summary>
        /// Raises JoinUserTableClick for the first selected row through OnJoinUserTableClick.
        /// </summary>
        private void OnJoinUserTableMenuItemClick( object sender, System.EventArgs e )
        {
            if ( tblUsers.SelectedItems.Length > 0 )
            {
                Guid userId = ( Guid )tblUsers.SelectedItems[ 0 ].Tag;
                string userName = tblUsers.SelectedItems[ 0 ].Cells[ CELL_USERNAME ].Text;
                int userKey = Convert.ToInt32( tblUsers.SelectedItems[ 0 ].Cells[ CELL_IMAGE_STATUS ].Tag );
                int role = Convert.ToInt32( tblUsers.SelectedItems[ 0 ].Cells[ CELL_ROLE ].Text );

                UsersListEventArgs userListArgs = new UsersListEventArgs( userId, userName, userKey, role );
                OnJoinUserTableClick( userListArgs );
            }
        }

        /// <summary>
        /// Returns the current row index for a Guid, or -1 when it is absent. Sorting in AddPlayer
        /// reorders rows, so callers look the index up again each time instead of keeping one.
        /// </summary>
        private int GetIndexOf( Guid userId )
        {
            int retVal = -1;

            // The lock covers only this scan; the add and remove operations that change Rows run
            // outside it.
            lock ( syncRoot )
            {
                for ( int i = 0; i < tblModelUsers.Rows.Count; i++ )			//itero fra gli elementi della ListView
                {
                    Row row = tblModelUsers.Rows[ i ];
                    // Every row must carry a Guid tag, or this cast throws for the whole lookup.
                    Guid rowId = ( Guid )row.Tag;
                    if ( rowId == userId )
                    {
                        retVal = i;

                        break;
                    }
                }
            }
            return retVal;
        }

        /// <summary>
        /// Maps a status to its icon and Italian tooltip. A status not listed in the switch returns
        /// a null image and an empty tooltip, which leaves the status cell blank.
        /// </summary>
        private Image GetStatusImage( UserStatus status, out string tooltipText )
        {
            Image retVal = null;
            tooltipText = string.Empty;

            switch ( status )
            {
                case UserStatus.Online:
                    retVal = Properties.Resources.Online;
                    tooltipText = "Libero";
                    break;
                case UserStatus.Offline:
                    retVal = Properties.Resources.Offline;
                    tooltipText = "Non in linea";
                    break;
                case UserStatus.IsPlaying:
                    retVal = Properties.Resources.Playing;
                    tooltipText = "Sta giocando";
                    break;
                case UserStatus.IsObserving:
                    retVal = Properties.Resources.Observing;
                    tooltipText = "Sta osservando una partita";
                    break;
            }

            return retVal;
        }

        /// <summary>
        /// Picks a star image in half-point steps and formats the tooltip with two decimals. For
        /// example, 2.3 passes the "&gt; 2 &amp;&amp; &lt;= 2.5" test and gives Star25 with tooltip
        /// "2.30". Each upper bound is inclusive, so exactly 0.5 gives Star05. Anything above 4.5
        /// gives Star50, and NaN fails every test and returns null.
        /// </summary>
        private Image GetFidelityIndexImage( float fidelityIndex, out string tooltipText )
        {
            Image retVal = null;
            tooltipText = string.Empty;
            tooltipText = string.Format( "{0:F}", fidelityIndex );

            if ( fidelityIndex <= 0 )
                retVal = Properties.Resources.Star00;
            else if ( fidelityIndex > 0 && fidelityIndex <= 0.5 )
                retVal = Properties.Resources.Star05;
            else if ( fidelityIndex > 0.5 && fidelityIndex <= 1 )
                retVal = Properties.Resources.Star10;
            else if ( fidelityIndex > 1 && fidelityIndex <= 1.5 )
                retVal = Properties.Resources.Star15;
            else if ( fidelityIndex > 1.5 && fidelityIndex <= 2 )
                retVal = Properties.Resources.Star20;
            else if ( fidelityIndex > 2 && fidelityIndex <= 2.5 )
                retVal = Properties.Resources.Star25;
            else if ( fidelityIndex > 2.5 && fidelityIndex <= 3 )
                retVal = Properties.Resources.Star30;
            else if ( fidelityIndex > 3 && fidelityIndex <= 3.5 )
                retVal = Properties.Resources.Star35;
            else if ( fidelityIndex > 3.5 && fidelityIndex <= 4 )
                retVal = Properties.Resources.Star40;
            else if ( fidelityIndex > 4 && fidelityIndex <= 4.5 )
                retVal = Properties.Resources.Star45;
            else if ( fidelityIndex > 4.5 )
                retVal = Properties.Resources.Star50;

            return retVal;
        }

        #endregion

        #region metodi pubblici

        /// <summary>
        /// Applies the same nickname-width calculation as OnLayout and OnResize, for callers that
        /// need it outside those events.
        /// </summary>
        public void ResizeList()
        {
            int x = this.tblUsers.Width - ( this.colUserImage.Width + this.colPlayedMatches.Width + this.colSex.Width + this.colLevel.Width ) - 20;
            if ( x > 0 )
                this.colUserName.Width = x;
        }

        /// <summary>
        /// Adds a row with placeholder data: key -1, zero score and matches, fidelity 5.0,
        /// undefined sex, empty province and level, Online status and role 0.
        /// </summary>
        public void AddPlayer( Guid userId, string userName )
        {
            AddPlayer( userId, userName, -1, 0, 0, 5.0F, UserSex.Undefined, string.Empty, UserStatus.Online, "", 0 );
        }

        /// <summary>
        /// Inserts a new row, or updates the existing row when the Guid is already listed, so
        /// calling it twice for one player does not create duplicates.
        /// </summary>
        public void AddPlayer( Guid userId, string userName, int userKey, int score, int playedMatches
                                        , float fidelityIndex, UserSex sex, string province, UserStatus status, string levelName, int role )
        {
            // When called off the UI thread, Invoke runs this same method there and blocks the
            // caller until it finishes.
            if ( tblUsers.InvokeRequired )
            {
                AddPlayerCallback del = AddPlayer;
                this.Invoke( del, new object[] { userId, userName, userKey, score, playedMatches, fidelityIndex, sex, province, status, levelName, role } );
            }
            else
            {
                // On the update path, UpdatePlayer leaves the existing name, key, sex and province
                // untouched; only a new row gets them.
                int index = GetIndexOf( userId );
                if ( index == -1 )
                {
                    // The Guid tag is what GetIndexOf and every selection handler later use to
                    // identify this player.
                    Row row = new Row();
                    row.Tag = userId;
                    row.Alignment = RowAlignment.Center;

                    // aggiunta cella stato giocatore
                    string sTooltip = string.Empty;
                    // Cell 0 (CELL_IMAGE_STATUS) holds the status image, and its Tag carries the
                    // user key.
                    Cell cellStatus = new Cell();
                    cellStatus.Image = GetStatusImage( status, out sTooltip );
                    cellStatus.ImageSizeMode = ImageSizeMode.Normal;
                    cellStatus.ToolTipText = sTooltip;
                    cellStatus.Tag = userKey;
                    row.Cells.Add(cellStatus);

                    // aggiunta provincia
                    Cell cellProvince = new Cell();
                    // The province cell is filled now but appended only after the sex cell, so
                    // that it lands at CELL_PROVINCE = 6.
                    cellProvince.Text = province;
                    cellProvince.ToolTipText = province;
                    
                    // aggiunta nickname
                    Cell cellUser = new Cell();
                    cellUser.ToolTipText = userName;
                    cellUser.Text = userName;

                    // Nickname goes at 1, then level at 2, score at 3 and played matches at 4.
                    row.Cells.Add(cellUser);
                    row.Cells.Add(new Cell(levelName));

                    // aggiunta punti
                    row.Cells.Add( new Cell( score ) );

                    // aggiunta partite giocate
                    row.Cells.Add(new Cell(playedMatches));

                    // aggiunta sesso
                    Cell cellSex = new Cell();
                    // For UserSex.Undefined, or any other value, the sex cell is still appended
                    // but left without an image or tooltip, so later indices do not shift.
                    if (sex == UserSex.Male)
                    {
                        cellSex.Image = Properties.Resources.Male;
                        cellSex.ImageSizeMode = ImageSizeMode.Normal;
                        cellSex.ToolTipText = "M";
                    }
                    else if (sex == UserSex.Female)
                    {
                        cellSex.Image = Properties.Resources.Female;
                        cellSex.ImageSizeMode = ImageSizeMode.Normal;
                        cellSex.ToolTipText = "F";
                    }
                    row.Cells.Add(cellSex);

                    row.Cells.Add(cellProvince);

                    // The role is kept as text in the hidden column at CELL_ROLE = 7, where the
                    // handlers parse it back with Convert.ToInt32.
                    Cell cellRole = new Cell();
                    cellRole.Text = Convert.ToString( role );
                    row.Cells.Add( cellRole );

                    // Role 50 rows are drawn italic on a GreenYellow background; other values
                    // leave the row's default font and colour.
                    if (role == 50)
                    {
                        Font font = new Font(this.tblUsers.Font, FontStyle.Italic);
                        row.Font = font;
                        row.BackColor = Color.GreenYellow;
                    }

                    // aggiunta il giocatore
                    tblModelUsers.Rows.Add( row );

                    // Re-sorts after each insert: ascending on the column the user last sorted by,
                    // or on the nickname column when none is set (-1).
                    int currSortingColumn = tblUsers.SortingColumn;
                    if ( currSortingColumn != -1 )
                        tblUsers.Sort( currSortingColumn, SortOrder.Ascending );
                    else
                        tblUsers.Sort( CELL_USERNAME, SortOrder.Ascending );
                }
                else
                {
                    // aggiorna i dati
                    UpdatePlayer( userId, score, playedMatches, fidelityIndex, status, levelName, role );
                }
            }
        }
        
        /// <summary>
        /// Rewrites the key, score, played matches, sex, province, level and role of an existing
        /// row. An unknown Guid is ignored.
        /// </summary>
        public void UpdatePlayerInfo( Guid userId, int userKey, int score, int playedMatches
                                                    , float fidelityIndex, UserSex sex, string province
                                                    , string levelName, int role )
        {
            // Marshals to the UI thread in the same way as AddPlayer; the argument order must
            // match UpdatePlayerInfoCallback.
            if ( tblUsers.InvokeRequired )
            {
                UpdatePlayerInfoCallback del = UpdatePlayerInfo;
                this.Invoke( del, new object[] { userId, userKey, score, playedMatches, fidelityIndex, sex, province, levelName, role } );
            }
            else
            {
                int index = GetIndexOf( userId );
                if ( index != -1 )
                {
                    string sex_TT = string.Empty;
                    string fidelityIndex_TT = string.Empty;
                    Image imgSex = null;

                    GetFidelityIndexImage( fidelityIndex, out fidelityIndex_TT );

                    // The score and played-matches cells get Data, Text and tooltip together,
                    // keeping the value and its display in step.
                    tblModelUsers.Rows[ index ].Cells[ CELL_IMAGE_STATUS ].Tag = userKey;
                    tblModelUsers.Rows[ index ].Cells[ CELL_SCORE ].Data = score;
                    tblModelUsers.Rows[ index ].Cells[ CELL_SCORE ].Text = score.ToString();
                    tblModelUsers.Rows[ index ].Cells[ CELL_SCORE ].ToolTipText = score.ToString();
                    tblModelUsers.Rows[ index ].Cells[ CELL_PLAYEDMATCHES ].Data = playedMatches;
                    tblModelUsers.Rows[ index ].Cells[ CELL_PLAYEDMATCHES ].Text = playedMatches.ToString();
                    tblModelUsers.Rows[ index ].Cells[ CELL_PLAYEDMATCHES ].ToolTipText = playedMatches.ToString();

                    // An undefined sex leaves imgSex null and the tooltip empty, so any earlier
                    // icon is cleared from the cell.
                    if ( sex == UserSex.Male )
                    {
                        imgSex = Properties.Resources.Male;
                        sex_TT = "M";
                    }
                    else if ( sex == UserSex.Female )
                    {
                        imgSex = Properties.Resources.Female;
                        sex_TT = "F";
                    }

                    tblModelUsers.Rows[ index ].Cells[ CELL_SEX ].Image = imgSex;
                    tblModelUsers.Rows[ index ].Cells[ CELL_SEX ].ImageSizeMode = ImageSizeMode.Normal;
                    tblModelUsers.Rows[ index ].Cells[ CELL_SEX ].ToolTipText = sex_TT;
                    tblModelUsers.Rows[ index ].Cells[ CELL_PROVINCE ].Text = province;
                    tblModelUsers.Rows[ index ].Cells[ CELL_PROVINCE ].ToolTipText = province;
                    tblModelUsers.Rows[ index ].Cells[ CELL_LEVEL ].ToolTipText = levelName;

                    tblModelUsers.Rows[ index ].Cells[ CELL_LEVEL ].Text = levelName;
                    tblModelUsers.Rows[ index ].Cells[ CELL_ROLE ].Text = Convert.ToString( role );

                    // The role-50 styling is only ever applied here, never removed, so a row keeps
                    // it after its role changes to another value.
                    if (role == 50)
                    {
                        Font font = new Font(this.tblUsers.Font, FontStyle.Italic);
                        tblModelUsers.Rows[index].Font = font;
                        tblModelUsers.Rows[index].BackColor = Color.GreenYellow;
                    }
                }
            }
        }

        /// <summary>
        /// Refreshes the status icon, score, played matches and role of an existing row; an unknown
        /// Guid is ignored. AddPlayer also calls it for a player already present.
        /// </summary>
        public void UpdatePlayer( Guid userId, int score, int playedMatches
                                    , float fidelityIndex, UserStatus status, string levelName, int role )
        {
            if ( tblUsers.InvokeRequired )
            {
                UpdatePlayerCallback del = UpdatePlayer;
                this.Invoke( del, new object[] { userId, score, playedMatches, fidelityIndex, status, levelName, role } );
            }
            else
            {
                int index = GetIndexOf( userId );
                if ( index != -1 )
                {
                    string sTooltipStatus = string.Empty;
                    string sTooltipIndex = string.Empty;

                    // An unrecognised status gives a null image, which blanks the status icon.
                    Image imgStatus = GetStatusImage(status, out sTooltipStatus);
                    GetFidelityIndexImage( fidelityIndex, out sTooltipIndex );

                    tblModelUsers.Rows[ index ].Cells[ CELL_IMAGE_STATUS ].Image = imgStatus;
                    tblModelUsers.Rows[ index ].Cells[ CELL_IMAGE_STATUS ].ToolTipText = sTooltipStatus;
                    // Only Data is set for score and played matches here, not their Text or
                    // tooltip.
                    tblModelUsers.Rows[ index ].Cells[ CELL_SCORE ].Data = score;
                    tblModelUsers.Rows[ index ].Cells[ CELL_PLAYEDMATCHES ].Data = playedMatches;
                    tblModelUsers.Rows[ index ].Cells[ CELL_ROLE ].Text = Convert.ToString( role );

                    // Applies the same role-50 highlight as AddPlayer; other roles leave the
                    // current style as it is.
                    if (role == 50)
                    {
                        Font font = new Font(this.tblUsers.Font, FontStyle.Italic);
                        tblModelUsers.Rows[index].Font = font;
                        tblModelUsers.Rows[index].BackColor = Color.GreenYellow;
                    }
                }
            }
        }

        /// <summary>
        /// Changes only the status icon and its tooltip, leaving every other cell untouched; an
        /// unknown Guid is ignored.
        /// </summary>
        public void UpdatePlayerStatus( Guid userId, UserStatus status )
        {
            if ( tblUsers.InvokeRequired )
            {
                UpdatePlayerStatusCallback del = UpdatePlayerStatus;
                this.Invoke( del, new object[] { userId, status } );
            }
            else
            {
                int index = GetIndexOf( userId );
                if ( index != -1 )
                {
                    string sTooltipStatus = string.Empty;

                    Image imgStatus = GetStatusImage( status, out sTooltipStatus );
                    tblModelUsers.Rows[ index ].Cells[ CELL_IMAGE_STATUS ].Image = imgStatus;
                    tblModelUsers.Rows[ index ].Cells[ CELL_IMAGE_STATUS ].ToolTipText = sTooltipStatus;
                }
            }
        }

        /// <summary>
        /// Removes the row for the Guid if present; removing a Guid that is not listed does
        /// nothing.
        /// </summary>
        public void RemovePlayer( Guid userId )
        {
            if ( tblUsers.InvokeRequired )
            {
                RemovePlayerCallback del = RemovePlayer;
                this.Invoke( del, new object[] { userId } );
            }
            else
            {
                int index = GetIndexOf( userId );
                if ( index != -1 )
                    tblModelUsers.Rows.RemoveAt( index );
            }
        }

        /// <summary>
        /// Empties the table model; the column layout and the current sort column stay as they are.
        /// </summary>
        public void Clear()
        {
            if (tblUsers.InvokeRequired)
            {
                ClearPlayersCallback del = Clear;
                // Invoke with no argument array suits the parameterless ClearPlayersCallback.
                this.Invoke(del);
            }
            else
            {
                this.tblModelUsers.Rows.Clear();
            }
        }

        #endregion
    }
}
