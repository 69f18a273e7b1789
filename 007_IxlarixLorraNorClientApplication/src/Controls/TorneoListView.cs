using System;
using System.Windows.Forms;
using System.Xml;
using log4net;

namespace Ixlarix.LorraNor.ClientApplication.Controls
{
    /// <summary>
    /// The standings of the tournament, as the server sends them with every result
    /// (ClientMatchChannel.UpdateTorneoStats): a run of score elements, one per pair (or player)
    /// in standings order, with the attributes coppia, pg (the round), vp (victory points),
    /// risultato and girone. Each update replaces the whole list.
    /// </summary>
    public class TorneoListView : UserControl
    {
        private ILog logger;
        private ListView lvTorneo;
        private ColumnHeader colPosition;
        private ColumnHeader colCoppia;
        private ColumnHeader colGirone;
        private ColumnHeader colTurno;
        private ColumnHeader colVP;
        private ColumnHeader colRisultato;

        private delegate void UpdateTorneoStatsCallback(string statsModelData);

        public TorneoListView()
        {
            logger = LogManager.GetLogger(this.GetType());
            InitializeComponent();
        }

        public void UpdateTorneoStats(string statsModelData)
        {
            if (lvTorneo.InvokeRequired)
            {
                UpdateTorneoStatsCallback d = new UpdateTorneoStatsCallback(UpdateTorneoStats);
                this.Invoke(d, new object[] { statsModelData });
                return;
            }

            try
            {
                XmlDocument document = new XmlDocument();
                document.LoadXml("<classifica>" + statsModelData + "</classifica>");

                lvTorneo.BeginUpdate();
                lvTorneo.Items.Clear();
                int position = 1;
                foreach (XmlElement score in document.DocumentElement.SelectNodes("score"))
                {
                    ListViewItem item = new ListViewItem(position.ToString());
                    item.SubItems.Add(score.GetAttribute("coppia"));
                    item.SubItems.Add(score.GetAttribute("girone"));
                    item.SubItems.Add(score.GetAttribute("pg"));
                    item.SubItems.Add(score.GetAttribute("vp"));
                    item.SubItems.Add(score.GetAttribute("risultato"));
                    lvTorneo.Items.Add(item);
                    position++;
                }
                lvTorneo.EndUpdate();
            }
            catch (XmlException exc)
            {
                logger.Error(exc);
            }
        }

        private void InitializeComponent()
        {
            this.lvTorneo = new System.Windows.Forms.ListView();
            this.colPosition = new System.Windows.Forms.ColumnHeader();
            this.colCoppia = new System.Windows.Forms.ColumnHeader();
            this.colGirone = new System.Windows.Forms.ColumnHeader();
            this.colTurno = new System.Windows.Forms.ColumnHeader();
            this.colVP = new System.Windows.Forms.ColumnHeader();
            this.colRisultato = new System.Windows.Forms.ColumnHeader();
            this.SuspendLayout();
            // 
            // lvTorneo
            // 
            this.lvTorneo.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.colPosition,
            this.colCoppia,
            this.colGirone,
            this.colTurno,
            this.colVP,
            this.colRisultato});
            this.lvTorneo.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lvTorneo.FullRowSelect = true;
            this.lvTorneo.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable;
            this.lvTorneo.MultiSelect = false;
            this.lvTorneo.Name = "lvTorneo";
            this.lvTorneo.View = System.Windows.Forms.View.Details;
            this.colPosition.Text = "#";
            this.colPosition.Width = 25;
            this.colCoppia.Text = "Coppia";
            this.colCoppia.Width = 110;
            this.colGirone.Text = "Girone";
            this.colGirone.Width = 45;
            this.colTurno.Text = "Turno";
            this.colTurno.Width = 40;
            this.colVP.Text = "VP";
            this.colVP.Width = 35;
            this.colRisultato.Text = "Risultato";
            this.colRisultato.Width = 55;
            // 
            // TorneoListView
            // 
            this.Controls.Add(this.lvTorneo);
            this.Name = "TorneoListView";
            this.Size = new System.Drawing.Size(288, 239);
            this.ResumeLayout(false);
        }
    }
}
