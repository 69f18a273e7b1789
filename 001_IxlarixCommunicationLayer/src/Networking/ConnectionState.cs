namespace Ixlarix.CommunicationLayer.Networking
{
    /// <summary>
    /// Defines the connection state of the Server
    /// </summary>
    public enum ListenState 
    { 
        /// <summary>
        /// SHUTDOWNING is the span in which the server has stopped accepting connections but has
        /// not yet fully closed.
        /// </summary>
        LISTENING = 0,
        SHUTDOWNING, 
        SHUTDOWN
    }

    /// <summary>
    /// Defines the state of a connection
    /// </summary>
    public enum ConnectState
    {
        /// <summary>
        /// A simpler form of ClientState that tracks the link alone, not send or receive progress.
        /// </summary>
        Undefined = 0,
        Connecting = 1,
        Connected = 2,
        Disconnecting = 3,
        Disconnected = 4
    }
}
