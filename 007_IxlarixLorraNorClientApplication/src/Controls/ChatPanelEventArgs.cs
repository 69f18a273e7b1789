using System;

namespace Ixlarix.LorraNor.ClientApplication.Controls
{
    /// <summary>
    /// The message the user sent from a ChatPanel, already marked up (emoticons as emo tags,
    /// addresses as link tags, &amp; &lt; &gt; escaped).
    /// </summary>
    public class ChatPanelEventArgs : EventArgs
    {
        #region members

        string messageBody;

        #endregion

        #region properties

        public string MessageBody { get { return messageBody; } }

        #endregion

        #region constructors

        public ChatPanelEventArgs(string messageBody)
            : base() { this.messageBody = messageBody; }

        #endregion
    }
}
