using System;
using System.Windows.Forms;
using Ixlarix.CommunicationLayer.Client;
using Ixlarix.GameManagement.Client;
using Ixlarix.GameManagement.Types;

namespace Ixlarix.LorraNor.ClientApplication
{
	/// <summary>
	/// The table of a Tressette or Scopone match: the hand, the cards on the table, the seats, the
	/// table chat and the turn timer; the player's moves go through the game's client match.
	/// </summary>
	public class TressetteTableWindow : Form
	{
		/// <summary>
		/// Opened by the main window once the player's seat is taken or observation starts.
		/// </summary>
		public TressetteTableWindow(ClientMatchChannel channel, Guid matchId, GameIdType game, ClientPlayer ownerPlayer, ClientEndPoint endPoint)
		{
		}
	}
}
