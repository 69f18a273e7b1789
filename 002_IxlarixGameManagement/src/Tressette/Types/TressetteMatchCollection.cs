/*
 * Holds matches in a synchronized Hashtable keyed by MatchId. Add, remove and name lookup lock
 * SyncRoot so each test and the change or scan that follows happen together. Lookups return null
 * or Guid.Empty when nothing matches.
 */
namespace Ixlarix.GameManagement.Tressette.Types
{
	using System.Collections;

	public class TressetteMatchCollection : IEnumerable
	{
		#region members

		private Hashtable matches;

		#endregion

		#region properties

		public int Count
		{
			get{return matches.Count;}
		}

		public object SyncRoot
		{
			get{return matches.SyncRoot;}
		}
		#endregion

		#region constructors

		public TressetteMatchCollection ()
		{
			matches = Hashtable.Synchronized(new Hashtable());
		}
		#endregion

		#region methods

		/// <summary>
		/// A match whose id is already present is ignored, so the first one added stays.
		/// </summary>
		public void AddMatch(TressetteIMatch match)
		{
			lock(matches.SyncRoot)
			{
				if (!ContainsMatch(match.MatchId))
				{
					matches.Add(match.MatchId,match);
				}
			}
		}

		public void AddMatches(ICollection matchCollection)
		{
			foreach(TressetteIMatch match in matchCollection)
			{
				this.AddMatch(match);
			}
		}

		public void ClearMatches()
		{
			matches.Clear();
		}

		public void RemoveMatch(System.Guid matchId)
		{
			lock(matches.SyncRoot)
			{
				if (this.ContainsMatch(matchId))
				{
					matches.Remove(matchId);
				}
			}
		}
		
		public void RemoveMatch(TressetteIMatch match)
		{
			this.RemoveMatch(match.MatchId);
		}
		
		public bool ContainsMatch(TressetteIMatch match)
		{
			return this.ContainsMatch(match.MatchId);
		}
		
		public bool ContainsMatch(System.Guid matchId)
		{
			return matches.ContainsKey(matchId);
		}
		
		/// <summary>
		/// Returns the Hashtable's Values collection, which reflects later additions and removals.
		/// </summary>
		public ICollection GetMatches()
		{
			return matches.Values;
		}
		
		public IEnumerator GetEnumerator()
		{
			return matches.Values.GetEnumerator();
		}

		public TressetteIMatch GetMatchById(System.Guid matchId)
		{
			TressetteIMatch match = null;
			if (this.ContainsMatch(matchId))
			{
				match = (TressetteIMatch)matches[matchId];
			}
			return match;
		}
		
		/// <summary>
		/// Linear search by name; returns the id of the first match found in hash order, or
		/// Guid.Empty when no name matches.
		/// </summary>
		public System.Guid GetMatchId(string matchName)
		{
			System.Guid matchId = System.Guid.Empty;

			lock(matches.SyncRoot)
			{
				foreach(IMatch match in matches.Values)
				{
					if(match.MatchName == matchName)
					{
						matchId = match.MatchId;
						break;
					}
				}
			}
			return matchId;
		}
		#endregion
	}
}
