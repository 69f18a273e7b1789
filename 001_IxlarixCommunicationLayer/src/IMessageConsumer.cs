using System;

namespace Ixlarix.CommunicationLayer
{
    /// <summary>
    /// Values go on the wire as numbers; keep them stable.
    /// </summary>
    public enum MessageTypes {Event = 0, Command = 1, Document = 2, Error = 3, Response = Document, MessageKind_Document = Document};

    /// <summary>
    /// interface     : IMessageConsumer
    /// type          : public
    /// purpose       : this class represents a message consumer.
    /// notes         :
    ///  
    /// A message consumer is an object that can produce or receive messages. Incoming messages are dispatched to
    /// the consumer using EnqueueMessage().
    /// </summary>
    public interface IMessageConsumer 
    {
        #region Properties
        /// <summary>
        /// ObjectId identifies the domain object, while UniqueId is the dispatcher key; they need
        /// not match.
        /// </summary>
        Guid ObjectId { get; }

        Guid UniqueId { get; }
        #endregion

        #region Methods
        /// <summary>
        /// purpose : Initializes message consumer resources
        /// </summary>
        void Initialize();

        /// <summary>
        /// purpose : Destroy message consumer instances
        /// </summary>
        void Destroy();
        
        /// <summary>
        /// purpose : To enqueue a message into the internal message queue.
        /// </summary>
        void EnqueueMessage(IMessage message);

        /// <summary>
        /// purpose : To send a message using the physical endpoint.
        /// </summary>
        void SendMessage(IMessage message);

        /// <summary>
        /// purpose : To receive a response message synchronously based on a correlation id.
        /// </summary>
        IMessage ReceiveMessageByCorrelationId(Guid correlationId); 
        #endregion

        #region Events
        /// <summary>
        /// Called when the consumer has been initialized
        /// </summary>
        event EventHandler Init;

        /// <summary>
        /// Called when the message consumer has been destroyed
        /// </summary>
        event EventHandler Destroyed;

        /// <summary>
        /// Message consumer receive a command message event
        /// </summary>
        event MessageEventHandler CommandMessageReceived;

        /// <summary>
        /// Message consumer receive a document message event
        /// </summary>
        event MessageEventHandler DocumentMessageReceived;

        /// <summary>
        /// Message consumer receive a event message event
        /// </summary>
        event MessageEventHandler EventMessageReceived;

        /// <summary>
        /// Message consumer receive a error message event
        /// </summary>
        event MessageEventHandler ErrorMessageReceived;
        #endregion
    }
    
}
