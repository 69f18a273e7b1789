using System;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using System.Xml.Xsl;
using Ixlarix.LorraNor.PokerCards;
using Ixlarix.GameManagement.Scopone.Types;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using System.Xml.XPath;
using System.Xml.Serialization;
using log4net;

namespace Ixlarix.LorraNor.ClientApplication
{
    /// <summary>
    /// Form used to display the score for the "scopone" game.
    /// </summary>
    public class ScoponeScoreDialog : Form
    {
        private List<ScoponeScoreTable> setScoresNordSud;
        private List<ScoponeScoreTable> setScoresEstOvest;
        //per aumentare i set del dialogscore
        private List<ScoponeCardSetView> nordSudCardSetTaken = new List<ScoponeCardSetView>();
        private List<ScoponeCardSetView> estOvestCardSetTaken = new List<ScoponeCardSetView>();
        private List<Rectangle> rects = new List<Rectangle>();
        
        private string nordSudLabel;
        private string estOvestLabel;

        private ILog logger;
        private bool matchCompleted;
        public bool SaveTheMatch = false;

        #region Constructors

        /// <summary>
        /// Constructor
        /// </summary>
        public ScoponeScoreDialog(bool matchCompleted)
        {
            logger = LogManager.GetLogger(this.GetType());
            // Initialize all the Form's Component
            InitializeComponent();

            // Initialize the List
            this.setScoresNordSud = new List<ScoponeScoreTable>();
            this.setScoresEstOvest = new List<ScoponeScoreTable>();

            nordSudLabel = "Nord - Sud";
            estOvestLabel = "Est - Ovest";
            this.matchCompleted = matchCompleted;
        }

        #endregion

        #region Properties
        
        public string NordSudLabel
        {
            get { return nordSudLabel; }
            set { nordSudLabel = value; }
        }

        public string EstOvestLabel
        {
            get { return estOvestLabel; }
            set { estOvestLabel = value; }
        }

        #endregion

        #region Public methods

        public void SetCardSetTaken(object nordSudCardSetTaken, object estOvestCardSetTaken)
        {
            this.nordSudCardSetTaken = (List<ScoponeCardSetView>)nordSudCardSetTaken;
            this.estOvestCardSetTaken = (List<ScoponeCardSetView>)estOvestCardSetTaken;
        }

        /// <summary>
        /// Adds the score of a set for the "Nord - Sud" team.
        /// </summary>
        /// <param name="score">A table reporting the "cards on table", "total" and "victor" scores for the given set and team.</param>
        public void AddNordSudSetScore(ScoponeScoreTable score)
        {
            setScoresNordSud.Add(score);
        }

        public void AddEstOvestSetScore(ScoponeScoreTable score)
        {
            setScoresEstOvest.Add(score);
        }

        public void ClearScores()
        {
            setScoresNordSud.Clear();
            setScoresEstOvest.Clear();
        }

        #endregion

        #region Form framework handling

        protected override void OnLoad(EventArgs e)
        {
            if (setScoresNordSud.Count > 3)
            {
                this.Height = 450;
            }
            string result = RenderScoresToHtml();

            if (setScoresNordSud.Count > 0 && setScoresEstOvest.Count > 0)
            {
                if (setScoresNordSud[setScoresNordSud.Count - 1].VictorPoint > 0 ||
                    setScoresEstOvest[setScoresEstOvest.Count - 1].VictorPoint > 0)
                {
                    result = result.Replace("EuroWeb", "");
                }
            }
            this.webBrowserScores.DocumentText = result;

            if (matchCompleted)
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
            XslCompiledTransform transformer = new XslCompiledTransform();
            string xsltV50 = Application.StartupPath + @"/Themes/ScoponeScore.xsl";

            if (File.Exists(xsltV50))
            {
                transformer.Load(xsltV50);
            }

            StringBuilder sb = new StringBuilder();
            StringWriter stringWriter = new StringWriter(sb);
            XsltArgumentList xslArgList = new XsltArgumentList();
            xslArgList.AddParam("nordSudLabel", string.Empty, nordSudLabel);
            xslArgList.AddParam("estOvestLabel", string.Empty, estOvestLabel);
            transformer.Transform(RenderScoresToXml(), xslArgList, stringWriter);

            stringWriter.Flush();
            stringWriter.Close();

            return sb.ToString();
        }

        private XmlDocument RenderScoresToXml()
        {
            XmlDocument xmlDoc = new XmlDocument();
            StringBuilder sb = new StringBuilder();
            int index;
            int maxSet = setScoresNordSud.Count;
            int nsGrandTotal = maxSet == 0 ? 0 : setScoresNordSud[maxSet - 1].GrandTotal;
            int eoGrandTotal = maxSet == 0 ? 0 : setScoresEstOvest[maxSet - 1].GrandTotal;
            int nsEuroWeb = 0;
            int eoEuroWeb = 0;

            if(matchCompleted)
            {
                double totalWeb = Math.Round((nsGrandTotal - eoGrandTotal) / 100.0);
            
                if (maxSet == 1)
                {
                    totalWeb = Math.Round((nsGrandTotal - eoGrandTotal) / 200.0);
                }

                int bonusSet = 0;

                switch (maxSet)
                {
                    case 1: bonusSet = 0;
                        break;

                    case 2: bonusSet = 0;
                        break;

                    case 3: bonusSet = 5;
                        break;
                    default: bonusSet = 8;
                        break;

                }

                int total = bonusSet + Convert.ToInt32(Math.Abs(totalWeb));

                nsEuroWeb = total;
                eoEuroWeb = total;

                if (nsGrandTotal > eoGrandTotal)
                {
                    nsEuroWeb = nsEuroWeb;
                    eoEuroWeb = eoEuroWeb * -1;
                }
                else
                {
                    nsEuroWeb = nsEuroWeb * -1;
                    eoEuroWeb = eoEuroWeb;
                }
            }



            if (setScoresNordSud.Count > 0 && setScoresEstOvest.Count > 0)
            {
                if (setScoresNordSud[setScoresNordSud.Count - 1].VictorPoint > 0 ||
                    setScoresEstOvest[setScoresEstOvest.Count - 1].VictorPoint > 0)
                {
                    nsEuroWeb = setScoresNordSud[setScoresNordSud.Count - 1].VictorPoint;
                    eoEuroWeb = setScoresEstOvest[setScoresEstOvest.Count - 1].VictorPoint;
                }
            }
            sb.AppendFormat(@"<scores nsGrandTotal=""{0}"" eoGrandTotal=""{1}"" nsEuroWeb=""{2}"" eoEuroWeb=""{3}"">", nsGrandTotal, eoGrandTotal, nsEuroWeb, eoEuroWeb);
            for (index = 0; index < maxSet; index++)
            {
                sb.AppendFormat(@"<set number=""{0}"">", index + 1);
                sb.Append(@"<ns>");
                sb.AppendFormat(@"<cardsOnTableScore>{0}</cardsOnTableScore>", setScoresNordSud[index].CardsOnTableScore);
                sb.AppendFormat(@"<totalScore>{0}</totalScore>", setScoresNordSud[index].TotalScore);
                sb.AppendFormat(@"<grandTotal>{0}</grandTotal>", setScoresNordSud[index].GrandTotal);
                sb.Append(@"</ns>");
                sb.Append(@"<eo>");
                sb.AppendFormat(@"<cardsOnTableScore>{0}</cardsOnTableScore>", setScoresEstOvest[index].CardsOnTableScore);
                sb.AppendFormat(@"<totalScore>{0}</totalScore>", setScoresEstOvest[index].TotalScore);
                sb.AppendFormat(@"<grandTotal>{0}</grandTotal>", setScoresEstOvest[index].GrandTotal);
                sb.Append(@"</eo>");
                sb.Append(@"</set>");
                Rectangle r = new Rectangle(index * 150, 0, 150, 200);
                rects.Add(r);
                r = new Rectangle(index * 150 + 150, 0, 150, 200);
                rects.Add(r);
            }
            sb.AppendLine(@"</scores>");
            xmlDoc.LoadXml(sb.ToString());
            return xmlDoc;
        }

        private void btnOK_Click(object sender, System.EventArgs e)
        {
            SaveTheMatch = false;
            this.Close();
        }

        private void btnSaveMatch_Click(object sender, EventArgs e)
        {
            SaveTheMatch = true;
            this.Close();
        }


        protected override void OnPaint(PaintEventArgs e)
        {
            Bitmap buffer = new Bitmap(this.Width, this.Height, e.Graphics);
            Graphics buffergraphics = Graphics.FromImage(buffer);
            for (int i = 0; i < nordSudCardSetTaken.Count; i++)
            {
                this.DrawCardSetTaken(buffergraphics, rects[i * 2], nordSudCardSetTaken[i]);
                this.DrawCardSetTaken(buffergraphics, rects[2 * i + 1], estOvestCardSetTaken[i]);
                e.Graphics.DrawImageUnscaledAndClipped(buffer, rects[i * 2]);
                e.Graphics.DrawImageUnscaledAndClipped(buffer, rects[i * 2 + 1]);
            }
        }

        private void DrawCardSetTaken(Graphics g, Rectangle area, ScoponeCardSetView cardsetView)
        {
            for (int index = 0; index < cardsetView.Count; index++)
            {
                ScoponeCardView cardView = cardsetView.GetCardAt(index);
                cardView.MoveCard(index * cardView.Width + area.Width, area.Height);
            }
            cardsetView.Draw(g);
        }

        private System.ComponentModel.IContainer components;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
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
            this.tableLayoutPanel1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(51)))), ((int)(((byte)(102)))), ((int)(((byte)(0)))));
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

        #endregion

        private System.Windows.Forms.TableLayoutPanel tableLayoutPanel1;
        private System.Windows.Forms.WebBrowser webBrowserScores;
        private System.Windows.Forms.Button btnOK;
        private Panel panel1;
        private Button btnSaveMatch;
    }
}
