using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Collections;

using log4net;


namespace Ixlarix.CommunicationLayer.Networking
{
	/// <summary>
	/// TCPListener accept on a network the TCPClient connections and
	/// receive and send data from and to them.
	/// </summary>
	public class TCPListener
	{
		#region Events	

		/// <summary>
		/// Fires when TCPListener is ready to accepte connections.
		/// </summary>
		public event LstnStartEvtHandler ServerStarted;
		
		/// <summary>
		/// Fires when TCPListener can't accepte connections.
		/// </summary>
		public event ErrorEvtHandler ListenFailed;

		/// <summary>
		/// Fires when TCPListener is closed.
		/// </summary>
		public event CntShutdownEvtHandler Shutdowned;

		/// <summary>
		/// Fires when an error occurs when TCPListener is closed. 
		/// </summary>
		public event ErrorEvtHandler ShutdownFailed;

		/// <summary>
		/// Fires when a client requests a connection.
		/// </summary>
		public event CntConnectedEvtHandler ConnectionIncoming;

		/// <summary>
		/// Fires when an error occurs on requesting a connection.
		/// </summary>
		public event ErrorEvtHandler ConnectionAddFailed;		

		/// <summary>
		/// Fires when a client is disconnected.
		/// </summary>
		public event CntDisconnectedEvtHandler ClientDisconnected;

		/// <summary>
		/// Fires when an error occurs on disconnecting a client.
		/// </summary>
		public event ErrorEvtHandler ClientDisconnectFailed;

		/// <summary>
		/// Fires when a message was sent successfully.
		/// </summary>
		public event MsgSentEvtHandler MessageSent;

		/// <summary>
		/// Fires when a message was rceived successfully
		/// </summary>
		public event MsgRecvEvtHandler MessageReceived;

		/// <summary>
		/// Fires when an error occurs on sending a message.
		/// </summary>
		public event ErrorEvtHandler MessageSentFailed;

		/// <summary>
		/// Fires when an error occurs on receiving a message.
		/// </summary>
		public event ErrorEvtHandler MessageReceiveFailed;	

		#endregion		
		
		#region Public Properties		
		/// <summary>
		/// Name of the listener.
		/// </summary>		
		public string Name
		{
			get 
			{ 
				return m_sName; 
			}
			set 
			{
				m_sName = value;
			}
		}

		/// <summary>
		/// TcpListner server address.
		/// </summary>
		public string Address
		{
			get 
			{ 
				return m_sServerAddress; 
			}
			set 
			{
				m_sServerAddress = value;
			}
		}

		/// <summary>
		/// Local port for the TcpListener server
		/// </summary>
		public int Port
		{
			get 
			{ 
				return m_iServerPort; 
			}
			set
			{
				m_iServerPort = value;
			}
		}

		/// <summary>
		/// Listener socket object.
		/// </summary>
		public Socket Listener
		{
			get
			{
				return m_sckListener;
			}
		}

		/// <summary>
		/// Return true if the listener is bound to a local end point.
		/// </summary>
		public bool IsBound
		{
			get
			{
				// Requires that Listen has created the socket, because the field is null before
				// that and after shutdown.
				return m_sckListener.IsBound;
			}
		}		

		/// <summary>
		/// Collection of TCPClient objects connected to this 
		/// TCPListener, indexed by client ID.
		/// </summary>
		public Hashtable Connections
		{
			get
			{
				return m_hConnections;
			}
		}

		/// <summary>
		/// Network interfaces.
		/// </summary>
		public ArrayList Interfaces
		{
			get
			{
				return m_alInterfaces;
			}
		}

		/// <summary>
		/// Get or set current state of the TCPListener. 
		/// </summary>
		public ListenState State
		{
			get
			{
				return m_lsListenState;
			}
			set
			{
				m_lsListenState = value;
			}
		}

		#endregion

		#region Constructor		
		/// <summary>
		/// Constructor.
		/// </summary>
		public TCPListener()
		{
			try
			{
				// m_iLogger is static, so each new instance replaces the logger used by all
				// instances.
				m_iLogger = LogManager.GetLogger(this.GetType());
				m_lsListenState = ListenState.SHUTDOWN;

				// Synchronized because the table is changed from accept callbacks, client event
				// handlers and the caller's thread.
				m_hConnections = Hashtable.Synchronized(new Hashtable());
				m_alInterfaces = new ArrayList();

				// Set localhost addr
				IPAddress localaddr = IPAddress.Parse("127.0.0.1");
				m_alInterfaces.Add(localaddr);

				// Get local host interfaces.
				IPAddress[] ipAddresses = Dns.GetHostAddresses(Dns.GetHostName());
				foreach (IPAddress ipAddress in ipAddresses)
				{
					m_alInterfaces.Add(ipAddress);
				}

				//Events Connected from a TCPClient
				m_handleClntConnected = new CntConnectedEvtHandler(this.HandleClntConnected);
				m_handleClntConnectFailed = new ErrorEvtHandler(this.HandleClntConnectFailed);
				m_handleClntDisconnected = new CntDisconnectedEvtHandler(this.HandleClntDisconnected);
				m_handleClntDisconnectFailed = new ErrorEvtHandler(this.HandleClntDisconnectFailed);
				m_handleClntMsgRecv = new MsgRecvEvtHandler(this.HandleClntMsgRecv);
				m_handleClntMsgSent = new MsgSentEvtHandler(this.HandleClntMsgSent);
				m_handleClntMsgSentFailed = new ErrorEvtHandler(this.HandleClntMsgSentFailed);
				m_handleClntMsgRecvFailed = new ErrorEvtHandler(this.HandleClntMsgRecvFailed);
			}
			catch (Exception excep)
			{
				if (m_iLogger != null)
					m_iLogger.Error("ErrMsg = " + excep.Message + " - StackTrace =\r\n" + excep.StackTrace);
				// Any failure during construction, such as a DNS lookup error, is logged and
				// rethrown wrapped in a new exception. The instance is not usable in that case.
				throw new Exception(excep.Message, excep);
			}
		}
		#endregion

		#region Private methods
		#region Accept method
		/// <summary>
		/// Runs on a thread-pool thread started by Listen. It issues one BeginAccept at a time and
		/// blocks on allDone until AcceptCallback signals, so accepts never overlap. It leaves the
		/// loop once State is no longer LISTENING.
		/// </summary>
		private void accept_client()
		{
			ErrorEvtArgs eea = null;
			IAsyncResult iar = null;
			Socket sckListener = m_sckListener;
			try
			{
				while (this.State == ListenState.LISTENING && m_sckListener == sckListener)
				{
					// Set the event to nonsignaled state.
					allDone.Reset();

					// Start an asynchronous socket to listen for connections.
					// It have to to keep main thread free.								
					iar = this.AsyncAcceptConnection(ref sckListener);
					// A null result means AsyncAcceptConnection has already raised
					// ConnectionAddFailed. The wait is skipped and the loop re-checks State.
					if (iar == null)
					{
						m_iLogger.Error("An error has been taken place on AsyncAcceptConnection function.");
						continue;
					}

					// Wait until a connection is made before continuing.
					allDone.WaitOne();
				}

				// Wait to be closed the socket of listener.
				canShutdown.WaitOne();

				// Closing Listener socket
				if (sckListener != null)
					sckListener.Close();
				// Cleared so a later Listen call creates a new socket, because a closed Socket
				// cannot be bound again.
				Interlocked.CompareExchange(ref m_sckListener, null, sckListener);
			}
			catch (SocketException sex)
			{
				m_iLogger.Error("\r\nErrCode = " + sex.ErrorCode.ToString() + "\r\nErrMsg = " +
					sex.Message + "\r\nStackTrace =\r\n" + sex.StackTrace);
				eea = new ErrorEvtArgs();
				eea.Address = m_sServerAddress;
				eea.Port = m_iServerPort;
				eea.ErrCode = sex.ErrorCode.ToString();
				eea.ErrMsg = sex.Message;
				OnShutdownFailed(this, eea);
			}
			catch (Exception excep)
			{
				m_iLogger.Error("ErrMsg = " + excep.Message + " - StackTrace =\r\n" + excep.StackTrace);
				eea = new ErrorEvtArgs();
				eea.Address = m_sServerAddress;
				eea.Port = m_iServerPort;
				eea.ErrCode = string.Empty;
				eea.ErrMsg = excep.Message;
				OnShutdownFailed(this, eea);
			}

		}
		#endregion

		#region Connection handle Methods

		private void HandleClntConnected(object sender, CntConnectedEvtArgs ccea)
		{
			// Message catched in HandleClntConnected
			OnConnectionIncoming(sender, ccea);
		}

		private void HandleClntConnectFailed(object sender, ErrorEvtArgs eea)
		{
			// Stamps the client ID onto the error before it is forwarded.
			TCPClient tcpclient = null;
			try
			{
				tcpclient = (TCPClient)sender;
				eea.ClientID = tcpclient.ClientID;
			}
			catch (Exception excep)
			{
				m_iLogger.Error("ErrMsg = " + excep.Message + " - StackTrace =\r\n" + excep.StackTrace);
				OnConnectionAddFailed(sender, eea);
			}
		}

		/// <summary>
		/// The sender must be the TCPClient that raised the event. A sender of any other type makes
		/// the cast throw, and that is raised as ClientDisconnectFailed.
		/// </summary>
		private void HandleClntDisconnected(object sender, CntDisconnectedEvtArgs cdea)
		{
			ErrorEvtArgs eea = null;
			TCPClient tcpclient = null;
			try
			{
				tcpclient = (TCPClient)sender;
				if (tcpclient != null)
				{
					cdea.ClientID = tcpclient.ClientID;
					// Remove tcpclient object from collection.
					if (m_hConnections.ContainsKey(tcpclient.Name))
					{
						m_hConnections.Remove(tcpclient.Name);
						m_iLogger.WarnFormat("Removed client {0} from m_hConnections", tcpclient.Name);
					}
					else
						m_iLogger.Error("Il client con id = " + tcpclient.Name + " è stato già rimosso.");
					// Remove events handles
					tcpclient.Connected -= m_handleClntConnected;
					tcpclient.ConnectFailed -= m_handleClntConnectFailed;
					tcpclient.Disconnected -= m_handleClntDisconnected;
					tcpclient.DisconnectFailed -= m_handleClntDisconnectFailed;
					tcpclient.MessageReceived -= m_handleClntMsgRecv;
					tcpclient.MessageReceiveFailed -= m_handleClntMsgRecvFailed;
					tcpclient.MessageSent -= m_handleClntMsgSent;
					tcpclient.MessageSentFailed -= m_handleClntMsgSentFailed;
					// Close tcpclient object
					tcpclient.Close();
					// Message catched in HandleClntDisconnected
					OnClientDisconnected(this, cdea);
				}
				else
				{
					m_iLogger.Error("TCPClient not found.");
					eea = new ErrorEvtArgs();
					eea.Address = m_sServerAddress;
					eea.Port = m_iServerPort;
					eea.ErrCode = string.Empty;
					eea.ErrMsg = "TCPClient not found.";
					OnClientDisconnectFailed(this, eea);
				}
			}
			catch (Exception excep)
			{
				m_iLogger.Error("ErrMsg = " + excep.Message + " - StackTrace =\r\n" + excep.StackTrace);
				eea = new ErrorEvtArgs();
				eea.Address = m_sServerAddress;
				eea.Port = m_iServerPort;
				eea.ErrCode = string.Empty;
				eea.ErrMsg = excep.Message;
				OnClientDisconnectFailed(this, eea);
			}
		}

		private void HandleClntDisconnectFailed(object sender, ErrorEvtArgs eea)
		{
			TCPClient tcpclient = null;
			try
			{
				tcpclient = (TCPClient)sender;
				eea.ClientID = tcpclient.ClientID;

				// Remove tcpclient object from collection.
				if (m_hConnections.ContainsKey(tcpclient.Name))
				{
					m_hConnections.Remove(tcpclient.Name);
					m_iLogger.WarnFormat("Removed client {0} from m_hConnections", tcpclient.Name);
				}
				else
					m_iLogger.Error("Il client con id = " + tcpclient.Name + " è stato già rimosso.");
				// Message catched in HandleClntDisconnectFailed
				OnClientDisconnectFailed(this, eea);
			}
			catch (Exception excep)
			{
				m_iLogger.Error("ErrMsg = " + excep.Message + " - StackTrace =\r\n" + excep.StackTrace);
				OnClientDisconnectFailed(this, eea);
			}
		}

		private void HandleClntMsgRecv(object sender, MsgRecvEvtArgs mrea)
		{
			// Message catched in HandleClntMsgRecv
			OnMessageReceived(sender, mrea);
		}

		private void HandleClntMsgSent(object sender, MsgSentEvtArgs msea)
		{
			// Message catched in HandleClntMsgSent
			OnMessageSent(sender, msea);
		}

		private void HandleClntMsgSentFailed(object sender, ErrorEvtArgs eea)
		{
			TCPClient tcpclient = null;
			try
			{
				// Stamps the client ID onto the error before forwarding it, with the client still
				// as the sender.
				m_iLogger.Warn("Handling HandleClntMsgSentFailed. SendData is null");
				tcpclient = (TCPClient)sender;
				eea.ClientID = tcpclient.ClientID;
				OnMessageSentFailed(sender, eea);
			}
			catch (Exception excep)
			{
				m_iLogger.Error("ErrMsg = " + excep.Message + " - StackTrace =\r\n" + excep.StackTrace);
				OnMessageSentFailed(sender, eea);
			}
		}

		private void HandleClntMsgRecvFailed(object sender, ErrorEvtArgs eea)
		{
			TCPClient tcpclient = null;
			try
			{
				tcpclient = (TCPClient)sender;
				eea.ClientID = tcpclient.ClientID;
				OnMessageReceiveFailed(sender, eea);
			}
			catch (Exception excep)
			{
				m_iLogger.Error("ErrMsg = " + excep.Message + " - StackTrace =\r\n" + excep.StackTrace);
				OnMessageReceiveFailed(sender, eea);
			}
		}
		#endregion		
		#endregion

		#region Public methods
		/// <summary>
		/// Initializes a new instance of the System.Net.Sockets.TcpListener class and
		/// binds it to the specified port on the local IP Address.
		/// </summary>
		/// <param name="p_iPortNumber">On which port the TCPListener starts to listen for connection requests.</param>
		public void Listen(int p_iPortNumber)
		{
			// Exec a listen on the first interface (localhost).
			this.Listen(0, p_iPortNumber);
		}

		/// <summary>
		/// Initializes a new instance of the System.Net.Sockets.TcpListener class and
		/// binds it to the specified port on the specified IP Address.
		/// </summary>
		/// <param name="p_sIPAddress">On which IP Address the TCPListener starts to listen for connection requests.</param>
		/// <param name="p_iPortNumber">On which port the TCPListener starts to listen for connection requests.</param>
		public void Listen(string p_sIPAddress, int p_iPortNumber)
		{
			ErrorEvtArgs eea = null;
			IPHostEntry hostInfo = null;
			IPAddress addrip = null;

			try
			{
				// Check param
				if (p_iPortNumber == 0)
				{
					m_iLogger.Error("ErrMsg = Port Number is invalid.");
					eea = new ErrorEvtArgs();
					eea.Address = m_sServerAddress;
					eea.Port = m_iServerPort;
					eea.ErrCode = string.Empty;
					eea.ErrMsg = "Port Number is invalid";
					OnListenFailed(this, eea);
					return;
				}

				// A numeric address is used as given; only names are resolved.
				if (!IPAddress.TryParse(p_sIPAddress, out addrip))
				{
					// Get the host info for the server
					hostInfo = Dns.GetHostEntry(p_sIPAddress);
					addrip = hostInfo.AddressList[0];
				}
			}
			catch (ArgumentNullException arnullex)
			{
				m_iLogger.Error("ErrMsg = " + arnullex.Message + " - StackTrace =\r\n" + arnullex.StackTrace);
				eea = new ErrorEvtArgs();
				eea.Address = m_sServerAddress;
				eea.Port = m_iServerPort;
				eea.ErrCode = string.Empty;
				eea.ErrMsg = arnullex.Message;
				OnListenFailed(this, eea);
				return;
			}
			catch (FormatException formatex)
			{
				m_iLogger.Error("ErrMsg = " + formatex.Message + " - StackTrace =\r\n" + formatex.StackTrace);
				eea = new ErrorEvtArgs();
				eea.Address = m_sServerAddress;
				eea.Port = m_iServerPort;
				eea.ErrCode = string.Empty;
				eea.ErrMsg = formatex.Message;
				OnListenFailed(this, eea);
				return;
			}
			catch (Exception excep)
			{
				m_iLogger.Error("ErrMsg = " + excep.Message + " - StackTrace =\r\n" + excep.StackTrace);
				eea = new ErrorEvtArgs();
				eea.Address = m_sServerAddress;
				eea.Port = m_iServerPort;
				eea.ErrCode = string.Empty;
				eea.ErrMsg = excep.Message;
				OnListenFailed(this, eea);
				return;
			}

			// Check if the address is present on the list of avaible interfaces.
			int index = m_alInterfaces.IndexOf(addrip);
			if (index == -1)
			{
				m_iLogger.Error("ErrMsg = Interface not found.");
				eea = new ErrorEvtArgs();
				eea.Address = m_sServerAddress;
				eea.Port = m_iServerPort;
				eea.ErrCode = string.Empty;
				eea.ErrMsg = "Interface not found";
				OnListenFailed(this, eea);
				return;
			}			

			// Start listening.
			this.Listen(index, p_iPortNumber);
		}

		private delegate void acceptdelegate();

		/// <summary>
		/// Completion callback for the accept loop started by Listen. AsyncState carries the
		/// delegate itself, so EndInvoke can be called on the same instance that started it.
		/// </summary>
		private static void ListenCallback(IAsyncResult ar)
		{
			acceptdelegate ex = (acceptdelegate)ar.AsyncState;
			// Ends the asynchronous call. Exceptions are already handled inside accept_client, so
			// this mostly just completes the call.
			ex.EndInvoke(ar);
		}

		/// <summary>
		/// Initializes a new instance of the System.Net.Sockets.TcpListener class and
		/// binds it to the specified port on the specified network interface.
		/// </summary>		
		/// <param name="p_iInterface">On which network interface the TCPListener starts to accept clients.</param>
		/// <param name="p_iPortNumber">On which port the TCPListener starts to listen for connection requests.</param>
		public void Listen(int p_iInterface, int p_iPortNumber)
		{
			LstnStartEvtArgs	lokea = null;
			IPAddress			ipaddr = null;
			acceptdelegate		acceptdelegate = null;
			ErrorEvtArgs		eea = null;
			
			try
			{
				// Check params
				if (p_iInterface < 0)
				{
					m_iLogger.Error("ErrMsg = Invalid interface.");
					eea = new ErrorEvtArgs();
					eea.Address = m_sServerAddress;
					eea.Port = m_iServerPort;
					eea.ErrCode = string.Empty;
					eea.ErrMsg = "Invalid interface";
					OnListenFailed(this, eea);
				}
				else
				{
					// An index at or beyond the list count throws ArgumentOutOfRangeException. It
					// is caught below and raised as ListenFailed.
					ipaddr = (IPAddress)m_alInterfaces[p_iInterface];
					m_ipepLocalEndPoint = new IPEndPoint(ipaddr, p_iPortNumber);

					// Only first time must be the Listener Socket initialized.			
					if (m_sckListener == null) m_sckListener = new Socket(ipaddr.AddressFamily, SocketType.Stream, ProtocolType.Tcp);
					m_sckListener.Bind(m_ipepLocalEndPoint);

					// Start listening
					m_sckListener.Listen(100);

					// Inform all subscribers
					lokea = new LstnStartEvtArgs();
					lokea.IPAddress = m_ipepLocalEndPoint.Address.ToString();
					lokea.Port = m_ipepLocalEndPoint.Port;
					// ServerStarted fires before State becomes LISTENING, so handlers still see
					// the previous state.
					OnServerStarted(this, lokea);

					// Change current state of the TCPListener
					m_lsListenState = ListenState.LISTENING;

					// Start accepting new client
					acceptdelegate = new acceptdelegate(this.accept_client);
					acceptdelegate.BeginInvoke(new AsyncCallback(ListenCallback), acceptdelegate);
				}
			}
			catch (SocketException sex)
			{
				m_iLogger.Error("\r\nErrCode = " + sex.ErrorCode.ToString() + "\r\nErrMsg = " +
					sex.Message + "\r\nStackTrace =\r\n" + sex.StackTrace);
				eea = new ErrorEvtArgs();
				eea.Address = m_sServerAddress;
				eea.Port = m_iServerPort;
				eea.ErrMsg = sex.Message;
				eea.ErrCode = sex.ErrorCode.ToString();
				OnListenFailed(this, eea);
			}
			catch (Exception excep)
			{
				m_iLogger.Error("ErrMsg = " + excep.Message + " - StackTrace =\r\n" + excep.StackTrace);
				eea = new ErrorEvtArgs();
				eea.Address = m_sServerAddress;
				eea.Port = m_iServerPort;
				eea.ErrCode = string.Empty;
				eea.ErrMsg = excep.Message;
				OnListenFailed(this, eea);
			}
		}

		/// <summary>
		/// Initializes an asynchronous call for waiting messages from the connection of a client.
		/// </summary>
		/// <param name="p_sckListener">A valid socket (initialized and bounded)</param>
		/// <returns></returns>
		public IAsyncResult AsyncAcceptConnection(ref Socket p_sckListener)
		{
			ErrorEvtArgs eea = null;
			IAsyncResult iasyncres = null;
			try
			{
				if (p_sckListener == null)
				{
					m_iLogger.Error("Socket not exist.");
					eea = new ErrorEvtArgs();
					eea.Address = m_sServerAddress;
					eea.Port = m_iServerPort;
					eea.ErrCode = string.Empty;
					eea.ErrMsg = "Socket not exist.";
					OnConnectionAddFailed(this, eea);
					return null;
				}
				else
				{
					// BeginAccept requires a socket that is bound and listening. Only the bound
					// check is made here.
					if (p_sckListener.IsBound)
					{
						// The listener itself is passed as AsyncState. AcceptCallback reads the
						// socket and state back from it.
						iasyncres = p_sckListener.BeginAccept(new AsyncCallback(this.AcceptCallback), this);
						return iasyncres;
					}
					else
					{
						m_iLogger.Error("Socket not bounded.");
						eea = new ErrorEvtArgs();
						eea.Address = m_sServerAddress;
						eea.Port = m_iServerPort;
						eea.ErrCode = string.Empty;
						eea.ErrMsg = "Socket not bounded.";
						OnConnectionAddFailed(this, eea);
						return null;
					}
				}
			}
			catch (SocketException sex)
			{
				m_iLogger.Error("\r\nErrCode = " + sex.ErrorCode.ToString() + "\r\nErrMsg = " +
					sex.Message + "\r\nStackTrace =\r\n" + sex.StackTrace);
				eea = new ErrorEvtArgs();
				eea.Address = m_sServerAddress;
				eea.Port = m_iServerPort;
				eea.ErrMsg = sex.Message;
				eea.ErrCode = sex.ErrorCode.ToString();
				OnConnectionAddFailed(this, eea);
				return null;
			}
			catch (Exception excep)
			{
				m_iLogger.Error("ErrMsg = " + excep.Message + " - StackTrace =\r\n" + excep.StackTrace);
				eea = new ErrorEvtArgs();
				eea.Address = m_sServerAddress;
				eea.Port = m_iServerPort;
				eea.ErrCode = string.Empty;
				eea.ErrMsg = excep.Message;
				OnConnectionAddFailed(this, eea);
				return null;
			}
		}

		/// <summary>
		/// Shutdown the TCPListener deleting all TCPClients and close all connections.
		/// </summary>
		public void Shutdown()
		{			
			TCPClient		tcpclient = null;
			CntShutdownEvtArgs csea = null;
			string			stcpclient = string.Empty;
			ErrorEvtArgs	eea = null;
			ICollection		ic;
			Array			keys = null;
            
			try
			{
				m_lsListenState = ListenState.SHUTDOWNING;

				// The keys are copied first because closing a client can remove its entry from the
				// table. Enumerating the live key collection while that happens would throw.
				ic = m_hConnections.Keys;
				keys = Array.CreateInstance(typeof(string), ic.Count);
				ic.CopyTo(keys, 0);
                
			    for (int i = 0; i < keys.Length; i++)
			    {
					stcpclient = (string)keys.GetValue(i);
					// Checked again because a disconnect handler may already have removed this
					// client.
					if (m_hConnections.ContainsKey(stcpclient))
					{
						tcpclient = (TCPClient)m_hConnections[stcpclient];
						if (tcpclient != null)
						{
							// Close tcpclient object
							if ( tcpclient.ConnectState == ConnectState.Connected)
								tcpclient.Close();
						}
					}
				}

				// Remove all connected TCPClient objects
				m_hConnections.Clear();

				// The wait handles are released only when a listener socket exists. If Listen
				// never succeeded, no accept thread is waiting.
				if (m_sckListener != null)
				{
					// Change listener state to SHUTDOWN
					m_lsListenState = ListenState.SHUTDOWN;
					// Release thread.
					allDone.Set();
					// Wait to close socket
					canShutdown.Set();
					// Close the socket here so a following Listen can bind again at once.
					m_sckListener.Close();
					m_sckListener = null;
				}

				// New instance of CntShutdownEvtArgs class
				csea = new CntShutdownEvtArgs();
				csea.IPAddress = string.Empty;
				// -1 together with an empty address means no endpoint is reported for shutdown.
				csea.Port = -1;
				OnShutdown(this, csea);
			}
			catch (SocketException sex)
			{
				m_iLogger.Error("\r\nErrCode = " + sex.ErrorCode.ToString() + "\r\nErrMsg = " +
					sex.Message + "\r\nStackTrace =\r\n" + sex.StackTrace);
				// On failure the table is still cleared and the accept thread still released, so
				// the listener does not stay half shut down.
				if (m_hConnections != null)
					m_hConnections.Clear();
				if (m_sckListener != null)
				{
					// Change listener state to SHUTDOWN
					m_lsListenState = ListenState.SHUTDOWN;
					// Release thread.
					allDone.Set();
					// Wait to close socket
					canShutdown.Set();
				}
				eea = new ErrorEvtArgs();
				eea.Address = m_sServerAddress;
				eea.Port = m_iServerPort;
				eea.ErrMsg = sex.Message;
				eea.ErrCode = sex.ErrorCode.ToString();
				OnShutdownFailed(this, eea);
			}
			catch (Exception excep)
			{
				m_iLogger.Error("ErrMsg = " + excep.Message + " - StackTrace =\r\n" + excep.StackTrace);
				if (m_hConnections != null)
					m_hConnections.Clear();
				if (m_sckListener != null)
				{
					// Change listener state to SHUTDOWN
					m_lsListenState = ListenState.SHUTDOWN;
					// Release thread.
					allDone.Set();
					// Wait to close socket
					canShutdown.Set();
				}
				eea = new ErrorEvtArgs();
				eea.Address = m_sServerAddress;
				eea.Port = m_iServerPort;
				eea.ErrCode = string.Empty;
				eea.ErrMsg = excep.Message;
				OnShutdownFailed(this, eea);
			}
		}			

		/// <summary>
		/// Close, stop the working TCPClient identified by id.
		/// </summary>
		/// <param name="p_sIDClient">Client ID</param>
		public void Close(string p_sIDClient)
		{
			TCPClient tcpclient = null;
			ErrorEvtArgs eea = null;
			try
			{				
				// IDs are the "address-port" keys from AcceptCallback. An unknown ID raises
				// ClientDisconnectFailed instead of throwing.
				tcpclient = m_hConnections.ContainsKey(p_sIDClient) ? (TCPClient)(m_hConnections[p_sIDClient]) : null;
				if (tcpclient == null)
				{
					m_iLogger.Error("TCPClient not found.");
					eea = new ErrorEvtArgs();
					eea.Address = m_sServerAddress;
					eea.Port = m_iServerPort;
					eea.ErrCode = string.Empty;
					eea.ErrMsg = "TCPClient not found.";
					OnClientDisconnectFailed(this, eea);
				}
				else
				{
					// Close TCPClient object
					// This will fire HandleTCPClientDisconnected event
					// All closing operations are there.					
					tcpclient.Close();
				}				
			}
			catch(Exception excep)
			{
				m_iLogger.Error("ErrMsg = " + excep.Message + " - StackTrace =\r\n" + excep.StackTrace);
				eea = new ErrorEvtArgs();
				eea.Address = m_sServerAddress;
				eea.Port = m_iServerPort;
				eea.ErrCode = string.Empty;
				eea.ErrMsg = excep.Message;
				OnClientDisconnectFailed(this, eea);
			}
		}

		/// <summary>
		/// Removes the table entry only. It does not close the client or unsubscribe its handlers.
		/// </summary>
		public void RemoveClient(string p_sIDClient)
		{
			if (m_hConnections.ContainsKey(p_sIDClient))
				m_hConnections.Remove(p_sIDClient);
		}

		#endregion

		#region Callback functions
		/// <summary>
		/// Runs on an I/O thread for each accepted connection. allDone is set first, so
		/// accept_client can post the next BeginAccept while this connection is still being set up.
		/// </summary>
		private void AcceptCallback(IAsyncResult ar)
		{
			CntConnectedEvtArgs		ccea = null;
			TCPListener				tcplistener = null;
			Socket					sck = null;			
			ErrorEvtArgs			eea = null;
			Socket					listener = null;
			TCPClient				tcpclient = null;

			try
			{
				// Signal the main thread to continue.
				allDone.Set();

				// Get the tcplistener.
				tcplistener = (TCPListener)ar.AsyncState;
				listener = tcplistener.Listener;

				// Check listener state and sckListener.
				if (tcplistener.State == ListenState.LISTENING && listener != null)
				{
					// End the asynchronous operation and create the TCPClient object
					sck = listener.EndAccept(ar);
					sck.UseOnlyOverlappedIO = true;
					IPEndPoint endpoint = (IPEndPoint)sck.RemoteEndPoint;
					tcpclient = new TCPClient(ref sck, endpoint.Address.ToString() + "-" + endpoint.Port.ToString());
					tcpclient.ConnectState = ConnectState.Connected;
					tcpclient.State = ClientState.Connected;
					// The Remote* fields get this listener's own configured address and port, and
					// the Local* fields get the peer's endpoint. This is the reverse of the
					// property names, as seen from the accepted side.
					tcpclient.RemoteServerAddress = m_sServerAddress;
					tcpclient.RemoteServerPort = m_iServerPort;
					tcpclient.LocalServerAddress = endpoint.Address.ToString();
					tcpclient.LocalServerPort = endpoint.Port;

					// Add events to handle messages from client.
					tcpclient.Connected += m_handleClntConnected;
					tcpclient.ConnectFailed += m_handleClntConnectFailed;
					tcpclient.Disconnected += m_handleClntDisconnected;
					tcpclient.DisconnectFailed += m_handleClntDisconnectFailed;
					tcpclient.MessageReceived += m_handleClntMsgRecv;
					tcpclient.MessageSent += m_handleClntMsgSent;
					tcpclient.MessageSentFailed += m_handleClntMsgSentFailed;
					tcpclient.MessageReceiveFailed += m_handleClntMsgRecvFailed;

					// Insert into collection TCPClient object identify by IPPortname (IP-Port).
					tcplistener.m_hConnections.Add(endpoint.Address.ToString() + "-" + endpoint.Port.ToString(), tcpclient);

					// Fire event connection incoming.
					ccea = new CntConnectedEvtArgs();
					ccea.IPAddress = endpoint.Address.ToString();
					ccea.Port = endpoint.Port;
					// The sender passed to ConnectionIncoming is the new TCPClient, not this
					// listener.
					OnConnectionIncoming(tcpclient, ccea);
				}
			}
			catch (SocketException sex)
			{
				m_iLogger.Error("\r\nErrCode = " + sex.ErrorCode.ToString() + "\r\nErrMsg = " +
					sex.Message + "\r\nStackTrace =\r\n" + sex.StackTrace);
				eea = new ErrorEvtArgs();
				eea.Address = m_sServerAddress;
				eea.Port = m_iServerPort;
				eea.ErrMsg = sex.Message;
				eea.ErrCode = sex.ErrorCode.ToString();
				OnConnectionAddFailed(tcplistener, eea);
			}
			catch (Exception excep)
			{
				m_iLogger.Error("ErrMsg = " + excep.Message + " - StackTrace =\r\n" + excep.StackTrace);
				eea = new ErrorEvtArgs();
				eea.Address = m_sServerAddress;
				eea.Port = m_iServerPort;
				eea.ErrCode = string.Empty;
				eea.ErrMsg = excep.Message;
				OnConnectionAddFailed(tcplistener, eea);
			}
		}

		#endregion

		#region Events
		/// <summary>
		/// Executing programs can register to handle ServerStarted event.
		/// </summary>
		/// <param name="sender">Source object that fire the event.</param>
		/// <param name="lokea">Event arguments.</param>
		private void OnServerStarted(object sender, LstnStartEvtArgs lokea)
		{
			// The null check means an event with no subscribers is simply skipped.
			if(this.ServerStarted != null)
				ServerStarted(sender, lokea);
		}

		/// <summary>
		/// Executing programs can register to handle ListenFailed event.
		/// </summary>
		/// <param name="sender">Source object that fire the event.</param>
		/// <param name="eea">Event arguments.</param>
		private void OnListenFailed(object sender, ErrorEvtArgs eea)
		{
			if(this.ListenFailed != null)
				ListenFailed(sender, eea);
		}

		/// <summary>
		/// Executing programs can register to handle Shutdowned event.
		/// </summary>
		/// <param name="sender">Source object that fire the event.</param>
		/// <param name="csea">Event arguments.</param>
		private void OnShutdown(object sender, CntShutdownEvtArgs csea)
		{
			if(this.Shutdowned != null)
				Shutdowned(sender, csea);
		}

		/// <summary>
		/// Executing programs can register to handle ShutdownFailed event.
		/// </summary>
		/// <param name="sender">Source object that fire the event.</param>
		/// <param name="eea">Event arguments.</param>
		private void OnShutdownFailed(object sender, ErrorEvtArgs eea)
		{
			if(this.ShutdownFailed != null)
				ShutdownFailed(sender, eea);
		}

		/// <summary>
		/// Executing programs can register to handle ConnectionIncoming event.
		/// </summary>
		/// <param name="sender">Source object that fire the event.</param>
		/// <param name="ccea">Event arguments.</param>
		private void OnConnectionIncoming(object sender, CntConnectedEvtArgs ccea)
		{
			if(this.ConnectionIncoming != null)
				this.ConnectionIncoming(sender, ccea);
		}

		/// <summary>
		/// Executing programs can register to handle ConnectionAddFailed event.
		/// </summary>
		/// <param name="sender">Source object that fire the event.</param>
		/// <param name="eea">Event arguments.</param>
		private void OnConnectionAddFailed(object sender, ErrorEvtArgs eea)
		{
			if(this.ConnectionAddFailed != null)
				ConnectionAddFailed(sender, eea);
		}

		/// <summary>
		/// Executing programs can register to handle ClientDisconnected event.
		/// </summary>
		/// <param name="sender">Source object that fire the event.</param>
		/// <param name="cdea">Event arguments.</param>
		private void OnClientDisconnected(object sender, CntDisconnectedEvtArgs cdea)
		{
			if(this.ClientDisconnected != null)
				ClientDisconnected(sender, cdea);
		}

		/// <summary>
		/// Executing programs can register to handle ClientDisconnectFailed event.
		/// </summary>
		/// <param name="sender">Source object that fire the event.</param>
		/// <param name="eea">Event arguments.</param>
		private void OnClientDisconnectFailed(object sender, ErrorEvtArgs eea)
		{
			if(this.ClientDisconnectFailed != null)
				ClientDisconnectFailed(sender, eea);
		}

		/// <summary>
		/// Executing programs can register to handle MessageSent event.
		/// </summary>
		/// <param name="sender">Source object that fire the event.</param>
		/// <param name="msea">Event arguments.</param>
		private void OnMessageSent(object sender, MsgSentEvtArgs msea)
		{
			if(this.MessageSent != null)
				MessageSent(sender, msea);
		}

		/// <summary>
		/// Executing programs can register to handle MessageReceived event.
		/// </summary>
		/// <param name="sender">Source object that fire the event.</param>
		/// <param name="mrea">Event arguments.</param>
		private void OnMessageReceived(object sender, MsgRecvEvtArgs mrea)
		{
			if(this.MessageReceived != null)
				MessageReceived(sender, mrea);
		}

		/// <summary>
		/// Executing programs can register to handle MessageSentFailed event.
		/// </summary>
		/// <param name="sender">Source object that fire the event.</param>
		/// <param name="eea">Event arguments.</param>
		private void OnMessageSentFailed(object sender, ErrorEvtArgs eea)
		{
			if(this.MessageSentFailed != null)
				MessageSentFailed(sender, eea);
		}

		/// <summary>
		/// Executing programs can register to handle MessageReceiveFailed event.
		/// </summary>
		/// <param name="sender">Source object that fire the event.</param>
		/// <param name="eea">Event arguments.</param>
		private void OnMessageReceiveFailed(object sender, ErrorEvtArgs eea)
		{
			if(this.MessageReceiveFailed != null)
				MessageReceiveFailed(sender, eea);
		}

		#endregion		

		#region Private members
		private string m_sName = string.Empty;
		private string m_sServerAddress = string.Empty;

		private int m_iServerPort;
		private Socket m_sckListener;
		private Hashtable m_hConnections;
		private ArrayList m_alInterfaces;		
		private IPEndPoint m_ipepLocalEndPoint;
		private ListenState m_lsListenState;
		/// <summary>
		/// Public and static, so every instance and any outside code share and can signal these two
		/// events.
		/// </summary>
		public static ManualResetEvent allDone = new ManualResetEvent(false);
		public static ManualResetEvent canShutdown = new ManualResetEvent(false);
		private static ILog m_iLogger  = null;
			
		// Event handles TCPClient
		private CntConnectedEvtHandler m_handleClntConnected;
		private ErrorEvtHandler m_handleClntConnectFailed;
		private CntDisconnectedEvtHandler m_handleClntDisconnected;
		private ErrorEvtHandler m_handleClntDisconnectFailed;
		private MsgRecvEvtHandler m_handleClntMsgRecv;
		private MsgSentEvtHandler m_handleClntMsgSent;
		private ErrorEvtHandler m_handleClntMsgSentFailed;
		private ErrorEvtHandler m_handleClntMsgRecvFailed;

		#endregion
	}
}
