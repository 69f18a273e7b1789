using System;
using System.Drawing;
using System.Windows.Forms;
using System.ComponentModel;
using System.Net;

namespace Ixlarix.LorraNor.ClientApplication
{
	/// <summary>
	/// Descrizione di riepilogo per FrmStatus.
	/// </summary>
    public class FrmStatus : System.Windows.Forms.Form
    {
        /// <summary>
        /// Variabile di progettazione necessaria.
        /// </summary>
        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.ProgressBar pb;
        private System.Windows.Forms.Timer tmr;

        public FrmStatus()
        {
            //
            // Necessario per il supporto della finestra di progettazione
            //
            InitializeComponent();
        }

        private void tmr_Tick(object sender, EventArgs e)
        {
            Application.DoEvents();

            if (pb.Value < pb.Maximum)
            {
                pb.Value += 1;
            }
            else
            {
                pb.Value = 1;
            }
        }

        private void FrmStatus_Load(object sender, EventArgs e)
        {
            pb.Value = 1;
            pb.Maximum = 100;
            pb.Minimum = 1;

            //Track progress of asynchronous operations

            Uri albumURL = new Uri("http://www.cardgame.example/tv.exe");
            WebClient webClient = new WebClient();
            webClient.DownloadFileCompleted += new AsyncCompletedEventHandler(wc_DownloadFileCompleted);
            webClient.DownloadProgressChanged += new DownloadProgressChangedEventHandler(wc_DownloadProgressChanged);
            webClient.DownloadFileAsync(albumURL, Application.StartupPath + "\\tv.exe");
            Application.DoEvents();
        }

        void wc_DownloadFileCompleted(object sender, AsyncCompletedEventArgs e)
        {
            tmr.Enabled = false;
            Close();
            Application.DoEvents();
        }

        void wc_DownloadProgressChanged(object sender, DownloadProgressChangedEventArgs e)
        {
            try
            {
                this.Text = e.ProgressPercentage + "% del file scaricato";
                pb.Value = e.ProgressPercentage;
            }
            catch 
            {
            }
        }
        /// <summary>
        /// Pulire le risorse in uso.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        #region Codice generato da Progettazione Windows Form
        /// <summary>
        /// Metodo necessario per il supporto della finestra di progettazione. 
        /// Non modificare il contenuto del metodo con l'editor di codice.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.label1 = new System.Windows.Forms.Label();
            this.pb = new System.Windows.Forms.ProgressBar();
            this.tmr = new System.Windows.Forms.Timer(this.components);
            this.SuspendLayout();
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(12, 16);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(367, 13);
            this.label1.TabIndex = 0;
            this.label1.Text = "Download del file in corso . L\' operazione potrebbe richiedere alcuni minuti ...";
            // 
            // pb
            // 
            this.pb.Location = new System.Drawing.Point(15, 45);
            this.pb.Name = "pb";
            this.pb.Size = new System.Drawing.Size(364, 23);
            this.pb.TabIndex = 1;
            // 
            // tmr
            // 
            this.tmr.Interval = 1000;
            this.tmr.Tick += new System.EventHandler(this.tmr_Tick);
            // 
            // FrmStatus
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(394, 80);
            this.ControlBox = false;
            this.Controls.Add(this.pb);
            this.Controls.Add(this.label1);
            this.Name = "FrmStatus";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Download del file in corso ";
            this.Load += new System.EventHandler(this.FrmStatus_Load);
            this.ResumeLayout(false);
            this.PerformLayout();
        }
        #endregion
    }
}
