/*
 * Declares the handler signature for session events, taking a SessionEventArgs.
 */
using Ixlarix.CommunicationLayer;
using Ixlarix.CommunicationLayer.Client;

namespace Ixlarix.CommunicationLayer
{
	public delegate void SessionEventHandler(object sender, SessionEventArgs e);
}
