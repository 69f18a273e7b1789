/*
 * A first-in-first-out wrapper around Queue<IMessage> that does no locking of its own. The
 * dispatcher locks the MessageQueue instance around Enqueue and Dequeue.
 */
using System.Collections.Generic;

namespace Ixlarix.CommunicationLayer
{
    public class MessageQueue
    {
        private Queue<IMessage> messages;

        public int Count
        {
            get { return messages.Count; }
        }

        public bool IsEmpty
        {
            get { return messages.Count == 0; }
        }

        public MessageQueue()
        {
            messages = new Queue<IMessage>();
        }

        public MessageQueue(int queueCapacity)
        {
            messages = new Queue<IMessage>(queueCapacity);
        }
        
        public void Enqueue(IMessage message)
        {
            messages.Enqueue(message);
        }

        /// <summary>
        /// Peek and Dequeue throw InvalidOperationException on an empty queue, so callers check
        /// Count first.
        /// </summary>
        public IMessage Peek()
        {
            IMessage message = messages.Peek();
            return message;
        }

        public IMessage Dequeue()
        {
            IMessage message = messages.Dequeue();
            return message;
        }

        public void Clear()
        {
            messages.Clear();
        }
    }
}
