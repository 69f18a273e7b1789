/*
 * Event-argument classes that carry networking event details such as address, port, error code and
 * message, raw sent or received bytes, client id and validator response. Each class is only
 * get/set properties over private fields, with no checks or logic. They differ in their starting
 * values: CustomEvtArgs sets its fields in a constructor (port 0, FAILURE, Unknown),
 * LstnStartEvtArgs has no initializers at all, and the other classes start with String.Empty
 * addresses and port -1. Byte-array properties store and return the caller's array reference, so
 * later changes to that array remain visible through the property.
 */
namespace Ixlarix.CommunicationLayer.Networking
{
  using System;
  using System.Net.Sockets;

  /**
  * CustomEvt Class
  **/
  public class CustomEvtArgs : EventArgs
  {
    /// <summary>
    /// Starts as ReturnCode.FAILURE in the constructor, so a handler that never assigns ReturnCode
    /// reports failure.
    /// </summary>
    private ReturnCode m_rc;
    private EventType m_etEvent;
    private string m_sIPAddress;
    private string m_sErrMsg;
    private string m_sErrCode;
    private int m_iPortNumber;
    /// <summary>
    /// Both byte arrays are null until assigned, so readers must check for null before reading
    /// their length or contents.
    /// </summary>
    private byte[] m_bMsgRecv;
    private byte[] m_bMsgSent;

    public ReturnCode ReturnCode
    {
      get
      {
        return m_rc;
      }

      set
      {
        m_rc = value;
      }
    }

    public EventType Type
    {
      get
      {
        return m_etEvent;
      }

      set
      {
        m_etEvent = value;
      }
    }

    public string ErrMsg
    {
      get
      {
        return m_sErrMsg;
      }

      set
      {
        m_sErrMsg = value;
      }
    }

    public string ErrCode
    {
      get
      {
        return m_sErrCode;
      }

      set
      {
        m_sErrCode = value;
      }
    }

    public string IPAddress
    {
      get
      {
        return m_sIPAddress;
      }

      set
      {
        m_sIPAddress = value;
      }
    }

    public int Port
    {
      get
      {
        return m_iPortNumber;
      }

      set
      {
        m_iPortNumber = value;
      }
    }

    public byte[] MsgRecv
    {
      get
      {
        return m_bMsgRecv;
      }

      set
      {
        m_bMsgRecv = value;
      }
    }

    public byte[] MsgSent
    {
      get
      {
        return m_bMsgSent;
      }

      set
      {
        m_bMsgSent = value;
      }
    }

    /// <summary>
    /// Assigns every field explicitly; the port starts at 0 here, while the later classes start at
    /// -1.
    /// </summary>
    public CustomEvtArgs()
    {
      m_rc = ReturnCode.FAILURE;
      m_etEvent = EventType.Unknown;
      m_sIPAddress = String.Empty;
      m_sErrMsg = String.Empty;
      m_sErrCode = String.Empty;
      m_iPortNumber = 0;
      m_bMsgSent = null;
      m_bMsgRecv = null;
    }

  } // class CustomEvt

  /**
  * LstnStartEvtArgs 
  **/
  public class LstnStartEvtArgs : EventArgs
  {
    /// <summary>
    /// Neither field has an initializer, so IPAddress is null and Port is 0 until they are set,
    /// unlike the String.Empty and -1 defaults in the classes below.
    /// </summary>
    private string m_sIPAddress;
    private int m_iPortNumber;

    public string IPAddress
    {
      get
      {
        return m_sIPAddress;
      }

      set
      {
        m_sIPAddress = value;
      }
    }

    public int Port
    {
      get
      {
        return m_iPortNumber;
      }

      set
      {
        m_iPortNumber = value;
      }
    }

  } // class LstnStartEvtArgs

  /**
  * CntConnectedEvtArgs
  **/
  public class CntConnectedEvtArgs : EventArgs
  {

    public string IPAddress
    {
      get
      {
        return m_sIPAddress;
      }

      set
      {
        m_sIPAddress = value;
      }
    }

    public int Port
    {
      get
      {
        return m_iPortNumber;
      }

      set
      {
        m_iPortNumber = value;
      }
    }

    /// <summary>
    /// Reads Undefined until a value is assigned, because of the field initializer below.
    /// </summary>
    public ValidatorResponse Response
    {
      get
      {
        return m_vrResponse;
      }

      set
      {
        m_vrResponse = value;
      }
    }

    /// <summary>
    /// These initializers run before any constructor, so a fresh instance reports an empty address
    /// and port -1.
    /// </summary>
    private string m_sIPAddress = String.Empty;
    private int m_iPortNumber = -1;
    private ValidatorResponse m_vrResponse = ValidatorResponse.Undefined;

  } // class CntConnectedEvtArgs

  /**
  * CntDisconnectedEvtArgs
  **/
  public class CntDisconnectedEvtArgs : EventArgs
  {

    public string IPAddress
    {
      get
      {
        return m_sIPAddress;
      }

      set
      {
        m_sIPAddress = value;
      }
    }

    public int Port
    {
      get
      {
        return m_iPortNumber;
      }

      set
      {
        m_iPortNumber = value;
      }
    }

    /// <summary>
    /// Guid.Empty until assigned, so a handler cannot tell an unset id from an empty one.
    /// </summary>
    public Guid ClientID
    {
      get
      {
        return m_gClientID;
      }

      set
      {
        m_gClientID = value;
      }
    }

    /// <summary>
    /// Fields are declared after the properties, but where they sit in the class does not change
    /// their initial values.
    /// </summary>
    private Guid m_gClientID = Guid.Empty;

    private string m_sIPAddress = String.Empty;
    private int m_iPortNumber = -1;

  } // class CntDisconnectedEvtArgs

  /**
  * CntShutdownEvtArgs
  **/
  public class CntShutdownEvtArgs : EventArgs
  {

    public string IPAddress
    {
      get
      {
        return m_sIPAddress;
      }

      set
      {
        m_sIPAddress = value;
      }
    }

    public int Port
    {
      get
      {
        return m_iPortNumber;
      }

      set
      {
        m_iPortNumber = value;
      }
    }

    private string m_sIPAddress = String.Empty;
    private int m_iPortNumber = -1;

  } // class CntShutdownEvtArgs

  /**
  * MsgSentEvtArgs
  **/
  public class MsgSentEvtArgs : EventArgs
  {
    /// <summary>
    /// Null until assigned; there is no constructor to give it another value.
    /// </summary>
    private byte[] m_bMsgSent;

    public string IPAddress
    {
      get
      {
        return m_sIPAddress;
      }

      set
      {
        m_sIPAddress = value;
      }
    }

    public int Port
    {
      get
      {
        return m_iPortNumber;
      }

      set
      {
        m_iPortNumber = value;
      }
    }

    public byte[] MsgSent
    {
      get
      {
        return m_bMsgSent;
      }

      set
      {
        m_bMsgSent = value;
      }
    }

    private string m_sIPAddress = String.Empty;
    private int m_iPortNumber = -1;

  } // class MsgSentEvtArgs

  /**
  * MsgRecvEvtArgs
  **/
  public class MsgRecvEvtArgs : EventArgs
  {
    /// <summary>
    /// Null until assigned, the same as MsgSent in the previous class.
    /// </summary>
    private byte[] m_bMsgRecv;

    public string IPAddress
    {
      get
      {
        return m_sIPAddress;
      }

      set
      {
        m_sIPAddress = value;
      }
    }

    public int Port
    {
      get
      {
        return m_iPortNumber;
      }

      set
      {
        m_iPortNumber = value;
      }
    }

    public byte[] MsgRecv
    {
      get
      {
        return m_bMsgRecv;
      }

      set
      {
        m_bMsgRecv = value;
      }
    }

    private string m_sIPAddress = String.Empty;
    private int m_iPortNumber = -1;

  } // class MsgRecvEvtArgs

  /**
  * ErrorEvtArgs
  **/
  public class ErrorEvtArgs : EventArgs
  {

    /// <summary>
    /// This property is named Address, where the other classes call the same kind of value
    /// IPAddress.
    /// </summary>
    public string Address
    {
      get
      {
        return m_sAddress;
      }

      set
      {
        m_sAddress = value;
      }
    }

    public int Port
    {
      get
      {
        return m_iPort;
      }

      set
      {
        m_iPort = value;
      }
    }

    public string ErrCode
    {
      get
      {
        return m_sErrCode;
      }

      set
      {
        m_sErrCode = value;
      }
    }

    public string ErrMsg
    {
      get
      {
        return m_sErrMsg;
      }

      set
      {
        m_sErrMsg = value;
      }
    }

    public Guid ClientID
    {
      get
      {
        return m_gClientID;
      }

      set
      {
        m_gClientID = value;
      }
    }

    /// <summary>
    /// ClientID, Address and Port keep these initializer values, because the constructor does not
    /// touch them.
    /// </summary>
    private Guid m_gClientID = Guid.Empty;

    private string m_sAddress = String.Empty;
    private string m_sErrMsg = String.Empty;
    private string m_sErrCode = String.Empty;
    private int m_iPort = -1;

    /// <summary>
    /// Sets ErrCode and ErrMsg to String.Empty, the same values their field initializers already
    /// give, so a new instance starts with empty error text either way.
    /// </summary>
    public ErrorEvtArgs()
    {
      m_sErrCode = String.Empty;
      m_sErrMsg = String.Empty;
    }

  } // class ErrorEvtArgs

} // namespace Ixlarix.CommunicationLayer.Networking
