namespace Ixlarix.LorraNor.ClientApplication.Extenders
{
    using System;
    using System.ComponentModel;
    using System.Collections;
    using System.Windows.Forms;

    /// <summary>
    /// The designer shows a "StatusMessage" property on each component; it is read and written
    /// through GetStatusMessage and SetStatusMessage. While the mouse is on a menu item, button or
    /// control that has a message, the message is shown in StatusBar; when the mouse leaves it (or
    /// the item is clicked) the label gets back the text it had, unless someone changed it since.
    /// </summary>
    [ProvideProperty("StatusMessage", typeof(Component))]
    public class StatusMessage : Component, IExtenderProvider
    {
        private Hashtable _messages = new Hashtable();
        private ToolStripStatusLabel statusBar;
        private string shownMessage;
        private string previousText;

        public ToolStripStatusLabel StatusBar
        {
            get { return statusBar; }
            set { statusBar = value; }
        }

        public void SetStatusMessage(Component pComponent, string value)
        {
            // The events are joined once, the first time a component is given a message.
            if (!_messages.Contains(pComponent))
            {
                if (pComponent is ToolStripItem)
                {
                    ToolStripItem item = (ToolStripItem)pComponent;
                    item.MouseEnter += new EventHandler(OnEnter);
                    item.MouseLeave += new EventHandler(OnLeave);
                    item.Click += new EventHandler(OnLeave);
                }
                else if (pComponent is Control)
                {
                    Control control = (Control)pComponent;
                    control.MouseEnter += new EventHandler(OnEnter);
                    control.MouseLeave += new EventHandler(OnLeave);
                }
            }
            _messages[pComponent] = value;
        }

        public string GetStatusMessage(Component pComponent)
        {
            return _messages[pComponent] as string;
        }

        public bool CanExtend(object pComponent)
        {
            return pComponent is ToolStripItem || pComponent is Control;
        }

        private void OnEnter(object sender, EventArgs e)
        {
            string message = _messages[sender] as string;
            if (statusBar == null || string.IsNullOrEmpty(message))
                return;

            if (shownMessage == null)
                previousText = statusBar.Text;
            shownMessage = message;
            statusBar.Text = message;
        }

        private void OnLeave(object sender, EventArgs e)
        {
            if (statusBar == null || shownMessage == null)
                return;

            if (statusBar.Text == shownMessage)
                statusBar.Text = previousText;
            shownMessage = null;
        }
    }
}
