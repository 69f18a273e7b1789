namespace Ixlarix.LorraNor.ClientApplication
{
partial class ScoponeScoreDialogNew
	{
		/// <summary>
		/// Variabile di progettazione necessaria.
		/// </summary>
		private System.ComponentModel.IContainer components = null;

		/// <summary>
		/// Pulire le risorse in uso.
		/// </summary>
		/// <param name="disposing"> true se le risorse gestite devono essere eliminate; false in caso contrario.</param>
		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		#region Codice generato da Progettazione Windows Form

		/// <summary>
		/// Metodo necessario per il supporto della finestra di progetto. Non modificare
		/// il contenuto del metodo con l'editor di codice.
		/// </summary>
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ScoponeScoreDialogNew));
			this.header = new System.Windows.Forms.Panel();
			this.totalPoints = new System.Windows.Forms.Label();
			this.scores = new System.Windows.Forms.Panel();
			this.header.SuspendLayout();
			this.SuspendLayout();
			// 
			// header
			// 
			this.header.Controls.Add(this.totalPoints);
			this.header.Location = new System.Drawing.Point(10, 10);
			this.header.Name = "header";
			this.header.Size = new System.Drawing.Size(686, 40);
			this.header.TabIndex = 0;
			// 
			// totalPoints
			// 
			this.totalPoints.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
			this.totalPoints.Font = new System.Drawing.Font("Tahoma", 14.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.totalPoints.Location = new System.Drawing.Point(3, 9);
			this.totalPoints.Name = "totalPoints";
			this.totalPoints.Size = new System.Drawing.Size(680, 24);
			this.totalPoints.TabIndex = 0;
			this.totalPoints.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			// 
			// scores
			// 
			this.scores.AutoScroll = true;
			this.scores.Location = new System.Drawing.Point(10, 50);
			this.scores.Name = "scores";
			this.scores.Size = new System.Drawing.Size(688, 347);
			this.scores.TabIndex = 1;
			// 
			// ScoponeScoreDialogNew
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(710, 409);
			this.Controls.Add(this.scores);
			this.Controls.Add(this.header);
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "ScoponeScoreDialogNew";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			this.Text = "Punteggio";
			this.Load += new System.EventHandler(this.ScoponeScoreDialogNew_Load);
			this.header.ResumeLayout(false);
			this.ResumeLayout(false);

		}
        #endregion

		private System.Windows.Forms.Panel header;
		private System.Windows.Forms.Label totalPoints;
		private System.Windows.Forms.Panel scores;
    }
}
