/*
 * Modal dialog that collects the settings for a new match: player count, set type, table seat and
 * whether observers are allowed. The constructor seeds both the backing fields and the radio
 * buttons with defaults. The OK handler then copies the checked controls into the fields, and the
 * Cancel handler overwrites them with fixed values. Callers read the result only through four
 * read-only properties, which return the fields rather than the live controls. The player-count
 * handlers enable or disable seat buttons so the chosen seat fits the number of players.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

namespace Ixlarix.LorraNor.ClientApplication
{
	/// <summary>
	/// Summary description for TressetteCreateMatch.
	/// </summary>
	public class TressetteCreateMatch : System.Windows.Forms.Form
	{
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.GroupBox grpNumberOfPlayers;
		private System.Windows.Forms.RadioButton rdoFourPlayers;
		private System.Windows.Forms.RadioButton rdoThreePlayers;
		private System.Windows.Forms.RadioButton rdoTwoPlayers;
		private System.Windows.Forms.GroupBox grpMatchType;
		private System.Windows.Forms.RadioButton rdoTo41;
		private System.Windows.Forms.RadioButton rdoTo31;
		private System.Windows.Forms.RadioButton rdoThreeSets;
		private System.Windows.Forms.Button btnOK;
		private System.Windows.Forms.Button btnCancel;
		private System.Windows.Forms.RadioButton rdoOneSet;
		private System.Windows.Forms.RadioButton rdoFourSets;
		private System.Windows.Forms.RadioButton rdoTwoSets;
		private System.Windows.Forms.CheckBox chkAllowObservers;
		private System.Windows.Forms.GroupBox grpPosition;
		private System.Windows.Forms.RadioButton rdoNord;
		private System.Windows.Forms.RadioButton rdoOvest;
		private System.Windows.Forms.RadioButton rdoEst;
		private System.Windows.Forms.RadioButton rdoSud;

		/// <summary>
		/// These four fields hold the committed selection. Only the constructor, btnOK_Click and
		/// btnCancel_Click change them; clicking a radio button does not.
		/// </summary>
		private Ixlarix.GameManagement.Types.MatchType			numberOfPlayers;
		private Ixlarix.GameManagement.Types.MatchSetType		matchSetType;
		private Ixlarix.GameManagement.OnTablePosition	matchPosition;
		private bool				allowObservers;

		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.grpNumberOfPlayers = new System.Windows.Forms.GroupBox();
			this.rdoFourPlayers = new System.Windows.Forms.RadioButton();
			this.rdoThreePlayers = new System.Windows.Forms.RadioButton();
			this.rdoTwoPlayers = new System.Windows.Forms.RadioButton();
			this.grpMatchType = new System.Windows.Forms.GroupBox();
			this.rdoOneSet = new System.Windows.Forms.RadioButton();
			this.rdoFourSets = new System.Windows.Forms.RadioButton();
			this.rdoTwoSets = new System.Windows.Forms.RadioButton();
			this.rdoTo41 = new System.Windows.Forms.RadioButton();
			this.rdoTo31 = new System.Windows.Forms.RadioButton();
			this.rdoThreeSets = new System.Windows.Forms.RadioButton();
			this.btnOK = new System.Windows.Forms.Button();
			this.btnCancel = new System.Windows.Forms.Button();
			this.chkAllowObservers = new System.Windows.Forms.CheckBox();
			this.grpPosition = new System.Windows.Forms.GroupBox();
			this.rdoNord = new System.Windows.Forms.RadioButton();
			this.rdoOvest = new System.Windows.Forms.RadioButton();
			this.rdoEst = new System.Windows.Forms.RadioButton();
			this.rdoSud = new System.Windows.Forms.RadioButton();
			this.grpNumberOfPlayers.SuspendLayout();
			this.grpMatchType.SuspendLayout();
			this.grpPosition.SuspendLayout();
			this.SuspendLayout();
			// 
			// grpNumberOfPlayers
			// 
			this.grpNumberOfPlayers.AutoSize = true;
			this.grpNumberOfPlayers.BackColor = System.Drawing.Color.Transparent;
			this.grpNumberOfPlayers.Controls.Add(this.rdoFourPlayers);
			this.grpNumberOfPlayers.Controls.Add(this.rdoThreePlayers);
			this.grpNumberOfPlayers.Controls.Add(this.rdoTwoPlayers);
			this.grpNumberOfPlayers.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.grpNumberOfPlayers.ForeColor = System.Drawing.Color.Gold;
			this.grpNumberOfPlayers.Location = new System.Drawing.Point(226, 12);
			this.grpNumberOfPlayers.Name = "grpNumberOfPlayers";
			this.grpNumberOfPlayers.Size = new System.Drawing.Size(156, 112);
			this.grpNumberOfPlayers.TabIndex = 0;
			this.grpNumberOfPlayers.TabStop = false;
			this.grpNumberOfPlayers.Text = "Numero di giocatori";
			// 
			// rdoFourPlayers
			// 
			this.rdoFourPlayers.AutoSize = true;
			this.rdoFourPlayers.Checked = true;
			this.rdoFourPlayers.ForeColor = System.Drawing.Color.White;
			this.rdoFourPlayers.Location = new System.Drawing.Point(6, 75);
			this.rdoFourPlayers.Name = "rdoFourPlayers";
			this.rdoFourPlayers.Size = new System.Drawing.Size(85, 17);
			this.rdoFourPlayers.TabIndex = 2;
			this.rdoFourPlayers.TabStop = true;
			this.rdoFourPlayers.Text = "4 giocatori";
			this.rdoFourPlayers.UseVisualStyleBackColor = true;
			this.rdoFourPlayers.CheckedChanged += new System.EventHandler(this.rdoFourPlayers_CheckedChanged);
			// 
			// rdoThreePlayers
			// 
			this.rdoThreePlayers.AutoSize = true;
			this.rdoThreePlayers.Enabled = false;
			this.rdoThreePlayers.ForeColor = System.Drawing.Color.White;
			this.rdoThreePlayers.Location = new System.Drawing.Point(6, 52);
			this.rdoThreePlayers.Name = "rdoThreePlayers";
			this.rdoThreePlayers.Size = new System.Drawing.Size(85, 17);
			this.rdoThreePlayers.TabIndex = 1;
			this.rdoThreePlayers.Text = "3 giocatori";
			this.rdoThreePlayers.UseVisualStyleBackColor = true;
			// 
			// rdoTwoPlayers
			// 
			this.rdoTwoPlayers.AutoSize = true;
			this.rdoTwoPlayers.Enabled = false;
			this.rdoTwoPlayers.ForeColor = System.Drawing.Color.White;
			this.rdoTwoPlayers.Location = new System.Drawing.Point(6, 29);
			this.rdoTwoPlayers.Name = "rdoTwoPlayers";
			this.rdoTwoPlayers.Size = new System.Drawing.Size(85, 17);
			this.rdoTwoPlayers.TabIndex = 0;
			this.rdoTwoPlayers.Text = "2 giocatori";
			this.rdoTwoPlayers.UseVisualStyleBackColor = true;
			this.rdoTwoPlayers.CheckedChanged += new System.EventHandler(this.rdoTwoPlayers_CheckedChanged);
			// 
			// grpMatchType
			// 
			this.grpMatchType.AutoSize = true;
			this.grpMatchType.BackColor = System.Drawing.Color.Transparent;
			this.grpMatchType.Controls.Add(this.rdoOneSet);
			this.grpMatchType.Controls.Add(this.rdoFourSets);
			this.grpMatchType.Controls.Add(this.rdoTwoSets);
			this.grpMatchType.Controls.Add(this.rdoTo41);
			this.grpMatchType.Controls.Add(this.rdoTo31);
			this.grpMatchType.Controls.Add(this.rdoThreeSets);
			this.grpMatchType.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.grpMatchType.ForeColor = System.Drawing.Color.Gold;
			this.grpMatchType.Location = new System.Drawing.Point(12, 12);
			this.grpMatchType.Name = "grpMatchType";
			this.grpMatchType.Size = new System.Drawing.Size(110, 181);
			this.grpMatchType.TabIndex = 1;
			this.grpMatchType.TabStop = false;
			this.grpMatchType.Text = "Tipo di partita";
			// 
			// rdoOneSet
			// 
			this.rdoOneSet.AutoSize = true;
			this.rdoOneSet.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.rdoOneSet.ForeColor = System.Drawing.Color.White;
			this.rdoOneSet.Location = new System.Drawing.Point(6, 29);
			this.rdoOneSet.Name = "rdoOneSet";
			this.rdoOneSet.Size = new System.Drawing.Size(53, 17);
			this.rdoOneSet.TabIndex = 5;
			this.rdoOneSet.Text = "1 set";
			this.rdoOneSet.UseVisualStyleBackColor = true;
			// 
			// rdoFourSets
			// 
			this.rdoFourSets.AutoSize = true;
			this.rdoFourSets.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.rdoFourSets.ForeColor = System.Drawing.Color.White;
			this.rdoFourSets.Location = new System.Drawing.Point(6, 98);
			this.rdoFourSets.Name = "rdoFourSets";
			this.rdoFourSets.Size = new System.Drawing.Size(53, 17);
			this.rdoFourSets.TabIndex = 4;
			this.rdoFourSets.Text = "4 set";
			this.rdoFourSets.UseVisualStyleBackColor = true;
			// 
			// rdoTwoSets
			// 
			this.rdoTwoSets.AutoSize = true;
			this.rdoTwoSets.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.rdoTwoSets.ForeColor = System.Drawing.Color.White;
			this.rdoTwoSets.Location = new System.Drawing.Point(6, 52);
			this.rdoTwoSets.Name = "rdoTwoSets";
			this.rdoTwoSets.Size = new System.Drawing.Size(53, 17);
			this.rdoTwoSets.TabIndex = 3;
			this.rdoTwoSets.Text = "2 set";
			this.rdoTwoSets.UseVisualStyleBackColor = true;
			// 
			// rdoTo41
			// 
			this.rdoTo41.AutoSize = true;
			this.rdoTo41.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.rdoTo41.ForeColor = System.Drawing.Color.White;
			this.rdoTo41.Location = new System.Drawing.Point(6, 144);
			this.rdoTo41.Name = "rdoTo41";
			this.rdoTo41.Size = new System.Drawing.Size(73, 17);
			this.rdoTo41.TabIndex = 2;
			this.rdoTo41.Text = "fino a 41";
			this.rdoTo41.UseVisualStyleBackColor = true;
			// 
			// rdoTo31
			// 
			this.rdoTo31.AutoSize = true;
			this.rdoTo31.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.rdoTo31.ForeColor = System.Drawing.Color.White;
			this.rdoTo31.Location = new System.Drawing.Point(6, 121);
			this.rdoTo31.Name = "rdoTo31";
			this.rdoTo31.Size = new System.Drawing.Size(73, 17);
			this.rdoTo31.TabIndex = 1;
			this.rdoTo31.Text = "fino a 31";
			this.rdoTo31.UseVisualStyleBackColor = true;
			// 
			// rdoThreeSets
			// 
			this.rdoThreeSets.AutoSize = true;
			this.rdoThreeSets.Checked = true;
			this.rdoThreeSets.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.rdoThreeSets.ForeColor = System.Drawing.Color.White;
			this.rdoThreeSets.Location = new System.Drawing.Point(6, 75);
			this.rdoThreeSets.Name = "rdoThreeSets";
			this.rdoThreeSets.Size = new System.Drawing.Size(53, 17);
			this.rdoThreeSets.TabIndex = 0;
			this.rdoThreeSets.TabStop = true;
			this.rdoThreeSets.Text = "3 set";
			this.rdoThreeSets.UseVisualStyleBackColor = true;
			// 
			// btnOK
			// 
			this.btnOK.AutoSize = true;
			this.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.btnOK.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.btnOK.Location = new System.Drawing.Point(307, 170);
			this.btnOK.Name = "btnOK";
			this.btnOK.Size = new System.Drawing.Size(75, 23);
			this.btnOK.TabIndex = 2;
			this.btnOK.Text = "OK";
			this.btnOK.UseVisualStyleBackColor = true;
			this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
			// 
			// btnCancel
			// 
			this.btnCancel.AutoSize = true;
			this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.btnCancel.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.btnCancel.Location = new System.Drawing.Point(226, 170);
			this.btnCancel.Name = "btnCancel";
			this.btnCancel.Size = new System.Drawing.Size(75, 23);
			this.btnCancel.TabIndex = 3;
			this.btnCancel.Text = "Annulla";
			this.btnCancel.UseVisualStyleBackColor = true;
			this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
			// 
			// chkAllowObservers
			// 
			this.chkAllowObservers.AutoSize = true;
			this.chkAllowObservers.BackColor = System.Drawing.Color.Transparent;
			this.chkAllowObservers.Checked = true;
			this.chkAllowObservers.CheckState = System.Windows.Forms.CheckState.Checked;
			this.chkAllowObservers.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.chkAllowObservers.ForeColor = System.Drawing.Color.White;
			this.chkAllowObservers.Location = new System.Drawing.Point(226, 133);
			this.chkAllowObservers.Name = "chkAllowObservers";
			this.chkAllowObservers.Size = new System.Drawing.Size(143, 17);
			this.chkAllowObservers.TabIndex = 4;
			this.chkAllowObservers.Text = "Consenti osservatori";
			this.chkAllowObservers.UseVisualStyleBackColor = false;
			// 
			// grpPosition
			// 
			this.grpPosition.AutoSize = true;
			this.grpPosition.BackColor = System.Drawing.Color.Transparent;
			this.grpPosition.Controls.Add(this.rdoNord);
			this.grpPosition.Controls.Add(this.rdoOvest);
			this.grpPosition.Controls.Add(this.rdoEst);
			this.grpPosition.Controls.Add(this.rdoSud);
			this.grpPosition.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.grpPosition.ForeColor = System.Drawing.Color.Gold;
			this.grpPosition.Location = new System.Drawing.Point(128, 12);
			this.grpPosition.Name = "grpPosition";
			this.grpPosition.Size = new System.Drawing.Size(92, 138);
			this.grpPosition.TabIndex = 5;
			this.grpPosition.TabStop = false;
			this.grpPosition.Text = "Gioca a";
			// 
			// rdoNord
			// 
			this.rdoNord.AutoSize = true;
			this.rdoNord.Checked = true;
			this.rdoNord.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.rdoNord.ForeColor = System.Drawing.Color.White;
			this.rdoNord.Location = new System.Drawing.Point(6, 29);
			this.rdoNord.Name = "rdoNord";
			this.rdoNord.Size = new System.Drawing.Size(51, 17);
			this.rdoNord.TabIndex = 5;
			this.rdoNord.TabStop = true;
			this.rdoNord.Text = "Nord";
			this.rdoNord.UseVisualStyleBackColor = true;
			// 
			// rdoOvest
			// 
			this.rdoOvest.AutoSize = true;
			this.rdoOvest.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.rdoOvest.ForeColor = System.Drawing.Color.White;
			this.rdoOvest.Location = new System.Drawing.Point(6, 98);
			this.rdoOvest.Name = "rdoOvest";
			this.rdoOvest.Size = new System.Drawing.Size(58, 17);
			this.rdoOvest.TabIndex = 4;
			this.rdoOvest.Text = "Ovest";
			this.rdoOvest.UseVisualStyleBackColor = true;
			// 
			// rdoEst
			// 
			this.rdoEst.AutoSize = true;
			this.rdoEst.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.rdoEst.ForeColor = System.Drawing.Color.White;
			this.rdoEst.Location = new System.Drawing.Point(6, 52);
			this.rdoEst.Name = "rdoEst";
			this.rdoEst.Size = new System.Drawing.Size(42, 17);
			this.rdoEst.TabIndex = 3;
			this.rdoEst.Text = "Est";
			this.rdoEst.UseVisualStyleBackColor = true;
			// 
			// rdoSud
			// 
			this.rdoSud.AutoSize = true;
			this.rdoSud.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.rdoSud.ForeColor = System.Drawing.Color.White;
			this.rdoSud.Location = new System.Drawing.Point(6, 75);
			this.rdoSud.Name = "rdoSud";
			this.rdoSud.Size = new System.Drawing.Size(46, 17);
			this.rdoSud.TabIndex = 0;
			this.rdoSud.Text = "Sud";
			this.rdoSud.UseVisualStyleBackColor = true;
			// 
			// TressetteCreateMatch
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.AutoSize = true;
			this.BackgroundImage = global::Ixlarix.LorraNor.ClientApplication.Properties.Resources.TableTexture;
			this.ClientSize = new System.Drawing.Size(394, 205);
			this.ControlBox = false;
			this.Controls.Add(this.grpPosition);
			this.Controls.Add(this.chkAllowObservers);
			this.Controls.Add(this.btnCancel);
			this.Controls.Add(this.btnOK);
			this.Controls.Add(this.grpMatchType);
			this.Controls.Add(this.grpNumberOfPlayers);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "TressetteCreateMatch";
			this.ShowIcon = false;
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			this.Text = "Crea una partita";
			this.grpNumberOfPlayers.ResumeLayout(false);
			this.grpNumberOfPlayers.PerformLayout();
			this.grpMatchType.ResumeLayout(false);
			this.grpMatchType.PerformLayout();
			this.grpPosition.ResumeLayout(false);
			this.grpPosition.PerformLayout();
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion
		
		#region Properties
		/// <summary>
		/// Read after the dialog closes. Like the other three properties, it returns the committed
		/// field, not the current radio state.
		/// </summary>
		public Ixlarix.GameManagement.OnTablePosition	 Position
		{
			get{	return this.matchPosition;		}
		}
		
		public Ixlarix.GameManagement.Types.MatchType	NumberOfPlayers
		{
			get{	return this.numberOfPlayers;	}
		}
		
		public Ixlarix.GameManagement.Types.MatchSetType	MatchSetType
		{
			get{	return this.matchSetType;		}
		}
		
		public bool								AllowObservers
		{
			get{	return this.allowObservers;		}
		}
		#endregion
		
		public TressetteCreateMatch()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
			
			this.allowObservers = true;
			
			this.matchPosition	 = Ixlarix.GameManagement.OnTablePosition.Nord;
			this.rdoNord.Checked = true;
			
			this.numberOfPlayers	 = Ixlarix.GameManagement.Types.MatchType.FourPlayer;
			this.rdoFourPlayers.Checked = true;
			
			// rdoFourPlayers is already checked by the designer, so assigning true again raises no
			// CheckedChanged event. Calling the handler directly is what enables all four seat
			// buttons.
			this.rdoFourPlayers_CheckedChanged(this, new EventArgs());
			
			this.matchSetType		= Ixlarix.GameManagement.Types.MatchSetType.To31;
			// Checking this unchecks rdoThreeSets, the designer default, because both sit in
			// grpMatchType. The field and the controls then agree on To31.
			this.rdoTo31.Checked	= true;

		}
		
		/// <summary>
		/// Each group is tested in if-chain order and the first checked button wins. Player count
		/// and set type fall back to NotSpecified when nothing in their group is checked.
		/// </summary>
		private void btnOK_Click(object sender, System.EventArgs e)
		{
			if(this.rdoTwoPlayers.Checked)
			{
				this.numberOfPlayers = Ixlarix.GameManagement.Types.MatchType.TwoPlayer;
			}
			else if(this.rdoThreePlayers.Checked)
			{
				this.numberOfPlayers = Ixlarix.GameManagement.Types.MatchType.ThreePlayer;
			}
			else if(this.rdoFourPlayers.Checked)
			{
				this.numberOfPlayers = Ixlarix.GameManagement.Types.MatchType.FourPlayer;
			}
			else
			{
				this.numberOfPlayers = Ixlarix.GameManagement.Types.MatchType.NotSpecified;
			}

			
			if(this.rdoOneSet.Checked)
			{
				this.matchSetType = Ixlarix.GameManagement.Types.MatchSetType.UnSet;
			}
			else if(this.rdoTwoSets.Checked)
			{
				this.matchSetType = Ixlarix.GameManagement.Types.MatchSetType.DueSet;
			}
			else if(this.rdoThreeSets.Checked)
			{
				this.matchSetType = Ixlarix.GameManagement.Types.MatchSetType.TreSet;
			}
			else if(this.rdoFourSets.Checked)
			{
				this.matchSetType = Ixlarix.GameManagement.Types.MatchSetType.QuattroSet;
			}
			else if(this.rdoTo31.Checked)
			{
				this.matchSetType = Ixlarix.GameManagement.Types.MatchSetType.To31;
			}
			else if(this.rdoTo41.Checked)
			{
				this.matchSetType = Ixlarix.GameManagement.Types.MatchSetType.To41;
			}
			else
			{
				this.matchSetType = Ixlarix.GameManagement.Types.MatchSetType.NotSpecified;
			}
			
			
			// There is no else branch here: if no seat is checked, matchPosition keeps its
			// previous value, which is Nord after construction.
			if(this.rdoNord.Checked)
			{
				this.matchPosition = Ixlarix.GameManagement.OnTablePosition.Nord;	
			}
			else if(this.rdoEst.Checked)
			{
				this.matchPosition = Ixlarix.GameManagement.OnTablePosition.Est;	
			}
			else if(this.rdoSud.Checked)
			{
				this.matchPosition = Ixlarix.GameManagement.OnTablePosition.Sud;	
			}
			else if(this.rdoOvest.Checked)
			{
				this.matchPosition = Ixlarix.GameManagement.OnTablePosition.Ovest;	
			}
			
			
			this.allowObservers = this.chkAllowObservers.Checked;
			
			
			// btnOK also carries DialogResult.OK. Setting it here closes the modal dialog once the
			// fields are filled.
			this.DialogResult = DialogResult.OK;
		}

		private void btnCancel_Click(object sender, System.EventArgs e)
		{
			this.DialogResult		 = DialogResult.Cancel;
			
			// After Cancel the properties report observers allowed, Nord, TwoPlayer and TreSet.
			// These differ from the constructor's FourPlayer and To31.
			this.allowObservers		 = true;
			
			this.matchPosition		 = Ixlarix.GameManagement.OnTablePosition.Nord;
			this.numberOfPlayers	 = Ixlarix.GameManagement.Types.MatchType.TwoPlayer;
			this.matchSetType		 = Ixlarix.GameManagement.Types.MatchSetType.TreSet;
		}

		/// <summary>
		/// CheckedChanged fires on both check and uncheck, so this handler restricts seats to Nord
		/// and Est either way. No handler is attached to rdoThreePlayers.
		/// </summary>
		private void rdoTwoPlayers_CheckedChanged(object sender, System.EventArgs e)
		{
			this.rdoNord.Enabled	= true;
			this.rdoEst.Enabled		= true;
			this.rdoOvest.Enabled	= false;
			this.rdoSud.Enabled		= false;
			

			// Moving the selection keeps the chosen seat among the enabled ones; for example, a
			// checked Sud becomes Nord.
			if(this.rdoOvest.Checked || this.rdoSud.Checked)
			{
				this.rdoNord.Checked	= true;
			}
			
		}

		/// <summary>
		/// Re-enables every seat. It runs on uncheck as well as check, since it is wired to
		/// CheckedChanged.
		/// </summary>
		private void rdoFourPlayers_CheckedChanged(object sender, System.EventArgs e)
		{
			this.rdoNord.Enabled	= true;
			this.rdoEst.Enabled		= true;
			this.rdoOvest.Enabled	= true;
			this.rdoSud.Enabled		= true;
			
		}
	}
}
