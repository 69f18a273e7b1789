/*
 * Holds the per-connection state for one TCPClient: read, send, connect and client status values,
 * plus the buffers and byte counters for a framed message made of a one-byte prefix, a four-byte
 * length and the data. The constructor allocates the receive prefix and length buffers and fixes
 * the send prefix. The caller supplies RecvData and SendData and must call SetLength before
 * SendLength holds anything.
 */
using System;
using System.Net.Sockets;
using log4net;
 
namespace Ixlarix.CommunicationLayer.Networking
{
	public class ContextObject 
	{
		private ReceiveState m_rsReadState = ReceiveState.RECEIVE_UNDEFINED;
		private ClientState m_csClientState = ClientState.Undefined;
		private SendState m_ssSendState = SendState.SEND_UNDEFINED;
		private ConnectState m_csState = ConnectState.Undefined;
		private ClientState m_csSendingStatus = ClientState.Undefined;

		/// <summary>
		/// RecvPrefix (1 byte) and RecvLength (4 bytes) are allocated once in the constructor.
		/// SendLength stays null until SetLength runs, and each call replaces it with a new array.
		/// </summary>
		private byte[] m_bSendPrefix;
		private byte[] m_bRecvPrefix;
		private byte[] m_bSendLength;
		private byte[] m_bRecvLength;
		private byte[] m_bSendData;
		private byte[] m_bRecvData;
		private TCPClient m_tcpcClient;
		/// <summary>
		/// These start at -1 from their initializers, but the constructor resets all four to 0, so
		/// a constructed object always starts its counts at zero.
		/// </summary>
		private int m_iByteReceived = -1;
		private int m_iTotalByteReceived = -1;
		private int m_iByteSent = -1;
		private int m_iTotalByteSent = -1;
		
		public ContextObject(TCPClient p_tcpcClient)
 		{
 			//  Prepare to get message length
			this.m_bRecvLength = new Byte[4];

			//  Prepare to get prefix
			this.m_bRecvPrefix = new Byte[1];
			
			//  Prepare to send prefix
			m_bSendPrefix = new Byte[1] ;
			// The send prefix is a single byte set to 77. SendPrefix returns this same array, so a
			// caller that writes into it changes the prefix for every later send.
			m_bSendPrefix[0] = 77;
			 
			//  Bytes received so far
			this.m_iByteReceived = 0;
			this.m_iTotalByteReceived = 0;
			this.m_iByteSent = 0;
			this.m_iTotalByteSent = 0;
			 
			m_rsReadState = ReceiveState.RECEIVE_UNDEFINED;
			m_csClientState = ClientState.Undefined;
			m_ssSendState = SendState.SEND_UNDEFINED;
			m_csState = ConnectState.Undefined;
			m_csSendingStatus = ClientState.Undefined;
			 
			//  Associated TCP client
			m_tcpcClient = p_tcpcClient;
		}
		 
		public ConnectState ConnectState
		{
			get
			{
				return m_csState;
			}
			set
			{
				m_csState = value;
			}
		}
		
		public ReceiveState ReadingState
		{
			get
			{
				return m_rsReadState;
			}
			set
			{
				m_rsReadState = value;
			}
		}
		
		public SendState SendingState
		{
			get
			{
				return m_ssSendState;
			}
			set
			{
				m_ssSendState = value;
			}
		}
		
		public ClientState State
		{
			get
			{
				return m_csClientState;
			}
			set
			{
				m_csClientState = value;
			}
		}
		
		public ClientState SendingStatus
		{
			get
			{
				return m_csSendingStatus;
			}
			set
			{
				m_csSendingStatus = value;
			}
		}
		
		public byte[] RecvLength
		{
			get
			{
				return m_bRecvLength;
			}
		}
		
		public byte[] SendLength
		{
			get
			{
				return m_bSendLength;
			}
		}
		
		public byte[] RecvPrefix
		{
			get
			{
				return m_bRecvPrefix;
			}
		}
		
		public byte[] SendPrefix
		{
			get
			{
				return m_bSendPrefix;
			}
		}
		
		public byte[] RecvData
		{
			get
			{
				return m_bRecvData;
			}
			set
			{
				m_bRecvData = value;
			}
		}
		
		public byte[] SendData
		{
			get
			{
				return m_bSendData;
			}
			set
			{
				m_bSendData = value;
			}
		}
		
		public int ByteReceived
		{
			get
			{
				return m_iByteReceived;
			}
			set
			{
				m_iByteReceived = value;
			}
		}
		
		public int ByteSent
		{
			get
			{
				return m_iByteSent;
			}
			set
			{
				m_iByteSent = value;
			}
		}
		
		public int TotalByteReceived
		{
			get
			{
				return m_iTotalByteReceived;
			}
			set
			{
				m_iTotalByteReceived = value;
			}
		}
		
		public int TotalByteSent
		{
			get
			{
				return m_iTotalByteSent;
			}
			set
			{
				m_iTotalByteSent = value;
			}
		}
		
		/// <summary>
		/// Read-only, and assigned only by the constructor.
		/// </summary>
		public TCPClient Client
		{
			get
			{
				return m_tcpcClient;
			}
		}
		 
		/// <summary>
		/// Stores the length little-endian, low byte first. For example, 300 (0x012C) becomes [44,
		/// 1, 0, 0]. A negative value keeps its sign bits, so -1 gives [255, 255, 255, 255].
		/// </summary>
		public void SetLength(int p_iLength)
		{
			m_bSendLength = new Byte[4];
			m_bSendLength[0] = (byte)p_iLength;
			m_bSendLength[1] = (byte)(p_iLength >> 8);
			m_bSendLength[2] = (byte)(p_iLength >> 16);
			m_bSendLength[3] = (byte)(p_iLength >> 24);
		}
	}
}
