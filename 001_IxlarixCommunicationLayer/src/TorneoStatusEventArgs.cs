using System;

namespace Ixlarix.CommunicationLayer
{
	#region Event Arguments
	/// <summary>
	/// The tournament status event arguments; the handler fills in Stato, TurnoID and Metadata.
	/// </summary>
	public class TorneoStatusEventArgs : EventArgs
	{
		#region Fields
		string username;
		bool start;
		int torneoID;
		int stato = -1;
		int turnoID;
		string metadata = String.Empty;
		#endregion

		#region Properties
		public string Username
		{
			get { return username; }
			set { username = value; }
		}

		public bool Start
		{
			get { return start; }
			set { start = value; }
		}

		public int TorneoID
		{
			get { return torneoID; }
			set { torneoID = value; }
		}

		public int Stato
		{
			get { return stato; }
			set { stato = value; }
		}

		public int TurnoID
		{
			get { return turnoID; }
			set { turnoID = value; }
		}

		public string Metadata
		{
			get { return metadata; }
			set { metadata = value; }
		}
		#endregion
	}
	#endregion
}
