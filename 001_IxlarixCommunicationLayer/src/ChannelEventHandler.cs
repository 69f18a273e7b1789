/*
 * Declares the handler signature for channel events, taking a ChannelEventArgs.
 */
using Ixlarix.CommunicationLayer;
using Ixlarix.CommunicationLayer.Client;

namespace Ixlarix.CommunicationLayer
{
	public delegate void ChannelEventHandler(object sender, ChannelEventArgs e);
}
