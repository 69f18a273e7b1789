using System;
using System.Drawing;
using System.Windows.Forms;

using Ixlarix.LorraNor.OtherCards;

namespace Ixlarix.LorraNor.ClientApplication
{
	/// <summary>
	/// "Opzioni": the settings kept by LorraNorConfiguration; OK stores them in the registry.
	/// </summary>
	public class OptionsDialog : System.Windows.Forms.Form
	{
		private System.Windows.Forms.Label lblCardDimension;
		private System.Windows.Forms.ComboBox cmbCardDimension;
		private System.Windows.Forms.Label lblCardsType;
		private System.Windows.Forms.ComboBox cmbCardsType;
		private System.Windows.Forms.Label lblOwnSideColor;
		private System.Windows.Forms.ComboBox cmbOwnSideColor;
		private System.Windows.Forms.Label lblSounds;
		private System.Windows.Forms.CheckedListBox lstSounds;
		private System.Windows.Forms.CheckBox chkEmoticons;
		private System.Windows.Forms.Label lblChatFont;
		private System.Windows.Forms.Button btnChatFont;
		private System.Windows.Forms.Button btnChatColor;
		private System.Windows.Forms.Button btnOK;
		private System.Windows.Forms.Button btnCancel;

		private FontDialog fontDialog;
		private ColorDialog colorDialog;
		private string chatFontName;
		private float chatFontSize;
		private string chatFontColor;

		/// <summary>
		/// The sounds, in the order of the list.
		/// </summary>
		private static readonly string[] SOUNDS = new string[] { "Trillo", "Il tuo turno", "Pozzetto", "Pinella", "Burraco", "Mossa sbagliata", "Inizio mano", "Fine mano", "Vincitori", "Perdenti" };

		public OptionsDialog(FontDialog fontDialog, ColorDialog colorDialog)
		{
			InitializeComponent();
			this.fontDialog = fontDialog;
			this.colorDialog = colorDialog;

			cmbCardDimension.DataSource = Enum.GetValues(typeof(CardDimension));
			cmbCardsType.DataSource = Enum.GetValues(typeof(OtherCardsType));
			cmbOwnSideColor.DataSource = Enum.GetValues(typeof(OwnSideColorEnum));
			lstSounds.Items.AddRange(SOUNDS);
			this.Load += new EventHandler(OptionsDialog_Load);
			this.btnOK.Click += new EventHandler(btnOK_Click);
			this.btnChatFont.Click += new EventHandler(btnChatFont_Click);
			this.btnChatColor.Click += new EventHandler(btnChatColor_Click);
		}

		private bool[] SoundsEnabled
		{
			get
			{
				return new bool[] { LorraNorConfiguration.TrillSoundEnabled, LorraNorConfiguration.YourTurnSoundEnabled, LorraNorConfiguration.PozzettoSoundEnabled,
					LorraNorConfiguration.PinellaSoundEnabled, LorraNorConfiguration.BurracoSoundEnabled, LorraNorConfiguration.WrongMoveSoundEnabled,
					LorraNorConfiguration.StartSetSoundEnabled, LorraNorConfiguration.EndSetSoundEnabled, LorraNorConfiguration.WinnersSoundEnabled,
					LorraNorConfiguration.LoosersSoundEnabled };
			}
		}

		private void OptionsDialog_Load(object sender, EventArgs e)
		{
			cmbCardDimension.SelectedItem = LorraNorConfiguration.DefaultCardDimension;
			cmbCardsType.SelectedItem = LorraNorConfiguration.OtherCardsType;
			cmbOwnSideColor.SelectedItem = LorraNorConfiguration.OwnSideColor;
			bool[] sounds = SoundsEnabled;
			for (int i = 0; i < sounds.Length; i++)
			{
				lstSounds.SetItemChecked(i, sounds[i]);
			}
			chkEmoticons.Checked = LorraNorConfiguration.EmoticonsEnabled;
			chatFontName = LorraNorConfiguration.FontName;
			chatFontSize = LorraNorConfiguration.FontDimension;
			chatFontColor = LorraNorConfiguration.FontColor;
			ShowChatFont();
		}

		private void ShowChatFont()
		{
			lblChatFont.Text = "Chat: " + chatFontName + " " + chatFontSize + ", " + chatFontColor;
			lblChatFont.ForeColor = ColorTranslator.FromHtml(chatFontColor);
		}

		private void btnChatFont_Click(object sender, EventArgs e)
		{
			fontDialog.Font = new Font(chatFontName, chatFontSize);
			if (fontDialog.ShowDialog(this) == DialogResult.OK)
			{
				chatFontName = fontDialog.Font.Name;
				chatFontSize = fontDialog.Font.Size;
				ShowChatFont();
			}
		}

		private void btnChatColor_Click(object sender, EventArgs e)
		{
			colorDialog.Color = ColorTranslator.FromHtml(chatFontColor);
			if (colorDialog.ShowDialog(this) == DialogResult.OK)
			{
				chatFontColor = ColorTranslator.ToHtml(Color.FromArgb(colorDialog.Color.ToArgb()));
				ShowChatFont();
			}
		}

		private void btnOK_Click(object sender, EventArgs e)
		{
			LorraNorConfiguration.DefaultCardDimension = (CardDimension)cmbCardDimension.SelectedItem;
			LorraNorConfiguration.OtherCardsType = (OtherCardsType)cmbCardsType.SelectedItem;
			LorraNorConfiguration.OwnSideColor = (OwnSideColorEnum)cmbOwnSideColor.SelectedItem;
			LorraNorConfiguration.TrillSoundEnabled = lstSounds.GetItemChecked(0);
			LorraNorConfiguration.YourTurnSoundEnabled = lstSounds.GetItemChecked(1);
			LorraNorConfiguration.PozzettoSoundEnabled = lstSounds.GetItemChecked(2);
			LorraNorConfiguration.PinellaSoundEnabled = lstSounds.GetItemChecked(3);
			LorraNorConfiguration.BurracoSoundEnabled = lstSounds.GetItemChecked(4);
			LorraNorConfiguration.WrongMoveSoundEnabled = lstSounds.GetItemChecked(5);
			LorraNorConfiguration.StartSetSoundEnabled = lstSounds.GetItemChecked(6);
			LorraNorConfiguration.EndSetSoundEnabled = lstSounds.GetItemChecked(7);
			LorraNorConfiguration.WinnersSoundEnabled = lstSounds.GetItemChecked(8);
			LorraNorConfiguration.LoosersSoundEnabled = lstSounds.GetItemChecked(9);
			LorraNorConfiguration.EmoticonsEnabled = chkEmoticons.Checked;
			LorraNorConfiguration.FontName = chatFontName;
			LorraNorConfiguration.FontDimension = chatFontSize;
			LorraNorConfiguration.FontColor = chatFontColor;
		}

		private void InitializeComponent()
		{
			this.lblCardDimension = new System.Windows.Forms.Label();
			this.cmbCardDimension = new System.Windows.Forms.ComboBox();
			this.lblCardsType = new System.Windows.Forms.Label();
			this.cmbCardsType = new System.Windows.Forms.ComboBox();
			this.lblOwnSideColor = new System.Windows.Forms.Label();
			this.cmbOwnSideColor = new System.Windows.Forms.ComboBox();
			this.lblSounds = new System.Windows.Forms.Label();
			this.lstSounds = new System.Windows.Forms.CheckedListBox();
			this.chkEmoticons = new System.Windows.Forms.CheckBox();
			this.lblChatFont = new System.Windows.Forms.Label();
			this.btnChatFont = new System.Windows.Forms.Button();
			this.btnChatColor = new System.Windows.Forms.Button();
			this.btnOK = new System.Windows.Forms.Button();
			this.btnCancel = new System.Windows.Forms.Button();
			this.SuspendLayout();
			// 
			// lblCardDimension
			// 
			this.lblCardDimension.AutoSize = true;
			this.lblCardDimension.Location = new System.Drawing.Point(12, 15);
			this.lblCardDimension.Name = "lblCardDimension";
			this.lblCardDimension.Text = "Dimensione carte:";
			// 
			// cmbCardDimension
			// 
			this.cmbCardDimension.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cmbCardDimension.Location = new System.Drawing.Point(140, 12);
			this.cmbCardDimension.Name = "cmbCardDimension";
			this.cmbCardDimension.Size = new System.Drawing.Size(160, 21);
			this.cmbCardDimension.TabIndex = 0;
			// 
			// lblCardsType
			// 
			this.lblCardsType.AutoSize = true;
			this.lblCardsType.Location = new System.Drawing.Point(12, 42);
			this.lblCardsType.Name = "lblCardsType";
			this.lblCardsType.Text = "Tipo di carte:";
			// 
			// cmbCardsType
			// 
			this.cmbCardsType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cmbCardsType.Location = new System.Drawing.Point(140, 39);
			this.cmbCardsType.Name = "cmbCardsType";
			this.cmbCardsType.Size = new System.Drawing.Size(160, 21);
			this.cmbCardsType.TabIndex = 1;
			// 
			// lblOwnSideColor
			// 
			this.lblOwnSideColor.AutoSize = true;
			this.lblOwnSideColor.Location = new System.Drawing.Point(12, 69);
			this.lblOwnSideColor.Name = "lblOwnSideColor";
			this.lblOwnSideColor.Text = "Colore del mio lato:";
			// 
			// cmbOwnSideColor
			// 
			this.cmbOwnSideColor.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cmbOwnSideColor.Location = new System.Drawing.Point(140, 66);
			this.cmbOwnSideColor.Name = "cmbOwnSideColor";
			this.cmbOwnSideColor.Size = new System.Drawing.Size(160, 21);
			this.cmbOwnSideColor.TabIndex = 2;
			// 
			// lblSounds
			// 
			this.lblSounds.AutoSize = true;
			this.lblSounds.Location = new System.Drawing.Point(12, 96);
			this.lblSounds.Name = "lblSounds";
			this.lblSounds.Text = "Suoni:";
			// 
			// lstSounds
			// 
			this.lstSounds.CheckOnClick = true;
			this.lstSounds.Location = new System.Drawing.Point(140, 93);
			this.lstSounds.Name = "lstSounds";
			this.lstSounds.Size = new System.Drawing.Size(160, 154);
			this.lstSounds.TabIndex = 3;
			// 
			// chkEmoticons
			// 
			this.chkEmoticons.AutoSize = true;
			this.chkEmoticons.Location = new System.Drawing.Point(140, 255);
			this.chkEmoticons.Name = "chkEmoticons";
			this.chkEmoticons.TabIndex = 4;
			this.chkEmoticons.Text = "Emoticons nella chat";
			// 
			// lblChatFont
			// 
			this.lblChatFont.AutoSize = true;
			this.lblChatFont.Location = new System.Drawing.Point(12, 284);
			this.lblChatFont.Name = "lblChatFont";
			// 
			// btnChatFont
			// 
			this.btnChatFont.Location = new System.Drawing.Point(140, 305);
			this.btnChatFont.Name = "btnChatFont";
			this.btnChatFont.Size = new System.Drawing.Size(78, 23);
			this.btnChatFont.TabIndex = 5;
			this.btnChatFont.Text = "Carattere...";
			// 
			// btnChatColor
			// 
			this.btnChatColor.Location = new System.Drawing.Point(222, 305);
			this.btnChatColor.Name = "btnChatColor";
			this.btnChatColor.Size = new System.Drawing.Size(78, 23);
			this.btnChatColor.TabIndex = 6;
			this.btnChatColor.Text = "Colore...";
			// 
			// btnOK
			// 
			this.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.btnOK.Location = new System.Drawing.Point(144, 345);
			this.btnOK.Name = "btnOK";
			this.btnOK.Size = new System.Drawing.Size(75, 23);
			this.btnOK.TabIndex = 7;
			this.btnOK.Text = "OK";
			// 
			// btnCancel
			// 
			this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.btnCancel.Location = new System.Drawing.Point(225, 345);
			this.btnCancel.Name = "btnCancel";
			this.btnCancel.Size = new System.Drawing.Size(75, 23);
			this.btnCancel.TabIndex = 8;
			this.btnCancel.Text = "Annulla";
			// 
			// OptionsDialog
			// 
			this.AcceptButton = this.btnOK;
			this.CancelButton = this.btnCancel;
			this.ClientSize = new System.Drawing.Size(314, 380);
			this.Controls.Add(this.lblCardDimension);
			this.Controls.Add(this.cmbCardDimension);
			this.Controls.Add(this.lblCardsType);
			this.Controls.Add(this.cmbCardsType);
			this.Controls.Add(this.lblOwnSideColor);
			this.Controls.Add(this.cmbOwnSideColor);
			this.Controls.Add(this.lblSounds);
			this.Controls.Add(this.lstSounds);
			this.Controls.Add(this.chkEmoticons);
			this.Controls.Add(this.lblChatFont);
			this.Controls.Add(this.btnChatFont);
			this.Controls.Add(this.btnChatColor);
			this.Controls.Add(this.btnOK);
			this.Controls.Add(this.btnCancel);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "OptionsDialog";
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Opzioni";
			this.ResumeLayout(false);
			this.PerformLayout();
		}
	}
}
