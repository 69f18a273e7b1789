using System;
using System.Drawing;
using System.Windows.Forms;
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Xsl;
using System.Collections.Generic;
using Ixlarix.GameManagement.Types;
using log4net;

namespace Ixlarix.LorraNor.ClientApplication
{
	/// <summary>
	/// Summary description for ScoreDialog.
	/// </summary>
	public class ScoreDialog : System.Windows.Forms.Form
	{
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.TableLayoutPanel tableLayoutPanel1;
		private System.Windows.Forms.WebBrowser webBrowserScores;
		private System.Windows.Forms.Button btnOK;
		private System.Windows.Forms.Panel panel1;
		private System.Windows.Forms.Button btnSaveMatch;

		private List<ScoreTable> setScoresNordSud;
		private List<ScoreTable> setScoresEstOvest;
		private string nordSudLabel;
		private string estOvestLabel;
		private ILog logger;
		private bool matchCompleted;
		public bool SaveTheMatch;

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

		private void InitializeComponent()
		{
			this.tableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
			this.webBrowserScores = new System.Windows.Forms.WebBrowser();
			this.panel1 = new System.Windows.Forms.Panel();
			this.btnSaveMatch = new System.Windows.Forms.Button();
			this.btnOK = new System.Windows.Forms.Button();
			this.tableLayoutPanel1.SuspendLayout();
			this.panel1.SuspendLayout();
			this.SuspendLayout();
			// 
			// tableLayoutPanel1
			// 
			this.tableLayoutPanel1.BackColor = System.Drawing.Color.FromArgb(((System.Byte)(51)), ((System.Byte)(102)), ((System.Byte)(0)));
			this.tableLayoutPanel1.ColumnCount = 1;
			this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
			this.tableLayoutPanel1.Controls.Add(this.webBrowserScores, 0, 0);
			this.tableLayoutPanel1.Controls.Add(this.panel1, 0, 1);
			this.tableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.tableLayoutPanel1.Location = new System.Drawing.Point(0, 0);
			this.tableLayoutPanel1.Name = "tableLayoutPanel1";
			this.tableLayoutPanel1.RowCount = 2;
			this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
			this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 36F));
			this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
			this.tableLayoutPanel1.Size = new System.Drawing.Size(679, 251);
			this.tableLayoutPanel1.TabIndex = 9;
			// 
			// webBrowserScores
			// 
			this.webBrowserScores.AllowNavigation = false;
			this.webBrowserScores.AllowWebBrowserDrop = false;
			this.webBrowserScores.Dock = System.Windows.Forms.DockStyle.Fill;
			this.webBrowserScores.IsWebBrowserContextMenuEnabled = false;
			this.webBrowserScores.Location = new System.Drawing.Point(3, 3);
			this.webBrowserScores.MinimumSize = new System.Drawing.Size(20, 20);
			this.webBrowserScores.Name = "webBrowserScores";
			this.webBrowserScores.ScrollBarsEnabled = false;
			this.webBrowserScores.Size = new System.Drawing.Size(673, 209);
			this.webBrowserScores.TabIndex = 9;
			this.webBrowserScores.WebBrowserShortcutsEnabled = false;
			// 
			// panel1
			// 
			this.panel1.Controls.Add(this.btnSaveMatch);
			this.panel1.Controls.Add(this.btnOK);
			this.panel1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.panel1.Location = new System.Drawing.Point(3, 218);
			this.panel1.Name = "panel1";
			this.panel1.Size = new System.Drawing.Size(673, 30);
			this.panel1.TabIndex = 11;
			// 
			// btnSaveMatch
			// 
			this.btnSaveMatch.Location = new System.Drawing.Point(380, 3);
			this.btnSaveMatch.Name = "btnSaveMatch";
			this.btnSaveMatch.Size = new System.Drawing.Size(92, 24);
			this.btnSaveMatch.TabIndex = 11;
			this.btnSaveMatch.Text = "Salva la partita";
			this.btnSaveMatch.UseVisualStyleBackColor = true;
			this.btnSaveMatch.Click += new System.EventHandler(this.btnSaveMatch_Click);
			// 
			// btnOK
			// 
			this.btnOK.Anchor = System.Windows.Forms.AnchorStyles.Bottom;
			this.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.btnOK.Location = new System.Drawing.Point(279, 3);
			this.btnOK.Margin = new System.Windows.Forms.Padding(6, 6, 6, 6);
			this.btnOK.Name = "btnOK";
			this.btnOK.Size = new System.Drawing.Size(92, 24);
			this.btnOK.TabIndex = 10;
			this.btnOK.Text = "OK";
			this.btnOK.UseVisualStyleBackColor = true;
			this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
			// 
			// ScoreDialog
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.AutoSize = true;
			this.ClientSize = new System.Drawing.Size(679, 251);
			this.ControlBox = false;
			this.Controls.Add(this.tableLayoutPanel1);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "ScoreDialog";
			this.ShowIcon = false;
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			this.Text = "Punteggio";
			this.tableLayoutPanel1.ResumeLayout(false);
			this.panel1.ResumeLayout(false);
			this.ResumeLayout(false);
		}

		public ScoreDialog(bool matchCompleted)
		{
			logger = LogManager.GetLogger(this.GetType());
			InitializeComponent();

			this.setScoresNordSud = new List<ScoreTable>();
			this.setScoresEstOvest = new List<ScoreTable>();

			nordSudLabel = "Nord - Sud";
			estOvestLabel = "Est - Ovest";
			this.matchCompleted = matchCompleted;
		}

		public string NordSudLabel {
			get { return nordSudLabel; }
			set { nordSudLabel = value; }
		}

		public string EstOvestLabel {
			get { return estOvestLabel; }
			set { estOvestLabel = value; }
		}
		
		public void AddNordSudSetScore(ScoreTable score)
		{
			this.setScoresNordSud.Add(score);
		}

		public void AddEstOvestSetScore(ScoreTable score)
		{
			this.setScoresEstOvest.Add(score);
		}

		public void ClearScores()
		{
			this.setScoresNordSud.Clear();
			this.setScoresEstOvest.Clear();
		}

		protected override void OnLoad(EventArgs e)
		{
			if (setScoresNordSud.Count > 3)
			{
				this.Height = 450;
			}

			string html = RenderScoresToHtml();
			
            if (setScoresNordSud[setScoresNordSud.Count - 1].VictorPoint > 0 || setScoresEstOvest[setScoresEstOvest.Count - 1].VictorPoint > 0)
            {
                html = html.Replace("EuroWeb", "");
            }

			this.webBrowserScores.DocumentText = html;

            if (this.matchCompleted)
            {
                btnSaveMatch.Visible = true;
            }
            else
            {
                btnSaveMatch.Visible = false;
            }
		}
		
		private string RenderScoresToHtml()
		{
			XslCompiledTransform xsltDoc = new XslCompiledTransform();

			string xslurl = Application.StartupPath + "/Themes/score.xsl";
			
			if (File.Exists(xslurl))
			{
				xsltDoc.Load(xslurl);
			}

			StringBuilder xhtml = new StringBuilder();
			StringWriter stringWriter = new StringWriter(xhtml);

			XsltArgumentList argsList = new XsltArgumentList();
			argsList.AddParam("nordSudLabel", string.Empty, this.nordSudLabel);
			argsList.AddParam("estOvestLabel", string.Empty, this.estOvestLabel);
			xsltDoc.Transform(this.RenderScoresToXml(), argsList, stringWriter);

			stringWriter.Flush();
			stringWriter.Close(); 

			return xhtml.ToString();
		}

		private XmlDocument RenderScoresToXml()
		{
			XmlDocument xmlDoc = new XmlDocument();

			StringBuilder rawXml = new StringBuilder();
			
			int maxIndice = this.setScoresNordSud.Count;

			int ptNordSudGrandTotal = maxIndice == 0 ? 0 : this.setScoresNordSud[maxIndice - 1].GrandTotal;
			int ptEstOvestGrandTotal = maxIndice == 0 ? 0 : this.setScoresEstOvest[maxIndice - 1].GrandTotal;

			int ptNordSudEuroWeb = 0;
			int ptEstOvestEuroWeb = 0;

			#region EuroWeb fine partita
			// EuroWeb calcolato solo al termine della partita
			if (this.matchCompleted)
			{
				double managerDiff = System.Math.Round((ptNordSudGrandTotal - ptEstOvestGrandTotal) / 100.0);
				
				if (maxIndice == 1)
				{
					managerDiff = System.Math.Round((ptNordSudGrandTotal - ptEstOvestGrandTotal) / 200.0);
				}

				int ptBonus = 0;
				switch (maxIndice)
				{
					case 1:
						ptBonus = 0;
						break;
					case 2:
						ptBonus = 0;
						break;
					case 3:
						ptBonus = 5;
						break;
					case 4:
						ptBonus = 8;
						break;
					default:
						ptBonus = 8;
						break;
				}

				int winnerPt = ptBonus + System.Convert.ToInt32(Math.Abs(managerDiff));
                int loserPt = (int)Math.Round((ptNordSudGrandTotal - ptEstOvestGrandTotal) / 100.0);
                loserPt = Math.Abs(loserPt);

				ptNordSudEuroWeb = winnerPt;
				ptEstOvestEuroWeb = winnerPt;

				if (ptNordSudGrandTotal > ptEstOvestGrandTotal)
				{
					ptNordSudEuroWeb = ptNordSudEuroWeb;
					ptEstOvestEuroWeb = -1 * loserPt;
				}
				else
				{
					ptNordSudEuroWeb = -1 * loserPt;
					ptEstOvestEuroWeb = ptEstOvestEuroWeb;
				}
			}
			#endregion

			if (setScoresNordSud[setScoresNordSud.Count - 1].VictorPoint > 0 || setScoresEstOvest[setScoresEstOvest.Count - 1].VictorPoint > 0)
			{
				ptNordSudEuroWeb = setScoresNordSud[setScoresNordSud.Count - 1].VictorPoint;
				ptEstOvestEuroWeb = setScoresEstOvest[setScoresEstOvest.Count - 1].VictorPoint;
			}

			rawXml.AppendFormat("<scores nsGrandTotal=\"{0}\" eoGrandTotal=\"{1}\" nsEuroWeb=\"{2}\" eoEuroWeb=\"{3}\">", ptNordSudGrandTotal, ptEstOvestGrandTotal, ptNordSudEuroWeb, ptEstOvestEuroWeb);
			
			for (int i = 0; i < maxIndice; i++)
			{
				rawXml.AppendFormat("<set number=\"{0}\">", i + 1);
				// nord - sud mano
				rawXml.Append("<ns>");
				rawXml.AppendFormat("<closureBonus>{0}</closureBonus>", this.setScoresNordSud[i].ClosureBonus);
				rawXml.AppendFormat("<cardsOnTableScore>{0}</cardsOnTableScore>", this.setScoresNordSud[i].CardsOnTableScore);
				rawXml.AppendFormat("<cardsInHandScore>{0}</cardsInHandScore>", -setScoresNordSud[i].CardsInHandScore);
				rawXml.AppendFormat("<pozzettoNotTakenPenalty>{0}</pozzettoNotTakenPenalty>", -setScoresNordSud[i].PozzettoNotTakenPenalty);
				rawXml.AppendFormat("<totalScore>{0}</totalScore>", this.setScoresNordSud[i].TotalScore);
				rawXml.AppendFormat("<grandTotal>{0}</grandTotal>", this.setScoresNordSud[i].GrandTotal);
				rawXml.Append("</ns>");
				// est - ovest mano
				rawXml.Append("<eo>");
				rawXml.AppendFormat("<closureBonus>{0}</closureBonus>", this.setScoresEstOvest[i].ClosureBonus);
				rawXml.AppendFormat("<cardsOnTableScore>{0}</cardsOnTableScore>", this.setScoresEstOvest[i].CardsOnTableScore);
				rawXml.AppendFormat("<cardsInHandScore>{0}</cardsInHandScore>", -setScoresEstOvest[i].CardsInHandScore);
				rawXml.AppendFormat("<pozzettoNotTakenPenalty>{0}</pozzettoNotTakenPenalty>", -setScoresEstOvest[i].PozzettoNotTakenPenalty);
				rawXml.AppendFormat("<totalScore>{0}</totalScore>", this.setScoresEstOvest[i].TotalScore);
				rawXml.AppendFormat("<grandTotal>{0}</grandTotal>", this.setScoresEstOvest[i].GrandTotal);
				rawXml.Append("</eo>");
				rawXml.Append("</set>");
			}
			rawXml.AppendLine("</scores>");
			xmlDoc.LoadXml(rawXml.ToString());
			return xmlDoc;
		}

		private void btnOK_Click(object sender, EventArgs e)
		{
			this.SaveTheMatch = false;
			this.Close();
		}

		private void btnSaveMatch_Click(object sender, EventArgs e)
		{
			this.SaveTheMatch = true;
			this.Close();
		}
	}
}
