using System;
using System.Collections;
using System.Collections.Generic;
using System.Threading;
using log4net;

namespace Ixlarix.CommunicationLayer
{
    /// <summary>
    /// Base of every message consumer: it registers with the MessageDispatcher under its
    /// UniqueId, hands a reply to one of its commands to the caller waiting for its correlation id and passes the other
    /// messages by type to the Process methods, whose base versions raise the public events.
    /// </summary>
    public abstract class BaseMessageConsumer : IMessageConsumer
    {
        protected ILog logger;

        private Guid uniqueId;

        /// <summary>
        /// Replies not yet taken, keyed by correlation id; its monitor wakes the waiting callers.
        /// </summary>
        private Hashtable responses;

        /// <summary>
        /// The ids of the commands this consumer sent: only their replies are kept for a caller;
        /// a reply to another consumer's command (the cards a session's command deals to a user)
        /// is processed as its type.
        /// </summary>
        private Hashtable requests = Hashtable.Synchronized(new Hashtable());

        private UserDirectoryAccess userDirectory;

        protected BaseMessageConsumer(Guid uniqueId)
        {
            this.uniqueId = uniqueId;
            this.responses = new Hashtable();
            this.userDirectory = new UserDirectoryAccess();
            this.logger = LogManager.GetLogger(this.GetType());
        }

        #region Properties
        public Guid ObjectId
        {
            get { return uniqueId; }
        }

        public Guid UniqueId
        {
            get { return uniqueId; }
        }

        /// <summary>
        /// The process-wide user directory.
        /// </summary>
        internal UserDirectoryAccess UserDirectory
        {
            get { return userDirectory; }
        }
        #endregion

        #region Methods
        public virtual void Initialize()
        {
            MessageDispatcher.RegisterConsumer(this);

            if (Init != null)
                Init(this, EventArgs.Empty);
        }

        public virtual void Destroy()
        {
            MessageDispatcher.UnregisterConsumer(this);

            if (Destroyed != null)
                Destroyed(this, EventArgs.Empty);
        }

        public virtual void EnqueueMessage(IMessage message)
        {
            if (message.CorrelationId != Guid.Empty && requests.ContainsKey(message.CorrelationId))
            {
                lock (responses)
                {
                    responses[message.CorrelationId] = message;
                    Monitor.PulseAll(responses);
                }
                return;
            }

            switch (message.Type)
            {
                case MessageTypes.Command:
                    ProcessCommandMessage(message);
                    break;
                case MessageTypes.Event:
                    ProcessEventMessage(message);
                    break;
                case MessageTypes.Document:
                    ProcessDocumentMessage(message);
                    break;
                case MessageTypes.Error:
                    ProcessErrorMessage(message);
                    break;
            }
        }

        /// <summary>
        /// A message without a ContainerId goes to this consumer's counterpart.
        /// </summary>
        public virtual void SendMessage(IMessage message)
        {
            if (message.ContainerId == Guid.Empty)
                message.ContainerId = UniqueId;
            if (message.Type == MessageTypes.Command)
                requests[message.MessageId] = null;

            MessageDispatcher.SendMessage(message);
        }

        /// <summary>
        /// Blocks until the reply with this correlation id has arrived.
        /// </summary>
        public IMessage ReceiveMessageByCorrelationId(Guid correlationId)
        {
            IMessage message;

            lock (responses)
            {
                while (!responses.ContainsKey(correlationId))
                    Monitor.Wait(responses);

                message = (IMessage)responses[correlationId];
                responses.Remove(correlationId);
                requests.Remove(correlationId);
            }

            return message;
        }

        protected void SendSystemMessage(IMessage message)
        {
            message.ContainerId = UniqueId;
            if (message.Type == MessageTypes.Command)
                requests[message.MessageId] = null;
            MessageDispatcher.SendMessage(message);
        }

        protected IMessage ReceiveSystemMessageByCorrelationId(Guid correlationId)
        {
            return ReceiveMessageByCorrelationId(correlationId);
        }

        protected virtual void ProcessCommandMessage(IMessage message)
        {
            if (CommandMessageReceived != null)
                CommandMessageReceived(this, new MessageEventArgs(message));
        }

        protected virtual void ProcessEventMessage(IMessage message)
        {
            if (EventMessageReceived != null)
                EventMessageReceived(this, new MessageEventArgs(message));
        }

        protected virtual void ProcessDocumentMessage(IMessage message)
        {
            if (DocumentMessageReceived != null)
                DocumentMessageReceived(this, new MessageEventArgs(message));
        }

        protected virtual void ProcessErrorMessage(IMessage message)
        {
            if (ErrorMessageReceived != null)
                ErrorMessageReceived(this, new MessageEventArgs(message));
        }
        #endregion

        #region Events
        public event EventHandler Init;

        public event EventHandler Destroyed;

        public event MessageEventHandler CommandMessageReceived;

        public event MessageEventHandler DocumentMessageReceived;

        public event MessageEventHandler EventMessageReceived;

        public event MessageEventHandler ErrorMessageReceived;
        #endregion

        /// <summary>
        /// Hands the calls made through the UserDirectory member on to the static UserDirectory.
        /// </summary>
        internal sealed class UserDirectoryAccess
        {
            public void AddUser(IUser user) { Ixlarix.CommunicationLayer.UserDirectory.AddUser(user); }
            public void AddUsers(UserCollection users) { Ixlarix.CommunicationLayer.UserDirectory.AddUsers(users); }
            public void ClearUsers() { Ixlarix.CommunicationLayer.UserDirectory.ClearUsers(); }
            public void RemoveUser(Guid userId) { Ixlarix.CommunicationLayer.UserDirectory.RemoveUser(userId); }
            public bool ContainsUser(Guid userId) { return Ixlarix.CommunicationLayer.UserDirectory.ContainsUser(userId); }
            public bool ContainsUser(string username) { return Ixlarix.CommunicationLayer.UserDirectory.ContainsUser(username); }
            public IUser GetUserById(Guid userId) { return Ixlarix.CommunicationLayer.UserDirectory.GetUserById(userId); }
            public Guid GetUserId(string username) { return Ixlarix.CommunicationLayer.UserDirectory.GetUserId(username); }
            public UserCollection GetUsers() { return Ixlarix.CommunicationLayer.UserDirectory.GetUsers(); }
            public UserCollection GetUsers(List<Guid> userIds) { return Ixlarix.CommunicationLayer.UserDirectory.GetUsers(userIds); }
        }
    }
}
