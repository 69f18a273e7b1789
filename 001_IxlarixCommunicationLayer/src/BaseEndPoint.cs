using System;
using Ixlarix.CommunicationLayer.Networking;

namespace Ixlarix.CommunicationLayer
{
    /// <summary>
    /// Base of the physical endpoints, client and server side. The dispatcher sends through
    /// SendMessage and queues what MessageReceived hands it.
    /// </summary>
    public abstract class BaseEndPoint
    {
        #region Events
        public event MessageEventHandler MessageReceived;

        public event ErrorEvtHandler Error;
        #endregion

        #region Methods
        public virtual void Initialize()
        {
        }

        public abstract void SendMessage(IMessage message);

        protected virtual void OnMessageReceived(object sender, MessageEventArgs e)
        {
            if (MessageReceived != null)
                MessageReceived(sender, e);
        }

        protected virtual void OnError(object sender, ErrorEvtArgs e)
        {
            if (Error != null)
                Error(sender, e);
        }
        #endregion
    }
}
