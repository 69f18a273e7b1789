/*
 * Frames and exchanges messages with a TCP server over one socket. Connection, send and receive
 * state live in a shared ContextObject, which the static socket callbacks reach through the async
 * state. A connect made with AsyncConnect completes in ConnectCallback, which raises Connected
 * through OnConnected and starts two worker threads; the socket-taking constructor starts the same
 * threads for a socket it is given. The send thread drains a queue filled by AsyncSendMessage and
 * writes each message synchronously as a five-byte header (one prefix byte and four length bytes
 * from the context) followed by the serialized body. The receive thread starts one framed read at
 * a time with AsyncReceiveMessage and waits on receiveFinish while ReceiveCallback walks through
 * the prefix, length and data states; both loops stop once the shared m_bCloseThread flag is set
 * or the socket no longer reports Connected.
 */
using System;
using Ixlarix.CommunicationLayer.Interfaces;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Collections;
using System.Net.NetworkInformation;
using System.Threading;
using System.Collections.Generic;
using log4net;

namespace Ixlarix.CommunicationLayer.Networking
{
	public class TCPClient
	{
		#region Attributi

		/// <summary>
		/// Evento generato quando la connessione al server avviene con successo.
		/// </summary>
		public event CntConnectedEvtHandler Connected;

		/// <summary>
		/// Evento generato quando lo scollenamento dal server avviene con successo.
		/// </summary>
		public event CntDisconnectedEvtHandler Disconnected;

		/// <summary>
		/// Evento generato quando l'invio di un messaggio al server ha successo.
		/// </summary>
		public event MsgSentEvtHandler MessageSent;

		/// <summary>
		/// Evento generato quando la ricezione di un messaggio dal server ha successo.
		/// </summary>
		public event MsgRecvEvtHandler MessageReceived;

		/// <summary>
		/// Evento generato quando la connessione al server non avviene con successo.
		/// </summary>
		public event ErrorEvtHandler ConnectFailed;

		/// <summary>
		/// Evento generato quando lo scollegamento dal server non avviene con successo.
		/// </summary>
		public event ErrorEvtHandler DisconnectFailed;

		/// <summary>
		/// Evento generato quando l'invio di un messaggio al server non avviene con successo.
		/// </summary>
		public event ErrorEvtHandler MessageSentFailed;

		/// <summary>
		/// Evento generato quando la ricezione di un messaggio dal server non ha successo.
		/// </summary>
		public event ErrorEvtHandler MessageReceiveFailed;

  
    /// <summary>
    /// Guid.Empty until a caller assigns ClientID; both constructors reset it to Guid.Empty, and it
    /// is copied into disconnect event arguments and log lines.
    /// </summary>
    private Guid m_gClientID = Guid.Empty;

  /// <summary>
  /// Returns m_sNameClient. The socket-taking constructor sets it to the given ID, and Connect and
  /// ConnectCallback overwrite it with "address-port" text.
  /// </summary>
  public string Name
  {
    get { return m_sNameClient; }
  }

    /// <summary>
		/// Proprietà utilizzata per reperire/impostare l'indirizzo del server a cui il client deve connettersi.
		/// </summary>
		private string m_sRemoteServerAddress = String.Empty;

		/// <summary>
		/// Proprietà utilizzata per reperire/impostare l'indirizzo del server a cui il client deve connettersi.
		/// </summary>
		public string RemoteServerAddress
		{
			get
			{
				return m_sRemoteServerAddress;
			}
			set
			{
        m_sRemoteServerAddress = value;
			}
		}

    private string m_sNameClient = string.Empty;

    /// <summary>
    /// -1 marks a port not yet set. Connect stores the requested port before attempting the
    /// connection, so it keeps the last requested value even when that attempt fails.
    /// </summary>
    private int m_iRemoteServerPort = -1;

		/// <summary>
		/// Proprietà utilizzata per reperire/impostare la porta del server a cui il client deve connettersi.
		/// </summary>
		public int RemoteServerPort
		{
			get
			{
				return m_iRemoteServerPort;
			}
			set
			{
        m_iRemoteServerPort = value; 
			}
		}
		
		private string m_sLocalServerAddress = String.Empty;

		/// <summary>
		/// Proprietà utilizzata per reperire/impostare l'indirizzo del server a cui il client deve connettersi.
		/// </summary>
		public string LocalServerAddress
		{
			get
			{
				return m_sLocalServerAddress;
			}
			set
			{
				m_sLocalServerAddress = value;
			}
		}

    /// <summary>
    /// -1 until a connect succeeds. The connect paths fill it, and error and disconnect event
    /// arguments report it, so failure events raised before any successful connect carry -1.
    /// </summary>
    private int m_iLocalServerPort = -1;

		/// <summary>
		/// Proprietà utilizzata per reperire/impostare la porta del server a cui il client deve connettersi.
		/// </summary>
		public int LocalServerPort
		{
			get
			{
				return m_iLocalServerPort;
			}
			set
			{
				m_iLocalServerPort = value;
			}
		}

		#endregion

    #region ManualResetEvents
    /// <summary>
    /// Signaling object used to notify when an asynchronous operation is completed.
    /// </summary>
    private static ManualResetEvent connectDone = new ManualResetEvent(false);

    /// <summary>
    /// Signaling object used to notify when an asynchronous operation is completed.
    /// </summary>
    private static ManualResetEvent disconnectDone = new ManualResetEvent(false);

    /// <summary>
    /// Per-instance event that parks the receive thread after each read is started. In this class
    /// it is reset by BodyReceiveThread and set by OnDisconnected, OnMessageReceiveFailed and
    /// Close; ReceiveCompleted hands it out to other code.
    /// </summary>
    private ManualResetEvent receiveFinish = new ManualResetEvent(false);

    #endregion

    #region Context objects
    /// <summary>
    /// Stato attuale del client.
    /// </summary>
    public ConnectState ConnectState
    {
      // These state properties only forward to m_ctxObj. Values written here and values written by
      // the static callbacks through the same ContextObject are therefore the same storage.
      get { return m_ctxObj.ConnectState; }
      set { m_ctxObj.ConnectState = value; }
    }

    /// <summary>
    /// Stato attuale del client.
    /// </summary>
    public ClientState State
    {
      get { return m_ctxObj.State; }
      set { m_ctxObj.State = value; }
    }

    /// <summary>
    /// Stato attuale del client.
    /// </summary>
    public ReceiveState ReadingState
    {
      get { return m_ctxObj.ReadingState; }
      set { m_ctxObj.ReadingState = value; }
    }

    /// <summary>
    /// Stato attuale del client.
    /// </summary>
    public SendState SendingState
    {
      get { return m_ctxObj.SendingState; }
      set { m_ctxObj.SendingState = value; }
    }

    /// <summary>
    /// Holds a ClientState rather than a SendState. The send paths move it through Sending, Sent
    /// and SendFailed, and ReceiveCallback writes ReceiveFailed into it on an unexpected exception.
    /// </summary>
    public ClientState SendingStatus
    {
      get { return m_ctxObj.SendingStatus; }
      set { m_ctxObj.SendingStatus = value; }
    }

    /// <summary>
    /// Reads and writes through this property take a lock on this instance; the rest of the class
    /// reads and replaces m_sckClient directly.
    /// </summary>
    public Socket ClientSocket
    {
      get
      {
        Socket sck = null;
        lock (this)
        {
          sck = m_sckClient;
        }
        return sck;
      }
      set
      {
        lock (this)
        {
          m_sckClient = value;
        }
      }
    }

    #endregion

    #region Code free

    /// <summary>
    /// Codice identificativo del client.
    /// </summary>
    public Guid ClientID
    {
      get { return m_gClientID; }
      set { m_gClientID = value; }
    }

    /// <summary>
    /// Stop flag read by both the send loop and the receive loop, despite the name CloseSendThread.
    /// It is set true by the failure and disconnect handlers, by Close and by the callbacks. It is
    /// set false only in the constructors and in OnConnected, just before new threads are started.
    /// </summary>
    private bool m_bCloseThread = false;

    /// <summary>
    /// Proprietà utilizzata per reperire/impostare il flag di chiusura del thread di invio.
    /// </summary>
    public bool CloseSendThread
    {
      get { return m_bCloseThread; }
      set { m_bCloseThread = value; }
    }

    /// <summary>
    /// Kept apart from ConnectState. Within this class the constructors set it to Undefined, and
    /// otherwise it changes only through ConnectionStatus.
    /// </summary>
    private ConnectState connectionStatus;

    /// <summary>
    /// Stato dell'ultima operazione client di connessione.
    /// </summary>
    public ConnectState ConnectionStatus
    {
      get { return connectionStatus; }
      set { connectionStatus = value; }
    }

    public ManualResetEvent ReceiveCompleted
    {
      get
      {
        return receiveFinish;
      }
    }

    /// <summary>
    /// Proprietà utilizzata per reperire lo stato della connessione.
    /// Restituisce true solo se il client è attualmente connesso al server.
    /// </summary>
    public bool IsConnected
    {
      get
      {
        // Socket.Connected reflects the outcome of the last I/O operation, so a peer that went
        // away can still read as connected until a send or receive fails. Both worker loops use
        // this as their second exit condition.
        return (m_sckClient != null && m_sckClient.Connected);
      }
    }

    #endregion

    /// <summary>
    /// Logger utilizzato dalla classe.
    /// </summary>
    private static ILog m_iLogger = null;

    /// <summary>
    /// Dimensione massima consentita per un messaggio ricevuto.
    /// </summary>
    private static Int32 MAX_BUFFER_SIZE = 1024*256;

    /// <summary>
    /// Initial capacity for the send queue, not a limit: Queue&lt;T&gt; grows past 1000 entries as
    /// needed.
    /// </summary>
    private static int SEND_LIST_CAPACITY = 1000;

    private Socket m_sckClient;

    private ContextObject m_ctxObj;

    /// <summary>
    /// Messages waiting for the send thread. AsyncSendMessage (the producer) and BodySendThread
    /// (the consumer) lock the queue object itself with Monitor around each Enqueue and Dequeue.
    /// </summary>
    private Queue<IMessage> m_alSendList;

    /// <summary>
    /// OnConnected replaces both worker threads on each successful asynchronous connect; Dispose
    /// aborts only the send thread.
    /// </summary>
    private Thread m_thSendThread;

    private Thread m_thReceiveThread;

		/// <summary>
		/// Builds an unconnected client with no socket and no worker threads. Threads appear only
		/// after AsyncConnect succeeds and ConnectCallback calls OnConnected. Any failure is logged
		/// and rethrown wrapped in a new Exception with the same message.
		/// </summary>
		public TCPClient()
		{
			try 
			{
        // m_iLogger is static, so each constructor call assigns the shared logger that the static
        // callbacks also use.
        m_iLogger = LogManager.GetLogger(GetType());
        m_sNameClient = string.Empty;
        m_gClientID = Guid.Empty;
				// ContextObject receives this instance. The static callbacks only get the context
				// through IAsyncResult.AsyncState, and they reach the client again through its
				// Client member.
				m_ctxObj = new ContextObject(this);

				m_alSendList = new Queue<IMessage>( SEND_LIST_CAPACITY );
				m_bCloseThread = false;

        ReadingState = ReceiveState.RECEIVE_READ_READY;
        connectionStatus = ConnectState.Undefined;
			} 
			catch( Exception ex )
			{
        if( m_iLogger != null )
          m_iLogger.Error("ErrMsg = " + ex.Message + " - StackTrace = " + ex.StackTrace);
        throw new Exception( ex.Message, ex );
			}
		}

    /// <summary>
    /// Wraps a socket supplied by the caller and starts both worker threads at once. If that socket
    /// is not connected, both loops exit on their first check of IsConnected, and the send thread
    /// then raises Disconnected.
    /// </summary>
    public TCPClient(ref Socket p_sckClient, string p_sID)
		{
			try 
			{
        if( p_sckClient == null )
          throw new Exception( "Socket is null." );
        // An empty ID is refused here. A null ID fails inside Equals with a
        // NullReferenceException, which the catch below logs and rethrows wrapped.
        if( p_sID.Equals(string.Empty) )
          throw new Exception( "ID is null." );
        m_sNameClient = p_sID;

        m_iLogger = LogManager.GetLogger( this.GetType() );
        m_gClientID = Guid.Empty;
        
        m_sckClient = p_sckClient;

          m_ctxObj = new ContextObject(this);
        // The initial state mirrors Socket.Connected at construction time. The client's name is
        // the given ID, not an address.
        m_ctxObj.ConnectState = m_sckClient.Connected ? ConnectState.Connected : ConnectState.Disconnected;
        m_ctxObj.State = m_sckClient.Connected ? ClientState.Connected : ClientState.Disconnected;
        
        connectionStatus = ConnectState.Undefined;

        ReadingState = ReceiveState.RECEIVE_READ_READY;

				m_alSendList = new Queue<IMessage>( SEND_LIST_CAPACITY );
				m_bCloseThread = false;

				// The send thread is started before the receive thread. Each runs its loop until
				// m_bCloseThread is set or IsConnected turns false; the STA apartment matters only
				// for COM use on those threads.
				m_thSendThread = new Thread( new ThreadStart( BodySendThread ) ); 
            
				m_thSendThread.SetApartmentState( ApartmentState.STA );
				m_thSendThread.Start();

				m_thReceiveThread = new Thread( new ThreadStart( BodyReceiveThread ) ); 
            
				m_thReceiveThread.SetApartmentState( ApartmentState.STA );
				m_thReceiveThread.Start();
			} 
			catch( Exception ex )
			{
        if( m_iLogger != null )
          m_iLogger.Error("ErrMsg = " + ex.Message + " - StackTrace = " + ex.StackTrace);
        throw new Exception( ex.Message, ex );
			}
		}

		/// <summary>
		/// Called from ConnectCallback on the thread that completes BeginConnect. The stop flag
		/// must be cleared before the threads start; a flag left true by an earlier session would
		/// make both new loops exit immediately. The sender argument is passed through to Connected
		/// unchanged.
		/// </summary>
		protected void OnConnected(object sender, CntConnectedEvtArgs ccea )
		{
			m_bCloseThread = false;

			m_thSendThread = new Thread( new ThreadStart( BodySendThread ) ); 
            
			m_thSendThread.SetApartmentState( ApartmentState.STA );
			m_thSendThread.Start();
		
			m_thReceiveThread = new Thread( new ThreadStart( BodyReceiveThread ) ); 
            
			m_thReceiveThread.SetApartmentState( ApartmentState.STA );
			m_thReceiveThread.Start();

			if( this.Connected != null )
			{
				this.Connected( sender, ccea );
			}
		}

		/// <summary>
		/// Sets the stop flag and releases a receive thread blocked on receiveFinish, so that loop
		/// can re-test the flag and end. Callers include BodySendThread when its loop ends,
		/// DisconnectCallback, and the exception branches of SendCallback and AsyncSendMessage(ref
		/// byte[]).
		/// </summary>
		protected void OnDisconnected(object sender, CntDisconnectedEvtArgs cdea )
		{
			m_bCloseThread = true;
      // Signal the main thread to continue.
      receiveFinish.Set();

			if( this.Disconnected != null )
			{
				this.Disconnected( this, cdea );
			}
		}

		protected void OnMessageSent(object sender, MsgSentEvtArgs msea )
		{
			if( this.MessageSent != null )
			{
				this.MessageSent( this, msea );
			}
		}

		protected void OnMessageReceived(object sender, MsgRecvEvtArgs mrea )
		{
			if( this.MessageReceived != null )
			{
				this.MessageReceived( this, mrea );
			}
		}

		protected void OnConnectFailed(object sender, ErrorEvtArgs eea )
		{
			if( this.ConnectFailed != null )
			{
				this.ConnectFailed( this, eea );
			}
		}

		/// <summary>
		/// Failures in Close and on the disconnect paths also stop both worker loops through the
		/// flag.
		/// </summary>
		protected void OnDisconnectFailed(object sender, ErrorEvtArgs eea )
		{
			m_bCloseThread = true;

			if( this.DisconnectFailed != null )
			{
				this.DisconnectFailed( this, eea );
			}
		}

		/// <summary>
		/// A failed asynchronous send stops both worker loops, not just the current message.
		/// </summary>
		protected void OnMessageSentFailed( object sender, ErrorEvtArgs eea )
		{
			m_bCloseThread = true;

			if( this.MessageSentFailed != null )
			{
				this.MessageSentFailed( this, eea );
			}
		}

		/// <summary>
		/// In this class it is not called from ReceiveCallback, whose failure branches only log and
		/// set m_bCloseThread.
		/// </summary>
		protected void OnMessageReceiveFailed( object sender, ErrorEvtArgs eea )
		{
      // Signal the main thread to continue.
      receiveFinish.Set();

			m_bCloseThread = true;
			if( this.MessageReceiveFailed != null )
			{
				this.MessageReceiveFailed( this, eea );
			}
		}

		/// <summary>
		/// Consumer side of the send queue. While the queue is empty it checks every 10 ms; once
		/// messages are present it drains them one by one through SendMessage, re-testing the stop
		/// flag and the connection before each. When the outer loop ends it discards any messages
		/// still queued and raises Disconnected with the LocalServerAddress/LocalServerPort values
		/// and ClientID.
		/// </summary>
		private void BodySendThread()
		{
			IMessage msg = null;
			try
			{
        m_iLogger.WarnFormat("Starting send thread for client {0}", m_sNameClient);
				while(!m_bCloseThread && IsConnected)
				{
					if( m_alSendList.Count == 0 )
					{
						Thread.Sleep(10);
					} else
          while ((m_alSendList.Count > 0) && !m_bCloseThread && IsConnected)
					{
						// Only the Dequeue is under the lock. SendMessage runs outside it, so
						// producers can enqueue while a message is being written.
						Monitor.Enter(m_alSendList);
						msg = (IMessage)m_alSendList.Dequeue();
						Monitor.Exit(m_alSendList);
				
						if( msg != null )
						{
							SendMessage(msg);
						}
					}
				}
				// Setting the flag here also ends the receive loop once OnDisconnected below
				// releases it from receiveFinish.
				m_bCloseThread = true;
      if (m_alSendList != null)
			m_alSendList.Clear();   

        if (m_ctxObj!=null )
        {
          CntDisconnectedEvtArgs cdea = new CntDisconnectedEvtArgs();
          cdea.IPAddress = m_sLocalServerAddress;
          cdea.Port = m_iLocalServerPort;
          cdea.ClientID = m_gClientID;
          OnDisconnected(m_ctxObj.Client, cdea);
        }
        m_iLogger.WarnFormat("Stopping send thread for client {0} - {1}", m_gClientID, m_sNameClient);
			} catch (ThreadAbortException )
			{
        m_iLogger.WarnFormat("Aborting send thread for client {0} - {1}", m_gClientID, m_sNameClient);
				m_bCloseThread = true;
				Thread.ResetAbort();
			} catch (Exception e) {
        m_iLogger.Error(e);
				m_bCloseThread = true;
			}
		}

		/// <summary>
		/// Reads one framed message per iteration. The event is reset before the read is started,
		/// so a Set issued after the start is not undone by this Reset. WaitOne has no timeout, so
		/// the loop advances only when something sets receiveFinish.
		/// </summary>
		private void BodyReceiveThread()
		{
			try
			{
        m_iLogger.WarnFormat("Starting receive thread for client {0}", m_sNameClient);
				while(!m_bCloseThread && IsConnected)
				{
					if( IsConnected )
					{
            // Set the event to nonsignaled state.
            receiveFinish.Reset();

            // Returns null without starting a read in three cases: the socket is gone, Poll
            // reports an error, or an exception occurs. All of them except the Poll error also set
            // m_bCloseThread.
            AsyncReceiveMessage();
            
            // Wait until a message is received.
            receiveFinish.WaitOne();
					}
					else
					{
            m_iLogger.WarnFormat("Client not connected {0}", m_sNameClient);
						Thread.Sleep(10);
					}
				}
				m_bCloseThread = true;
        m_iLogger.WarnFormat("Stopping receive thread for client {0} - {1}", m_gClientID, m_sNameClient);
			}
			catch (ThreadAbortException )
			{
        m_iLogger.WarnFormat("Aborting receive thread for client {0} - {1}", m_gClientID, m_sNameClient);
				m_bCloseThread = true;
				Thread.ResetAbort();
			} catch (Exception e) {
        m_iLogger.Error(e);

				m_bCloseThread = true;
			}
		}

		/// <summary>
		/// Completion routine for BeginConnect, run on an I/O thread. On success it records the
		/// local endpoint, builds the address-port name and calls OnConnected, which starts the
		/// worker threads. On failure it marks the context ConnectFailed and raises ConnectFailed
		/// with the local address and port as known so far.
		/// </summary>
		private static void ConnectCallback( IAsyncResult ar )
		{
			CntConnectedEvtArgs cceaConnectedEvent = null;
			ContextObject ctxObj = null;
			ErrorEvtArgs eeaErrorEvent = null;
			IPEndPoint ipendpoint = null;
			Socket sck = null;
			try
			{
        // The waiting AsyncConnect call is released here, before EndConnect. AsyncConnect can
        // therefore return before the state below changes to Connected or ConnectFailed.
        connectDone.Set();
                
				ctxObj = (ContextObject)ar.AsyncState;
				sck = ctxObj.Client.ClientSocket;
				sck.EndConnect(ar);

				ctxObj.ConnectState = ConnectState.Connected;
				ctxObj.State = ClientState.Connected;

				ipendpoint = (IPEndPoint)sck.LocalEndPoint;
            
                
	          // Connect uses the remote endpoint, but this asynchronous path names the client and
	          // fills LocalServerAddress/LocalServerPort from the socket's local endpoint.
	          ctxObj.Client.m_sNameClient = ipendpoint.Address.ToString()+"-"+ipendpoint.Port.ToString();
        

                ctxObj.Client.LocalServerPort = ipendpoint.Port;   
            ctxObj.Client.LocalServerAddress = ipendpoint.Address.ToString();

				cceaConnectedEvent = new CntConnectedEvtArgs();
				cceaConnectedEvent.IPAddress = ipendpoint.Address.ToString();
				cceaConnectedEvent.Port = ipendpoint.Port;

				ctxObj.Client.OnConnected( ctxObj.Client, cceaConnectedEvent );
			} 
			catch( SocketException ex ) 
			{
				// EndConnect reports a refused or unreachable server as a SocketException. Its
				// error code goes into ErrCode, whereas the generic catch below leaves ErrCode
				// empty.
				m_iLogger.Error("\r\nErrCodeNum = " + ex.ErrorCode.ToString() + "\r\nErrCodeDescription = " + ex.SocketErrorCode +
					"\r\nErrMsg = " + ex.Message + "\r\nStackTrace =\r\n" + ex.StackTrace);

				if( sck != null )
				{
					if( sck.Connected )
					{
						sck.Close();
					}
					sck = null;
				}

				ctxObj.ConnectState = ConnectState.Disconnected;
				ctxObj.State = ClientState.ConnectFailed;

				eeaErrorEvent = new ErrorEvtArgs();
				eeaErrorEvent.Address = ctxObj.Client.LocalServerAddress;
				eeaErrorEvent.Port = ctxObj.Client.LocalServerPort;
				eeaErrorEvent.ErrMsg = ex.Message;
				eeaErrorEvent.ErrCode = ex.ErrorCode.ToString();

				ctxObj.Client.OnConnectFailed( ctxObj.Client, eeaErrorEvent );
			} 
			catch( Exception ex ) 
			{
        m_iLogger.Error("ErrMsg = " + ex.Message + " - StackTrace =\r\n" + ex.StackTrace);

				if( sck != null )
				{
					if( sck.Connected )
					{
						sck.Close();
					}
					sck = null;
				}
		
				eeaErrorEvent = new ErrorEvtArgs();
				eeaErrorEvent.Address = ctxObj.Client.LocalServerAddress;
				eeaErrorEvent.Port = ctxObj.Client.LocalServerPort;
				eeaErrorEvent.ErrMsg = ex.Message;
				eeaErrorEvent.ErrCode = string.Empty;

				ctxObj.ConnectState = ConnectState.Disconnected;
				ctxObj.State = ClientState.ConnectFailed;

				ctxObj.Client.OnConnectFailed(ctxObj.Client, eeaErrorEvent);
			}
		}

		private static void DisconnectCallback(IAsyncResult ar)
		{
			CntDisconnectedEvtArgs cdeaDisconnectedEvent = null;
			ContextObject ctxObj = null;
			ErrorEvtArgs eeaErrorEvent = null;
			IPEndPoint ipendpoint = null;
			Socket sck = null;
			string strAddress = string.Empty;
			int iPort = -1;
			try
			{
				ctxObj = (ContextObject)ar.AsyncState;
				sck = ctxObj.Client.ClientSocket;
            
        // The local endpoint is read before EndDisconnect and Close, because a closed socket no
        // longer provides it; these values feed the Disconnected event.
        ipendpoint = (IPEndPoint)sck.LocalEndPoint;
				strAddress = ipendpoint.Address.ToString();
				iPort = ipendpoint.Port;

				// On success, the waiting caller in AsyncDisconnect is released after
				// EndDisconnect returns; on failure it is released when the callback ends.
				sck.EndDisconnect(ar);
        
        // Signal the main thread to continue.
        disconnectDone.Set();
        
				// Closes the socket object itself. m_sckClient still refers to it, so IsConnected
				// becomes false through Socket.Connected rather than through a null reference.
				sck.Close();
				sck = null;

				ctxObj.Client.State = ClientState.Disconnected;
				ctxObj.Client.ConnectState = ConnectState.Disconnected;

				cdeaDisconnectedEvent = new CntDisconnectedEvtArgs();
				cdeaDisconnectedEvent.IPAddress = strAddress;
				cdeaDisconnectedEvent.Port = iPort;
				cdeaDisconnectedEvent.ClientID = ctxObj.Client.ClientID;

				ctxObj.Client.OnDisconnected( ctxObj.Client, cdeaDisconnectedEvent );
			} 
			catch( SocketException ex ) 
			{
        m_iLogger.Error("\r\nErrCodeNum = " + ex.ErrorCode.ToString() + "\r\nErrCodeDescription = " + ex.SocketErrorCode +
					"\r\nErrMsg = " + ex.Message + "\r\nStackTrace =\r\n" + ex.StackTrace);

				if( sck != null )
				{
					if( sck.Connected )
					{
						sck.Close();
					}
					sck = null;
				}
	
				eeaErrorEvent = new ErrorEvtArgs();
				eeaErrorEvent.Address = ctxObj.Client.LocalServerAddress;
				eeaErrorEvent.Port = ctxObj.Client.LocalServerPort;
				eeaErrorEvent.ErrMsg = ex.Message;
				eeaErrorEvent.ErrCode = ex.ErrorCode.ToString();

				ctxObj.Client.State = ClientState.DisconnectFailed;
				ctxObj.Client.ConnectState = ConnectState.Disconnected;

				ctxObj.Client.OnDisconnectFailed(ctxObj.Client, eeaErrorEvent);
			} 
			catch( Exception ex ) 
			{
        m_iLogger.Error("ErrMsg = " + ex.Message + " - StackTrace =\r\n" + ex.StackTrace);

				if( sck != null )
				{
					if( sck.Connected )
					{
						sck.Close();
					}
					sck = null;
				}
		
				eeaErrorEvent = new ErrorEvtArgs();
				eeaErrorEvent.Address = ctxObj.Client.LocalServerAddress;
				eeaErrorEvent.Port = ctxObj.Client.LocalServerPort;
				eeaErrorEvent.ErrMsg = ex.Message;
				eeaErrorEvent.ErrCode = string.Empty;

				ctxObj.Client.State = ClientState.DisconnectFailed;
				ctxObj.Client.ConnectState = ConnectState.Disconnected;

				ctxObj.Client.OnDisconnectFailed( ctxObj.Client, eeaErrorEvent );        
			}
			finally
			{
				// Signal the main thread to continue.
				disconnectDone.Set();
			}
		}

		/// <summary>
		/// Completion routine for every BeginReceive and state machine for one frame. READ_PREFIX
		/// gathers RecvPrefix, READ_LENGTH gathers the four length bytes and READ_DATA gathers the
		/// body; the state then returns to READ_READY and MessageReceived is raised. Each partial
		/// read re-arms BeginReceive at offset TotalByteReceived for the missing count. For
		/// example, a 100-byte body that arrives as 60 bytes continues with offset 60 and count 40.
		/// </summary>
		private static void ReceiveCallback(IAsyncResult ar)
		{
			ContextObject ctxObj = null;
			SocketError sckError;
			MsgRecvEvtArgs mrea = null;
			IPEndPoint ipendpoint = null;
			Socket sck = null;
			try
			{
        ctxObj = (ContextObject)ar.AsyncState;

				sck = ctxObj != null ? ctxObj.Client.ClientSocket : null;
                
				// A missing or disconnected socket ends the chain without another BeginReceive.
				// The stop flag makes the receive loop exit the next time it tests its condition.
				if( sck == null || !sck.Connected )
				{
					ctxObj.Client.m_bCloseThread = true;
					m_iLogger.ErrorFormat("Socket is null or disconnected for client {0} - {1}", ctxObj.Client.Name, ctxObj.Client.ClientID);
					return;
				}
        switch (ctxObj.ReadingState)
        {
          // READ_READY is the idle state between frames. A completion arriving in this state is
          // only logged, and no read is re-armed.
          case ReceiveState.RECEIVE_READ_READY:
          m_iLogger.WarnFormat("Client {0} is in state RECEIVE_READ_READY", ctxObj.Client.ClientID);
            break;
          case ReceiveState.RECEIVE_READ_PREFIX:
            // EndReceive with an out SocketError reports socket errors through sckError instead of
            // throwing. Zero bytes with Success means the peer closed its side, and it is treated
            // as a failure just like an error.
            ctxObj.ByteReceived = sck.EndReceive(ar, out sckError);

            if ((sckError != SocketError.Success) || (ctxObj.ByteReceived == 0))
            {
              m_iLogger.WarnFormat("RECEIVE_READ_PREFIX error for client {0} - {1} - {2}", ctxObj.Client.ClientID, ctxObj.Client.Name, sckError);
              ctxObj.Client.m_bCloseThread = true;
            }
            else
            {
              ctxObj.TotalByteReceived += ctxObj.ByteReceived;

              // Still short of a full prefix, so only the remaining bytes are requested, written
              // at the current position in the same buffer.
              if (ctxObj.TotalByteReceived < ctxObj.RecvPrefix.Length)
              {
                sck.BeginReceive(
                  ctxObj.RecvPrefix, 
                  ctxObj.TotalByteReceived, 
                  (ctxObj.RecvPrefix.Length - ctxObj.TotalByteReceived), 
                  SocketFlags.None, 
                  new AsyncCallback(ReceiveCallback), ctxObj);
              }
              else
              {
                // The frame must start with the ASCII byte 'M' (0x4D). Any other first byte stops
                // the client instead of searching further in the stream.
                if (ctxObj.RecvPrefix[0] != 'M')
                {
                  m_iLogger.Error("Prefix not correct - Read failed.");
                  ctxObj.Client.m_bCloseThread = true;
                }
                else
                {
                  ctxObj.ReadingState = ReceiveState.RECEIVE_READ_LENGTH;
                  // Counters are reset before the next phase because each phase counts from offset
                  // 0 of its own buffer.
                  ctxObj.TotalByteReceived = 0;
                  ctxObj.ByteReceived = 0;
                  sck.BeginReceive(
                    ctxObj.RecvLength, 
                    0, 
                    ctxObj.RecvLength.Length, 
                    SocketFlags.None, 
                    new AsyncCallback(ReceiveCallback), ctxObj);
                }
              }
            }               
            break;
          case ReceiveState.RECEIVE_READ_LENGTH:
            ctxObj.ByteReceived = sck.EndReceive(ar, out sckError);

            if ((sckError != SocketError.Success) || (ctxObj.ByteReceived == 0))
            {
              m_iLogger.WarnFormat("RECEIVE_READ_LENGTH error for client {0} - {1} - {2}", ctxObj.Client.ClientID, ctxObj.Client.Name, sckError);
              ctxObj.Client.m_bCloseThread = true;
            }
            else
            {
              ctxObj.TotalByteReceived += ctxObj.ByteReceived;

              if (ctxObj.TotalByteReceived < ctxObj.RecvLength.Length)
              {
                sck.BeginReceive(
                  ctxObj.RecvLength, 
                  ctxObj.TotalByteReceived, 
                  (ctxObj.RecvLength.Length - ctxObj.TotalByteReceived), 
                  SocketFlags.None, 
                  new AsyncCallback(ReceiveCallback), ctxObj);
              }
              else
              {
                ctxObj.ReadingState = ReceiveState.RECEIVE_READ_DATA;
                
                // The four length bytes are combined little-endian: bytes 10 01 00 00 (hex) give
                // 0x0110 = 272. A set top bit in the last byte makes the value negative, which the
                // check below rejects.
                Int32 iRecvMessageSize = 0;
                iRecvMessageSize |= (int) ctxObj.RecvLength[0];
                iRecvMessageSize |= (int) ctxObj.RecvLength[1] << 8;
                iRecvMessageSize |= (int) ctxObj.RecvLength[2] << 16;
                iRecvMessageSize |= (int) ctxObj.RecvLength[3] << 24;

                // Accepted sizes run from 1 to MAX_BUFFER_SIZE (262144) bytes. Bytes 00 00 04 00
                // give exactly 262144 and pass; 01 00 04 00 give 262145 and stop the client, as
                // does a length of zero.
                if (iRecvMessageSize <= 0 || iRecvMessageSize > MAX_BUFFER_SIZE)
                {
                  m_iLogger.WarnFormat("RECEIVE_READ_LENGTH - invalid iRecvMessageSize {0} for client  {1} - {2} - {3}", iRecvMessageSize, ctxObj.Client.ClientID, ctxObj.Client.Name, sckError);
                  ctxObj.Client.m_bCloseThread = true;                                    
                }
                else
                {
                  // A fresh array is allocated for each message, so the buffer handed out in
                  // MsgRecvEvtArgs is not reused by the next frame.
                  ctxObj.RecvData = new byte[iRecvMessageSize];
                  ctxObj.TotalByteReceived = 0;
                  ctxObj.ByteReceived = 0;
                  sck.BeginReceive(
                    ctxObj.RecvData, 
                    0, 
                    ctxObj.RecvData.Length,
                    SocketFlags.None, 
                    new AsyncCallback(ReceiveCallback), ctxObj);
                }
              }
            }
            break;
          case ReceiveState.RECEIVE_READ_DATA:
            ctxObj.ByteReceived = sck.EndReceive(ar, out sckError);

            if ((sckError != SocketError.Success) || (ctxObj.ByteReceived == 0))
            {
              m_iLogger.WarnFormat("RECEIVE_READ_DATA error for client {0} - {1} - {2}", ctxObj.Client.ClientID, ctxObj.Client.Name, sckError);
              ctxObj.Client.m_bCloseThread = true;
            }
            else
            {
              ctxObj.TotalByteReceived += ctxObj.ByteReceived;
  
              if (ctxObj.TotalByteReceived < ctxObj.RecvData.Length)
              {
                sck.BeginReceive(
                  ctxObj.RecvData, 
                  ctxObj.TotalByteReceived, 
                  (ctxObj.RecvData.Length - ctxObj.TotalByteReceived), 
                  SocketFlags.None, 
                  new AsyncCallback(ReceiveCallback), ctxObj);
              }
              else
              {
                if (ctxObj.RecvData.Length == 0)
                {
                  m_iLogger.WarnFormat("RECEIVE_READ_DATA - ctxObj.RecvData.Length == 0 for client  {0} - {1} - {2}", ctxObj.Client.ClientID, ctxObj.Client.Name, sckError);
                  ctxObj.Client.m_bCloseThread = true;
                }
                else
                {
                  // The remote endpoint identifies the sender in the event. RecvData holds only
                  // the body, without prefix or length bytes.
                  ipendpoint = (IPEndPoint)sck.RemoteEndPoint;
		
                  mrea = new MsgRecvEvtArgs();
                  mrea.MsgRecv = ctxObj.RecvData;
                  mrea.IPAddress = ipendpoint.Address.ToString();
                  mrea.Port = ipendpoint.Port;
                  // The state returns to READ_READY before the event is raised, so handlers see
                  // the frame as finished. The next read is started only by the receive thread
                  // after receiveFinish is set.
                  ctxObj.ReadingState = ReceiveState.RECEIVE_READ_READY;
                  ctxObj.State = ClientState.Received;
                  
                  ctxObj.Client.OnMessageReceived( ctxObj.Client, mrea );
                }
              }
            }               
            break;
          default:
            m_iLogger.Error("Read failed - Invalid state");
            ctxObj.ReadingState = ReceiveState.RECEIVE_READ_READY;
            ctxObj.State = ClientState.ReceiveFailed;
            ctxObj.Client.m_bCloseThread = true;
            break;
        }
      }
			catch( ObjectDisposedException )
			{
				// Raised when Close, Disconnect or DisconnectCallback closed the socket while this
				// read was pending; the handling only logs and stops the loops.
				m_iLogger.WarnFormat("Warning - Socket disposed for  {0} - {1}", ctxObj.Client.ClientID, ctxObj.Client.Name);
				ctxObj.Client.m_bCloseThread = true;
            
			} 
			catch( SocketException ex )
			{
        m_iLogger.Error("\r\nErrCodeNum = " + ex.ErrorCode + "\r\nErrCodeDescription = " + ex.SocketErrorCode +
      "\r\nErrMsg = " + ex.Message + "\r\nStackTrace =\r\n" + ex.StackTrace);
				ctxObj.Client.m_bCloseThread = true;
			} 
			catch( Exception ex )
			{
        m_iLogger.Error("ErrMsg = " + ex.Message + " - StackTrace =\r\n" + ex.StackTrace);
				ctxObj.Client.m_bCloseThread = true;
				ctxObj.SendingStatus = ClientState.ReceiveFailed;
			}
		}

		/// <summary>
		/// Completion routine for BeginSend, used only by AsyncSendMessage(ref byte[]); the queued
		/// path in SendMessage writes synchronously and never comes here. Success raises
		/// MessageSent with the payload saved in SendData, without the five header bytes. A zero
		/// count or a missing socket is reported as MessageSentFailed, while disposal and other
		/// exceptions are reported as Disconnected.
		/// </summary>
		private static void SendCallback(IAsyncResult ar)
		{
			CntDisconnectedEvtArgs cdea = null;
			ContextObject ctxObj = null;
			MsgSentEvtArgs mea = null;
			ErrorEvtArgs eea = null;
			IPEndPoint ipendpoint = null;
			Socket sck = null;
			try
			{
				ctxObj = (ContextObject)ar.AsyncState;

        sck = ctxObj != null ? ctxObj.Client.ClientSocket : null;
				if( sck == null )
				{
					eea = new ErrorEvtArgs();
					eea.Address = ctxObj.Client.LocalServerAddress;
					eea.Port = ctxObj.Client.LocalServerPort;
					eea.ErrCode = string.Empty;
					eea.ErrMsg = "Socket is not exist.";
					m_iLogger.Error("Socket is not exist - Send Failed");

					ctxObj.SendingStatus = ClientState.SendFailed;
					ctxObj.Client.OnMessageSentFailed( ctxObj.Client, eea );

					return;
				}

				// EndSend returns the number of bytes written; zero or less is read as a
				// disconnected peer.
				ctxObj.ByteSent = sck.EndSend( ar );
				if( ctxObj.ByteSent <= 0 )
				{
					eea = new ErrorEvtArgs();
					eea.Address = ctxObj.Client.LocalServerAddress;
					eea.Port = ctxObj.Client.LocalServerPort;
					eea.ErrMsg = "Client disconnected";
					eea.ErrCode = string.Empty;

					ctxObj.State = ClientState.SendFailed;
					ctxObj.SendingStatus = ClientState.SendFailed;
          m_iLogger.ErrorFormat("Send message failed. {0}", ctxObj.State);

					ctxObj.Client.OnMessageSentFailed( ctxObj.Client, eea );
				}
				else
				{
					// RemoteEndPoint supplies the address and port reported in MessageSent, which
					// are the server's. Failure events report the
					// LocalServerAddress/LocalServerPort fields instead.
					ipendpoint = (IPEndPoint)sck.RemoteEndPoint;

					mea = new MsgSentEvtArgs();
					mea.MsgSent = ctxObj.SendData;
					mea.IPAddress = ipendpoint.Address.ToString();
					mea.Port = ipendpoint.Port;

					ctxObj.State = ClientState.Sent;
					ctxObj.SendingStatus = ClientState.Sent;
			
					ctxObj.Client.OnMessageSent( ctxObj.Client, mea );
				}
			}
			catch( ObjectDisposedException )
			{
				// Disposal means the socket was closed during the send. It is reported as a
				// disconnect, not as MessageSentFailed.
				m_iLogger.WarnFormat("Warning - Socket disposed for  {0} - {1}", ctxObj.Client.ClientID, ctxObj.Client.Name);
				ctxObj.State = ClientState.SendFailed;
				ctxObj.SendingStatus = ClientState.SendFailed;

				ctxObj.Client.m_bCloseThread = true;

				cdea = new CntDisconnectedEvtArgs();
				cdea.IPAddress = ctxObj.Client.m_sLocalServerAddress;
				cdea.Port = ctxObj.Client.m_iLocalServerPort;
				cdea.ClientID = ctxObj.Client.ClientID;
				ctxObj.SendingStatus = ClientState.SendFailed;

				ctxObj.Client.OnDisconnected( ctxObj.Client, cdea );
			} 
			catch( SocketException ex )
			{
        m_iLogger.Error("\r\nErrCodeNum = " + ex.ErrorCode + "\r\nErrCodeDescription = " + ex.SocketErrorCode + 
          "\r\nErrMsg = " + ex.Message + "\r\nStackTrace =\r\n" + ex.StackTrace);
				ctxObj.Client.m_bCloseThread = true;

				cdea = new CntDisconnectedEvtArgs();
				cdea.IPAddress = ctxObj.Client.m_sLocalServerAddress;
				cdea.Port = ctxObj.Client.m_iLocalServerPort;
				cdea.ClientID = ctxObj.Client.ClientID;
				ctxObj.SendingStatus = ClientState.SendFailed;

				ctxObj.Client.OnDisconnected( ctxObj.Client, cdea );
			} 
			catch( Exception ex )
			{
        m_iLogger.Error("ErrMsg = " + ex.Message + " - StackTrace =\r\n" + ex.StackTrace);
				ctxObj.Client.m_bCloseThread = true;

				cdea = new CntDisconnectedEvtArgs();
				cdea.IPAddress = ctxObj.Client.m_sLocalServerAddress;
				cdea.Port = ctxObj.Client.m_iLocalServerPort;
				cdea.ClientID = ctxObj.Client.ClientID;
				ctxObj.SendingStatus = ClientState.SendFailed;

				ctxObj.Client.OnDisconnected( ctxObj.Client, cdea );
			}
		}

		/// <summary>
		/// Synchronous connect: resolves the host, blocks in Socket.Connect and reports the outcome
		/// only through p_eaEvent, raising no events. It does not go through ConnectCallback, so
		/// OnConnected is not called and no send or receive thread is started here. Errors close
		/// and drop the socket and return FAILURE with the message and, for socket errors, the
		/// error code.
		/// </summary>
		public void Connect(string p_sRemoteServerAddress, int p_iRemoteServerPort, out CustomEvtArgs p_eaEvent)
		{
			IPHostEntry iphe = null;
			IPEndPoint ipendpoint = null;
			IPAddress ipaddress = null;
      
      p_eaEvent = new CustomEvtArgs();
			try
			{
				// A second Connect is refused while the existing socket is still connected.
				if( m_sckClient != null && m_sckClient.Connected )
				{
					m_iLogger.Error("ErrMsg = Connection already open.");
					p_eaEvent.ReturnCode = ReturnCode.FAILURE;
					p_eaEvent.Type = EventType.Error;
					p_eaEvent.ErrCode = string.Empty;
					p_eaEvent.ErrMsg = "Connection already open.";
					return;
				}
				// Dns.GetHostEntry accepts both a host name and an address literal. If the first
				// returned address prints exactly like the input, the input is parsed directly;
				// otherwise the first IPv4 entry is preferred, falling back to the first entry.
				// For example, a list with one IPv6 and one IPv4 address yields the IPv4 one. An
				// empty AddressList throws IndexOutOfRangeException, which the generic catch
				// handles.
				iphe = Dns.GetHostEntry( p_sRemoteServerAddress );

				if( iphe.AddressList[0].ToString().Equals( p_sRemoteServerAddress ) )
				{
					ipaddress = IPAddress.Parse( p_sRemoteServerAddress );
				}
				else
				{
					ipaddress = Array.Find( iphe.AddressList, delegate( IPAddress a ) { return a.AddressFamily == AddressFamily.InterNetwork; } ) ?? iphe.AddressList[0];
				}

				ipendpoint = new IPEndPoint( ipaddress, p_iRemoteServerPort );       

				// The socket is created for the family of the chosen address, IPv4 being preferred.
				m_sckClient = new Socket(ipaddress.AddressFamily, SocketType.Stream, ProtocolType.Tcp);
        // Remote address and port are stored before the attempt, so they keep the last requested
        // values even if the attempt fails.
        m_sRemoteServerAddress = p_sRemoteServerAddress;
        m_iRemoteServerPort = p_iRemoteServerPort;
        
				m_ctxObj.State = ClientState.Connecting;
				// Socket.Connect blocks until the server accepts or the attempt fails; State reads
				// Connecting for that whole time.
				m_sckClient.Connect( ipendpoint );
				m_ctxObj.State = ClientState.Connected;
            

				// The name and the LocalServerAddress/LocalServerPort fields are filled from
				// ipendpoint, the endpoint just connected to, so they hold the server's address
				// and port.
				m_sNameClient = ipendpoint.Address.ToString()+"-"+ipendpoint.Port.ToString();
        m_sLocalServerAddress = ipendpoint.Address.ToString();
        m_iLocalServerPort = ipendpoint.Port;
				

				p_eaEvent.ReturnCode = ReturnCode.SUCCESS;
				p_eaEvent.Type = EventType.Connected;
				p_eaEvent.IPAddress = m_sLocalServerAddress;
				p_eaEvent.Port = m_iLocalServerPort;
			} 
			catch( SocketException ex )
			{
				m_iLogger.Error("\r\nErrCodeNum = " + ex.ErrorCode.ToString() + "\r\nErrCodeDescription = " + ex.SocketErrorCode + 
					"\r\nErrMsg = " + ex.Message + "\r\nStackTrace =\r\n" + ex.StackTrace);

				if( m_sckClient != null )
				{
					if( m_sckClient.Connected )
					{
						m_sckClient.Close();
					}
					m_sckClient = null;
				}
				if( p_eaEvent == null )
				{
					p_eaEvent = new CustomEvtArgs();
				}
				p_eaEvent.ReturnCode = ReturnCode.FAILURE;
				p_eaEvent.Type = EventType.Error;
				p_eaEvent.ErrCode = ex.ErrorCode.ToString();
				p_eaEvent.ErrMsg = ex.Message;
			} 
			catch( Exception ex )
			{
        m_iLogger.Error("ErrMsg = " + ex.Message + " - StackTrace =\r\n" + ex.StackTrace);
				if( m_sckClient != null )
				{
					if( m_sckClient.Connected )
					{
						m_sckClient.Close();
					}
					m_sckClient = null;
				}
				if( p_eaEvent == null )
				{
					p_eaEvent = new CustomEvtArgs();
				}
				p_eaEvent.ReturnCode = ReturnCode.FAILURE;
				p_eaEvent.Type = EventType.Error;
				p_eaEvent.ErrMsg = ex.Message;
				p_eaEvent.ErrCode = string.Empty;
			}
		}

		/// <summary>
		/// Synchronous disconnect: closes the socket without Shutdown and reports only through
		/// p_eaEvent. No Disconnected event is raised, and the stop flag and receiveFinish are left
		/// as they are.
		/// </summary>
		public void Disconnect( out CustomEvtArgs p_eaEvent )
		{
			p_eaEvent = new CustomEvtArgs();
			try
			{
				m_ctxObj.State = ClientState.Disconnecting;
				if( m_sckClient == null )
				{
					m_ctxObj.State = ClientState.Disconnected;
					m_iLogger.Error("ErrMsg = Socket not exist.");
					p_eaEvent.ReturnCode = ReturnCode.FAILURE;
					p_eaEvent.Type = EventType.Error;
					p_eaEvent.ErrMsg = "Socket not exist.";
					p_eaEvent.ErrCode = string.Empty;
				} 
				else if( m_sckClient.Connected )
				{
					m_ctxObj.State = ClientState.Disconnecting;
					// The local endpoint is read before Close, since a closed socket no longer
					// provides it.
					IPEndPoint ipendpoint = (IPEndPoint)m_sckClient.LocalEndPoint;
					string sAddress = ipendpoint.Address.ToString();
					int iPort = ipendpoint.Port;

					m_sckClient.Close();

					m_ctxObj.State = ClientState.Disconnected;
					p_eaEvent.ReturnCode = ReturnCode.SUCCESS;
					p_eaEvent.Type = EventType.Disconnected;
					p_eaEvent.IPAddress = sAddress;
					p_eaEvent.Port = iPort;
				} 
				else
				{
					m_ctxObj.State = ClientState.Disconnected;
					p_eaEvent.ReturnCode = ReturnCode.FAILURE;
					p_eaEvent.Type = EventType.Error;
					p_eaEvent.ErrCode = string.Empty;
					p_eaEvent.ErrMsg = "Socket not connected";
				}
			} 
			catch( SocketException ex ) 
			{
        m_iLogger.Error("\r\nErrCodeNum = " + ex.ErrorCode.ToString() + "\r\nErrCodeDescription = " + ex.SocketErrorCode +
					"\r\nErrMsg = " + ex.Message + "\r\nStackTrace =\r\n" + ex.StackTrace);

				// After an exception the reference is dropped rather than closed, so IsConnected
				// reads false from then on.
				m_sckClient = null;
				m_ctxObj.State = ClientState.Disconnected;

				if( p_eaEvent == null )
				{
					p_eaEvent = new CustomEvtArgs();
				}
				p_eaEvent.ReturnCode = ReturnCode.FAILURE;
				p_eaEvent.Type = EventType.Error;
				p_eaEvent.ErrMsg = ex.Message;
				p_eaEvent.ErrCode = ex.ErrorCode.ToString();
			} 
			catch( Exception ex )
			{
        m_iLogger.Error("ErrMsg = " + ex.Message + " - StackTrace =\r\n" + ex.StackTrace);

				m_sckClient = null;
				m_ctxObj.State = ClientState.Disconnected;

				if( p_eaEvent == null )
				{
					p_eaEvent = new CustomEvtArgs();
				}
				p_eaEvent.ReturnCode = ReturnCode.FAILURE;
				p_eaEvent.Type = EventType.Error;
				p_eaEvent.ErrMsg = ex.Message;
				p_eaEvent.ErrCode = string.Empty;
			}
		}

		/// <summary>
        /// Chiude il socket.
        /// </summary>
		public void Close()
		{
			ErrorEvtArgs eaErrorEvent = null;
			// Whatever happens in this block, the finally clause sets the stop flag and releases
			// receiveFinish, and this is how both worker loops are brought to an end.
			try
			{
        if (m_sckClient != null)
        {
          /* Se non viene fatto uno shutdown non sempre il socket viene effettuato il close */
          if (m_sckClient.Connected)
          {
            // Both state values are set to Disconnecting here, and this method does not move them
            // on to Disconnected.
            m_ctxObj.ConnectState = ConnectState.Disconnecting;
            m_ctxObj.State = ClientState.Disconnecting;
            m_sckClient.Shutdown(SocketShutdown.Both);
            m_sckClient.Close();
            m_iLogger.WarnFormat("Socket shutdown and closed for TCPClient {0} - {1}", m_gClientID, m_sNameClient);
          }
          else
          {
            m_sckClient.Close();
            m_iLogger.WarnFormat("Socket closed for TCPClient {0} - {1}", m_gClientID, m_sNameClient);
          }
        }
				else
				{
					// A missing socket counts as a failed disconnect: DisconnectFailed is raised,
					// and OnDisconnectFailed also sets the stop flag.
					m_iLogger.Error("Client is null.");
					
					eaErrorEvent = new ErrorEvtArgs();
					eaErrorEvent.Address = m_sLocalServerAddress;
					eaErrorEvent.Port = m_iLocalServerPort;
					eaErrorEvent.ErrCode = string.Empty;
					eaErrorEvent.ErrMsg = "Client not found.";
					
					OnDisconnectFailed(this, eaErrorEvent);
				}
			}
			catch (SocketException ex) 
			{
				m_iLogger.Error("\r\nErrCodeNum = " + ex.ErrorCode.ToString() + "\r\nErrCodeDescription = " + ex.SocketErrorCode +
					"\r\nErrMsg = " + ex.Message + "\r\nStackTrace =\r\n" + ex.StackTrace);
        
        m_ctxObj.ConnectState = ConnectState.Disconnecting;
        m_ctxObj.State = ClientState.Disconnecting;

				eaErrorEvent = new ErrorEvtArgs();
				eaErrorEvent.Address = m_sLocalServerAddress;
				eaErrorEvent.Port = m_iLocalServerPort;
				eaErrorEvent.ErrCode = ex.ErrorCode.ToString();
				eaErrorEvent.ErrMsg = ex.Message;
				
				OnDisconnectFailed(this, eaErrorEvent);
			} 
			catch( Exception ex ) 
			{
        m_iLogger.Error("ErrMsg = " + ex.Message + " - StackTrace =\r\n" + ex.StackTrace);
				
				m_ctxObj.ConnectState = ConnectState.Disconnected;
				m_ctxObj.State = ClientState.DisconnectFailed;
		
				eaErrorEvent = new ErrorEvtArgs();
				eaErrorEvent.Address = m_sLocalServerAddress;
				eaErrorEvent.Port = m_iLocalServerPort;
				eaErrorEvent.ErrCode = string.Empty;
				eaErrorEvent.ErrMsg = ex.Message;

				OnDisconnectFailed(this, eaErrorEvent);
			}
      finally
      {
        // Runs on every path, including a null socket, so a receive thread blocked in WaitOne is
        // released and both loops see the stop flag.
        m_bCloseThread = true;
        receiveFinish.Set();
      }
		}

		/// <summary>
		/// Uninizializza l'oggetto
		/// </summary>
		public void Dispose()
		{
			try
			{
        // Close runs first so the socket and the receive thread are released; only the send thread
        // is then aborted. If Dispose runs on the send thread itself, Abort raises
        // ThreadAbortException right away, and the catch resets it. A client that never started
        // threads has a null m_thSendThread; the resulting exception is logged as a warning and
        // not rethrown.
        Close();

				m_thSendThread.Abort();
			} 
			catch( ThreadAbortException )
			{
				m_bCloseThread = true;
				Thread.ResetAbort();
			} 
			catch( Exception ex )
			{
        m_iLogger.Warn(ex);           
			}
		}

		/// <summary>
		/// Resolves the address the same way as Connect, opens a new socket and blocks until
		/// ConnectCallback signals connectDone, then returns the IAsyncResult of BeginConnect. The
		/// outcome arrives later through Connected or ConnectFailed. A failure before BeginConnect
		/// closes and drops the socket, raises ConnectFailed here and returns null.
		/// </summary>
		public IAsyncResult AsyncConnect( string p_sIPAddress, int p_iPortNumber )
		{
			ErrorEvtArgs eeaErrorEvent = null;
			IPHostEntry iphe = null;
			IPEndPoint ipendpoint = null;
			IPAddress ipaddress = null;
			IAsyncResult iaRes = null;

			try
			{
				iphe = Dns.GetHostEntry( p_sIPAddress );
				if( iphe.AddressList[0].ToString().Equals(p_sIPAddress) )
				{
					ipaddress = IPAddress.Parse( p_sIPAddress );
				}
				else
				{
					ipaddress = Array.Find( iphe.AddressList, delegate( IPAddress a ) { return a.AddressFamily == AddressFamily.InterNetwork; } ) ?? iphe.AddressList[0];
				}

				ipendpoint = new IPEndPoint( ipaddress , p_iPortNumber );

				m_sckClient = new Socket( ipaddress.AddressFamily, SocketType.Stream, ProtocolType.Tcp );

				
				// This property has to be set before the socket connects, so it is set ahead of
				// BeginConnect.
				m_sckClient.UseOnlyOverlappedIO = true;
				

				m_ctxObj.State = ClientState.Connecting;
				m_ctxObj.ConnectState = ConnectState.Connecting;

				// connectDone is static and therefore shared by every TCPClient instance: it is reset
				// here so that a second connect waits for its own ConnectCallback.
				connectDone.Reset();
				iaRes = m_sckClient.BeginConnect( ipendpoint, 
					new AsyncCallback( ConnectCallback ), m_ctxObj );
        // The call blocks until ConnectCallback runs.
        connectDone.WaitOne();
        return iaRes;
      }
			catch( SocketException ex ) 
			{
        m_iLogger.Error("\r\nErrCodeNum = " + ex.ErrorCode.ToString() + "\r\nErrCodeDescription = " + ex.SocketErrorCode +
					"\r\nErrMsg = " + ex.Message + "\r\nStackTrace =\r\n" + ex.StackTrace);

				if( m_sckClient != null )
				{
					if( m_sckClient.Connected )
					{
						m_sckClient.Close();
					}
					m_sckClient = null;
				}

				eeaErrorEvent = new ErrorEvtArgs();
				eeaErrorEvent.Address = m_sLocalServerAddress;
				eeaErrorEvent.Port = m_iLocalServerPort;
				eeaErrorEvent.ErrCode = ex.ErrorCode.ToString();
				eeaErrorEvent.ErrMsg = ex.Message;

				m_ctxObj.ConnectState = ConnectState.Disconnected;
				m_ctxObj.State = ClientState.ConnectFailed;

				OnConnectFailed( m_ctxObj.Client, eeaErrorEvent );

				return null;
			} 
			catch( Exception ex ) 
			{
        m_iLogger.Error("ErrMsg = " + ex.Message + " - StackTrace =\r\n" + ex.StackTrace);
		
				if( m_sckClient != null )
				{
					if( m_sckClient.Connected )
					{
						m_sckClient.Close();
					}
					m_sckClient = null;
				}

				eeaErrorEvent = new ErrorEvtArgs();
				eeaErrorEvent.Address = m_sLocalServerAddress;
				eeaErrorEvent.Port = m_iLocalServerPort;
				eeaErrorEvent.ErrCode = string.Empty;
				eeaErrorEvent.ErrMsg = ex.Message;

				m_ctxObj.State = ClientState.ConnectFailed;
				m_ctxObj.ConnectState = ConnectState.Disconnected;

				OnConnectFailed( m_ctxObj.Client, eeaErrorEvent );

				return null;
			}
		}

		/// <summary>
		/// Starts a graceful disconnect with BeginDisconnect and blocks on disconnectDone until
		/// DisconnectCallback signals it. A missing or unconnected socket is reported as
		/// DisconnectFailed and returns null without waiting. An exception drops the reference,
		/// raises DisconnectFailed and returns null.
		/// </summary>
		public IAsyncResult AsyncDisconnect()
		{
			ErrorEvtArgs eeaErrorEvent = null;
			IAsyncResult iaRes = null;

			try
			{
				m_ctxObj.State = ClientState.Disconnecting;
      	m_ctxObj.ConnectState = ConnectState.Disconnecting;

				if( m_sckClient == null )
				{
					m_iLogger.Error("ErrMsg = Socket not exist.");

					eeaErrorEvent = new ErrorEvtArgs();
					eeaErrorEvent.Address = m_sLocalServerAddress;
					eeaErrorEvent.Port = m_iLocalServerPort;
					eeaErrorEvent.ErrMsg = "Socket not exist.";
					eeaErrorEvent.ErrCode = string.Empty;

          m_ctxObj.State = ClientState.DisconnectFailed;
      		m_ctxObj.ConnectState = ConnectState.Disconnected;

          OnDisconnectFailed( m_ctxObj.Client, eeaErrorEvent );
					
					return null;
				}
			
				if( m_sckClient.Connected )
				{
          m_ctxObj.State = ClientState.Disconnecting;
      		m_ctxObj.ConnectState = ConnectState.Disconnecting;
				  // reuseSocket is false, so this socket cannot be connected again afterwards;
				  // DisconnectCallback also closes it.
				  iaRes = m_sckClient.BeginDisconnect( false,new AsyncCallback(DisconnectCallback), m_ctxObj );
          disconnectDone.WaitOne();
           return iaRes;
				} 
				else
				{
          m_iLogger.Error("ErrMsg = Socket not connected.");

          eeaErrorEvent = new ErrorEvtArgs();
          eeaErrorEvent.Address = m_sLocalServerAddress;
          eeaErrorEvent.Port = m_iLocalServerPort;
			    eeaErrorEvent.ErrCode = string.Empty;
          eeaErrorEvent.ErrMsg = "Socket not connected";
          
          m_ctxObj.State = ClientState.DisconnectFailed;
      		m_ctxObj.ConnectState = ConnectState.Disconnected;

          OnDisconnectFailed( m_ctxObj.Client, eeaErrorEvent );          

          return null;
				}
			} 
			catch( SocketException ex ) 
			{
				m_iLogger.Error("\r\nErrCodeNum = " + ex.ErrorCode.ToString() + "\r\nErrCodeDescription = " + ex.SocketErrorCode +
					"\r\nErrMsg = " + ex.Message + "\r\nStackTrace =\r\n" + ex.StackTrace);

				m_sckClient = null;

				eeaErrorEvent = new ErrorEvtArgs();
				eeaErrorEvent.Address = m_sLocalServerAddress;
				eeaErrorEvent.Port = m_iLocalServerPort;
				eeaErrorEvent.ErrCode = ex.ErrorCode.ToString();
				eeaErrorEvent.ErrMsg = ex.Message;

				m_ctxObj.State = ClientState.DisconnectFailed;
				m_ctxObj.ConnectState = ConnectState.Disconnected;

				OnDisconnectFailed( m_ctxObj.Client, eeaErrorEvent );

				return null;
			}
			catch( Exception ex ) 
			{
        m_iLogger.Error("ErrMsg = " + ex.Message + " - StackTrace =\r\n" + ex.StackTrace);

				m_sckClient = null;
												
				eeaErrorEvent = new ErrorEvtArgs();
				eeaErrorEvent.Address = m_sLocalServerAddress;
				eeaErrorEvent.Port = m_iLocalServerPort;
				eeaErrorEvent.ErrMsg = ex.Message;
				eeaErrorEvent.ErrCode = string.Empty;

				m_ctxObj.State = ClientState.DisconnectFailed;
				m_ctxObj.ConnectState = ConnectState.Disconnected;

				OnDisconnectFailed( m_ctxObj.Client, eeaErrorEvent );

				return null;
			}
		}

		/// <summary>
		/// Queues the result of message.Clone() for the send thread and returns at once; nothing
		/// checks the connection here. Because of the as cast, a Clone result that is not an
		/// IMessage is queued as null, and the send loop skips null entries.
		/// </summary>
		public void AsyncSendMessage( IMessage message )
		{
			if( message == null )
			{
				throw new ArgumentNullException();
			}
			
			Monitor.Enter(m_alSendList);
			m_alSendList.Enqueue(message.Clone() as IMessage);
			Monitor.Exit(m_alSendList);
		}

		/// <summary>
		/// Sends a raw buffer as one frame through BeginSend, bypassing the queue and the send
		/// thread; SendCallback handles completion. The frame is the prefix byte and the four
		/// SendLength bytes produced after SetLength, followed by the payload. For example, a
		/// 3-byte buffer gives an 8-byte frame with the payload at indexes 5 to 7. A null buffer or
		/// socket raises MessageSentFailed, exceptions raise Disconnected, and all of these return
		/// null.
		/// </summary>
		public IAsyncResult AsyncSendMessage( ref byte[] p_bBuffer )
		{
			CntDisconnectedEvtArgs cdea = null;
			ErrorEvtArgs eeaErrorEvent = null;
			byte[] bDatiSend = null;
			
			try
			{
        m_ctxObj.State = ClientState.Sending;
        m_ctxObj.SendingStatus = ClientState.Sending;
        if( p_bBuffer == null )
				{
					m_iLogger.Error("ErrMsg = Buffer not exist.");
						
					eeaErrorEvent = new ErrorEvtArgs();
					eeaErrorEvent.Address = m_sLocalServerAddress;
					eeaErrorEvent.Port = m_iLocalServerPort;
					eeaErrorEvent.ErrCode = string.Empty;
					eeaErrorEvent.ErrMsg = "Buffer not exist.";

					m_ctxObj.State = ClientState.SendFailed;
					m_ctxObj.SendingStatus = ClientState.SendFailed;

					OnMessageSentFailed( m_ctxObj.Client, eeaErrorEvent );
					return null;
				}

				if( m_sckClient == null )
				{
					m_iLogger.Error("ErrMsg = Socket not exist.");
						
					eeaErrorEvent = new ErrorEvtArgs();
					eeaErrorEvent.Address = m_sLocalServerAddress;
					eeaErrorEvent.Port = m_iLocalServerPort;
					eeaErrorEvent.ErrCode = string.Empty;
					eeaErrorEvent.ErrMsg = "Socket not exist.";

					m_ctxObj.State = ClientState.SendFailed;
					m_ctxObj.SendingStatus = ClientState.SendFailed;

					OnMessageSentFailed( m_ctxObj.Client, eeaErrorEvent );
					return null;
				}

				m_ctxObj.SetLength(p_bBuffer.Length);
				
				bDatiSend = new byte[5 + p_bBuffer.Length];
				// SendData keeps the payload without header for the MessageSent event raised in
				// SendCallback. It is a single field of the shared context.
				m_ctxObj.SendData = p_bBuffer;

				bDatiSend[0] = m_ctxObj.SendPrefix[0];
				bDatiSend[1] = m_ctxObj.SendLength[0];
				bDatiSend[2] = m_ctxObj.SendLength[1];
				bDatiSend[3] = m_ctxObj.SendLength[2];
				bDatiSend[4] = m_ctxObj.SendLength[3];
								
				for( int i = 0; i < p_bBuffer.Length; i++ )
				{
					bDatiSend[i + 5] = p_bBuffer[i];
				}

				return m_sckClient.BeginSend( 
					bDatiSend, 
					0,
					bDatiSend.Length,   
					SocketFlags.None,
					new AsyncCallback( SendCallback ), 
					m_ctxObj );
			} 
			catch( ObjectDisposedException )
			{
        m_iLogger.WarnFormat("Warning - Socket disposed for {0}", m_gClientID);
				m_ctxObj.SendingStatus = ClientState.SendFailed;

				cdea = new CntDisconnectedEvtArgs();
				cdea.IPAddress = m_sLocalServerAddress;
				cdea.Port = m_iLocalServerPort;
				cdea.ClientID = m_gClientID;

				OnDisconnected( m_ctxObj.Client, cdea );

				return null;
			} 
			catch( SocketException ex ) 
			{
        m_iLogger.Error("\r\nErrCodeNum = " + ex.ErrorCode + "\r\nSocketErrCode = " + ex.SocketErrorCode + "\r\nErrMsg = " + ex.Message + "\r\nStackTrace =\r\n" + ex.StackTrace);

				m_ctxObj.SendingStatus = ClientState.SendFailed;

				cdea = new CntDisconnectedEvtArgs();
				cdea.IPAddress = m_sLocalServerAddress;
				cdea.Port = m_iLocalServerPort;
				cdea.ClientID = m_gClientID;

				OnDisconnected( m_ctxObj.Client, cdea );

				return null;
			} 
			catch( Exception ex ) 
			{
        m_iLogger.Error("ErrMsg = " + ex.Message + " - StackTrace =\r\n" + ex.StackTrace);

				cdea = new CntDisconnectedEvtArgs();
				cdea.IPAddress = m_sLocalServerAddress;
				cdea.Port = m_iLocalServerPort;
				cdea.ClientID = m_gClientID;
				m_ctxObj.SendingStatus = ClientState.SendFailed;

				OnDisconnected( m_ctxObj.Client, cdea );
				return null;
			}
		}

		/// <summary>
		/// Writes one queued message synchronously on the send thread. It computes the checksum,
		/// serializes, frames the bytes like AsyncSendMessage(ref byte[]) and calls the blocking
		/// Socket.Send. It raises no MessageSent or MessageSentFailed events. Most failures set
		/// SendingStatus to SendFailed and set m_bCloseThread, which ends the send loop and,
		/// through OnDisconnected, the receive loop.
		/// </summary>
		private void SendMessage( IMessage message )
		{
			byte[] bSerial = null;
      byte[] bDatiSend = null;
      
			try
			{
        m_ctxObj.State = ClientState.Sending;
        m_ctxObj.SendingStatus = ClientState.Sending;
        if (message == null)
        {
          m_iLogger.ErrorFormat("ErrMsg = Tried to send null message to client {0}.", m_gClientID);
          m_ctxObj.State = ClientState.SendFailed;
          m_ctxObj.SendingStatus = ClientState.SendFailed;
          return;
        }

        if (m_sckClient == null || !m_sckClient.Connected)
        {
          m_iLogger.ErrorFormat("Socket is null or disconnected for client {0} - {1}", m_gClientID, m_sNameClient);
          m_ctxObj.State = ClientState.SendFailed;
          m_ctxObj.SendingStatus = ClientState.SendFailed;
          m_bCloseThread = true;
          return;
        }

        message.CalculateCheckSum();
				bSerial = message.Serialize();

				m_ctxObj.SetLength(bSerial.Length);
				bDatiSend = new byte[5 + bSerial.Length];
                m_ctxObj.SendData = bSerial;
                bDatiSend[0] = m_ctxObj.SendPrefix[0];
				bDatiSend[1] = m_ctxObj.SendLength[0];
				bDatiSend[2] = m_ctxObj.SendLength[1];
				bDatiSend[3] = m_ctxObj.SendLength[2];
				bDatiSend[4] = m_ctxObj.SendLength[3];
                			
				for( int i = 0; i < bSerial.Length; i++ )
				{
					bDatiSend[i + 5] = bSerial[i];
				}

        SocketError se = SocketError.Success;
        try
        {
          // Poll with 1000 microseconds (1 ms) and SelectError returns true when the socket has a
          // pending error. The message is then dropped with a warning and the stop flag is left
          // unchanged. A SocketException from Poll is only logged, and the send goes ahead.
          if (m_sckClient.Poll(1000, SelectMode.SelectError))
          {
            m_iLogger.Warn("POLL METHOD FAILED");
            return;
          }
        }
        catch (SocketException ex)
        {
          m_iLogger.Warn("POLL METHOD FAILED - Error : "+ex.Message);
        }
        // This overload of Send reports errors through se instead of throwing. ByteSent records
        // the count it returns.
        m_ctxObj.ByteSent = m_sckClient.Send(bDatiSend, 0, bDatiSend.Length, SocketFlags.None, out se);
				bSerial = null;

        message = null;

        // A failed send sets the stop flag, so BodySendThread stops after this message and raises
        // Disconnected.
        if (se != SocketError.Success)
        {
          m_iLogger.WarnFormat("Socket error {0} for client {1}", se, m_gClientID);
					m_bCloseThread = true;
					m_ctxObj.SendingStatus = ClientState.SendFailed;
        }
      }
			catch (ThreadAbortException )
			{
        m_iLogger.WarnFormat("Aborting send thread for client {0}", m_gClientID);
				m_bCloseThread = true;
				Thread.ResetAbort();
			}
			catch (ObjectDisposedException )
			{
        m_iLogger.WarnFormat("Warning - Socket disposed for {0}", m_gClientID);
				m_bCloseThread = true;
        m_ctxObj.SendingStatus = ClientState.SendFailed;
      }
      catch (SocketException ex)
      {
        m_iLogger.Error("\r\nErrCodeNum = " + ex.ErrorCode + "\r\nSocketErrCode = " + ex.SocketErrorCode + "\r\nErrMsg = " + ex.Message + "\r\nStackTrace =\r\n" + ex.StackTrace);
        
        m_ctxObj.SendingStatus = ClientState.SendFailed;
				m_bCloseThread = true;
			} 
			catch( Exception ex )
			{
        m_iLogger.Error("ErrMsg = " + ex.Message + " - StackTrace =\r\n" + ex.StackTrace);

				m_bCloseThread = true;
				m_ctxObj.SendingStatus = ClientState.SendFailed;
			}
		}
		
		/// <summary>
		/// Starts the first read of one frame: the context is put in READ_PREFIX and
		/// RecvPrefix.Length bytes are requested, with ReceiveCallback continuing from there. The
		/// receive thread calls this once per loop iteration and then waits on receiveFinish.
		/// </summary>
		public IAsyncResult AsyncReceiveMessage()
		{
			IAsyncResult iaRes = null;
			SocketError sckError;
			try
			{
                m_ctxObj.State = ClientState.Receiving;

                if (m_sckClient == null || !m_sckClient.Connected )
				{
					m_iLogger.Error("Socket is null or disconnected.");
					m_bCloseThread = true;
					m_ctxObj.State = ClientState.ReceiveFailed;
					return null;
				}

			    m_ctxObj.State = ClientState.Receiving;
				// Azzero i contatori prima di effettuare la ricezione di un messaggio. 
				m_ctxObj.ReadingState = ReceiveState.RECEIVE_READ_PREFIX;
				m_ctxObj.ByteReceived = 0;
				m_ctxObj.TotalByteReceived = 0;

        try
        {
          // Same 1 ms error poll as in SendMessage. On a pending error no read is started and null
          // is returned without setting the stop flag; a SocketException from Poll is only logged.
          if (m_sckClient.Poll(1000, SelectMode.SelectError))
          {
            m_iLogger.Warn("POLL METHOD FAILED - RECEIVE");
            return null;
          }
        }
        catch (SocketException ex)
        {
          m_iLogger.Warn("POLL METHOD FAILED - RECEIVE - Error : " + ex.Message);
        }

				// The overload with an out SocketError reports a failure to start through
				// sckError. The callback receives m_ctxObj as its AsyncState.
				iaRes = m_sckClient.BeginReceive( 
					m_ctxObj.RecvPrefix, 
					0,
					m_ctxObj.RecvPrefix.Length, 
					SocketFlags.None, out sckError, 
					new AsyncCallback( ReceiveCallback ), m_ctxObj );
				return iaRes;
			}
			catch( ObjectDisposedException )
			{
				m_iLogger.WarnFormat("Warning - Socket disposed for {0}", m_gClientID);
				m_bCloseThread = true;
				m_ctxObj.State = ClientState.ReceiveFailed;
				return null;
			} 
			catch( SocketException ex )
			{
				m_iLogger.Error("\r\nErrCodeNum = " + ex.ErrorCode + "\r\nErrCodeDescription = " + ex.SocketErrorCode +
					"\r\nErrMsg = " + ex.Message + "\r\nStackTrace =\r\n" + ex.StackTrace);

				m_bCloseThread = true;
				m_ctxObj.State = ClientState.ReceiveFailed;
				
                return null;
			} 
			catch( Exception ex )
			{
        m_iLogger.Error("ErrMsg = " + ex.Message + " - StackTrace =\r\n" + ex.StackTrace);

				m_bCloseThread = true;
				m_ctxObj.State = ClientState.ReceiveFailed;
				
                return null;
			}
		}
    
    
    /// <summary>
    /// Checks the connection with a non-blocking send: returns true when Send does not throw and
    /// false when it does. The socket's previous Blocking value is saved first.
    /// </summary>
    public bool pingClient
    {
      get
      {
          bool oldBlocking = m_sckClient.Blocking;
          bool myReturn=false;

          try
          {
                m_sckClient.Blocking = false; //sets to non-blocking before send/receive
                m_iLogger.Warn("-------------------> CHECK CONNESSIONE START");
                byte[] sentBytes = new byte[1];  //one byte sent, TCP is a stream protocol
                // Send(buffer, 0, flags) is the size overload, so the size passed is 0 and a
                // zero-length send is attempted. On a closed or reset connection it can throw, and
                // the catch below turns that into false.
                int sent = m_sckClient.Send(sentBytes, 0, SocketFlags.None);
              
                m_iLogger.Warn("-------------------> CHECK CONNESSIONE STOP : " + sent + " " + m_sckClient.Available);
          }
          catch (Exception ex)
          {
            m_iLogger.Warn("-------------------> ERRORE CHECK CONNESSIONE - "+ex.Message);
              myReturn= false;
              return myReturn;
          }
          m_sckClient.Blocking = oldBlocking; //restore old value
          return true;
      }
    }
  
	}
}
