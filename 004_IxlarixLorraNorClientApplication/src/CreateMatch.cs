/*
 * Implements a modal dialog where the player sets up a new match: number of players, set count,
 * table seat, turn length, whether observers may join, and an optional password. While the dialog
 * is open, the handlers keep the controls consistent: two players limit the seats to Nord and Est,
 * and the password gate enables or disables OK. When OK is clicked, btnOK_Click copies the checked
 * controls into private fields, which the caller reads through the read-only properties after the
 * dialog closes. Cancel restores most of those fields to their defaults.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Text.RegularExpressions;

using Ixlarix.GameManagement;
using Ixlarix.GameManagement.Types;

namespace Ixlarix.LorraNor.ClientApplication
{
	/// <summary>
	/// Descrizione di riepilogo per CreateMatch.
	/// </summary>
	public class CreateMatch : System.Windows.Forms.Form
	{
        /// <summary>
        /// Result fields, written by btnOK_Click (or reset by btnCancel_Click) and exposed through
        /// the properties below; callers should read them only after the dialog returns.
        /// </summary>
        private MatchType numberOfPlayers;
		private MatchSetType matchSetType;
		private OnTablePosition matchPosition;
		private bool allowObservers;
        /// <summary>
        /// Stays empty until OK is clicked; afterwards it always begins with "|**" and "**|"
        /// markers.
        /// </summary>
        private string passwordTavolo = "";
		/// <summary>
        /// Variabile di progettazione necessaria.
		/// </summary>
		private System.ComponentModel.Container components = null;
		private System.Windows.Forms.GroupBox grpNumberOfPlayers;
		private System.Windows.Forms.RadioButton rdoFourPlayers;
		private System.Windows.Forms.RadioButton rdoThreePlayers;
		private System.Windows.Forms.RadioButton rdoTwoPlayers;
		private System.Windows.Forms.GroupBox grpMatchType;
		private System.Windows.Forms.RadioButton rdoFreeMatch;
		private System.Windows.Forms.RadioButton rdoFiveSets;
		private System.Windows.Forms.RadioButton rdoThreeSets;
		private System.Windows.Forms.Button btnOK;
		private System.Windows.Forms.Button btnCancel;
        /// <summary>
        /// Seat chosen at OK time; if no seat button is checked, the previous value (Nord by
        /// default) is kept.
        /// </summary>
        public OnTablePosition Position 
        {
            get 
            {
                return matchPosition;
            }
        }

        public MatchType NumberOfPlayers 
        {
            get 
            {
                return numberOfPlayers;
            }
        }

        public MatchSetType MatchSetType 
        {
            get 
            {
                return matchSetType;
            }
        }

        public bool AllowObservers 
        {
            get 
            {
                return allowObservers;
            }
        }
        private System.Windows.Forms.RadioButton rdoOneSet;
        private System.Windows.Forms.RadioButton rdoFourSets;
        private System.Windows.Forms.RadioButton rdoTwoSets;
        private System.Windows.Forms.CheckBox chkAllowObservers;
        private System.Windows.Forms.GroupBox grpPosition;
        private System.Windows.Forms.RadioButton rdoNord;
        private System.Windows.Forms.RadioButton rdoOvest;
        private System.Windows.Forms.RadioButton rdoEst;
        private System.Windows.Forms.RadioButton rdoSud;
        private System.Windows.Forms.GroupBox grpInvito;
        private System.Windows.Forms.CheckBox chkInvito;
        private Label label1;
        private TextBox txtPassword;
        private ErrorProvider errProvider;
        private RadioButton rbTavolo;
        private RadioButton rbSocio;

        public string PasswordTavolo 
        {
            get 
            {
                return passwordTavolo;
            }
        }

        private GroupBox grpDurataTurno;
        private RadioButton rb120;
        private RadioButton rb60;
        private RadioButton rb30;

        /// <summary>
        /// Turn length picked in the Durata turno group; 120 is both the default and the fallback
        /// when neither 30 nor 60 is checked.
        /// </summary>
        private int timeMoreTenCards = 120;

        public int TimeMoreTenCards 
        {
            get 
            {
                return timeMoreTenCards;
            }
        }

		/// <summary>
		/// The constructor sets the result fields to the same defaults as the pre-checked controls,
		/// so the properties are meaningful even before OK.
		/// </summary>
		public CreateMatch()
		{
			//
			// Necessario per la creazione di finestre di progettazione Windows Form
			//
			InitializeComponent();

            allowObservers = true;
            matchPosition = OnTablePosition.Nord;
			rdoNord.Checked = true;
			numberOfPlayers = MatchType.TwoPlayer;
			rdoTwoPlayers.Checked = true;
			matchSetType = MatchSetType.TreSet;
			rdoThreeSets.Checked = true;
            // Checking Tavolo overrides the designer's pre-checked Socio, and Socio stays disabled
            // until four players are chosen.
            rbTavolo.Checked = true;
            rbSocio.Enabled = false;
            // Hooking TextChanged as well as Leave revalidates on every keystroke, so OK
            // re-enables as soon as the text becomes valid.
            txtPassword.TextChanged += new EventHandler(txtPassword_Leave);
            txtPassword.Leave += new EventHandler(txtPassword_Leave);
		}

        /// <summary>
        /// Validates the password only while the invitation box is checked, and gates OK on the
        /// result. It reports the problem beside the control through the ErrorProvider.
        /// </summary>
        private void txtPassword_Leave(object sender, EventArgs e) 
        {
            if(!chkInvito.Checked) 
            {
                return;
            }
            Regex passwordValidator;
            // Accepts 5 to 10 ASCII letters or digits only, for example "abc12" passes, while
            // "abc1" (too short) and "ab_12" (underscore) fail.
            string passwordPattern = @"(?!^[a-zA-Z0-9]$)^([a-zA-Z0-9]{5,10})$";

            passwordValidator = new Regex(passwordPattern);

			Control ctrl = (Control)sender;
			if (passwordValidator.IsMatch(ctrl.Text)) 
            {
                // An empty error string clears the icon shown by an earlier failure.
                errProvider.SetError(ctrl, "");
                btnOK.Enabled = true;
			}
			else 
            {
                errProvider.SetError(ctrl, "La password deve essere lunga almeno " +
                    "5 caratteri e massimo 10 e deve essere composta da lettere o numeri.");
                btnOK.Enabled = false;
			}
        }

        /// <summary>
        /// Maps each checked radio button to its enum value, falling back to NotSpecified when none
        /// in a group is checked. Because btnOK's DialogResult is OK, the dialog closes after this
        /// handler runs.
        /// </summary>
        private void btnOK_Click(object sender, System.EventArgs e)
        {
            if(this.rdoTwoPlayers.Checked) 
            {
                numberOfPlayers = MatchType.TwoPlayer;
            }
            else if(this.rdoThreePlayers.Checked) 
            {
                numberOfPlayers = MatchType.ThreePlayer;
            } 
            else if(this.rdoFourPlayers.Checked) 
            {
                numberOfPlayers = MatchType.FourPlayer;
            } 
            else 
            {
                numberOfPlayers = MatchType.NotSpecified;
            }

            if(this.rdoOneSet.Checked) 
            {
                matchSetType = MatchSetType.UnSet;
            } 
            else if(this.rdoTwoSets.Checked) 
            {
                matchSetType = MatchSetType.DueSet;
            } 
            else if(this.rdoThreeSets.Checked) 
            {
                matchSetType = MatchSetType.TreSet;
            } 
            else if(this.rdoFourSets.Checked) 
            {
                matchSetType = MatchSetType.QuattroSet;
            } 
            else if(this.rdoFiveSets.Checked) 
            {
                matchSetType = MatchSetType.CinqueSet;
            }
            else if(this.rdoFreeMatch.Checked) 
            {
                matchSetType = MatchSetType.Libera;
            }
            else 
            {
                matchSetType = MatchSetType.NotSpecified;
            }

            if(this.rdoNord.Checked) 
            {
                matchPosition = OnTablePosition.Nord;
            }
            else if(this.rdoEst.Checked) 
            {
                matchPosition = OnTablePosition.Est;
            }
            else if(this.rdoSud.Checked) 
            {
                matchPosition = OnTablePosition.Sud;
            }
            else if(this.rdoOvest.Checked) 
            {
                matchPosition = OnTablePosition.Ovest;
            }

            if(rb30.Checked)
            {
                timeMoreTenCards = 30;
            }
            else if(rb60.Checked)
            {
                timeMoreTenCards = 60;
            }
            else
            {
                timeMoreTenCards = 120;
            }

            allowObservers = this.chkAllowObservers.Checked;
            // Builds the table password from the seat and the typed text, for example seat Est,
            // Tavolo and "abc12" give "|**est**|abc12", and Socio gives "|**socioest**|abc12".
            // Without an invitation the marker is just "|****|".
            if(chkInvito.Checked) 
            {
                if(rbSocio.Checked)
                {
                    passwordTavolo = "|**socio" + matchPosition.ToString().ToLower() + "**|" + txtPassword.Text;
                }
                else
                {
                    passwordTavolo = "|**" + matchPosition.ToString().ToLower() + "**|" + txtPassword.Text;
                }
            } 
            else 
            {
                passwordTavolo = "|****|";
            }
            this.DialogResult = DialogResult.OK;
        }

        /// <summary>
        /// Resets the player, set, seat and observer fields to the constructor defaults;
        /// timeMoreTenCards and passwordTavolo keep whatever they last held.
        /// </summary>
        private void btnCancel_Click(object sender, System.EventArgs e)
        {
            this.DialogResult = DialogResult.Cancel;
            allowObservers = true;
            matchPosition = OnTablePosition.Nord;
            numberOfPlayers = MatchType.TwoPlayer;
            matchSetType = MatchSetType.TreSet;
        }

        /// <summary>
        /// CheckedChanged fires on both checking and unchecking, and this handler does not test
        /// which one happened. It limits the seats to Nord and Est, moving a disabled Ovest or Sud
        /// choice back to Nord, and forces Tavolo because Socio is disabled here.
        /// </summary>
        private void rdoTwoPlayers_CheckedChanged(object sender, System.EventArgs e)
        {
            rdoNord.Enabled = true;
            rdoEst.Enabled = true;
            rdoOvest.Enabled = false;
            rdoSud.Enabled = false;
			if (rdoOvest.Checked || rdoSud.Checked) 
            {
				rdoNord.Checked = true;
			}
            if(rbSocio.Checked)
            {
                rbTavolo.Checked = true;
            }
            rbSocio.Enabled = false;
        }

        /// <summary>
        /// Four players make all four seats and the Socio option available, and switch a Tavolo
        /// choice to Socio.
        /// </summary>
        private void rdoFourPlayers_CheckedChanged(object sender, System.EventArgs e)
        {
            rdoNord.Enabled = true;
            rdoEst.Enabled = true;
            rdoOvest.Enabled = true;
            rdoSud.Enabled = true;
            rbSocio.Enabled = true;
            if(rbTavolo.Checked)
            {
                rbSocio.Checked = true;
            }
        }

        /// <summary>
        /// Clearing the text fires TextChanged and thus txtPassword_Leave. When the box is checked,
        /// the empty text fails validation, so OK stays disabled until a valid password is typed.
        /// </summary>
        private void chkInvito_CheckedChanged(object sender, System.EventArgs e)
        {
            if(chkInvito.Checked) 
            {
                txtPassword.Enabled = true;
                btnOK.Enabled = false;
            } 
            else 
            {
                txtPassword.Enabled = false;
                btnOK.Enabled = true;
            }
            txtPassword.Text = "";
        }
		/// <summary>
		/// Pulire le risorse in uso.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// Only a disposing call releases the designer components (which include errProvider);
			// the base Form disposal runs in either case.
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Codice generato da Progettazione Windows Form
		/// <summary>
		/// Metodo necessario per il supporto della finestra di progettazione. Non modificare
		/// il contenuto del metodo con l'editor di codice.
		/// </summary>
		private void InitializeComponent()
		{
            this.components = new System.ComponentModel.Container();
            this.grpNumberOfPlayers = new System.Windows.Forms.GroupBox();
            this.rdoFourPlayers = new System.Windows.Forms.RadioButton();
            this.rdoThreePlayers = new System.Windows.Forms.RadioButton();
            this.rdoTwoPlayers = new System.Windows.Forms.RadioButton();
            this.grpMatchType = new System.Windows.Forms.GroupBox();
            this.rdoOneSet = new System.Windows.Forms.RadioButton();
            this.rdoFourSets = new System.Windows.Forms.RadioButton();
            this.rdoTwoSets = new System.Windows.Forms.RadioButton();
            this.rdoFreeMatch = new System.Windows.Forms.RadioButton();
            this.rdoFiveSets = new System.Windows.Forms.RadioButton();
            this.rdoThreeSets = new System.Windows.Forms.RadioButton();
            this.btnOK = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.chkAllowObservers = new System.Windows.Forms.CheckBox();
            this.grpPosition = new System.Windows.Forms.GroupBox();
            this.rdoNord = new System.Windows.Forms.RadioButton();
            this.rdoOvest = new System.Windows.Forms.RadioButton();
            this.rdoEst = new System.Windows.Forms.RadioButton();
            this.rdoSud = new System.Windows.Forms.RadioButton();
            this.grpInvito = new System.Windows.Forms.GroupBox();
            this.rbSocio = new System.Windows.Forms.RadioButton();
            this.rbTavolo = new System.Windows.Forms.RadioButton();
            this.label1 = new System.Windows.Forms.Label();
            this.txtPassword = new System.Windows.Forms.TextBox();
            this.chkInvito = new System.Windows.Forms.CheckBox();
            this.errProvider = new System.Windows.Forms.ErrorProvider(this.components);
            this.grpDurataTurno = new System.Windows.Forms.GroupBox();
            this.rb60 = new System.Windows.Forms.RadioButton();
            this.rb30 = new System.Windows.Forms.RadioButton();
            this.rb120 = new System.Windows.Forms.RadioButton();
            this.grpNumberOfPlayers.SuspendLayout();
            this.grpMatchType.SuspendLayout();
            this.grpPosition.SuspendLayout();
            this.grpInvito.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.errProvider)).BeginInit();
            this.grpDurataTurno.SuspendLayout();
            this.SuspendLayout();
            // 
            // grpNumberOfPlayers
            // 
            this.grpNumberOfPlayers.AutoSize = true;
            this.grpNumberOfPlayers.BackColor = System.Drawing.Color.Transparent;
            this.grpNumberOfPlayers.Controls.Add(this.rdoFourPlayers);
            this.grpNumberOfPlayers.Controls.Add(this.rdoTwoPlayers);
            this.grpNumberOfPlayers.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
            this.grpNumberOfPlayers.ForeColor = System.Drawing.Color.Gold;
            this.grpNumberOfPlayers.Location = new System.Drawing.Point(128, 76);
            this.grpNumberOfPlayers.Name = "grpNumberOfPlayers";
            this.grpNumberOfPlayers.Size = new System.Drawing.Size(246, 55);
            this.grpNumberOfPlayers.TabIndex = 0;
            this.grpNumberOfPlayers.TabStop = false;
            this.grpNumberOfPlayers.Text = "N°di giocatori";
            // 
            // rdoFourPlayers
            // 
            this.rdoFourPlayers.AutoSize = true;
            this.rdoFourPlayers.ForeColor = System.Drawing.Color.White;
            this.rdoFourPlayers.Location = new System.Drawing.Point(111, 16);
            this.rdoFourPlayers.Name = "rdoFourPlayers";
            this.rdoFourPlayers.Size = new System.Drawing.Size(85, 17);
            this.rdoFourPlayers.TabIndex = 2;
            this.rdoFourPlayers.Text = "4 giocatori";
            this.rdoFourPlayers.UseVisualStyleBackColor = true;
            this.rdoFourPlayers.CheckedChanged += new System.EventHandler(this.rdoFourPlayers_CheckedChanged);
            // 
            // rdoThreePlayers
            // 
            this.rdoThreePlayers.AutoSize = true;
            this.rdoThreePlayers.Enabled = false;
            this.rdoThreePlayers.ForeColor = System.Drawing.Color.White;
            this.rdoThreePlayers.Location = new System.Drawing.Point(18, 185);
            this.rdoThreePlayers.Name = "rdoThreePlayers";
            this.rdoThreePlayers.Size = new System.Drawing.Size(74, 17);
            this.rdoThreePlayers.TabIndex = 1;
            this.rdoThreePlayers.Text = "3 giocatori";
            this.rdoThreePlayers.UseVisualStyleBackColor = true;
            this.rdoThreePlayers.Visible = false;
            // 
            // rdoTwoPlayers
            // 
            this.rdoTwoPlayers.AutoSize = true;
            this.rdoTwoPlayers.Checked = true;
            this.rdoTwoPlayers.ForeColor = System.Drawing.Color.White;
            this.rdoTwoPlayers.Location = new System.Drawing.Point(6, 18);
            this.rdoTwoPlayers.Name = "rdoTwoPlayers";
            this.rdoTwoPlayers.Size = new System.Drawing.Size(85, 17);
            this.rdoTwoPlayers.TabIndex = 0;
            this.rdoTwoPlayers.TabStop = true;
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
            this.grpMatchType.Controls.Add(this.rdoFreeMatch);
            this.grpMatchType.Controls.Add(this.rdoFiveSets);
            this.grpMatchType.Controls.Add(this.rdoThreeSets);
            this.grpMatchType.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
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
            this.rdoOneSet.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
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
            this.rdoFourSets.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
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
            this.rdoTwoSets.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
            this.rdoTwoSets.ForeColor = System.Drawing.Color.White;
            this.rdoTwoSets.Location = new System.Drawing.Point(6, 52);
            this.rdoTwoSets.Name = "rdoTwoSets";
            this.rdoTwoSets.Size = new System.Drawing.Size(53, 17);
            this.rdoTwoSets.TabIndex = 3;
            this.rdoTwoSets.Text = "2 set";
            this.rdoTwoSets.UseVisualStyleBackColor = true;
            // 
            // rdoFreeMatch
            // 
            this.rdoFreeMatch.AutoSize = true;
            this.rdoFreeMatch.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
            this.rdoFreeMatch.ForeColor = System.Drawing.Color.White;
            this.rdoFreeMatch.Location = new System.Drawing.Point(6, 144);
            this.rdoFreeMatch.Name = "rdoFreeMatch";
            this.rdoFreeMatch.Size = new System.Drawing.Size(98, 17);
            this.rdoFreeMatch.TabIndex = 2;
            this.rdoFreeMatch.Text = "libera a 2005";
            this.rdoFreeMatch.UseVisualStyleBackColor = true;
            // 
            // rdoFiveSets
            // 
            this.rdoFiveSets.AutoSize = true;
            this.rdoFiveSets.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
            this.rdoFiveSets.ForeColor = System.Drawing.Color.White;
            this.rdoFiveSets.Location = new System.Drawing.Point(6, 121);
            this.rdoFiveSets.Name = "rdoFiveSets";
            this.rdoFiveSets.Size = new System.Drawing.Size(53, 17);
            this.rdoFiveSets.TabIndex = 1;
            this.rdoFiveSets.Text = "5 set";
            this.rdoFiveSets.UseVisualStyleBackColor = true;
            // 
            // rdoThreeSets
            // 
            this.rdoThreeSets.AutoSize = true;
            this.rdoThreeSets.Checked = true;
            this.rdoThreeSets.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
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
            this.btnOK.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
            this.btnOK.Location = new System.Drawing.Point(501, 172);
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
            this.btnCancel.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
            this.btnCancel.Location = new System.Drawing.Point(420, 172);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 23);
            this.btnCancel.TabIndex = 3;
            this.btnCancel.Text = "Annulla";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // chkAllowObservers
            // 
            this.chkAllowObservers.BackColor = System.Drawing.Color.Transparent;
            this.chkAllowObservers.Checked = true;
            this.chkAllowObservers.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chkAllowObservers.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
            this.chkAllowObservers.ForeColor = System.Drawing.Color.White;
            this.chkAllowObservers.Location = new System.Drawing.Point(299, 154);
            this.chkAllowObservers.Name = "chkAllowObservers";
            this.chkAllowObservers.Size = new System.Drawing.Size(105, 47);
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
            this.grpPosition.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
            this.grpPosition.ForeColor = System.Drawing.Color.Gold;
            this.grpPosition.Location = new System.Drawing.Point(128, 12);
            this.grpPosition.Name = "grpPosition";
            this.grpPosition.Size = new System.Drawing.Size(246, 56);
            this.grpPosition.TabIndex = 5;
            this.grpPosition.TabStop = false;
            this.grpPosition.Text = "Gioca a";
            // 
            // rdoNord
            // 
            this.rdoNord.AutoSize = true;
            this.rdoNord.Checked = true;
            this.rdoNord.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
            this.rdoNord.ForeColor = System.Drawing.Color.White;
            this.rdoNord.Location = new System.Drawing.Point(6, 19);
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
            this.rdoOvest.Enabled = false;
            this.rdoOvest.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
            this.rdoOvest.ForeColor = System.Drawing.Color.White;
            this.rdoOvest.Location = new System.Drawing.Point(163, 19);
            this.rdoOvest.Name = "rdoOvest";
            this.rdoOvest.Size = new System.Drawing.Size(58, 17);
            this.rdoOvest.TabIndex = 4;
            this.rdoOvest.Text = "Ovest";
            this.rdoOvest.UseVisualStyleBackColor = true;
            // 
            // rdoEst
            // 
            this.rdoEst.AutoSize = true;
            this.rdoEst.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
            this.rdoEst.ForeColor = System.Drawing.Color.White;
            this.rdoEst.Location = new System.Drawing.Point(63, 19);
            this.rdoEst.Name = "rdoEst";
            this.rdoEst.Size = new System.Drawing.Size(42, 17);
            this.rdoEst.TabIndex = 3;
            this.rdoEst.Text = "Est";
            this.rdoEst.UseVisualStyleBackColor = true;
            // 
            // rdoSud
            // 
            this.rdoSud.AutoSize = true;
            this.rdoSud.Enabled = false;
            this.rdoSud.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
            this.rdoSud.ForeColor = System.Drawing.Color.White;
            this.rdoSud.Location = new System.Drawing.Point(111, 19);
            this.rdoSud.Name = "rdoSud";
            this.rdoSud.Size = new System.Drawing.Size(46, 17);
            this.rdoSud.TabIndex = 0;
            this.rdoSud.Text = "Sud";
            this.rdoSud.UseVisualStyleBackColor = true;
            // 
            // grpInvito
            // 
            this.grpInvito.AutoSize = true;
            this.grpInvito.BackColor = System.Drawing.Color.Transparent;
            this.grpInvito.Controls.Add(this.rbSocio);
            this.grpInvito.Controls.Add(this.rbTavolo);
            this.grpInvito.Controls.Add(this.label1);
            this.grpInvito.Controls.Add(this.txtPassword);
            this.grpInvito.Controls.Add(this.chkInvito);
            this.grpInvito.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
            this.grpInvito.ForeColor = System.Drawing.Color.Gold;
            this.grpInvito.Location = new System.Drawing.Point(380, 12);
            this.grpInvito.Name = "grpInvito";
            this.grpInvito.Size = new System.Drawing.Size(202, 150);
            this.grpInvito.TabIndex = 6;
            this.grpInvito.TabStop = false;
            this.grpInvito.Text = "Partita con invito";
            // 
            // rbSocio
            // 
            this.rbSocio.AutoSize = true;
            this.rbSocio.Checked = true;
            this.rbSocio.Location = new System.Drawing.Point(24, 112);
            this.rbSocio.Name = "rbSocio";
            this.rbSocio.Size = new System.Drawing.Size(55, 17);
            this.rbSocio.TabIndex = 4;
            this.rbSocio.TabStop = true;
            this.rbSocio.Text = "Socio";
            this.rbSocio.UseVisualStyleBackColor = true;
            // 
            // rbTavolo
            // 
            this.rbTavolo.AutoSize = true;
            this.rbTavolo.Location = new System.Drawing.Point(85, 112);
            this.rbTavolo.Name = "rbTavolo";
            this.rbTavolo.Size = new System.Drawing.Size(63, 17);
            this.rbTavolo.TabIndex = 3;
            this.rbTavolo.TabStop = true;
            this.rbTavolo.Text = "Tavolo";
            this.rbTavolo.UseVisualStyleBackColor = true;
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(21, 71);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(125, 13);
            this.label1.TabIndex = 2;
            this.label1.Text = "Inserisci la password";
            // 
            // txtPassword
            // 
            this.txtPassword.Enabled = false;
            this.txtPassword.Location = new System.Drawing.Point(24, 87);
            this.txtPassword.MaxLength = 10;
            this.txtPassword.Name = "txtPassword";
            this.txtPassword.Size = new System.Drawing.Size(139, 21);
            this.txtPassword.TabIndex = 1;
            // 
            // chkInvito
            // 
            this.chkInvito.CheckAlign = System.Drawing.ContentAlignment.TopLeft;
            this.chkInvito.Location = new System.Drawing.Point(6, 20);
            this.chkInvito.Name = "chkInvito";
            this.chkInvito.Size = new System.Drawing.Size(187, 43);
            this.chkInvito.TabIndex = 0;
            this.chkInvito.Text = "Consenti l\'accesso alla partita solo agli utenti invitati o muniti di password";
            this.chkInvito.UseVisualStyleBackColor = true;
            this.chkInvito.CheckedChanged += new System.EventHandler(this.chkInvito_CheckedChanged);
            // 
            // errProvider
            // 
            this.errProvider.ContainerControl = this;
            // 
            // grpDurataTurno
            // 
            this.grpDurataTurno.AutoSize = true;
            this.grpDurataTurno.BackColor = System.Drawing.Color.Transparent;
            this.grpDurataTurno.Controls.Add(this.rb120);
            this.grpDurataTurno.Controls.Add(this.rb60);
            this.grpDurataTurno.Controls.Add(this.rb30);
            this.grpDurataTurno.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold);
            this.grpDurataTurno.ForeColor = System.Drawing.Color.Gold;
            this.grpDurataTurno.Location = new System.Drawing.Point(128, 137);
            this.grpDurataTurno.Name = "grpDurataTurno";
            this.grpDurataTurno.Size = new System.Drawing.Size(163, 55);
            this.grpDurataTurno.TabIndex = 7;
            this.grpDurataTurno.TabStop = false;
            this.grpDurataTurno.Text = "Durata turno";
            // 
            // rb60
            // 
            this.rb60.AutoSize = true;
            this.rb60.ForeColor = System.Drawing.Color.White;
            this.rb60.Location = new System.Drawing.Point(63, 18);
            this.rb60.Name = "rb60";
            this.rb60.Size = new System.Drawing.Size(39, 17);
            this.rb60.TabIndex = 2;
            this.rb60.Text = "60";
            this.rb60.UseVisualStyleBackColor = true;
            // 
            // rb30
            // 
            this.rb30.AutoSize = true;
            this.rb30.ForeColor = System.Drawing.Color.White;
            this.rb30.Location = new System.Drawing.Point(6, 18);
            this.rb30.Name = "rb30";
            this.rb30.Size = new System.Drawing.Size(39, 17);
            this.rb30.TabIndex = 0;
            this.rb30.Text = "30";
            this.rb30.UseVisualStyleBackColor = true;
            // 
            // rb120
            // 
            this.rb120.AutoSize = true;
            this.rb120.Checked = true;
            this.rb120.ForeColor = System.Drawing.Color.White;
            this.rb120.Location = new System.Drawing.Point(111, 18);
            this.rb120.Name = "rb120";
            this.rb120.Size = new System.Drawing.Size(46, 17);
            this.rb120.TabIndex = 3;
            this.rb120.TabStop = true;
            this.rb120.Text = "120";
            this.rb120.UseVisualStyleBackColor = true;
            // 
            // CreateMatch
            // 
            this.AcceptButton = this.btnOK;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoSize = true;
            this.BackgroundImage = global::Ixlarix.LorraNor.ClientApplication.Properties.Resources.TableTexture;
            this.ClientSize = new System.Drawing.Size(592, 214);
            this.ControlBox = false;
            this.Controls.Add(this.grpDurataTurno);
            this.Controls.Add(this.grpInvito);
            this.Controls.Add(this.rdoThreePlayers);
            this.Controls.Add(this.grpPosition);
            this.Controls.Add(this.chkAllowObservers);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.btnOK);
            this.Controls.Add(this.grpMatchType);
            this.Controls.Add(this.grpNumberOfPlayers);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "CreateMatch";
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
            this.grpInvito.ResumeLayout(false);
            this.grpInvito.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.errProvider)).EndInit();
            this.grpDurataTurno.ResumeLayout(false);
            this.grpDurataTurno.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
		#endregion
	}
}
