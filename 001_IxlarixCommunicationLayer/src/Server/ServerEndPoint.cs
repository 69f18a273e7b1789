/*
 * Runs the server side of a TCP link: a TCPListener accepts clients, and this endpoint turns the
 * listener's notifications into its own server and client events while keeping a table of
 * connected clients keyed by the Guid each client sends. Construction stores the address, port and
 * validator and binds the listener handler delegates; Initialize must then create the client table
 * and the listener before Start subscribes those handlers and begins listening. Received frames
 * pass through HandleMsgRecv, which answers a Connecting handshake with a Connected-N code,
 * answers Disconnecting and closes the client, and hands anything else to OnMessageReceived.
 * Outgoing messages go through SendMessage to the client registered under the destination id. The
 * logger, version validator and send lock are static, so every instance shares them.
 */
namespace Ixlarix.CommunicationLayer.Server
{
    using Ixlarix.CommunicationLayer.Networking;
    using System.Collections;
    using System;
    using System.Runtime.CompilerServices;
    using System.Security.Cryptography.X509Certificates;
    using log4net;

    /// <summary>
    /// Server endpoint on top of BaseEndPoint; it overrides the base Initialize and SendMessage and
    /// relies on the base OnError and OnMessageReceived to report errors and deliver application
    /// messages.
    /// </summary>
    public class ServerEndPoint : BaseEndPoint
    {
        /// <summary>
        /// Static, so all instances read and write the same logger, and each constructor reassigns
        /// it.
        /// </summary>
        private static ILog m_iLogger = null;
        /// <summary>
        /// Static: both constructors and the VersionValidator property replace it for every
        /// instance. When it is null, HandleMsgRecv answers every handshake with code 0 without
        /// looking at the version.
        /// </summary>
        private static IVersionValidator m_ivvVersionValidator = null;
        /// <summary>
        /// Static lock used by SendMessage, so sends from all instances are serialized through this
        /// one object.
        /// </summary>
        private static object syncRoot = new object();
        private LstnStartEvtHandler m_evtServerStarted;
        private CntShutdownEvtHandler m_evtServerShutdown;
        private UserEventHandler m_evtClientConnected;
        private UserEventHandler m_evtClientDisconnected;
        private UserEventHandler m_evtClientAbnormallyDisconnected;
        /// <summary>
        /// An empty address and a port of -1 mean not set; Start refuses to listen unless the port
        /// is above zero and the address is non-empty.
        /// </summary>
        private string m_sServerAddress = string.Empty;
        private int m_iServerPort = -1;
        private TCPListener m_tcpListener;
        /// <summary>
        /// Maps a client Guid, the SenderId from its handshake, to its TCPClient. Initialize
        /// creates it as a synchronized Hashtable, so each single call is locked, but a ContainsKey
        /// followed by a read or Remove is two separately locked calls.
        /// </summary>
        private Hashtable m_hClients;
        /// <summary>
        /// Handler delegates are bound once in the constructor and kept in fields, so Start
        /// subscribes them and the start-failed and shutdown paths remove these same delegates from
        /// the listener.
        /// </summary>
        private LstnStartEvtHandler m_handleServerStarted;
        private ErrorEvtHandler m_handleServerStartFailed;
        private CntShutdownEvtHandler m_handleServerShutdown;
        private ErrorEvtHandler m_handleServerShutdownFailed;
        private CntDisconnectedEvtHandler m_handleClientDisconnected;
        private ErrorEvtHandler m_handleClientDisconnectFailed;
        private MsgRecvEvtHandler m_handleMessageReceived;
        private ErrorEvtHandler m_handleMsgSentFailed;
        private ErrorEvtHandler m_handleMsgRecvFailed;
        /// <summary>
        /// Synchronized accessors lock on this instance while the handler list changes; the four
        /// events below use the same pattern.
        /// </summary>
        public event LstnStartEvtHandler ServerStarted
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.m_evtServerStarted += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.m_evtServerStarted -= value;
            }
        }

        public event CntShutdownEvtHandler ServerShutdown
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.m_evtServerShutdown += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.m_evtServerShutdown -= value;
            }
        }

        public event UserEventHandler ClientConnected
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.m_evtClientConnected += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.m_evtClientConnected -= value;
            }
        }

        public event UserEventHandler ClientDisconnected
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.m_evtClientDisconnected += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.m_evtClientDisconnected -= value;
            }
        }

        public event UserEventHandler ClientAbnormallyDisconnected
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.m_evtClientAbnormallyDisconnected += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.m_evtClientAbnormallyDisconnected -= value;
            }
        }
        /// <summary>
        /// Not checked when set; the address and port are validated only when Start runs.
        /// </summary>
        public string IP {
            get
            {
                return this.m_sServerAddress;
            }
            set
            {
                this.m_sServerAddress = value;
            }
        }

        public int Port {
            get
            {
                return this.m_iServerPort;
            }
            set
            {
                this.m_iServerPort = value;
            }
        }

        /// <summary>
        /// Reads and writes the static validator, so setting it through one instance changes
        /// handshake answers for all instances.
        /// </summary>
        public IVersionValidator VersionValidator {
            get
            {
                return m_ivvVersionValidator;
            }
            set
            {
                m_ivvVersionValidator = value;
            }
        }

        /// <summary>
        /// Leaves the address empty and the port at -1, so IP and Port must be set, and Initialize
        /// called, before Start can succeed.
        /// </summary>
        public ServerEndPoint(IVersionValidator p_ivvVersionValidator)
        {
            try
            {
                m_iLogger = LogManager.GetLogger(GetType());
                m_ivvVersionValidator = p_ivvVersionValidator;

                m_sServerAddress = string.Empty;
                m_iServerPort = -1;

                m_handleServerStarted = new LstnStartEvtHandler(HandleServerStarted);
                m_handleServerStartFailed = new ErrorEvtHandler(HandleServerStartFailed);
                m_handleServerShutdown = new CntShutdownEvtHandler(HandleServerShutdown);
                m_handleServerShutdownFailed = new ErrorEvtHandler(HandleServerShutdownFailed);
                m_handleClientDisconnected = new CntDisconnectedEvtHandler(HandleClientDisconnected);
                m_handleClientDisconnectFailed = new ErrorEvtHandler(HandleClientDisconnectFailed);
                m_handleMessageReceived = new MsgRecvEvtHandler(HandleMsgRecv);
                m_handleMsgSentFailed = new ErrorEvtHandler(HandleMsgSentFailed);
                m_handleMsgRecvFailed = new ErrorEvtHandler(HandleMsgRecvFailed);
            }
            catch (Exception e)
            {
                if (m_iLogger != null)
                {
                    m_iLogger.Error("ErrMsg = " + e.Message + " - StackTrace =\r\n" + e.StackTrace);
                }

                throw e;
            }
        }

        public ServerEndPoint(string p_sServerAddress, int p_iServerPort, IVersionValidator p_ivvVersionValidator)
        {
            try
            {
                // A null address throws NullReferenceException from Equals instead of this
                // message; either way the exception reaches the catch below.
                if (p_sServerAddress.Equals(string.Empty))
                {
                    throw new Exception("Server Address not specified.");
                }

                // Zero and negative values are rejected, for example 0 or the -1 default.
                if (p_iServerPort <= 0)
                {
                    throw new Exception("Server Port not specified.");
                }

                m_iLogger = LogManager.GetLogger(GetType());
                m_ivvVersionValidator = p_ivvVersionValidator;

                m_sServerAddress = p_sServerAddress;
                m_iServerPort = p_iServerPort;

                m_handleServerStarted = new LstnStartEvtHandler(HandleServerStarted);
                m_handleServerStartFailed = new ErrorEvtHandler(HandleServerStartFailed);
                m_handleServerShutdown = new CntShutdownEvtHandler(HandleServerShutdown);
                m_handleServerShutdownFailed = new ErrorEvtHandler(HandleServerShutdownFailed);
                m_handleClientDisconnected = new CntDisconnectedEvtHandler(HandleClientDisconnected);
                m_handleClientDisconnectFailed = new ErrorEvtHandler(HandleClientDisconnectFailed);
                m_handleMessageReceived = new MsgRecvEvtHandler(HandleMsgRecv);
                m_handleMsgSentFailed = new ErrorEvtHandler(HandleMsgSentFailed);
                m_handleMsgRecvFailed = new ErrorEvtHandler(HandleMsgRecvFailed);
            }
            catch (Exception e)
            {
                // Validation runs before GetLogger, so on the first instance a bad argument leaves
                // the static logger null and the exception is only rethrown; later instances log
                // it with the logger an earlier instance created.
                if (m_iLogger != null)
                {
                    m_iLogger.Error("ErrMsg = " + e.Message + " - StackTrace =\r\n" + e.StackTrace);
                }

                throw e;
            }
        }

        /// <summary>
        /// Must run after construction and before Start, Stop, SendMessage or any client lookup,
        /// since all of them use the table and listener created here. Calling it again replaces
        /// both with new, empty objects.
        /// </summary>
        public override void Initialize()
        {
            try
            {
                base.Initialize();

                m_hClients = Hashtable.Synchronized(new Hashtable());

                m_tcpListener = new TCPListener();
            }
            catch (Exception e)
            {
                m_iLogger.Error("ErrMsg = " + e.Message + " - StackTrace =\r\n" + e.StackTrace);
                throw e;
            }
        }

        #region Events

        /// <summary>
        /// Each On method raises its event only when a handler is attached; an exception thrown by
        /// a subscriber propagates to the caller of the On method.
        /// </summary>
        protected void OnServerStarted(object sender, LstnStartEvtArgs lsea)
        {
            if (m_evtServerStarted != null)
            {
                m_evtServerStarted(sender, lsea);
            }
        }

        protected void OnServerShutdown(object sender, CntShutdownEvtArgs csea)
        {
            if (m_evtServerShutdown != null)
            {
                m_evtServerShutdown(sender, csea);
            }
        }

        protected void OnClientConnected(object sender, UserEventArgs uea)
        {
            if (m_evtClientConnected != null)
            {
                m_evtClientConnected(sender, uea);
            }
        }

        protected void OnClientDisconnected(object sender, UserEventArgs uea)
        {
            if (m_evtClientDisconnected != null)
            {
                m_evtClientDisconnected(sender, uea);
            }
        }

        protected void OnClientAbnormallyDisconnected(object sender, UserEventArgs uea)
        {
            if (m_evtClientAbnormallyDisconnected != null)
            {
                m_evtClientAbnormallyDisconnected(sender, uea);
            }
        }

        /// <summary>
        /// Re-raises the listener's start notification with this endpoint as sender, so subscribers
        /// see the ServerEndPoint rather than the listener.
        /// </summary>
        private void HandleServerStarted(object sender, LstnStartEvtArgs lsea)
        {
            try
            {
                OnServerStarted(this, lsea);
            }
            catch (Exception e)
            {
                m_iLogger.Error("ErrMsg = " + e.Message + " - StackTrace =\r\n" + e.StackTrace);
                throw e;
            }
        }

        /// <summary>
        /// Detaches all nine handlers that Start subscribed, so a later Start does not subscribe
        /// them twice, then throws; the exception is logged and rethrown to the code that raised
        /// ListenFailed.
        /// </summary>
        private void HandleServerStartFailed(object sender, ErrorEvtArgs eea)
        {
            try
            {
                m_tcpListener.ServerStarted -= m_handleServerStarted;
                m_tcpListener.ListenFailed -= m_handleServerStartFailed;
                m_tcpListener.Shutdowned -= m_handleServerShutdown;
                m_tcpListener.ShutdownFailed -= m_handleServerShutdownFailed;
                m_tcpListener.ClientDisconnected -= m_handleClientDisconnected;
                m_tcpListener.ClientDisconnectFailed -= m_handleClientDisconnectFailed;
                m_tcpListener.MessageReceived -= m_handleMessageReceived;
                m_tcpListener.MessageReceiveFailed -= m_handleMsgRecvFailed;
                m_tcpListener.MessageSentFailed -= m_handleMsgSentFailed;                

                throw new Exception("ServerEndPoint Start Failed");
            }
            catch (Exception e)
            {
                m_iLogger.Error("ErrMsg = " + e.Message + " - StackTrace =\r\n" + e.StackTrace);
                throw e;
            }
        }

        /// <summary>
        /// Detaches the same nine handlers before raising ServerShutdown, so client and message
        /// notifications from this listener no longer reach the endpoint and a new Start can
        /// subscribe again without duplicates.
        /// </summary>
        private void HandleServerShutdown(object sender, CntShutdownEvtArgs csea)
        {
            try
            {
                m_tcpListener.ServerStarted -= m_handleServerStarted;
                m_tcpListener.ListenFailed -= m_handleServerStartFailed;
                m_tcpListener.Shutdowned -= m_handleServerShutdown;
                m_tcpListener.ShutdownFailed -= m_handleServerShutdownFailed;
                m_tcpListener.ClientDisconnected -= m_handleClientDisconnected;
                m_tcpListener.ClientDisconnectFailed -= m_handleClientDisconnectFailed;
                m_tcpListener.MessageReceived -= m_handleMessageReceived;
                m_tcpListener.MessageReceiveFailed -= m_handleMsgRecvFailed;
                m_tcpListener.MessageSentFailed -= m_handleMsgSentFailed;

                OnServerShutdown(this, csea);
            }
            catch (Exception e)
            {
                m_iLogger.Error("ErrMsg = " + e.Message + " - StackTrace =\r\n" + e.StackTrace);
                throw e;
            }
        }

        /// <summary>
        /// Same detaching as a normal shutdown; the thrown exception carries only a fixed message,
        /// and the listener's ErrorEvtArgs is not included in it.
        /// </summary>
        private void HandleServerShutdownFailed(object sender, ErrorEvtArgs eea)
        {
            try
            {
                m_tcpListener.ServerStarted -= m_handleServerStarted;
                m_tcpListener.ListenFailed -= m_handleServerStartFailed;
                m_tcpListener.Shutdowned -= m_handleServerShutdown;
                m_tcpListener.ShutdownFailed -= m_handleServerShutdownFailed;
                m_tcpListener.ClientDisconnected -= m_handleClientDisconnected;
                m_tcpListener.ClientDisconnectFailed -= m_handleClientDisconnectFailed;
                m_tcpListener.MessageReceived -= m_handleMessageReceived;
                m_tcpListener.MessageReceiveFailed -= m_handleMsgRecvFailed;
                m_tcpListener.MessageSentFailed -= m_handleMsgSentFailed;

                throw new Exception("ServerEndPoint Server Shutdown failed");
            }
            catch (Exception e)
            {
                m_iLogger.Error("ErrMsg = " + e.Message + " - StackTrace =\r\n" + e.StackTrace);
                throw e;
            }
        }

        private void HandleConnectionIncoming(object sender, CntConnectedEvtArgs ccea)
        {
        }

        /// <summary>
        /// Passes the listener's error on to the base OnError with this endpoint as sender.
        /// </summary>
        private void HandleAddConnectionFailed(object sender, ErrorEvtArgs eea)
        {
            OnError(this, eea);
        }

        /// <summary>
        /// Runs when the listener reports a dropped connection. The client's own ConnectionStatus
        /// chooses the event: Disconnected raises ClientDisconnected, and any other status raises
        /// ClientAbnormallyDisconnected. In both cases the table entry is removed before the event
        /// is raised.
        /// </summary>
        private void HandleClientDisconnected(object sender, CntDisconnectedEvtArgs cdea)
        {
            Guid clientId = Guid.Empty;
            TCPClient tcpClient = null;
            UserEventArgs uea = null;

            try
            {
                clientId = cdea.ClientID;

                // Within this class, ClientID is assigned only during the Connecting handshake, so
                // an empty id belongs to a client that never registered and has no table entry.
                if( clientId != Guid.Empty)
                {
                    // An id that is no longer in the table, for example one already removed by
                    // HandleMsgSentFailed or HandleMsgRecvFailed, falls through without raising
                    // any event.
                    if (m_hClients.ContainsKey(clientId))
                    {
                        tcpClient = (TCPClient)m_hClients[clientId];
                        if (tcpClient != null)
                        {
                            if (tcpClient.ConnectionStatus == ConnectState.Disconnected)
                            {
                                m_iLogger.WarnFormat(" OnClientDisconnected removing client {0} {1} from m_hClients", tcpClient.ClientID, tcpClient.Name);
                                m_hClients.Remove(clientId);
                                
                                uea = new UserEventArgs(clientId, string.Empty, false, false);
                                OnClientDisconnected(this, uea);
                            }
                            else
                            {
                                m_iLogger.WarnFormat(" OnClientAbnormallyDisconnected removing client {0} {1} from m_hClients", tcpClient.ClientID, tcpClient.Name);
                                m_hClients.Remove(clientId);
                                
                                uea = new UserEventArgs(clientId, string.Empty, false, false);
                                OnClientAbnormallyDisconnected(this, uea);
                            }
                        }
                        else
                        {
                            // A null value is removed from the table without raising any event.
                            m_iLogger.WarnFormat(" client {0} was null", clientId);
                            m_hClients.Remove(clientId);
                        }
                    }

                    tcpClient = null;
                }
                else
                {
                    m_iLogger.Warn("Client ID is Empty");
                }

            }
            catch (Exception e)
            {
                // Errors are logged and not rethrown, so they do not propagate back into the
                // listener that raised the notification.
                m_iLogger.Error("ErrMsg = " + e.Message + " - StackTrace =\r\n" + e.StackTrace);
            }
        }

        private void HandleClientDisconnectFailed(object sender, ErrorEvtArgs eea)
        {
            OnError(this, eea);
        }

        /// <summary>
        /// A failed send removes the client from the table without closing it or raising a
        /// disconnect event; a later HandleClientDisconnected for the same id then finds no entry
        /// and raises nothing.
        /// </summary>
        private void HandleMsgSentFailed(object sender, ErrorEvtArgs eea)
        {
            try
            {
                if (m_hClients.ContainsKey(eea.ClientID))
                {
                    m_hClients.Remove(eea.ClientID);
                }
            }
            catch (Exception e)
            {
                m_iLogger.Error("ErrMsg = " + e.Message + " - StackTrace =\r\n" + e.StackTrace);
            }
        }

        private void HandleMsgRecv(object sender, MsgRecvEvtArgs mrea)
        {
            ErrorEvtArgs eea = null;
            Message responseMessage = null;
            TCPClient clientPtr = null;
            Message msg = null;

            try
            {
                // The sender is the TCPClient that received the frame; a sender of another type
                // throws InvalidCastException here, and the catch below reports it through
                // OnError.
                clientPtr = (TCPClient)sender;
                if (clientPtr == null)
                {
                    m_iLogger.Error("ServerEndPoint - client is null.");
                }
                else
                {
                    msg = new Message();
                    msg.Deserialize(mrea.MsgRecv);

                    // Set right after deserializing and before the checksum test, so anything
                    // waiting on ReceiveCompleted is released even when the message then fails
                    // validation.
                    clientPtr.ReceiveCompleted.Set();

                    if (msg.ValidateCheckSum())
                    {
                        if (msg.Body.StartsWith("Connecting"))
                        {

                            // The handshake body has the form Connecting-<version>, and splitting
                            // on '-' puts the version in element 1. For Connecting-2.1 the
                            // validator gets 2.1; for Connecting-1-5 it gets only 1. A bare
                            // Connecting has no element 1, so with a validator set, strArr[1]
                            // throws IndexOutOfRangeException, which the catch turns into an
                            // OnError.
                            string[] strArr = msg.Body.Split(new char[] { '-' });

                            if (m_ivvVersionValidator == null)
                            {
                                // With no validator the code is always 0. The reply copies the
                                // request's CorrelationId, DestinationId and SenderId unchanged,
                                // so the client can match the answer to its request.
                                responseMessage = new Message(msg.Type, msg.Code);
                                responseMessage.Body = "Connected-0";
                                responseMessage.CorrelationId = msg.CorrelationId;
                                responseMessage.DestinationId = msg.DestinationId;
                                responseMessage.SenderId = msg.SenderId;
                                clientPtr.AsyncSendMessage(responseMessage);
                                clientPtr.ConnectionStatus = ConnectState.Connected;
                                // Registration uses the client-chosen SenderId. A reconnect with
                                // the same id replaces the earlier TCPClient instead of adding a
                                // duplicate, and the earlier connection object is not closed here.
                                if (!m_hClients.ContainsKey(msg.SenderId))
                                {
                                    m_hClients.Add(msg.SenderId, clientPtr);
                                    clientPtr.ClientID = msg.SenderId;
                                }
                                else
                                {
                                    clientPtr.ClientID = msg.SenderId;
                                    m_hClients[msg.SenderId] = clientPtr;
                                }


                                UserEventArgs uea = new UserEventArgs(msg.SenderId, string.Empty, false, false);
                                // Unlike the other events, ClientConnected is raised with the
                                // TCPClient as sender rather than the endpoint.
                                OnClientConnected(clientPtr, uea);
                            }
                            else
                            {
                                // The validator result maps to the reply code: OK gives 0,
                                // UpdateRecommended 1, UpdateMandatory 2, and any other result 3.
                                ValidatorResponse resp = m_ivvVersionValidator.Validate(strArr[1]);

                                responseMessage = new Message(msg.Type, msg.Code);
                                responseMessage.Body = "Connected-" +
                                            (resp == ValidatorResponse.OK ? "0" :
                                             (resp == ValidatorResponse.UpdateRecommended ? "1" :
                                              (resp == ValidatorResponse.UpdateMandatory ? "2" : "3")));
                                responseMessage.CorrelationId = msg.CorrelationId;
                                responseMessage.DestinationId = msg.DestinationId;
                                responseMessage.SenderId = msg.SenderId;
                                clientPtr.AsyncSendMessage(responseMessage);
                                // The client is marked Connected and registered whatever code was
                                // sent, including 2 and 3.
                                clientPtr.ConnectionStatus = ConnectState.Connected;
                                if (!m_hClients.ContainsKey(msg.SenderId))
                                {
                                    m_hClients.Add(msg.SenderId, clientPtr);
                                    clientPtr.ClientID = msg.SenderId;
                                }
                                else
                                {
                                    clientPtr.ClientID = msg.SenderId;
                                    m_hClients[msg.SenderId] = clientPtr;
                                }


                                UserEventArgs uea = new UserEventArgs(msg.SenderId, string.Empty, false, false);
                                OnClientConnected(clientPtr, uea);
                            }
                        }
                        else if (msg.Body.Equals("Disconnecting"))
                        {
                            m_iLogger.WarnFormat("Disconnecting client {0} - {1}", clientPtr.ClientID, clientPtr.Name);

                            responseMessage = new Message(msg.Type, msg.Code);
                            responseMessage.Body = "Disconnected";
                            responseMessage.CorrelationId = msg.CorrelationId;
                            responseMessage.DestinationId = msg.DestinationId;
                            responseMessage.SenderId = msg.SenderId;
                            // The reply is sent asynchronously and Close follows at once. This
                            // method leaves the table entry in place; HandleClientDisconnected
                            // removes it when the listener reports the drop.
                            clientPtr.AsyncSendMessage(responseMessage);
                            clientPtr.Close();
                        }
                        else
                        {
                            // Every other validated message goes to the base OnMessageReceived
                            // with the endpoint as sender.
                            MessageEventArgs mea = new MessageEventArgs(msg);
                            OnMessageReceived(this, mea);
                        }
                    }
                    else
                    {
                        // A checksum failure is only logged: no reply is sent and the client stays
                        // registered and open.
                        m_iLogger.Error("Message not validate.");
                    }
                }
            }
            catch (Exception e)
            {
                m_iLogger.Error("ErrMsg = " + e.Message + " - StackTrace =\r\n" + e.StackTrace);

                // Any failure while handling, such as a deserialize error or a failed reply send,
                // is reported with the server's own address and port rather than the client's, an
                // empty ErrCode and the exception text.
                eea = new ErrorEvtArgs();

                eea.Address = m_sServerAddress;
                eea.Port = m_iServerPort;
                eea.ErrCode = string.Empty;
                eea.ErrMsg = e.Message;

                OnError(this, eea);
            }
        }

        /// <summary>
        /// On a receive failure, a client with an empty ClientID has never completed the handshake
        /// and has no table entry, so it is closed through the listener by its Name. A registered
        /// client is only removed from the table: it is not closed, and this path raises no
        /// disconnect event.
        /// </summary>
        private void HandleMsgRecvFailed(object sender, ErrorEvtArgs eea)
        {
            Guid clientId = Guid.Empty;
            TCPClient tcpClient = null;

            try
            {
                tcpClient = (TCPClient)sender;
                clientId = tcpClient.ClientID;

                if (clientId == Guid.Empty)
                {
                    m_tcpListener.Close(tcpClient.Name);
                }
                else
                {
                    m_hClients.Remove(clientId);
                }
            }
            catch (Exception e)
            {
                m_iLogger.Error("ErrMsg = " + e.Message + " - StackTrace =\r\n" + e.StackTrace);
            }
        }

        #endregion

        #region IServerEndPoint Members

        /// <summary>
        /// Requires Initialize first. The nine handlers are subscribed before Listen is called, so
        /// no listener notification raised during Listen is missed. Each call subscribes again, and
        /// only the start-failed, shutdown and shutdown-failed handlers remove them, so calling
        /// Start twice on a running server invokes every handler twice.
        /// </summary>
        public void Start()
        {
            try
            {
                if ((m_iServerPort > 0) && (!m_sServerAddress.Equals(string.Empty)))
                {
                    m_tcpListener.ServerStarted += m_handleServerStarted;
                    m_tcpListener.ListenFailed += m_handleServerStartFailed;
                    m_tcpListener.Shutdowned += m_handleServerShutdown;
                    m_tcpListener.ShutdownFailed += m_handleServerShutdownFailed;
                    m_tcpListener.ClientDisconnected += m_handleClientDisconnected;
                    m_tcpListener.ClientDisconnectFailed += m_handleClientDisconnectFailed;
                    m_tcpListener.MessageReceived += m_handleMessageReceived;
                    m_tcpListener.MessageReceiveFailed += m_handleMsgRecvFailed;
                    m_tcpListener.MessageSentFailed += m_handleMsgSentFailed;

                    m_tcpListener.Listen(m_sServerAddress, m_iServerPort);
                }
                else
                {
                    // Reached, for example, when the one-argument constructor was used and IP and
                    // Port were not set afterwards.
                    throw new Exception("IP Address or Port not initialized.");
                }
            }
            catch (Exception e)
            {
                m_iLogger.Error("ErrMsg = " + e.Message + " - StackTrace =\r\n" + e.StackTrace);
                throw e;
            }
        }

        /// <summary>
        /// Asks the listener to shut down; the handlers that Start subscribed react to its
        /// Shutdowned or ShutdownFailed notification and detach themselves there.
        /// </summary>
        public void Stop()
        {
            try
            {
                m_tcpListener.Shutdown();
            }
            catch (Exception e)
            {
                m_iLogger.Error("ErrMsg = " + e.Message + " - StackTrace =\r\n" + e.StackTrace);
                throw e;
            }
        }

        /// <summary>
        /// Returns the IsConnected state of the client registered under the id, or false when the
        /// id is not in the table.
        /// </summary>
        public bool ContainsClient(Guid p_gClientID)
        {
            bool bres = false;
            TCPClient client = null;
            
            if (m_hClients.ContainsKey(p_gClientID))
            {
                client = (TCPClient)m_hClients[p_gClientID];
                m_iLogger.Warn("---------------> IS CONNECTED :" + client.IsConnected);
                bres=client.pingClient;
                bres=client.IsConnected;
                
            }

            return  bres;
        }

        /// <summary>
        /// Closes the client but leaves its table entry; removal and the disconnect event come from
        /// HandleClientDisconnected when the listener reports the close. Unknown ids are ignored,
        /// and errors are only logged.
        /// </summary>
        public void DisconnectClient(Guid p_gClientID)
        {
            TCPClient client = null;

            try
            {
                if (m_hClients.ContainsKey(p_gClientID))
                {
                    client = (TCPClient)m_hClients[p_gClientID];
                    if (client != null)
                        client.Close();                        
                }
            }
            catch (Exception e)
            {
                m_iLogger.Error("ErrMsg = " + e.Message + "\r\nStackTrace =\r\n" + e.StackTrace);
            }
        }

        /// <summary>
        /// Sends directly rather than queueing: ForwardMessage writes to the destination client
        /// while the static lock is held. Every failure, including the ArgumentNullException for a
        /// null message, is logged and not rethrown, so callers get no signal that a message was
        /// dropped.
        /// </summary>
        public override void SendMessage(IMessage Message)
        {
            try
            {
                if (Message == null)
                {
                    throw new ArgumentNullException();
                }

                lock (syncRoot)
                {
                    // Guid.Empty cannot match a registered client, so such a message is logged and
                    // dropped.
                    if (Message.DestinationId != Guid.Empty)
                    {
                        ForwardMessage(Message);
                    }
                    else
                    {
                        m_iLogger.ErrorFormat("Tried to enqueue message with empty destinationId in m_alSendList ({0})", Message);
                    }
                }
            }
            catch (Exception e)
            {
                m_iLogger.Error("ErrMsg = " + e.Message + " - StackTrace =\r\n" + e.StackTrace);
            }
        }

        /// <summary>
        /// Full teardown of one client: removes it from the table, closes it through the listener
        /// by its Name, then closes the client itself. A null client is ignored.
        /// </summary>
        private void DisconnectClient(TCPClient client)
        {
            string clName = string.Empty;
            Guid clID = Guid.Empty;

            if (client != null)
            {
                clName = client.Name;
                clID = client.ClientID;

                if (m_hClients.ContainsKey(clID))
                {
                    m_hClients.Remove(clID);
                }

                m_tcpListener.Close(client.Name);
                client.Close();
            }
        }

        /// <summary>
        /// Looks up the destination in the client table and hands the message to that client's
        /// AsyncSendMessage. An unknown id or a null entry drops the message without any log or
        /// error.
        /// </summary>
        private void ForwardMessage(IMessage msg)
        {
            if (msg == null)
            {
                throw new ArgumentNullException();
            }

            Guid clID = msg.DestinationId;

            if (m_hClients.ContainsKey(clID))
            {
                TCPClient client = (TCPClient)m_hClients[clID];
                if (client != null)
                {
                    client.AsyncSendMessage(msg);
                }
            }
        }

        #endregion
    }
}
