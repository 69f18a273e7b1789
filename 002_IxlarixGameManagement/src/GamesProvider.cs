using System.Collections;
using System.Web;
using System.Web.Security;
using System.Security.Cryptography;
using System.Configuration.Provider;
using Ixlarix.GameManagement.Types;
namespace Ixlarix.GameManagement
{
	// Summary:
	//     Provides the abstract base class for a custom game provider. When inherited by a class,
	//     enables the class to provide a data source for an alternate data store for games.
	public abstract class GamesProvider
	{
		/// <summary>
		/// Games are keyed by an integer id, while updates find the game by its name.
		/// </summary>
		public abstract int GetGameId(string gameName);
		public abstract int CreateGame(string gameName, string gameDescription, out GamesCreateStatus status);
		public abstract bool DeleteGame(int gameID);
		public abstract bool UpdateGame(string gameName, string gameDescription, out GamesCreateStatus status);
		public abstract ICollection GetAllGames();
	}
}
