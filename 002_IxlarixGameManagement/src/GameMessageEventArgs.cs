/*
 * Wraps an optional IMessage in event arguments; the parameterless constructor leaves Message
 * null, and Message cannot be reassigned afterward.
 */
using System;
using Ixlarix.CommunicationLayer;

namespace Ixlarix.GameManagement
{
	public class GameMessageEventArgs : EventArgs
	{
		private IMessage message;
		public IMessage Message
		{
			get {	return message;	}
		}
		public GameMessageEventArgs()
		{
			message = null;
		}
		public GameMessageEventArgs(IMessage message)
		{
			this.message = message;

		}
	}
}
