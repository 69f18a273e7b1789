/*
 * Shows a fixed-size, always-on-top window with the text from Licenza.TestoLicenza in a read-only
 * box and reports the user's choice through DialogResult. The accept button, or Enter, gives OK;
 * the other button, or Escape, gives Cancel. Setting OnlyShow before loading turns the window into
 * a plain notice with a single OK button.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Ixlarix.LorraNor.ClientApplication
{
	public class LicenseDialog : System.Windows.Forms.Form
	{
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.TextBox txtRegole;
		private System.Windows.Forms.Button cmdAccetto;
		private System.Windows.Forms.Button cmdNonAccetto;
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components = null;
        /// <summary>
        /// Read only in LicenseDialog_Load, so it must be set before the form is first shown.
        /// </summary>
        public bool OnlyShow = false;

		public LicenseDialog()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
		}


		/// <summary>
		/// Clean up any resources being used.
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


		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(LicenseDialog));
			this.label1 = new System.Windows.Forms.Label();
			this.txtRegole = new System.Windows.Forms.TextBox();
			this.cmdAccetto = new System.Windows.Forms.Button();
			this.cmdNonAccetto = new System.Windows.Forms.Button();
			this.SuspendLayout();
			// 
			// label1
			// 
			this.label1.AutoSize = true;
			this.label1.Location = new System.Drawing.Point(12, 9);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(115, 13);
			this.label1.TabIndex = 0;
			this.label1.Text = "Regole di LorraNor";
			// 
			// txtRegole
			// 
			this.txtRegole.Location = new System.Drawing.Point(12, 25);
			this.txtRegole.Multiline = true;
			this.txtRegole.Name = "txtRegole";
			this.txtRegole.ReadOnly = true;
			this.txtRegole.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
			this.txtRegole.Size = new System.Drawing.Size(592, 330);
			this.txtRegole.TabIndex = 1;
			// 
			// cmdAccetto
			// 
			this.cmdAccetto.Location = new System.Drawing.Point(226, 361);
			this.cmdAccetto.Name = "cmdAccetto";
			this.cmdAccetto.Size = new System.Drawing.Size(75, 23);
			this.cmdAccetto.TabIndex = 2;
			this.cmdAccetto.Text = "Accetto";
			this.cmdAccetto.UseVisualStyleBackColor = true;
			this.cmdAccetto.Click += new System.EventHandler(this.cmdAccetto_Click);
			// 
			// cmdNonAccetto
			// 
			this.cmdNonAccetto.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.cmdNonAccetto.Location = new System.Drawing.Point(307, 361);
			this.cmdNonAccetto.Name = "cmdNonAccetto";
			this.cmdNonAccetto.Size = new System.Drawing.Size(75, 23);
			this.cmdNonAccetto.TabIndex = 3;
			this.cmdNonAccetto.Text = "Non accetto";
			this.cmdNonAccetto.UseVisualStyleBackColor = true;
			this.cmdNonAccetto.Click += new System.EventHandler(this.cmdNonAccetto_Click);
			// 
			// LicenseDialog
			// 
			this.AcceptButton = this.cmdAccetto;
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.CancelButton = this.cmdNonAccetto;
			this.ClientSize = new System.Drawing.Size(616, 396);
			this.ControlBox = false;
			this.Controls.Add(this.cmdNonAccetto);
			this.Controls.Add(this.cmdAccetto);
			this.Controls.Add(this.txtRegole);
			this.Controls.Add(this.label1);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.Name = "LicenseDialog";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			this.Text = "Regole di LorraNor";
			this.TopMost = true;
			this.Load += new System.EventHandler(this.LicenseDialog_Load);
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion

		private void cmdNonAccetto_Click(object sender, System.EventArgs e)
		{
			this.DialogResult = DialogResult.Cancel;
			this.Close();
		}

		private void cmdAccetto_Click(object sender, System.EventArgs e)
		{
			this.DialogResult = DialogResult.OK;
			this.Close();
		}

		private void LicenseDialog_Load(object sender, System.EventArgs e)
		{
			this.txtRegole.AppendText(Licenza.TestoLicenza);
			this.txtRegole.DeselectAll();
            this.cmdAccetto.Focus();
            // The relabelled button still returns OK, so callers see the same result as an
            // acceptance.
            if (this.OnlyShow)
            {
                this.cmdAccetto.Text = "OK";
                this.cmdNonAccetto.Visible = false;
            }
		}
	}
}
