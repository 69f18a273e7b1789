/*
 * Declares the handler signature for user events, taking a UserEventArgs.
 */
using Ixlarix.CommunicationLayer;
using Ixlarix.CommunicationLayer.Client;

namespace Ixlarix.CommunicationLayer
{
	public delegate void UserEventHandler(object sender, UserEventArgs e);
}
