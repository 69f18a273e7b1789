/*
 * Runs the client side of a connect, talk and disconnect exchange with a server over a TCPClient,
 * and reports progress through events and error callbacks instead of thrown exceptions. Connect
 * subscribes private handlers to the TCPClient, makes a fresh client GUID and starts an async
 * connect. When the socket connects, HandleConnected sends a "Connecting-<version>" message.
 * HandleMsgRecv then reads the server's "Connected-<code>" reply to mark the client connected and
 * raise Connected. After that, messages pass on to OnMessageReceived until Disconnect sends
 * "Disconnecting" and a "Disconnected" reply closes the socket. Four boolean flags hold the state
 * that every handler reads and rewrites.
 */
namespace Ixlarix.CommunicationLayer.Client
{
    using System;
    using log4net;

    using Ixlarix.CommunicationLayer.Networking;
    using System.Threading;

    public class ClientEndPoint : BaseEndPoint
    {
        #region Events

        /// <summary>
        /// Raised only once the server has acknowledged the handshake with a "Connected-0", "-1" or
        /// "-2" reply whose sender id matches this client's id, not when the TCP socket first
        /// opens.
        /// </summary>
        public event CntConnectedEvtHandler Connected;

        /// <summary>
        /// Raised either when the server answers "Disconnecting" with "Disconnected", or when the
        /// TCPClient reports that the socket dropped.
        /// </summary>
        public event CntDisconnectedEvtHandler Disconnected;

        #endregion

        #region Internal Vars

        private string m_sServerAddress = string.Empty;
        private int m_iServerPort = -1;
        private string m_sClientVersion = string.Empty;
        /// <summary>
        /// Replaced by a new GUID on every Connect. SendMessage stamps it on each outgoing message,
        /// and HandleMsgRecv accepts handshake replies only when they carry it back.
        /// </summary>
        private Guid m_gClientID = Guid.Empty;
        #endregion

        #region Private Vars

        /// <summary>
        /// Static, so all instances share one logger, and each constructor call assigns it again.
        /// </summary>
        private static ILog m_iLogger;
        private TCPClient m_tcpClient;
        /// <summary>
        /// These four flags form the connection state machine. Connect sets connecting, the server
        /// ack moves it to connected, and Disconnect sets disconnecting while leaving connected
        /// true. A "Disconnected" reply or a socket drop returns it to disconnected. HandleMsgRecv
        /// picks its branch from these flags.
        /// </summary>
        private bool m_bConnected;
        private bool m_bConnecting;
        private bool m_bDisconnected;
        private bool m_bDisconnecting;
        /// <summary>
        /// The handler delegates are built once in the constructors, so Connect adds these same
        /// instances to the TCPClient events and the teardown handlers remove them.
        /// </summary>
        private CntConnectedEvtHandler m_handleConnected;
        private CntDisconnectedEvtHandler m_handleDisconnected;
        private MsgRecvEvtHandler m_handleMessageReceived;
        private ErrorEvtHandler m_handleConnectFailed;
        private ErrorEvtHandler m_handleDisconnectFailed;
        private ErrorEvtHandler m_handleMsgSentFailed;
        private ErrorEvtHandler m_handleMsgRecvFailed;

        #endregion

        #region Properties

        /// <summary>
        /// Read only by Connect, so changing it affects the next connection attempt and not the
        /// current one.
        /// </summary>
        public string IP
        {
            get { return m_sServerAddress; }
            set
            {

                m_sServerAddress = value;
            }
        }

        /// <summary>
        /// Connect requires a value above zero; the default of -1 makes Connect report "IPAddress
        /// or Port not initialized."
        /// </summary>
        public int Port
        {
            get { return m_iServerPort; }
            set
            {

                m_iServerPort = value;
            }
        }

        public Guid ID
        {
            get { return m_gClientID; }
            set
            {

                m_gClientID = value;
            }
        }

        /// <summary>
        /// Appended to the handshake body, so a version of "1.2" is sent as "Connecting-1.2".
        /// </summary>
        public string ClientVersion
        {
            get { return m_sClientVersion; }
            set
            {

                m_sClientVersion = value;
            }
        }


        /// <summary>
        /// Becomes true only after a "Connected" reply from the server. It stays true while a
        /// disconnect is pending, until a "Disconnected" reply or a socket drop clears it.
        /// </summary>
        public bool IsConnected
        {
            get { return m_bConnected; }
        }
        #endregion

        #region Contructor

        /// <summary>
        /// Leaves the address empty and the port at -1, so IP and Port must be set before Connect
        /// can do anything but report an error.
        /// </summary>
        public ClientEndPoint()
        {
            try
            {
                m_iLogger = LogManager.GetLogger(GetType());

                m_sServerAddress = string.Empty;
                m_iServerPort = -1;
                m_gClientID = Guid.Empty;

                m_bConnected = false;
                m_bConnecting = false;
                m_bDisconnected = true;
                m_bDisconnecting = false;

                m_handleConnected = new CntConnectedEvtHandler(this.HandleConnected);
                m_handleDisconnected = new CntDisconnectedEvtHandler(this.HandleDisconnected);
                m_handleMessageReceived = new MsgRecvEvtHandler(this.HandleMsgRecv);
                m_handleConnectFailed = new ErrorEvtHandler(this.HandleConnectFailed);
                m_handleDisconnectFailed = new ErrorEvtHandler(this.HandleDisconnectFailed);
                m_handleMsgSentFailed = new ErrorEvtHandler(this.HandleMsgSentFailed);
                m_handleMsgRecvFailed = new ErrorEvtHandler(this.HandleMsgRecvFailed);


            }
            catch (Exception ex)
            {
                if (m_iLogger != null)
                {
                    m_iLogger.Error("ErrMsg = " + ex.Message + " - StackTrace =\r\n" + ex.StackTrace);
                }
                // Every construction failure surfaces to the caller as a plain Exception that
                // wraps the original one.
                throw new Exception(ex.Message, ex);
            }
        }

        /// <summary>
        /// The keep-alive port and period must both be positive, like the server port, or
        /// construction fails with a message naming the missing value.
        /// </summary>
        public ClientEndPoint(string p_sServerAddress, int p_iServerPort, int p_iKeepAliveServerPort, int p_iKeepAlivePeriod)
        {
            try
            {
                // A null address fails here with a NullReferenceException, which the catch block
                // wraps and rethrows like the explicit checks.
                if (p_sServerAddress.Equals(string.Empty))
                {
                    throw (new Exception("Server Address not specified."));
                }

                if (p_iServerPort <= 0)
                {
                    throw (new Exception("Server Port not specified."));
                }

                if (p_iKeepAliveServerPort <= 0)
                {
                    throw (new Exception("KeepAlive Server Port not specified."));
                }

                if (p_iKeepAlivePeriod <= 0)
                {
                    throw (new Exception("KeepAlive Period not specified."));
                }

                // The logger is assigned only after the argument checks. A failed check is
                // therefore logged only if an earlier instance already set the shared static
                // logger.
                m_iLogger = LogManager.GetLogger(GetType());

                m_sServerAddress = p_sServerAddress;
                m_iServerPort = p_iServerPort;
                m_gClientID = Guid.Empty;

                m_bConnected = false;
                m_bConnecting = false;
                m_bDisconnected = true;
                m_bDisconnecting = false;

                m_handleConnected = new CntConnectedEvtHandler(this.HandleConnected);
                m_handleDisconnected = new CntDisconnectedEvtHandler(this.HandleDisconnected);
                m_handleMessageReceived = new MsgRecvEvtHandler(this.HandleMsgRecv);
                m_handleConnectFailed = new ErrorEvtHandler(this.HandleConnectFailed);
                m_handleDisconnectFailed = new ErrorEvtHandler(this.HandleDisconnectFailed);
                m_handleMsgSentFailed = new ErrorEvtHandler(this.HandleMsgSentFailed);
                m_handleMsgRecvFailed = new ErrorEvtHandler(this.HandleMsgRecvFailed);


            }
            catch (Exception ex)
            {
                if (m_iLogger != null)
                {
                    m_iLogger.Error("ErrMsg = " + ex.Message + " - StackTrace =\r\n" + ex.StackTrace);
                }
                throw new Exception(ex.Message, ex);
            }
        }

        #endregion

        #region Methods

        /// <summary>
        /// Resets the state to disconnected and replaces the TCPClient with a new one without
        /// subscribing to its events; the handlers are attached later by Connect.
        /// </summary>
        public override void Initialize()
        {
            ErrorEvtArgs eine = null;

            try
            {
                base.Initialize();

                m_bConnected = false;
                m_bConnecting = false;
                m_bDisconnected = true;
                m_bDisconnecting = false;
                m_tcpClient = new TCPClient();
            }
            catch (Exception ex)
            {
                // Errors are logged and reported through OnError, not thrown.
                m_iLogger.Error("ErrMsg = " + ex.Message + " - StackTrace =\r\n" + ex.StackTrace);

                eine = new ErrorEvtArgs();
                eine.Address = m_tcpClient.LocalServerAddress;
                eine.Port = m_tcpClient.LocalServerPort;
                eine.ErrCode = string.Empty;
                eine.ErrMsg = ex.Message;
                OnError(this, eine);
            }
        }

        /// <summary>
        /// Raises Connected only when at least one subscriber is attached.
        /// </summary>
        protected void OnConnected(object sender, CntConnectedEvtArgs ccea)
        {
            if (this.Connected != null)
            {
                this.Connected(sender, ccea);
            }
        }

        /// <summary>
        /// Raises Disconnected only when at least one subscriber is attached.
        /// </summary>
        protected void OnDisconnected(object sender, CntDisconnectedEvtArgs cdea)
        {
            if (this.Disconnected != null)
            {
                this.Disconnected(sender, cdea);
            }
        }

        /// <summary>
        /// Runs when the TCPClient reports the socket open. The client is still only connecting
        /// here; it becomes connected when the server replies to the message sent below.
        /// </summary>
        private void HandleConnected(object sender, CntConnectedEvtArgs ccea)
        {
            Message msg = null;
            ErrorEvtArgs eine = null;

            try
            {
                m_bConnecting = true;
                m_bConnected = false;
                m_bDisconnected = false;
                m_bDisconnecting = false;

                msg = new Message();
                msg.Body = "Connecting-" + m_sClientVersion;
                // SendMessage stamps the new client GUID on this message, and the server's reply
                // must echo it back to be accepted.
                this.SendMessage(msg);
            }
            catch (Exception ex)
            {
                m_iLogger.Error("ErrMsg = " + ex.Message + " - StackTrace =\r\n" + ex.StackTrace);

                eine = new ErrorEvtArgs();
                eine.Address = m_tcpClient.LocalServerAddress;
                eine.Port = m_tcpClient.LocalServerPort;
                eine.ErrCode = string.Empty;
                eine.ErrMsg = ex.Message;
                OnError(this, eine);
            }
        }


        /// <summary>
        /// Clears the connecting state and detaches every handler, then passes the TCPClient's own
        /// error arguments on to OnError. The TCPClient is kept, so the next Connect reuses it.
        /// </summary>
        private void HandleConnectFailed(object sender, ErrorEvtArgs eea)
        {
            try
            {
                m_bConnected = false;
                m_bConnecting = false;

                // Connect adds the handlers again on every call. Removing them here keeps a reused
                // TCPClient from calling each handler twice.
                if (m_tcpClient != null)
                {
                    m_tcpClient.Connected -= m_handleConnected;
                    m_tcpClient.ConnectFailed -= m_handleConnectFailed;
                    m_tcpClient.Disconnected -= m_handleDisconnected;
                    m_tcpClient.DisconnectFailed -= m_handleDisconnectFailed;
                    m_tcpClient.MessageReceived -= m_handleMessageReceived;
                    m_tcpClient.MessageReceiveFailed -= m_handleMsgRecvFailed;
                    m_tcpClient.MessageSentFailed -= m_handleMsgSentFailed;
                }

                this.OnError(this, eea);

            }
            catch (Exception ex)
            {
                m_iLogger.Error("ErrMsg = " + ex.Message + " - StackTrace =\r\n" + ex.StackTrace);
                // If the teardown throws, the original connect error is still reported after the
                // exception is logged.
                this.OnError(this, eea);
            }
        }

        /// <summary>
        /// Handles a socket-level drop reported by the TCPClient. It moves to the disconnected
        /// state, detaches all handlers, drops the TCPClient and raises Disconnected with the
        /// TCPClient's own arguments.
        /// </summary>
        private void HandleDisconnected(object sender, CntDisconnectedEvtArgs cdea)
        {
            ErrorEvtArgs eine = null;

            try
            {
                m_bConnected = false;
                m_bConnecting = false;
                m_bDisconnecting = false;
                m_bDisconnected = true;

                if (m_tcpClient != null)
                {
                    m_tcpClient.Connected -= m_handleConnected;
                    m_tcpClient.ConnectFailed -= m_handleConnectFailed;
                    m_tcpClient.Disconnected -= m_handleDisconnected;
                    m_tcpClient.DisconnectFailed -= m_handleDisconnectFailed;
                    m_tcpClient.MessageReceived -= m_handleMessageReceived;
                    m_tcpClient.MessageReceiveFailed -= m_handleMsgRecvFailed;
                    m_tcpClient.MessageSentFailed -= m_handleMsgSentFailed;
                    // With the field null, the next Connect creates a fresh TCPClient instead of
                    // reusing the closed one.
                    m_tcpClient = null;
                }

                this.OnDisconnected(this, cdea);
            }
            catch (ThreadAbortException)
            {
            }
            catch (Exception ex)
            {
                // Other failures in the teardown are logged and sent to OnError. A
                // ThreadAbortException is caught above and not reported.
                m_iLogger.Error("ErrMsg = " + ex.Message + " - StackTrace =\r\n" + ex.StackTrace);

                eine = new ErrorEvtArgs();
                eine.Address = m_tcpClient.LocalServerAddress;
                eine.Port = m_tcpClient.LocalServerPort;
                eine.ErrCode = string.Empty;
                eine.ErrMsg = ex.Message;
                OnError(this, eine);
            }
        }

        /// <summary>
        /// Treats a failed disconnect as final: it marks the client disconnected, detaches and
        /// drops the TCPClient, and forwards the original error.
        /// </summary>
        private void HandleDisconnectFailed(object sender, ErrorEvtArgs eea)
        {
            try
            {
                m_bConnected = false;
                m_bConnecting = false;
                m_bDisconnected = true;
                m_bDisconnecting = false;

                if (m_tcpClient != null)
                {
                    m_tcpClient.Connected -= m_handleConnected;
                    m_tcpClient.ConnectFailed -= m_handleConnectFailed;
                    m_tcpClient.Disconnected -= m_handleDisconnected;
                    m_tcpClient.DisconnectFailed -= m_handleDisconnectFailed;
                    m_tcpClient.MessageReceived -= m_handleMessageReceived;
                    m_tcpClient.MessageReceiveFailed -= m_handleMsgRecvFailed;
                    m_tcpClient.MessageSentFailed -= m_handleMsgSentFailed;
                    m_tcpClient = null;
                }

                this.OnError(this, eea);
            }
            catch (Exception ex)
            {
                m_iLogger.Error("ErrMsg = " + ex.Message + " - StackTrace =\r\n" + ex.StackTrace);
                this.OnError(this, eea);
            }
        }


        /// <summary>
        /// Only logs and forwards the error; the connection state is left as it is.
        /// </summary>
        private void HandleMsgSentFailed(object sender, ErrorEvtArgs eea)
        {
            m_iLogger.ErrorFormat("Message sent failed {0} {1}",eea.ErrCode,eea.ErrMsg);
            this.OnError(this, eea);
        }

        /// <summary>
        /// Dispatches every incoming message by the state flags. While connecting, it accepts only
        /// a handshake ack. While a disconnect is pending, it accepts only "Disconnected". Once
        /// connected, it hands messages to OnMessageReceived. Any refusal is logged and reported
        /// through OnError; nothing is thrown.
        /// </summary>
        private void HandleMsgRecv(object sender, MsgRecvEvtArgs mrea)
        {
            CntDisconnectedEvtArgs eea = null;
            CntConnectedEvtArgs cea = null;
            ErrorEvtArgs einfo = null;
            TCPClient tcpClient = null;
            Message msg = null;

            try
            {
                // The sender is the TCPClient that raised MessageReceived, so its ReceiveCompleted
                // signal can be set below.
                tcpClient = (TCPClient)sender;
                msg = new Message();
                msg.Deserialize(mrea.MsgRecv);

                // Signalled right after deserialization, so it is set even when the checksum fails
                // or the message is refused later.
                tcpClient.ReceiveCompleted.Set();

                // A message with a bad checksum is logged and dropped without an OnError call or
                // any state change.
                if (msg.ValidateCheckSum() == true)
                {
                    // When not connected and not connecting, the message is ignored without
                    // logging. The disconnecting branch below is reached only while m_bConnected
                    // is still true.
                    if (m_bConnected == false)
                    {
                        if (m_bConnecting == true)
                        {
                            // Replies from an earlier attempt carry an older GUID, because Connect
                            // makes a new one each time, so they fail this check.
                            if (msg.SenderId == m_gClientID)
                            {
                                // The ack must split into exactly two parts: "Connected-2" gives
                                // ["Connected", "2"], while "Connected-2-x" gives three parts and
                                // is refused.
                                string[] sConnectAck = msg.Body.Split(new char[] { '-' });
                                if (sConnectAck != null)
                                {
                                    if (sConnectAck.Length == 2)
                                    {
                                        if (sConnectAck[0].Equals("Connected"))
                                        {
                                            // The connected state is set before the code is
                                            // checked, so an unknown code such as "Connected-9"
                                            // leaves the flags saying connected while OnError
                                            // reports the refusal.
                                            m_bConnected = true;
                                            m_bConnecting = false;
                                            m_bDisconnected = false;
                                            m_bDisconnecting = false;

                                            // The codes map as 0 to OK, 1 to UpdateRecommended and
                                            // 2 to UpdateMandatory; each one raises Connected with
                                            // the reply's address and port.
                                            if (sConnectAck[1].Equals("0"))
                                            {
                                                cea = new CntConnectedEvtArgs();
                                                cea.IPAddress = mrea.IPAddress;
                                                cea.Port = mrea.Port;
                                                cea.Response = ValidatorResponse.OK;
                                                OnConnected(this, cea);
                                            }
                                            else if (sConnectAck[1].Equals("1"))
                                            {
                                                cea = new CntConnectedEvtArgs();
                                                cea.IPAddress = mrea.IPAddress;
                                                cea.Port = mrea.Port;
                                                cea.Response = ValidatorResponse.UpdateRecommended;
                                                OnConnected(this, cea);
                                            }
                                            else if (sConnectAck[1].Equals("2"))
                                            {
                                                cea = new CntConnectedEvtArgs();
                                                cea.IPAddress = mrea.IPAddress;
                                                cea.Port = mrea.Port;
                                                cea.Response = ValidatorResponse.UpdateMandatory;
                                                OnConnected(this, cea);
                                            }
                                            else
                                            {
                                                m_iLogger.Error("Connection deny.");

                                                einfo = new ErrorEvtArgs();
                                                einfo.Address = m_tcpClient.LocalServerAddress;
                                                einfo.Port = m_tcpClient.LocalServerPort;
                                                einfo.ErrCode = string.Empty;
                                                einfo.ErrMsg = "Connection deny";
                                                OnError(this, einfo);
                                            }
                                        }
                                        else
                                        {
                                            m_iLogger.Error("Connection deny.");

                                            einfo = new ErrorEvtArgs();
                                            einfo.Address = m_tcpClient.LocalServerAddress;
                                            einfo.Port = m_tcpClient.LocalServerPort;
                                            einfo.ErrCode = string.Empty;
                                            einfo.ErrMsg = "Connection deny";
                                            OnError(this, einfo);
                                        }
                                    }
                                    else
                                    {
                                        m_iLogger.Error("Connection deny.");

                                        einfo = new ErrorEvtArgs();
                                        einfo.Address = m_tcpClient.LocalServerAddress;
                                        einfo.Port = m_tcpClient.LocalServerPort;
                                        einfo.ErrCode = string.Empty;
                                        einfo.ErrMsg = "Connection deny";
                                        OnError(this, einfo);
                                    }
                                }
                                else
                                {
                                    m_iLogger.Error("Connection deny.");

                                    einfo = new ErrorEvtArgs();
                                    einfo.Address = m_tcpClient.LocalServerAddress;
                                    einfo.Port = m_tcpClient.LocalServerPort;
                                    einfo.ErrCode = string.Empty;
                                    einfo.ErrMsg = "Connection deny";
                                    OnError(this, einfo);
                                }
                            }
                            else
                            {
                                m_iLogger.Error("Connection deny.");

                                einfo = new ErrorEvtArgs();
                                einfo.Address = m_tcpClient.LocalServerAddress;
                                einfo.Port = m_tcpClient.LocalServerPort;
                                einfo.ErrCode = string.Empty;
                                einfo.ErrMsg = "Connection deny";
                                OnError(this, einfo);
                            }
                        }
                    }
                    else if (m_bDisconnecting == true)
                    {
                        // The disconnect reply must also carry this client's GUID and a body of
                        // exactly "Disconnected"; anything else is reported as "Disconnect deny"
                        // and the disconnect stays pending.
                        if (msg.SenderId == m_gClientID)
                        {
                            if (msg.Body.Equals("Disconnected"))
                            {
                                m_bConnected = false;
                                m_bConnecting = false;
                                m_bDisconnected = true;
                                m_bDisconnecting = false;

                                eea = new CntDisconnectedEvtArgs();
                                eea.IPAddress = mrea.IPAddress;
                                eea.Port = mrea.Port;
                                // The client id is read before Close so that the event arguments
                                // still carry it.
                                eea.ClientID = m_tcpClient.ClientID;
                                m_tcpClient.Close();
                                this.OnDisconnected(this, eea);
                            }
                            else
                            {
                                m_iLogger.Error("Disconnection deny.");

                                einfo = new ErrorEvtArgs();
                                einfo.Address = m_tcpClient.LocalServerAddress;
                                einfo.Port = m_tcpClient.LocalServerPort;
                                einfo.ErrCode = string.Empty;
                                einfo.ErrMsg = "Disconnect deny";
                                OnError(this, einfo);
                            }
                        }
                        else
                        {
                            m_iLogger.Error("Disconnection deny.");

                            einfo = new ErrorEvtArgs();
                            einfo.Address = m_tcpClient.LocalServerAddress;
                            einfo.Port = m_tcpClient.LocalServerPort;
                            einfo.ErrCode = string.Empty;
                            einfo.ErrMsg = "Disconnect deny";
                            OnError(this, einfo);
                        }
                    }
                    else
                    {
                        // The normal path once connected: every validated message that is not part
                        // of a handshake goes to OnMessageReceived.
                        MessageEventArgs mea = new MessageEventArgs(msg);
                        this.OnMessageReceived(this, mea);
                    }
                }
                else
                {
                    m_iLogger.Error("Message not validated.");
                }
            }
            catch (Exception ex)
            {
                m_iLogger.Error("ErrMsg = " + ex.Message + " - StackTrace =\r\n" + ex.StackTrace);

                einfo = new ErrorEvtArgs();
                einfo.Address = m_tcpClient.LocalServerAddress;
                einfo.Port = m_tcpClient.LocalServerPort;
                einfo.ErrCode = string.Empty;
                einfo.ErrMsg = ex.Message;
                OnError(this, einfo);
            }
        }

        /// <summary>
        /// A receive failure during a pending connect or disconnect closes the socket and clears
        /// the connected and connecting flags. Once connected with no disconnect pending, the error
        /// is only forwarded. Either way the original error reaches OnError.
        /// </summary>
        private void HandleMsgRecvFailed(object sender, ErrorEvtArgs eea)
        {
            try
            {
                if (m_bConnecting == true)
                {
                    m_bConnected = false;
                    m_bConnecting = false;
                    m_tcpClient.Close();
                }
                else if (m_bDisconnecting == true)
                {
                    m_bConnected = false;
                    m_bConnecting = false;
                    m_tcpClient.Close();
                }

                this.OnError(this, eea);
            }
            catch (Exception ex)
            {
                m_iLogger.Error("ErrMsg = " + ex.Message + " - StackTrace =\r\n" + ex.StackTrace);

                this.OnError(this, eea);
            }
        }

        /// <summary>
        /// Starts an async connection attempt. It is refused through OnError if the client is
        /// already connected or connecting, or if the address is empty or the port is not positive.
        /// The result arrives later through HandleConnected or HandleConnectFailed.
        /// </summary>
        public void Connect()
        {
            ErrorEvtArgs eine = null;
            try
            {
                if (m_bConnected == true)
                {
                    eine = new ErrorEvtArgs();
                    eine.Address = m_tcpClient.LocalServerAddress;
                    eine.Port = m_tcpClient.LocalServerPort;
                    eine.ErrMsg = "Client is connected.";
                    eine.ErrCode = string.Empty;
                    this.OnError(this, eine);
                }
                else if (m_bConnecting == true)
                {
                    eine = new ErrorEvtArgs();
                    eine.Address = m_tcpClient.LocalServerAddress;
                    eine.Port = m_tcpClient.LocalServerPort;
                    eine.ErrMsg = "Client is being connecting.";
                    eine.ErrCode = string.Empty;
                    this.OnError(this, eine);
                }
                else if ((m_iServerPort > 0) && (m_sServerAddress.Equals(string.Empty) == false))
                {
                    if (m_tcpClient == null)
                    {
                        m_tcpClient = new TCPClient();
                    }

                    if (m_tcpClient != null)
                    {
                        // The handlers are attached on every attempt; the teardown handlers remove
                        // them so that a reused TCPClient does not receive them twice.
                        m_tcpClient.Connected += m_handleConnected;
                        m_tcpClient.ConnectFailed += m_handleConnectFailed;
                        m_tcpClient.Disconnected += m_handleDisconnected;
                        m_tcpClient.DisconnectFailed += m_handleDisconnectFailed;
                        m_tcpClient.MessageReceived += m_handleMessageReceived;
                        m_tcpClient.MessageReceiveFailed += m_handleMsgRecvFailed;
                        m_tcpClient.MessageSentFailed += m_handleMsgSentFailed;
                    }
                    m_bConnected = false;
                    m_bConnecting = true;
                    // A new GUID per attempt lets HandleMsgRecv tell this attempt's ack apart from
                    // replies to earlier ones.
                    m_gClientID = Guid.NewGuid();
                    // The flags are set before the call so that a fast Connected callback finds
                    // the client already marked as connecting.
                    m_tcpClient.AsyncConnect(m_sServerAddress, m_iServerPort);
                }
                else
                {
                    eine = new ErrorEvtArgs();
                    if (m_tcpClient != null)
                    {
                        eine.Address = m_tcpClient.LocalServerAddress;
                        eine.Port = m_tcpClient.LocalServerPort;
                    }
                    eine.ErrCode = string.Empty;
                    eine.ErrMsg = "IPAddress or Port not initialized.";
                    this.OnError(this, eine);
                }
            }
            catch (Exception ex)
            {
                m_iLogger.Error("ErrMsg = " + ex.Message + " - StackTrace =\r\n" + ex.StackTrace);

                eine = new ErrorEvtArgs();
                eine.Address = m_tcpClient.LocalServerAddress;
                eine.Port = m_tcpClient.LocalServerPort;
                eine.ErrCode = string.Empty;
                eine.ErrMsg = ex.Message;
                this.OnError(this, eine);
            }
        }

        /// <summary>
        /// Asks the server to end the session by sending "Disconnecting". The state changes fully
        /// only when the "Disconnected" reply arrives in HandleMsgRecv. Calls made while already
        /// disconnected or disconnecting are reported through OnError.
        /// </summary>
        public void Disconnect()
        {
            Message msg = null;
            ErrorEvtArgs eine = null;

            try
            {
                // The constructors and Initialize start in this state, so calling Disconnect
                // before any connection reports "Client is disconnected."
                if (m_bDisconnected == true)
                {
					m_iLogger.Warn("------------------------->1");
                    eine = new ErrorEvtArgs();
                    if (m_tcpClient != null)
                    {
                        eine.Address = m_tcpClient.LocalServerAddress;
                        eine.Port = m_tcpClient.LocalServerPort;
                    }
                    eine.ErrMsg = "Client is disconnected.";
                    eine.ErrCode = string.Empty;
                    this.OnError(this, eine);
                }
                else if (m_bDisconnecting == true)
                {
					m_iLogger.Warn("------------------------->1");
                    eine = new ErrorEvtArgs();
                    eine.Address = m_tcpClient.LocalServerAddress;
                    eine.Port = m_tcpClient.LocalServerPort;
                    eine.ErrMsg = "Client is being disconnecting.";
                    eine.ErrCode = string.Empty;
                    this.OnError(this, eine);
                }
                else
                {
					m_iLogger.Warn("------------------------->2");
                    // m_bConnected is left unchanged, so HandleMsgRecv takes its disconnecting
                    // branch for the reply.
                    m_bDisconnecting = true;
                    m_bDisconnected = false;
                    msg = new Message();
                    msg.Body = "Disconnecting";
                    this.SendMessage(msg);
                }
            }
            catch (Exception ex)
            {
                m_iLogger.Error("ErrMsg = " + ex.Message + " - StackTrace =\r\n" + ex.StackTrace);

                eine = new ErrorEvtArgs();
                eine.Address = m_tcpClient.LocalServerAddress;
                eine.Port = m_tcpClient.LocalServerPort;
                eine.ErrCode = string.Empty;
                eine.ErrMsg = ex.Message;
                OnError(this, eine);
            }
        }

        /// <summary>
        /// Disposes the current TCPClient. Any exception is swallowed, including the one raised
        /// when no TCPClient exists.
        /// </summary>
        public void Dispose()
        {
            try
            {
                m_tcpClient.Dispose();
            }
            catch
            {
            }
        }

        /// <summary>
        /// Stamps the client GUID on the message and hands it to the TCPClient for async sending.
        /// Send failures found later arrive through HandleMsgSentFailed; exceptions thrown here are
        /// logged and reported through OnError.
        /// </summary>
        public override void SendMessage(IMessage Message)
        {
            try
            {
                // The caller's message object is changed in place, so any id it held before is
                // overwritten.
                Message.SenderId = m_gClientID;
                m_tcpClient.AsyncSendMessage(Message);
            }
            catch (Exception ex)
            {
                m_iLogger.Error("ErrMsg = " + ex.Message + " - StackTrace =\r\n" + ex.StackTrace);

                ErrorEvtArgs eine = new ErrorEvtArgs();
                eine.Address = m_tcpClient.LocalServerAddress;
                eine.Port = m_tcpClient.LocalServerPort;
                eine.ErrMsg = ex.Message;
                eine.ErrCode = string.Empty;
                OnError(this, eine);
            }
        }

        #endregion
    }
}
