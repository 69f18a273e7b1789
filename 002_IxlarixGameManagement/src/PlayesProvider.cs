/*
 * Declares an abstract contract for statistics lookups keyed by user name and for match-membership
 * queries keyed by match ID; subclasses supply every implementation.
 */
using System.Collections;

namespace Ixlarix.GameManagement
{
	/// <summary>
	/// Summary description for PlayesProvider.
	/// </summary>
	public abstract class PlayesProvider
	{
		public abstract int GetMatchPlayedCount (string userName);
		public abstract int GetWonMatchCount (string userName);
		public abstract int GetLostMatchCount (string userName);
		public abstract long GetScore (string userName);
		public abstract int GetAbandonCount (string userName);
		public abstract int GetTecnichalAbandonCount (string userName);
		public abstract float GetFidelityIndex (string userName);
		public abstract float GetSuspensionMatchIndex (string userName);
		
		public abstract bool IsPlayerInMatch (string userName, int matchID);
		public abstract bool DeletePlayerFromMatch (string userName, int matchID);
		/// <summary>
		/// Returns a non-generic ICollection, so callers must cast each element; the element type
		/// is left to the implementing subclass.
		/// </summary>
		public abstract ICollection GetAllPlayersInMatch (int matchID);
	}
}
