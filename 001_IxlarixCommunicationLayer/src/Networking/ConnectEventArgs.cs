namespace Ixlarix.CommunicationLayer.Networking
{
    /// <summary>
    /// handler for a connected client event
    /// </summary>
    public delegate void CntConnectedEvtHandler(object sender, CntConnectedEvtArgs ccea);

    /// <summary>
    /// handler for a disconnected client event
    /// </summary>
    public delegate void CntDisconnectedEvtHandler(object sender, CntDisconnectedEvtArgs cdea);

    /// <summary>
    /// handler for a client connection shutdown event
    /// </summary>
    public delegate void CntShutdownEvtHandler(object sender, CntShutdownEvtArgs csea);

    /// <summary>
    /// handler for a listen start event
    /// </summary>
    public delegate void LstnStartEvtHandler(object sender, LstnStartEvtArgs lokea);
}
