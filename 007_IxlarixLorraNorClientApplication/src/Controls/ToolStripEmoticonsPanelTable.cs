using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace Ixlarix.LorraNor.ClientApplication.Controls
{
    /// <summary>
    /// The drop-down of the chat's emoticons button: a table of the images in the Emoticons
    /// folder beside the program, one file per emoticon named after its id (":).gif",
    /// "(prt).gif", ...), the ids ChatPanel puts in its emo tags. A click raises EmoticonSelected
    /// with the text that ChatPanel turns into that emoticon (the first code of its conversion
    /// table that stands for the id).
    /// </summary>
    public class ToolStripEmoticonsPanelTable : ToolStripControlHost
    {
        private const int COLUMNS = 10;

        public event EmoticonSelectedEventHandler EmoticonSelected;

        public ToolStripEmoticonsPanelTable()
            : base(new TableLayoutPanel())
        {
            TableLayoutPanel table = (TableLayoutPanel)Control;
            table.ColumnCount = COLUMNS;
            table.AutoSize = true;
            table.AutoSizeMode = AutoSizeMode.GrowAndShrink;
            table.BackColor = SystemColors.Window;

            string folder = Path.Combine(Application.StartupPath, "Emoticons");
            if (!Directory.Exists(folder))
                return;

            string[] files = Directory.GetFiles(folder, "*.gif");
            Array.Sort(files, StringComparer.Ordinal);
            ToolTip toolTip = new ToolTip();
            foreach (string file in files)
            {
                string emoticon = TextOf(Path.GetFileNameWithoutExtension(file));

                Button button = new Button();
                button.FlatStyle = FlatStyle.Flat;
                button.FlatAppearance.BorderSize = 0;
                button.Size = new Size(26, 26);
                button.Margin = new Padding(1);
                button.Image = Image.FromFile(file);
                button.Click += delegate { OnEmoticonSelected(new EmoticonSelectedEventArgs(emoticon)); };
                toolTip.SetToolTip(button, emoticon);
                table.Controls.Add(button);
            }
        }

        protected virtual void OnEmoticonSelected(EmoticonSelectedEventArgs e)
        {
            if (EmoticonSelected != null)
                EmoticonSelected(this, e);
        }

        /// <summary>
        /// The table takes the place the drop-down gives the item (Mono leaves it at the size the
        /// chat panel first set).
        /// </summary>
        protected override void OnBoundsChanged()
        {
            base.OnBoundsChanged();
            Control.Bounds = Bounds;
        }

        /// <summary>
        /// The buttons go with the panel when it is disposed. From the finalizer nothing is done:
        /// Mono's ToolStripControlHost would dispose them there, off the UI thread, and fail.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
                base.Dispose(disposing);
        }

        private static string TextOf(string id)
        {
            string[,] table = ChatPanel.EmoticonsConversionTable;
            for (int i = table.GetLowerBound(0); i <= table.GetUpperBound(0); i++)
                if (table[i, 1] == id && !table[i, 0].Contains("&"))
                    return table[i, 0];
            return id;
        }
    }
}
