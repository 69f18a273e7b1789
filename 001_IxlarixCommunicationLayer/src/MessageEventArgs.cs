using System;

namespace Ixlarix.CommunicationLayer
{
	#region Event Arguments
	/// <summary>
	/// The message event arguments.
	/// </summary>
	public class MessageEventArgs : EventArgs
	{
		#region Fields
		IMessage message;
		#endregion

		#region Properties
		/// <summary>
		/// Gets the event message.
		/// </summary>
		public IMessage Message
		{
			get { return message; }
		}
		#endregion

		#region Constructors
		/// <summary>
		/// Inizialize a new instance of the MessageEventArgs class.
		/// </summary>
		public MessageEventArgs()
		{
			this.message = null;
		}
		
		/// <summary>
		/// Inizialize a new instance of the MessageEventArgs class.
		/// </summary>
		/// <param name="message">User message.</param>
		public MessageEventArgs(IMessage message)
		{
			this.message = message;
		}
		#endregion
	}
	#endregion
}
