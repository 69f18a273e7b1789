using System;

namespace Ixlarix.CommunicationLayer
{
	#region Event Arguments
	/// <summary>
	/// The session event arguments.
	/// </summary>
	public class SessionEventArgs : EventArgs
	{
		#region Fields
		Guid sessionId;
		string sessionName;
		string sessionMetadata;
		#endregion

		#region Properties
		public Guid SessionId
		{
			get { return sessionId; }
		}

		public string SessionName
		{
			get { return sessionName; }
		}

		public string SessionMetadata
		{
			get { return sessionMetadata; }
		}
		#endregion

		#region Constructors
		public SessionEventArgs(Guid sessionId, string sessionName)
			: this(sessionId, sessionName, String.Empty)
		{
		}

		public SessionEventArgs(Guid sessionId, string sessionName, string sessionMetadata)
		{
			this.sessionId = sessionId;
			this.sessionName = sessionName;
			this.sessionMetadata = sessionMetadata;
		}
		#endregion
	}
	#endregion
}
