/*
 * Declares the handler signature for events carrying a LeavedMatchEventArgs.
 */
using Ixlarix.CommunicationLayer;

namespace Ixlarix.CommunicationLayer
{
	public delegate void LeavedMatchEventHandler(object sender, LeavedMatchEventArgs e);
}
