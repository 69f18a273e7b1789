/*
 * Keeps matches in a synchronized Hashtable keyed by MatchId, so each id maps to at most one
 * match. Check-then-act steps lock SyncRoot; enumerating the values while another thread adds or
 * removes can throw, so callers can hold SyncRoot around a loop.
 */
using System;
using System.Collections;

namespace Ixlarix.GameManagement.Types
{
	public class MatchCollection : IEnumerable
	{
		public MatchCollection()
		{
			matches = Hashtable.Synchronized(new Hashtable());
		}

		public int Count
		{
			get { return matches.Count; }
		}

		public void AddMatch(IMatch match)
		{
			lock (matches.SyncRoot)
			{
				// A duplicate MatchId is ignored, so the first match stored keeps the slot.
				if (!ContainsMatch(match.MatchId))
				{
					matches.Add(match.MatchId, match);
				}
			}
		}

		public void AddMatches(ICollection matchCollection)
		{
			// Each item takes its own lock, so other threads may interleave between items; an item
			// that is not an IMatch throws InvalidCastException.
			foreach (IMatch match in matchCollection)
			{
				AddMatch(match);
			}
		}

		public void ClearMatches()
		{
			matches.Clear();
		}

		public object SyncRoot
		{
            get { return matches.SyncRoot; }
		}      
  
		public void RemoveMatch(Guid matchId)
		{
			lock (matches.SyncRoot)
			{
				if (ContainsMatch(matchId))
				{
					matches.Remove(matchId);
				}
			}
		}

		public void RemoveMatch(IMatch match)
		{
			RemoveMatch(match.MatchId);
		}

		public bool ContainsMatch(IMatch match)
		{
			return ContainsMatch(match.MatchId);
		}
		
		public bool ContainsMatch(Guid matchId)
		{
			return matches.ContainsKey(matchId);
		}
	
		public ICollection GetMatches()
		{
			return matches.Values;
		}
		 
		public IEnumerator GetEnumerator()
		{
			return matches.Values.GetEnumerator();
		}
  
		public IMatch GetMatchById(Guid matchId)
		{
			// Null is returned when the id is absent.
			IMatch match = null;

			if (ContainsMatch(matchId))
				match = (IMatch)matches[matchId];
			
			return match;
		}
        
		/// <summary>
		/// Returns the id of the first match with this name in hashtable order, or Guid.Empty when
		/// no match has that name.
		/// </summary>
		public Guid GetMatchId(string matchName)
		{
			Guid matchId = Guid.Empty;

			lock (matches.SyncRoot)
			{
				foreach (IMatch m in matches.Values)
				{
					if (m.MatchName == matchName)
					{
						matchId = m.MatchId;
						break;
					}				
				}
			}

			return matchId;
		}

		private Hashtable matches;
	}
}
