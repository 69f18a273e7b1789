using Ixlarix.CommunicationLayer;

namespace Ixlarix.CommunicationLayer
{
	/// <summary>
	/// Used by endpoint receive and consumer message events alike.
	/// </summary>
	public delegate void MessageEventHandler(object sender, MessageEventArgs e);
}
