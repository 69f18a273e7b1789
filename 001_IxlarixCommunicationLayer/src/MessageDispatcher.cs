/*
 * A process-wide singleton that routes messages from one endpoint to registered consumers and
 * sends outgoing messages through that endpoint. OnMessageReceived puts each message on one of two
 * queues: one drained by a pool of worker threads, the other by a single thread. Both paths hand a
 * message to the consumer whose UniqueId equals its ContainerId. Initialize empties the consumer
 * table, so consumers must register after it. Destroy stops the loops and destroys the registered
 * consumers.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Collections;
using log4net;

namespace Ixlarix.CommunicationLayer
{
    public class MessageDispatcher
    {
        #region Static Members
        /// <summary>
        /// The two-argument Initialize overwrites this count, so a later Initialize(ep) reuses it;
        /// for example, Initialize(ep, 4) followed by Initialize(ep) starts 4 workers plus the
        /// response worker.
        /// </summary>
        private static int NUM_DISPATCH_THREADS = 20;
        private static volatile MessageDispatcher instance = null;
        /// <summary>
        /// This lock guards singleton creation and also the check-then-add or check-then-remove in
        /// RegisterConsumer and UnregisterConsumer.
        /// </summary>
        private static object syncRoot = new Object();

        public static MessageDispatcher Instance
        {
            get
            {
                // The outer test skips the lock once the instance exists; the inner test stops two
                // threads that both saw null from each creating an instance.
                if (instance == null)
                {
                    lock (syncRoot)
                    {
                        if (instance == null)
                        {
                            instance = new MessageDispatcher();
                        }
                    }
                }

                return instance;
            }
        }
        #endregion

        #region Members
        private BaseEndPoint endPoint;
        private Hashtable consumers;
        /// <summary>
        /// 10000 is only the starting capacity of the underlying Queue, not a bound; every general
        /// worker locks this instance around Dequeue.
        /// </summary>
        private MessageQueue incomingMessages;
        /// <summary>
        /// Messages that carry a CorrelationId go here; a single thread drains this queue, so they
        /// reach consumers in arrival order.
        /// </summary>
        private MessageQueue incomingResponseMessages;
        private ILog logger;
        /// <summary>
        /// Every worker loop reads this shared flag; clearing it, in Destroy or in an aborted
        /// worker, ends all loops at their next check.
        /// </summary>
        private bool dispatchMessages;
        #endregion

        #region Constructors
        protected MessageDispatcher()
        {
            this.consumers = Hashtable.Synchronized(new Hashtable(5000));
            this.incomingMessages = new MessageQueue(10000);
            this.incomingResponseMessages = new MessageQueue(100);
            this.dispatchMessages = false;
            logger = LogManager.GetLogger(this.GetType());
        }
        #endregion

        #region Methods
        /// <summary>
        /// With the default count this starts 21 pool work items: 20 general workers and one
        /// response worker. It discards any messages still queued and any consumers registered
        /// before the call.
        /// </summary>
        public static void Initialize(BaseEndPoint endPoint)
        {
            MessageDispatcher.Instance.logger.WarnFormat("Initializing message dispatcher with {0} dispatch threads",
                NUM_DISPATCH_THREADS);
            MessageDispatcher.Instance.consumers.Clear();
            MessageDispatcher.Instance.incomingMessages.Clear();
            MessageDispatcher.Instance.incomingResponseMessages.Clear();

            // A second Initialize first unhooks the endpoint of the first, so each message is
            // queued once.
            if (MessageDispatcher.Instance.endPoint != null)
                MessageDispatcher.Instance.endPoint.MessageReceived -= OnMessageReceived;
            MessageDispatcher.Instance.endPoint = endPoint;
            // The handler is a static method, so the -= above removes it by the same method
            // identity it was added with.
            MessageDispatcher.Instance.endPoint.MessageReceived += new MessageEventHandler(OnMessageReceived);
            MessageDispatcher.Instance.dispatchMessages = true;

            // start dispatch messages threads
            for (int i = 0; i < NUM_DISPATCH_THREADS; i++)
            {
                ThreadPool.QueueUserWorkItem(new WaitCallback(MessageDispatcher.Instance.BodyDispatchThread));
            }
            ThreadPool.QueueUserWorkItem(new WaitCallback(MessageDispatcher.Instance.BodyDispatchResponsesThread));
        }

        /// <summary>
        /// This overload follows the same steps as the one-argument one but starts
        /// numDispatchThreads general workers; the count is kept in the static field and stays in
        /// effect for later calls.
        /// </summary>
        public static void Initialize(BaseEndPoint endPoint, int numDispatchThreads)
        {
            MessageDispatcher.Instance.logger.WarnFormat("Initializing message dispatcher with {0} dispatch threads",
                numDispatchThreads);
            MessageDispatcher.Instance.consumers.Clear();
            MessageDispatcher.Instance.incomingMessages.Clear();
            MessageDispatcher.Instance.incomingResponseMessages.Clear();

            if (MessageDispatcher.Instance.endPoint != null)
                MessageDispatcher.Instance.endPoint.MessageReceived -= OnMessageReceived;
            MessageDispatcher.Instance.endPoint = endPoint;
            MessageDispatcher.Instance.endPoint.MessageReceived += new MessageEventHandler(OnMessageReceived);
            MessageDispatcher.Instance.dispatchMessages = true;

            // start dispatch messages threads
            NUM_DISPATCH_THREADS = numDispatchThreads;
            for (int i = 0; i < NUM_DISPATCH_THREADS; i++)
            {
                ThreadPool.QueueUserWorkItem(new WaitCallback(MessageDispatcher.Instance.BodyDispatchThread));
            }
            ThreadPool.QueueUserWorkItem(new WaitCallback(MessageDispatcher.Instance.BodyDispatchResponsesThread));
        }

        /// <summary>
        /// This runs on whatever thread raises MessageReceived and only queues the message, so
        /// consumer work never runs on the endpoint's thread.
        /// </summary>
        private static void OnMessageReceived(object sender, MessageEventArgs e)
        {
            IMessage message = e.Message;

            // Any non-empty CorrelationId sends the message to the response queue, whose own
            // thread keeps these messages from waiting behind the general backlog.
            if (message.CorrelationId == Guid.Empty)
            {
                // enqueue in pool messages queue
                Monitor.Enter(MessageDispatcher.Instance.incomingMessages);
                MessageDispatcher.Instance.incomingMessages.Enqueue(message);
                Monitor.Exit(MessageDispatcher.Instance.incomingMessages);
            }
            else
            {
                // enqueue in pool responses queue
                Monitor.Enter(MessageDispatcher.Instance.incomingResponseMessages);
                MessageDispatcher.Instance.incomingResponseMessages.Enqueue(message);
                Monitor.Exit(MessageDispatcher.Instance.incomingResponseMessages);                               
            }
        }

        /// <summary>
        /// Messages still queued are dropped, and each worker stops after finishing its current
        /// message. Once the endpoint is unhooked, SendMessage has no endpoint until Initialize
        /// runs again.
        /// </summary>
        public static void Destroy()
        {
            MessageDispatcher.Instance.logger.Warn("Destroying message dispatcher");
            MessageDispatcher.Instance.incomingMessages.Clear();
            MessageDispatcher.Instance.incomingResponseMessages.Clear();
            MessageDispatcher.Instance.dispatchMessages = false;                       

            // A copy of the consumers, because each Destroy unregisters itself from the table.
            foreach (IMessageConsumer consumer in new ArrayList(MessageDispatcher.Instance.consumers.Values))
            {
                if (consumer != null)
                {
                    consumer.Destroy();
                }
            }
            MessageDispatcher.Instance.consumers.Clear();

            if (MessageDispatcher.Instance.endPoint != null)
            {
                MessageDispatcher.Instance.endPoint.MessageReceived -= OnMessageReceived;
                MessageDispatcher.Instance.endPoint = null;
            }
        }

        /// <summary>
        /// The worker sleeps 10 ms when the queue is empty and otherwise drains it. With several
        /// workers, two messages for the same consumer can reach EnqueueMessage in either order.
        /// </summary>
        private void BodyDispatchThread(object state)
        {
            try
            {
                this.logger.Warn("Starting dispatch thread");

                while (this.dispatchMessages)
                {
                    if (this.incomingMessages.Count == 0)
                    {
                        Thread.Sleep(10);
                    }

                    while (this.incomingMessages.Count > 0)  // count == 0 => no more messages
                    {
                        IMessage messageToDispatch = null;

                        Monitor.Enter(this.incomingMessages);
                        // Count is checked again under the lock because another worker may have
                        // taken the last message since the outer test; a worker that loses that
                        // race gets null and skips.
                        if (this.incomingMessages.Count > 0)
                        {
                            messageToDispatch = this.incomingMessages.Dequeue();   // retrieve message to dispatch
                        }
                        Monitor.Exit(this.incomingMessages);

                        if (messageToDispatch != null)
                        {
                            this.DispatchMessage(messageToDispatch);    // dispatch message
                            messageToDispatch = null;
                        }  
                    }
                }
                
                this.logger.Warn("Stopping dispatch thread");
            }
            catch (ThreadAbortException)
            {
                // ResetAbort cancels the abort, so the pool thread survives, and clearing the
                // shared flag stops every other worker too. Any other exception ends only this
                // worker, and nothing restarts it.
                this.logger.Warn("Aborting dispatch thread");
                this.dispatchMessages = false;
                Thread.ResetAbort();
            }
            catch (Exception ex)
            {
                this.logger.Error(ex);
            }
        }

        /// <summary>
        /// This is the same polling loop as BodyDispatchThread, but for the response queue; its
        /// single worker hands over responses one at a time.
        /// </summary>
        private void BodyDispatchResponsesThread(object state)
        {
            try
            {
                this.logger.Warn("Starting dispatch responses thread");

                while (this.dispatchMessages)
                {
                    if (this.incomingResponseMessages.Count == 0)
                    {
                        Thread.Sleep(10);
                    }

                    while (this.incomingResponseMessages.Count > 0) // count == 0 => no more messages
                    {
                        IMessage messageToDispatch = null;

                        Monitor.Enter(this.incomingResponseMessages);
                        if (this.incomingResponseMessages.Count > 0)
                        {
                            messageToDispatch = this.incomingResponseMessages.Dequeue();   // retrieve message
                        }
                        Monitor.Exit(this.incomingResponseMessages);

                        if (messageToDispatch != null)
                        {
                            this.DispatchMessage(messageToDispatch);    // dispatch message
                            messageToDispatch = null;
                        }  
                    }
                }

                this.logger.Warn("Stopping dispatch responses thread");
            }
            catch (ThreadAbortException)
            {
                this.logger.Warn("Aborting dispatch responses thread");
                this.dispatchMessages = false;
                Thread.ResetAbort();
            }
            catch (Exception ex)
            {
                this.logger.Error(ex);
            }
        }

        private void DispatchMessage(IMessage messageToDispatch)
        {
            try
            {
                // A message whose ContainerId matches no registered consumer is dropped without
                // being logged.
                if (IsRegisteredConsumer(messageToDispatch.ContainerId))
                {
                    IMessageConsumer consumer = (IMessageConsumer)this.consumers[messageToDispatch.ContainerId];
                    // Exceptions thrown by the consumer's EnqueueMessage are logged here, so the
                    // calling worker keeps running.
                    consumer.EnqueueMessage(messageToDispatch);
                }
            }
            catch (Exception ex)
            {
                this.logger.Error(ex);
            }
        }

        /// <summary>
        /// The lock on the endpoint lets only one thread write at a time. If there is no endpoint,
        /// before Initialize or after Destroy, the lock statement throws ArgumentNullException.
        /// </summary>
        internal static void SendMessage(IMessage message)
        {
            if (message == null)
            {
                throw new ArgumentNullException();
            }

            // send message; the lock is released even when the endpoint throws
            lock (MessageDispatcher.Instance.endPoint)
                MessageDispatcher.Instance.endPoint.SendMessage(message);
        }

        internal static void RegisterConsumer(IMessageConsumer consumer)
        {
            if (consumer == null)
            {
                throw new ArgumentNullException();
            }

            // The lock makes the existence check and the add a single step. Registering a UniqueId
            // that is already present replaces the earlier consumer.
            lock (syncRoot)
            {
                // check if already registered
                if (!IsRegisteredConsumer(consumer.UniqueId))
                {
                    // register process
                    MessageDispatcher.Instance.consumers.Add(consumer.UniqueId, consumer);
                }
                else
                {
                    MessageDispatcher.Instance.consumers[consumer.UniqueId] = consumer;
                }
            }
        }

        internal static void UnregisterConsumer(IMessageConsumer consumer)
        {
            if (consumer == null)
            {
                throw new ArgumentNullException();
            }

            lock (syncRoot)
            {
                // check if exists already
                if (IsRegisteredConsumer(consumer.UniqueId))
                {
                    // unregister process
                    MessageDispatcher.Instance.consumers.Remove(consumer.UniqueId);
                }
            }
        }

        /// <summary>
        /// The match is by UniqueId, not by reference, so a different object with the same id
        /// counts as registered.
        /// </summary>
        internal static bool IsRegisteredConsumer(IMessageConsumer consumer)
        {
            Boolean exists = false;
            if (consumer == null)
            {
                throw new ArgumentNullException();
            }

            // process
            exists = MessageDispatcher.Instance.consumers.ContainsKey(consumer.UniqueId);

            return exists;
        }

        internal static bool IsRegisteredConsumer(Guid consumerId)
        {
            Boolean exists = false;

            // process
            lock (MessageDispatcher.Instance.consumers.SyncRoot)
            {
                exists = MessageDispatcher.Instance.consumers.ContainsKey(consumerId);
            }

            return exists;
        }
        #endregion
    }
}
