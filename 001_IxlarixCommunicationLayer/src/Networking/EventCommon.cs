namespace Ixlarix.CommunicationLayer.Networking
{
    /// <summary>
    /// defines the possible event types
    /// </summary>
    public enum EventType
    {
        /// <summary>
        /// Values are grouped by area: error, connection, messages, listening and reading.
        /// </summary>
        Unknown = 0,
        Error = 1,

        ConnectionIncoming = 2,
        ConnectAddFailed = 3,

        Connected = 4,
        Disconnected = 5,
        ConnectFailed = 6,
        DisconnectFailed = 7,

        /// <summary>
        /// The Line variants mirror message events for line-based traffic.
        /// </summary>
        MsgReceived = 8,
        LineReceived = 9,
        MsgSent = 10,
        LineSent = 11,
        MsgRecvFailed = 12,
        LineRecvFailed = 13,
        MsgSentFailed = 14,
        LineSentFailed = 15,

        ListenStart = 16,
        ListenFailed = 17,

        /// <summary>
        /// StartRead events fire when a connection begins reading, before any message has arrived.
        /// </summary>
        StartRead = 18,
        StartReadFailed = 19
    }

    /// <summary>
    /// defines the possible log targets
    /// </summary>
    public enum LogType
    {
        CONSOLE = 0,
        FILE = 1
    }

    /// <summary>
    /// defines the possible return codes
    /// </summary>
    public enum ReturnCode
    {
        /// <summary>
        /// FAILURE is -1, so check against SUCCESS rather than testing for non-zero.
        /// </summary>
        SUCCESS = 0,
        FAILURE = -1
    }

    /// <summary>
    /// handler for an error event
    /// </summary>
    public delegate void ErrorEvtHandler(object sender, ErrorEvtArgs eea);
}
