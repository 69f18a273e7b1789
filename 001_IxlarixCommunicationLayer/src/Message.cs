using System;
using System.Text;
using System.Security.Permissions;
using System.Security.Cryptography;
using log4net;

namespace Ixlarix.CommunicationLayer
{
	#region Message
	/// <summary>
	/// A main class that implements a default message, which different types of messages can inherit.
	/// </summary>
	[Serializable]
	public class Message : IMessage
	{
		#region Fields
		/// <summary>
		/// Message Unique ID.
		/// </summary>
		private Guid messageId;

		/// <summary>
		/// Specify if the current message is a response to another message.
		/// </summary>
		private Guid correlationId;

		/// <summary>
		/// Source ID.
		/// </summary>
		private Guid senderId;

		/// <summary>
		/// Destination ID.
		/// </summary>
		private Guid destinationId;

		/// <summary>
		/// Specify if the current message is contained inside another message.
		/// </summary>
		private Guid containerId;

		/// <summary>
		/// Message type. (see MessageTypes)
		/// </summary>
		private MessageTypes type;

		/// <summary>
		/// Message code. (see the CommunicationProtocol.xml for more information)
		/// </summary>
		private Int32 code;

		/// <summary>
		/// Body of the message.
		/// </summary>
		private String body;

		/// <summary>
		/// Checksum (SHA-1 hash followed by parts of the message and sender IDs).
		/// </summary>
		private byte[] checkSum;
		#endregion

		#region Properties		
		/// <summary>
		/// Check sum Read only property
		/// </summary>
		public byte[] CheckSum 
		{ 
			get 
			{ 
				return checkSum; 
			}
		}
		/// <summary>
		/// Message identifier read only property.
		/// </summary>
		public Guid MessageId 
		{ 
			get 
			{
				return messageId;
			}
		}

		/// <summary>
		/// Specify if the current message is a response to another message.
		/// </summary>
		public Guid CorrelationId 
		{ 
			get 
			{ 
				return correlationId; 
			}
			set 
			{ 
				correlationId = value; 
			}
		}

		/// <summary>
		/// Message sender read (write so we can propagate datas) property.
		/// </summary>
		public Guid SenderId 
		{ 
			get 
			{
				return senderId;
			}
			set
			{
				senderId = value;
			}
		}

		/// <summary>
		/// Message destination read write property.
		/// </summary>
		public Guid DestinationId 
		{ 
			get 
			{ 
				return destinationId; 
			}
			set 
			{
				destinationId = value;
			}
		}

		/// <summary>
		/// Specify if the current message is contained inside another message.
		/// </summary>
		public Guid ContainerId 
		{ 
			get 
			{ 
				return containerId; 
			}
			set 
			{ 
				containerId = value; 
			}
		}

		/// <summary>
		/// Message type read only property.
		/// </summary>
		public MessageTypes Type 
		{ 
			get 
			{
				return type;
			}
		}

		/// <summary>
		/// Message code read only property.
		/// </summary>
		public Int32 Code 
		{
			get 
			{
				return code;
			}
		}

		/// <summary>
		/// Message's body read write property.
		/// This stores our messages's body.
		/// </summary>
		public String Body 
		{
			set 
			{
				body = value;
			}
			get 
			{
				return body;
			}
		}
		#endregion

		#region Methods

		#region Overriden methods
		/// <summary>
		/// Implements and Overrides the ToString function
		/// So that you could now just call Console.WriteLine( message ) and it will print correct information
		/// and not just some memory reference.
		/// </summary>
		public override string ToString()
		{
            StringBuilder strBuffer = new StringBuilder();
            strBuffer.AppendLine("=================================================");
            strBuffer.AppendLine("MESSAGE - ID: " + MessageId.ToString());
            strBuffer.AppendLine("Correlation ID: " + CorrelationId.ToString());
            strBuffer.AppendLine("Sender ID: " + SenderId.ToString());
            strBuffer.AppendLine("Destination ID: " + DestinationId.ToString());
            strBuffer.AppendLine("Container ID: " + ContainerId.ToString());
            strBuffer.AppendLine("Type: " + Type);
            strBuffer.AppendLine("Code: " + Code);
            strBuffer.AppendLine("Body: " + Body);
            strBuffer.AppendLine("=================================================");
            return strBuffer.ToString();
		}
		#endregion Overriden methods

		#region Constructors
		/// <summary>
		/// Default constructor.
		/// Needed for Web service.
		/// </summary>	
		public Message()
			: this(MessageTypes.Document, 0)
		{}

		/// <summary>
		/// Alternate contructor.
		/// Initalizes Type and Code.
		/// </summary>
		/// <param name="type">MessageType which will be assigned to Type.</param>
		/// <param name="code">Code which will be assigned to Code.</param>
		public Message(MessageTypes type, int code)
		{
			this.messageId = Guid.NewGuid();
			this.correlationId = Guid.Empty;
			this.senderId = Guid.Empty;
			this.destinationId = Guid.Empty;
			this.containerId = Guid.Empty;
			this.type = type;
			this.code = code;
			this.body = String.Empty;
			this.checkSum = null;
		}
		public Message(Guid messageId, MessageTypes type, int code)
		{
			this.messageId = messageId;
			this.correlationId = Guid.Empty;
			this.senderId = Guid.Empty;
			this.destinationId = Guid.Empty;
			this.containerId = Guid.Empty;
			this.type = type;
			this.code = code;
			this.body = String.Empty;
			this.checkSum = null;
		}
		#endregion

		#region Public methods
		/// <summary>
		/// Clone the current message,
		/// </summary>
		public IMessage Clone()
		{
			IMessage message = new Message(MessageId, this.type, this.code);
			message.CorrelationId = this.CorrelationId;
			message.SenderId = this.SenderId;
			message.DestinationId = this.DestinationId;
			message.ContainerId = this.ContainerId;
			message.Body = this.Body;
			return message;
		}

		/// <summary>
		/// Calculate the message's buffer checksum and store it
		/// Call this method when you want to save the current checksum
		/// </summary>
		public void CalculateCheckSum()
		{
			try
			{
				this.checkSum = this.CalcCheckSum();
			}
			catch (Exception e)
			{
				throw new Exception(e.Message, e);
			}
		}

		/// <summary>
		/// Validate message's buffer using the stored checksum
		/// Call this method when you want to validate the current checksum
		/// </summary>
		/// <returns>True if corresponding checksum; otherwise false.</returns>
		public bool ValidateCheckSum()
		{
			byte[] CRC = null;

			try
			{
				CRC = CalcCheckSum();

				bool correspondingCRC = true;

				// Comparing calculated checksum with supplied checksum
				if (CRC.Length != checkSum.Length)
				{
					// Corresponding CRC is set to false, since length differs
					correspondingCRC = false;
				}
				else
				{
					// Now compare each byte. If one byte differs set CorrespondingCRC to false
					for (int i = 0; i < CRC.Length; i++)
					{
						if (CRC[i] != (checkSum[i]))
						{
							// Byte differs
							correspondingCRC = false;
							break;
						}
					}
				}

				return correspondingCRC;
			}
			catch (Exception e)
			{
				throw new Exception(e.Message, e);
			}
		}

		/// <summary>
		/// Serialize the current message.
		/// </summary>
		/// <returns> A serialized message as a byte array. </returns>
		public byte[] Serialize()
		{
			// Serialized message
			byte[] serializedMessage = null;
			byte[] bBodyLength = null;
			byte[] messageIdBuffer = null;
			byte[] correlationIdBuffer = null;
			byte[] senderIdBuffer = null;
			byte[] destinationIdBuffer = null;
			byte[] containerIdBuffer = null;
			int serializationHandle = 0;

			try
			{
				// Calculate only when message assembled
				if (this.checkSum == null)
				{
					CalculateCheckSum();
				}

				// Our buffers
				bBodyLength = System.Text.Encoding.UTF8.GetBytes(body); // encoding always UTF-8
				serializedMessage = new byte[128 + bBodyLength.Length];

				serializedMessage[0] = ((byte)(bBodyLength.Length	        ));
				serializedMessage[1] = ((byte)(bBodyLength.Length >> 8));
				serializedMessage[2] = ((byte)(bBodyLength.Length >> 16));
				serializedMessage[3] = ((byte)(bBodyLength.Length >> 24)); 

				messageIdBuffer = Message.Convert_GUID_To_Byte_Array(this.messageId);
				correlationIdBuffer = Message.Convert_GUID_To_Byte_Array(this.correlationId);
				senderIdBuffer = Message.Convert_GUID_To_Byte_Array(this.senderId);
				destinationIdBuffer = Message.Convert_GUID_To_Byte_Array(this.destinationId);
				containerIdBuffer = Message.Convert_GUID_To_Byte_Array(this.containerId);

				serializationHandle = 4;

				System.Buffer.BlockCopy(messageIdBuffer, 0, serializedMessage, serializationHandle, messageIdBuffer.Length);
				serializationHandle += 16;
				System.Buffer.BlockCopy(correlationIdBuffer, 0, serializedMessage, serializationHandle, correlationIdBuffer.Length);
				serializationHandle += 16;
				System.Buffer.BlockCopy(senderIdBuffer, 0, serializedMessage, serializationHandle, senderIdBuffer.Length);
				serializationHandle += 16;
				System.Buffer.BlockCopy(destinationIdBuffer, 0, serializedMessage, serializationHandle, destinationIdBuffer.Length);
				serializationHandle += 16;
				System.Buffer.BlockCopy(containerIdBuffer, 0, serializedMessage, serializationHandle, containerIdBuffer.Length);
				serializationHandle += 16;

                int type = (int)this.type;
                int code = this.code;

                serializedMessage[serializationHandle] = ((byte)((type)));
                serializedMessage[serializationHandle + 1] = ((byte)((type) >> 8));
                serializedMessage[serializationHandle + 2] = ((byte)((type) >> 16));
                serializedMessage[serializationHandle + 3] = ((byte)((type) >> 24));
				
                serializationHandle += 4;

                serializedMessage[serializationHandle] = ((byte)((code)));
                serializedMessage[serializationHandle + 1] = ((byte)((code) >> 8));
                serializedMessage[serializationHandle + 2] = ((byte)((code) >> 16));
                serializedMessage[serializationHandle + 3] = ((byte)((code) >> 24));

                serializationHandle += 4;

				System.Buffer.BlockCopy(bBodyLength, 0, serializedMessage, serializationHandle, bBodyLength.Length);
				System.Buffer.BlockCopy(this.checkSum, 0, serializedMessage, serializationHandle + bBodyLength.Length, this.checkSum.Length);

				return serializedMessage;
			}
			catch (Exception e)
			{
				serializedMessage = null;
				throw new Exception(e.Message, e);
			}
		}

		/// <summary>
		/// Deserialize a message
		/// IMPORTANT : As a serialized message may exceed our 1024 bytes
		/// it is up to the sender to split his message in chunks of max
		/// 1024 bytes so that the server may reconstruct the message.
		/// </summary>
		/// <param name="p_bBuffer">Buffer to deserialize</param>
		public void Deserialize(byte[] p_bBuffer)
		{
			byte[] messageIdBuffer = null;
			byte[] correlationIdBuffer = null;
			byte[] senderIdBuffer = null;
			byte[] destinationIdBuffer = null;
			byte[] containerIdBuffer = null;
			byte[] bBodyBuffer = null;

			try
			{
				if (p_bBuffer == null)
				{
					throw (new Exception("Buffer not specified."));
				}

				if (p_bBuffer.Length == 0)
				{
					throw (new Exception("Length of Buffer is equal to zero."));
				}

				if (p_bBuffer.Length < 128)
				{
					throw (new Exception("Buffer's format is incorrect."));
				}

                int tmpBodyLength = BitConverter.ToInt32(p_bBuffer, 0);

                if (tmpBodyLength < 0 || tmpBodyLength > p_bBuffer.Length - 128)
                {
                    throw (new Exception("Buffer's format is incorrect."));
                }

                // Our buffers
				messageIdBuffer = new byte[16];
				correlationIdBuffer = new byte[16];
				senderIdBuffer = new byte[16];
				destinationIdBuffer = new byte[16];
				containerIdBuffer = new byte[16];
				bBodyBuffer = new byte[tmpBodyLength];

				int tmpType = -1;
				int tmpCode = -1;

				int deserializationHandle = 4;

                checkSum = new byte[36];
				body = String.Empty;

                System.Buffer.BlockCopy(p_bBuffer, deserializationHandle, messageIdBuffer, 0, 16);
				deserializationHandle += 16;
				System.Buffer.BlockCopy(p_bBuffer, deserializationHandle, correlationIdBuffer, 0, 16);
				deserializationHandle += 16;
				System.Buffer.BlockCopy(p_bBuffer, deserializationHandle, senderIdBuffer, 0, 16);
				deserializationHandle += 16;
				System.Buffer.BlockCopy(p_bBuffer, deserializationHandle, destinationIdBuffer, 0, 16);
				deserializationHandle += 16;
				System.Buffer.BlockCopy(p_bBuffer, deserializationHandle, containerIdBuffer, 0, 16);
				deserializationHandle += 16;

                tmpType = 0;
                tmpType |= p_bBuffer[deserializationHandle];
                tmpType |= p_bBuffer[deserializationHandle + 1] << 8;
                tmpType |= p_bBuffer[deserializationHandle + 2] << 16;
                tmpType |= p_bBuffer[deserializationHandle + 3] << 24;

				deserializationHandle += 4;

                tmpCode = 0;
                tmpCode |= p_bBuffer[deserializationHandle];
                tmpCode |= p_bBuffer[deserializationHandle + 1] << 8;
                tmpCode |= p_bBuffer[deserializationHandle + 2] << 16;
                tmpCode |= p_bBuffer[deserializationHandle + 3] << 24;

				deserializationHandle += 4;

				type = (MessageTypes)tmpType;
				code = tmpCode;

				System.Buffer.BlockCopy(p_bBuffer, deserializationHandle, bBodyBuffer, 0, tmpBodyLength);
				System.Buffer.BlockCopy(p_bBuffer, deserializationHandle + tmpBodyLength, checkSum, 0, 36);

				messageId = Message.Convert_Byte_Array_To_GUID(messageIdBuffer);
				correlationId = Message.Convert_Byte_Array_To_GUID(correlationIdBuffer);
				senderId = Message.Convert_Byte_Array_To_GUID(senderIdBuffer);
				destinationId = Message.Convert_Byte_Array_To_GUID(destinationIdBuffer);
				containerId = Message.Convert_Byte_Array_To_GUID(containerIdBuffer);
				body = Encoding.UTF8.GetString(bBodyBuffer);
			}
			catch (Exception e)
			{
				throw new Exception(e.Message, e);
			}
		}
		#endregion Public methods

		#region Public statics methods
		/// <summary>
		/// Convert a string representation of an UUID to its byte array representation.
		/// </summary>
		/// <returns>The byte array representation of a UUID read as a string.</returns>
		public static byte[] Convert_GUIDString_to_Byte_Array(string p_sGUID)
		{
			int length = p_sGUID.Length / 2;
			byte[] buffer = new byte[length];

			int handle = 0;
			int bufferIndex = 0;

			while (handle < p_sGUID.Length)
			{
				string tempValue = p_sGUID.Substring(handle, 2);

				buffer[bufferIndex] = Convert.ToByte(tempValue, 0x10);
				handle += 2;
				bufferIndex++;
			}

			return buffer;
		}

		/// <summary>
		/// Convert a byte array representation of an UUID to its string representation.
		/// </summary>
		/// <returns>The string representation of a UUID read as a byte array.</returns>
		public static string Convert_Byte_Array_To_GUIDString(byte[] p_bGUID)
		{
			string valReturned = String.Empty;

			//.NET GUIDS do not have the same notion of first three fields
			//as used in the standard GUIDs in Win32.  In particular, the 
			//first 3 fields have a different byte significance in .NET to 
			//the first followed by the last 5 fields.  You may need to switch the
			//byte order around when copying between the two.
			swap(ref p_bGUID[0], ref p_bGUID[3]);
			swap(ref p_bGUID[1], ref p_bGUID[2]);
			swap(ref p_bGUID[4], ref p_bGUID[5]);
			swap(ref p_bGUID[6], ref p_bGUID[7]);

			for (int i = 0; i < p_bGUID.Length; i++)
			{
				valReturned += p_bGUID[i].ToString("x2");
			}

			return valReturned;
		}

		/// <summary>
		/// Convert a GUID object to its byte array representation.
		/// </summary>
		/// <returns>The byte array representation of the GUID object.</returns>
		public static byte[] Convert_GUID_To_Byte_Array(Guid p_gGUID)
		{  
			byte[] byteGUID = p_gGUID.ToByteArray();

			// Always in conversions between .NETGUID and act guid
			swap(ref byteGUID[0], ref byteGUID[3]); 
			swap(ref byteGUID[1], ref byteGUID[2]); 
			swap(ref byteGUID[4], ref byteGUID[5]); 
			swap(ref byteGUID[6], ref byteGUID[7]); 

			return byteGUID;
		}

		/// <summary>
		/// Convert a byte array to a GUID object.
		/// </summary>
		/// <returns>A new GUID object equal to p_bGUID.</returns>
		public static Guid Convert_Byte_Array_To_GUID(byte[] p_bGUID)
		{
			// La conversion ne se fait que si le tableau d'octet est egale a 16 (taille d'un GUID).
			if (p_bGUID.Length == 16)
			{
				swap(ref p_bGUID[0], ref p_bGUID[3]);
				swap(ref p_bGUID[1], ref p_bGUID[2]); 
				swap(ref p_bGUID[4], ref p_bGUID[5]); 
				swap(ref p_bGUID[6], ref p_bGUID[7]); 
			}
			return new Guid(p_bGUID);
		}

		/// <summary>
		/// Swap two bytes.
		/// </summary>
		private static void swap(ref byte a, ref byte b)
		{
			byte temp = a;
			a = b;
			b = temp;
		}
		#endregion Public statics methods

		#region Private methods
		/// <summary>
		/// Calculate message's buffer checksum
		/// </summary>
		/// <returns>Message's buffer checksum: SHA-1 hash followed by the first 8 bytes of the message and sender IDs</returns>
		private byte[] CalcCheckSum()
		{
			byte[] sHAResult = null;
			byte[] totalMSG = null;
			byte[] crc = null;
			System.Security.Cryptography.SHA1 shaM = null;
			
			byte[] bBodyLength = null;
			byte[] mId = null;
			byte[] cId = null;
			byte[] sId = null;
			byte[] dId = null;
			byte[] contId = null;
			int handle = 0;

			try
			{
				shaM = new SHA1Managed();
				
				bBodyLength = System.Text.Encoding.UTF8.GetBytes(body);
				totalMSG = new byte[92 + bBodyLength.Length];

				totalMSG[0] = ((byte)(bBodyLength.Length	      ));
				totalMSG[1] = ((byte)(bBodyLength.Length >> 8));
				totalMSG[2] = ((byte)(bBodyLength.Length >> 16));
				totalMSG[3] = ((byte)(bBodyLength.Length >> 24));

				mId = Message.Convert_GUID_To_Byte_Array(this.messageId);
				cId = Message.Convert_GUID_To_Byte_Array(this.correlationId);
				sId = Message.Convert_GUID_To_Byte_Array(this.senderId);
				dId = Message.Convert_GUID_To_Byte_Array(this.destinationId);
				contId = Message.Convert_GUID_To_Byte_Array(this.containerId);

				handle = 4;

				System.Buffer.BlockCopy(mId, 0, totalMSG, handle, mId.Length);
				handle += 16;
				System.Buffer.BlockCopy(cId, 0, totalMSG, handle, cId.Length);
				handle += 16;
				System.Buffer.BlockCopy(sId, 0, totalMSG, handle, sId.Length);
				handle += 16;
				System.Buffer.BlockCopy(dId, 0, totalMSG, handle, dId.Length);
				handle += 16;
				System.Buffer.BlockCopy(contId, 0, totalMSG, handle, contId.Length);
				handle += 16;

                int tmpType = (int)this.type;
                int tmpCode = this.code;

                totalMSG[handle]		= ((byte)((tmpType)));
                totalMSG[handle + 1]	= ((byte)((tmpType) >> 8));
                totalMSG[handle + 2]	= ((byte)((tmpType) >> 16));
                totalMSG[handle + 3]	= ((byte)((tmpType) >> 24));
				
				handle += 4;

				totalMSG[handle]		= ((byte)((tmpCode)));
				totalMSG[handle + 1]	= ((byte)((tmpCode) >> 8));
				totalMSG[handle + 2]	= ((byte)((tmpCode) >> 16));
				totalMSG[handle + 3]	= ((byte)((tmpCode) >> 24));

				handle += 4;

				System.Buffer.BlockCopy(bBodyLength, 0, totalMSG, handle, bBodyLength.Length);

				sHAResult = shaM.ComputeHash(totalMSG);

				crc = new byte[sHAResult.Length + 8 + 8];
				int i = 0;
				
				for (i = 0; i < sHAResult.Length; i++)
				{
					crc[i] = sHAResult[i];
				}

				for(i = 0; i < 8; i++)
				{
					crc[i + sHAResult.Length] = this.messageId.ToByteArray()[i];
				}
				
				for(i = 0; i < 8; i++)
				{
					crc[i + sHAResult.Length + 8] = this.senderId.ToByteArray()[i];
				}

				return crc;
			}
			catch (Exception e)
			{
				throw new Exception(e.Message, e);
			}
		}
		#endregion Private methods

		#endregion Methods
	}
	#endregion

}
