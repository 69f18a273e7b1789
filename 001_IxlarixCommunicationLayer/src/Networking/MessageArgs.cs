namespace Ixlarix.CommunicationLayer.Networking
{
    /// <summary>
    /// handler for a message received event
    /// </summary>
    public delegate void MsgRecvEvtHandler(object sender, MsgRecvEvtArgs mrea);

    /// <summary>
    /// handler for a message sent event
    /// </summary>
    public delegate void MsgSentEvtHandler(object sender, MsgSentEvtArgs msea);
}
