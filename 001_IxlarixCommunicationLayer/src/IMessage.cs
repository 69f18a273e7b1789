using System;

namespace Ixlarix.CommunicationLayer
{
    /// <summary>
    /// interface     : IMessage
    /// type          : public
    /// purpose       : This is an abstract type for objects that are moved between wrappers. 
    /// notes         :
    ///  
    /// All of the messages share a common set of properties that can be used to locate and identify them.
    /// The properties MessageId, DestinationId, SenderId and CorrelationId are Guids.
    /// 
    /// Each message contains a property ContainerId, which gives the identifier of the container the message was sent to. 
    /// Each message also contains a CheckSum that is computed for the message data, to detect message corruption.
    /// Also each message has a Type that defines its destiny.
    /// </summary>
    public interface IMessage
    {
        #region Properties
        /// <summary>
        /// message check sum
        /// </summary>
        byte [] CheckSum { get; }

        /// <summary>
        /// Assigned by the message itself; CorrelationId on replies refers back to this id.
        /// </summary>
        Guid MessageId { get; }

        /// <summary>
        /// Left Guid.Empty for unsolicited messages; the dispatcher sends any other value to its
        /// response queue.
        /// </summary>
        Guid CorrelationId { get; set; }

        Guid SenderId { get; set; }

        Guid DestinationId { get; set; }

        /// <summary>
        /// Key used to find the receiving consumer; it must equal that consumer's UniqueId or the
        /// message is dropped.
        /// </summary>
        Guid ContainerId { get; set; }

        MessageTypes Type { get; }

        /// <summary>
        /// Holds the command or status code whose meaning depends on Type.
        /// </summary>
        int Code { get; }

        string Body { get; set; }
        #endregion
        
        #region Methods
        IMessage Clone();

        /// <summary>
        /// Call after the last change to Body or ids, or ValidateCheckSum will fail at the
        /// receiver.
        /// </summary>
        void CalculateCheckSum();

        bool ValidateCheckSum();
        
        #region * Serialize *
        /// <summary>
        /// purpose : To Serialize the current message. 
        /// </summary>
        /// <returns>a serialized array of bytes representing the current message</returns>
        byte [] Serialize();

        /// <summary>
        /// purpose : To Deserialize a buffer previously serialized using Serialize()
        /// </summary>
        /// <param name="p_bBuffer">buffer where the message is serialized</param>
        void Deserialize(byte[] p_bBuffer);
        #endregion
        #endregion
    }
}
