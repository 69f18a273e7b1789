using System.Security.Permissions;

namespace Ixlarix.CommunicationLayer
{
	/// <summary>
	/// A channel is a special kind of MessageConsumer: it is a message consumer with an ID.
	/// A channel is a medium for exchanging messages and implements an order for sending and receiving those.
	/// </summary>
	public interface IChannel : IMessageConsumer
	{
	}
}
