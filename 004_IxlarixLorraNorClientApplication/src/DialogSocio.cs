using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Linq;
using System.Xml.XPath;
using Ixlarix.LorraNor.OtherCards;
using Ixlarix.LorraNor.PokerCards;


namespace Ixlarix.LorraNor.ClientApplication
{
    public partial class DialogSocio : Form
    {
        private bool canClose = false;
        public bool fromButton = false;

        private string username = "";
        private string password = "";

        public DialogSocio(string username, string password)
        {
            this.username = username;
            this.password = password;
            InitializeComponent();
        }

        private void DialogSocio_Load(object sender, EventArgs e)
        {
            this.wb.Navigated += new WebBrowserNavigatedEventHandler(wb_Navigated);
            FormClosing += new FormClosingEventHandler(DialogSocio_FormClosing);
            string url = "";
            string server = "www.cardgame.example";
            url = "https://" + server + "/User/LoginBOX.aspx?u=" + Uri.EscapeDataString(username ?? "") + "&p=" + Uri.EscapeDataString(password ?? "") + "&ReturnURL=/User/SocioClient.aspx";
            wb.Navigate(url);
        }

        private void wb_Navigated(object sender, WebBrowserNavigatedEventArgs e)
        {
            if (e.Url.ToString().ToLower().Contains("sociodone.aspx"))
            {
                LorraNorConfiguration.SocioCompiled = true;
                canClose = true;
                Close();
            }
        }

        void DialogSocio_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (fromButton == true)
                return;
            if (LorraNorConfiguration.SocioCompiledFailedTimes < 5 && canClose == false)
            {
                MessageBox.Show("Attenzione ti rimandono altri " + (5 - LorraNorConfiguration.SocioCompiledFailedTimes) + " accessi per compilare la tua scheda socio. " + "\r\n " + "Se hai problemi a compilarla contatta Giulio ai seguenti numeri : 0000000000 / 0000000001 .",
                    "Scheda socio non compilata", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                LorraNorConfiguration.SocioCompiledFailedTimes++;
            }
            else if (canClose == false)
            {
                MessageBox.Show("Per proseguire devi compilare correttamente la scheda.", "Scheda socio non compilata", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                if (MessageBox.Show("Si desidera uscire ?", "Conferma uscita", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                {
                    canClose = true;
                    DialogResult = DialogResult.Abort;
                }
                else
                    e.Cancel = true;
            }
            else
                MessageBox.Show("Grazie per aver compilato correttamente la scheda.", "Scheda socio compilata correttamente", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(DialogSocio));
            this.wb = new System.Windows.Forms.WebBrowser();
            this.SuspendLayout();
            // 
            // wb
            // 
            this.wb.Dock = System.Windows.Forms.DockStyle.Fill;
            this.wb.Location = new System.Drawing.Point(0, 0);
            this.wb.MinimumSize = new System.Drawing.Size(20, 20);
            this.wb.Name = "wb";
            this.wb.Size = new System.Drawing.Size(548, 620);
            this.wb.TabIndex = 0;
            // 
            // DialogSocio
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(548, 620);
            this.Controls.Add(this.wb);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "DialogSocio";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Verifica dati socio";
            this.Load += new System.EventHandler(this.DialogSocio_Load);
            this.ResumeLayout(false);

        }

        #endregion

        private System.ComponentModel.IContainer components;
        private WebBrowser wb;
    }
}
