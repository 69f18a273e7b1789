namespace Ixlarix.CommunicationLayer
{
    #region ENUMS
    /// <summary>
    /// enum     : CommProtocolMessageCodes
    /// type     : internal
    /// purpose  : this enum specify the message codes of the Communication Layer Protocol
    /// </summary>
    internal enum CommProtocolMessageCodes
    {
        /// <summary>
        /// Used to comunicate System messages
        /// Json Body: {message: "string"}
        /// Contains generic System messages
        /// </summary>
        GenericSystemMessage = 0,

        /// <summary>
        /// Used to comunicate Chat messages
        /// Client sends as from User to everyone in Channel
        /// Proxy sends from User to everyone in Channel
        /// Body: Simple string.
        /// </summary>
        GenericMessage = 1,

        /// <summary>
        /// User connected server notification message.
        /// Only server can send this message
        /// Body: id, username, isadmin
        /// </summary>
        UserConnected = 10,

        /// <summary>
        /// User disconnected server notification message.
        /// Only server can send this message.
        /// Body: id, username
        /// </summary>
        UserDisconnected = 11,

        /// <summary>
        /// Channel created server notification message.
        /// Only server can send this message.
        /// Body: id, name
        /// </summary>
        ChannelCreated = 12,

        /// <summary>
        /// Channel destroyed server notification message.
        /// Only server can send this message.
        /// Body: id
        /// </summary>
        ChannelDestroyed = 13,

        /// <summary>
        /// Session created server notification message.
        /// Only server can send this message.
        /// Body: id, name
        /// </summary>
        SessionCreated = 14,

        /// <summary>
        /// Session destroyed server notification message.
        /// Only server can send this message.
        /// Body: id
        /// </summary>
        SessionDestroyed = 15,

        /// <summary>
        /// User joined channel server notification message.
        /// Only server can send this message.
        /// DstId: channel id
        /// Body: id, channelId, username
        /// </summary>
        UserJoinedChannel = 16,

        /// <summary>
        /// User leaved channel server notification message.
        /// Only server can send this message.
        /// DstId: channel id
        /// </summary>
        UserLeavedChannel = 17,

        /// <summary>
        /// User joined session server notification message.
        /// Only server can send this message.
        /// DstId: session id
        /// Body: id, session, username
        /// </summary>
        UserJoinedSession = 18,

        /// <summary>
        /// User leaved session server notification message.
        /// Only server can send this message.
        /// </summary>
        UserLeavedSession = 19,
        /// <summary>
        /// Server notification with no body documented here.
        /// </summary>
        ReconnectDenied = 20,

        #region Commands
        /// <summary>
        /// User connection command. Encrypted body message.
        /// DstId: server id
        /// Body: username, password, version, expectedUserId
        /// </summary>
        Connect = 50,

        /// <summary>
        /// User disconnection command.
        /// DstId: server id
        /// </summary>
        Disconnect = 51,

        /// <summary>
        /// Get users from server.
        /// DstId: server id
        /// Return code 200: the body contains a json object with users collection
        /// </summary>
        GetUsers = 52,

        /// <summary>
        /// Get user from server using an id.
        /// DstId: server id
        /// Body: userId
        /// Return code 200: the body contains a json object with users(count = 1)
        /// </summary>
        GetUserById = 53,

        /// <summary>
        /// Verify if an user is online.
        /// DstId: server id
        /// Body: userId
        /// Return code 200: the body contains a true/false response message
        /// </summary>
        IsUserOnline = 54,

        /// <summary>
        /// Create channel command.
        /// DstId: server id
        /// Body: channelName
        /// Return code 200: the body contains a json object with channels(count = 1) also the dstid has the channel id
        /// </summary>
        CreateChannel = 55,

        /// <summary>
        /// Destroy channel command.
        /// DstId: server id
        /// Body: channelId
        /// Return code 200: the body is empty, all destroyed ok
        /// </summary>
        DestroyChannel = 56,

        /// <summary>
        /// Get channels from server.
        /// DstId: server id
        /// Body: empty
        /// Return code 200: the body contains a json object with channels collection
        /// </summary>
        GetChannels = 57,

        /// <summary>
        /// Get channel from server using an id.
        /// DstId: server id
        /// Body: channel id
        /// Return code 200: the body contains a json object with channels(count = 1)
        /// </summary>
        GetChannelById = 58,

        /// <summary>
        /// Verify if an user is in a channel.
        /// DstId: server id
        /// Body: userId
        /// Return code 200: the body contains a true/false response message
        /// </summary>
        IsUserInChannel = 59,

        /// <summary>
        /// Join channel command. Cipher method specified in server.
        /// DstId: server id
        /// Body: channelId or channelId|password
        /// Return code 200, all ok
        /// </summary>
        JoinChannel = 60,

        /// <summary>
        /// Leave channel command.
        /// DstId: server id
        /// Body: channelId
        /// Return code 200: the body is empty, all left ok
        /// </summary>
        LeaveChannel = 61,

        /// <summary>
        /// Create session command.
        /// DstId: channel id
        /// Body: json object with session name and max users per session
        /// Return code 200: the body contains a json object with sessions(count = 1) also the dstid has the session id
        /// </summary>
        CreateSession = 62,

        /// <summary>
        /// Destroy session command.
        /// DstId: channel id
        /// Body: sessionId
        /// Return code 200: the body is empty, all destroyed ok
        /// </summary>
        DestroySession = 63,

        /// <summary>
        /// Get sessions from server.
        /// DstId: channel id
        /// Body: empty
        /// Return code 200: the body contains a json object with sessions collection
        /// </summary>
        GetSessions = 64,

        /// <summary>
        /// Get session from server using an id.
        /// DstId: channel id
        /// Body: session id
        /// Return code 200: the body contains a json object with sessions(count = 1)
        /// </summary>
        GetSessionById = 65,

        /// <summary>
        /// Verify if an user is in a session.
        /// DstId: channel id
        /// Body: userId
        /// Return code 200: the body contains a true/false response message
        /// </summary>
        IsUserInSession = 66,

        /// <summary>
        /// Join session command. Cipher method specified in server.
        /// DstId: channel id
        /// Body: sessionId
        /// Return code 200, all ok
        /// </summary>
        JoinSession = 67,

        /// <summary>
        /// Leave session command.
        /// DstId: channel id
        /// Body: sessionId
        /// Return code 200: the body is empty, all left ok
        /// </summary>
        LeaveSession = 68,

        /// <summary>
        /// Leaved match command.
        /// DstId: server id
        /// Body: empty
        /// Returns id and previous status of a user leaving a match
        /// </summary>
        LeavedMatch = 69,
        /// <summary>
        /// Codes 70 and 71 have no documented body; keep their numbers fixed, as both ends send
        /// them.
        /// </summary>
        GetStatusTorneoAndStart = 70,
        TorneoEliminaAssenti = 71,

        /// <summary>
        /// The names the command factory gives to codes 69 and 70.
        /// </summary>
        M_LeavedPartita = LeavedMatch,
        M_SendStatusTorneoAndStart = GetStatusTorneoAndStart
        #endregion


    }

    /// <summary>
    /// enum     : CommProtocolStatusCodes
    /// type     : public
    /// purpose  : this enum specify the communication layer status codes
    /// </summary>
    public enum CommProtocolStatusCodes
    {
        /// <summary>
        /// None (0) means no status has been set; success is 200, and the 4xx values are refusal
        /// reasons.
        /// </summary>
        None = 0,
        OK = 200,
        Success = OK,
        InvalidCredentials = 400,
        BadRequest = InvalidCredentials,
        UserAlreadyConnected = 401,
        UserAlreadyInChannel = 402,
        UserAlreadyInSession = 403,
        Banned = 404,
        TrialExpired = 405,
        OutTimeRange = 406,
        SubscriptionExpired = 407,
        /// <summary>
        /// Codes travel as integers, so existing values must never be renumbered.
        /// </summary>
        FreeRoomAccess = 408,

        /// <summary>
        /// The names the game server gives to the refusal reasons above: it sets
        /// ServerNotAvailable outside the server's hours, ServiceTemporarilyUnavailable in the
        /// free hours, ConnectionAccessForbidden for an expired login and ConnectionAccessBanned
        /// for a banned one.
        /// </summary>
        ServerNotAvailable = OutTimeRange,
        ServiceTemporarilyUnavailable = FreeRoomAccess,
        ConnectionAccessForbidden = SubscriptionExpired,
        ConnectionAccessBanned = Banned,
    }

    /// <summary>
    /// enum     : CommProtocolActionCodes
    /// type     : public
    /// purpose  : the codes of the game server's lobby requests sent through the channel
    /// container; each number is the server's code for the same request.
    /// </summary>
    public enum CommProtocolActionCodes
    {
        RequestQueryMatchCount = 2028,
        RequestQueryPlayerProfiles = 2029,
        RequestSendChatMessage = 3008
    }

    /// <summary>
    /// enum     : EventDataUpdated
    /// type     : public
    /// purpose  : the game server's event codes for changed player data; the number is the
    /// server's code for the same event.
    /// </summary>
    public enum EventDataUpdated
    {
        PlayerDataUpdated = 1025
    }

    /// <summary>
    /// The message codes under the names the handlers use in case labels, so they are int
    /// constants of the one table above; Ok and Forbidden are the status codes the replies carry.
    /// </summary>
    internal static class MessageCodes
    {
        public const int UserConnected = (int)CommProtocolMessageCodes.UserConnected;
        public const int UserDisconnected = (int)CommProtocolMessageCodes.UserDisconnected;
        public const int ChannelCreated = (int)CommProtocolMessageCodes.ChannelCreated;
        public const int ChannelDestroyed = (int)CommProtocolMessageCodes.ChannelDestroyed;
        public const int SessionCreated = (int)CommProtocolMessageCodes.SessionCreated;
        public const int SessionDestroyed = (int)CommProtocolMessageCodes.SessionDestroyed;
        public const int UserJoinedChannel = (int)CommProtocolMessageCodes.UserJoinedChannel;
        public const int UserLeavedChannel = (int)CommProtocolMessageCodes.UserLeavedChannel;
        public const int UserJoinedSession = (int)CommProtocolMessageCodes.UserJoinedSession;
        public const int UserLeavedSession = (int)CommProtocolMessageCodes.UserLeavedSession;
        public const int MsgsEventSessionCreated = SessionCreated;
        public const int MsgsEventSessionDestroyed = SessionDestroyed;
        public const int MsgsEventUserJoinedChannel = UserJoinedChannel;
        public const int MsgsEventUserLeavedChannel = UserLeavedChannel;
        public const int Connect = (int)CommProtocolMessageCodes.Connect;
        public const int Disconnect = (int)CommProtocolMessageCodes.Disconnect;
        public const int GetUsers = (int)CommProtocolMessageCodes.GetUsers;
        public const int GetUserById = (int)CommProtocolMessageCodes.GetUserById;
        public const int IsUserOnline = (int)CommProtocolMessageCodes.IsUserOnline;
        public const int CreateChannel = (int)CommProtocolMessageCodes.CreateChannel;
        public const int DestroyChannel = (int)CommProtocolMessageCodes.DestroyChannel;
        public const int GetChannels = (int)CommProtocolMessageCodes.GetChannels;
        public const int GetChannelById = (int)CommProtocolMessageCodes.GetChannelById;
        public const int IsUserInChannel = (int)CommProtocolMessageCodes.IsUserInChannel;
        public const int JoinChannel = (int)CommProtocolMessageCodes.JoinChannel;
        public const int LeaveChannel = (int)CommProtocolMessageCodes.LeaveChannel;
        public const int CreateSession = (int)CommProtocolMessageCodes.CreateSession;
        public const int DestroySession = (int)CommProtocolMessageCodes.DestroySession;
        public const int GetSessions = (int)CommProtocolMessageCodes.GetSessions;
        public const int GetSessionById = (int)CommProtocolMessageCodes.GetSessionById;
        public const int IsUserInSession = (int)CommProtocolMessageCodes.IsUserInSession;
        public const int JoinSession = (int)CommProtocolMessageCodes.JoinSession;
        public const int LeaveSession = (int)CommProtocolMessageCodes.LeaveSession;
        public const int LeavedMatch = (int)CommProtocolMessageCodes.LeavedMatch;
        public const int GetStatusTorneoAndStart = (int)CommProtocolMessageCodes.GetStatusTorneoAndStart;
        public const int TorneoEliminaAssenti = (int)CommProtocolMessageCodes.TorneoEliminaAssenti;
        public const int Ok = (int)CommProtocolStatusCodes.OK;
        public const int Forbidden = (int)CommProtocolStatusCodes.UserAlreadyInSession;
    }

    /// <summary>
    /// Error messages reuse the code of the command they refuse.
    /// </summary>
    internal static class ErrorMessageIds
    {
        public const int ConnectionRefused = (int)CommProtocolMessageCodes.Connect;
    }
    #endregion
}
