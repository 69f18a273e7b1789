/*
 * Declares the handler signature for events carrying a TorneoStatusEventArgs.
 */
using Ixlarix.CommunicationLayer;

namespace Ixlarix.CommunicationLayer
{
	public delegate void TorneoStatusEventHandler(object sender, TorneoStatusEventArgs e);
}
