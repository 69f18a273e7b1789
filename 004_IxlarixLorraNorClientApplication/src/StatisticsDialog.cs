using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

namespace Ixlarix.LorraNor.ClientApplication
{
	/// <summary>
	/// Summary description for StatisticsDialog.
	/// </summary>
	public class StatisticsDialog : System.Windows.Forms.Form
	{
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.WebBrowser wbStastistics;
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
			this.wbStastistics = new System.Windows.Forms.WebBrowser();
			this.SuspendLayout();
			// 
			// wbStastistics
			// 
			this.wbStastistics.Dock = System.Windows.Forms.DockStyle.Fill;
			this.wbStastistics.IsWebBrowserContextMenuEnabled = false;
			this.wbStastistics.Location = new System.Drawing.Point(0, 0);
			this.wbStastistics.MinimumSize = new System.Drawing.Size(20, 20);
			this.wbStastistics.Name = "wbStastistics";
			this.wbStastistics.ScriptErrorsSuppressed = true;
			this.wbStastistics.ScrollBarsEnabled = false;
			this.wbStastistics.Size = new System.Drawing.Size(562, 441);
			this.wbStastistics.TabIndex = 0;
			this.wbStastistics.WebBrowserShortcutsEnabled = false;
			// 
			// StatisticsDialog
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(562, 441);
			this.Controls.Add(this.wbStastistics);
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "StatisticsDialog";
			this.ShowIcon = false;
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Le statistiche ";
			this.Load += new System.EventHandler(this.StatisticsDialog_Load);
			this.ResumeLayout(false);

		}
		#endregion

		/// <summary>
		/// Stays blank until Username is set. Load closes the dialog if it is still blank.
		/// </summary>
		private string username = "";
		
		public StatisticsDialog()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
		}
		
		/// <summary>
		/// A blank or whitespace-only name closes the form without navigating (at once if shown, else at Load). A null value throws
		/// at Trim.
		/// </summary>
		public string Username{
			set{
				this.username = value;
				if(this.username.Trim() == "")
				{
					if(this.IsHandleCreated)
						this.Close();
					return;
				}
				
				// Navigation starts as soon as the name is set, even before the dialog is shown.
				this.wbStastistics.Navigate(App.Default.StatisticsUrl + this.username);
				
				
				this.Text = "Le statistiche di " + this.username;
			}
		}

		private void StatisticsDialog_Load(object sender, System.EventArgs e)
		{
			if(this.username.Trim() == "")
			{
				this.Close();
			}
		}

		
	}
}
