using System.Net.Sockets;

namespace Ixlarix.CommunicationLayer.Networking
{
    /// <summary>
    /// Defines states that a client can go through
    /// </summary>
    public enum ClientState
    {
        /// <summary>
        /// The Line states cover line-based traffic, the others length-prefixed messages.
        /// </summary>
        Undefined = 0,
        Connecting = 1,
        Connected = 2,
        ConnectFailed = 3,
        Disconnecting = 4,
        Disconnected = 5,
        DisconnectFailed = 6,
        Sending = 7,
        SendingLine = 8,
        Sent = 9,
        SentLine = 10,
        SendFailed = 11,
        Receiving = 12,
        ReceivingLine = 13,
        Received = 14,
        ReceivedLine = 15,
        ReceiveFailed = 16
    }

    /// <summary>
    /// Defines states that a client can go through during sending messages to a server
    /// </summary>
    public enum SendState 
    {   
        /// <summary>
        /// Send order runs prefix, then length, then data; values rise with each stage.
        /// </summary>
        SEND_UNDEFINED = 0,
        SEND_READY,
        SEND_PREFIX,     
        SEND_LENGTH,         
        SEND_DATA
    }

    /// <summary>
    /// Defines states that a client can go through during receiving messages to a server
    /// </summary>
    public enum ReceiveState 
    {   
        /// <summary>
        /// Each read moves through these states in order; a partial read stays in its current
        /// state.
        /// </summary>
        RECEIVE_UNDEFINED = 0,
        RECEIVE_READ_READY,
        RECEIVE_READ_PREFIX,        
        RECEIVE_READ_LENGTH,    
        RECEIVE_READ_DATA
    }
}
