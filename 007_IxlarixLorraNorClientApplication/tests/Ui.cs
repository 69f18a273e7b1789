using System;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using XPTable.Models;
using Xunit;

// The controls are shown on forms of their own; the tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Ixlarix.LorraNor.ClientApplication.Controls.Tests
{
    /// <summary>What a user does on a shown control: clicks a cell of a list, double-clicks.</summary>
    static class Ui
    {
        public static Form Show(Control control)
        {
            Form form = new Form();
            form.ClientSize = new Size(600, 400);
            control.Dock = DockStyle.Fill;
            form.Controls.Add(control);
            form.Show();
            Application.DoEvents();
            return form;
        }

        public static Table TableOf(Control list)
        {
            foreach (Control c in list.Controls)
                if (c is Table)
                    return (Table)c;
            return null;
        }

        public static void ClickCell(Table table, int row, int column)
        {
            Rectangle r = table.CellRect(row, column);
            MouseEventArgs e = new MouseEventArgs(MouseButtons.Left, 1, r.X + r.Width / 2, r.Y + r.Height / 2, 0);
            Call(table, "OnMouseDown", e);
            Call(table, "OnMouseUp", e);
        }

        public static void DoubleClick(Control control)
        {
            Call(control, "OnDoubleClick", EventArgs.Empty);
        }

        public static T Field<T>(object o, string name)
        {
            return (T)o.GetType().GetField(name, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(o);
        }

        static void Call(Control control, string method, EventArgs e)
        {
            typeof(Control).GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic, null, new[] { e.GetType() == typeof(EventArgs) ? typeof(EventArgs) : typeof(MouseEventArgs) }, null)
                .Invoke(control, new object[] { e });
        }
    }
}
