/*
 * Stores matches in a synchronized Hashtable keyed by MatchId, so each id appears once. Single
 * calls rely on the wrapper's own locking. Check-then-act steps and the name search lock SyncRoot
 * so they see a consistent table, and outside code that iterates GetMatches or the enumerator
 * should lock SyncRoot as well.
 */
using System;
using System.Collections;

namespace Ixlarix.GameManagement.Scopone.Types
{
	/// <summary>
	/// Descrizione di riepilogo per ScoponeMatchCollection.
	/// </summary>
	public class ScoponeMatchCollection : System.Collections.IEnumerable
	{
		#region Members
		private Hashtable matches;
		#endregion
		#region Properties
		public int Count
		{
			get 
			{
				return matches.Count;
			}
		}
		
		public object SyncRoot
		{
			get
			{
				return matches.SyncRoot;
			}
		}

		#endregion

		# region Constructor
		
		public ScoponeMatchCollection()
		{
			matches = Hashtable.Synchronized(new Hashtable());
		}
		#endregion Constructor
		#region Public methods

		/// <summary>
		/// Aggiunge il tavolo alla lista
		/// </summary>
		/// <param name="match"></param>
		public void AddMatch(ScoponeIMatch match)
		{
			// Checking before Add under the lock keeps Hashtable.Add from throwing on a duplicate
			// id; a later match with the same id is ignored and the first one stays.
			lock(matches.SyncRoot)
			{
				if (!ContainsMatch(match.MatchId))
				{
					matches.Add(match.MatchId, match);
				}
			}
		}

		public void AddMatches(ICollection matchCollection)
		{
			// Each element must be a ScoponeIMatch or the cast throws; every add takes the lock on
			// its own, so the batch is not atomic.
			foreach (ScoponeIMatch match in matchCollection)
			{
				AddMatch(match);
			}
		}
		
		/// <summary>
		/// Clear the collection
		/// </summary>
		public void ClearMatches()
		{
			matches.Clear();
		}

		public void RemoveMatch(Guid matchId)
		{
			lock(matches.SyncRoot)
			{
				if (ContainsMatch(matchId))
				{
					matches.Remove(matchId);
				}
			}
		}
		
		public void RemoveMatch(ScoponeIMatch match)
		{
			this.RemoveMatch(match.MatchId);
		}
		
		public bool ContainsMatch(ScoponeIMatch match)
		{
			return ContainsMatch(match.MatchId);
		}

		public bool ContainsMatch(Guid matchId)
		{
			return matches.ContainsKey(matchId);
		}

		/// <summary>
		/// Restituisce la collezione
		/// </summary>
		/// <returns></returns>
		public ICollection GetMatches()
		{
			return matches.Values;
		}
		
		public IEnumerator GetEnumerator()
		{
			return matches.Values.GetEnumerator();
		}
		public ScoponeIMatch GetMatchById(Guid matchId)
		{
			ScoponeIMatch match = null;

			if (ContainsMatch(matchId))
			{
				match = (ScoponeIMatch)matches[matchId];
			}
			return match;
		}

		/// <summary>
		/// Restituisce l'id del match che ha nel nome matchName
		/// </summary>
		/// <param name="matchName"></param>
		/// <returns></returns>
		public Guid GetMatchId(string matchName)
		{
			// Returns the first match whose name equals matchName, in the table's own unspecified
			// order, or Guid.Empty when none matches; each value is read as IMatch.
			Guid returnMatchId = Guid.Empty;
			lock(matches.SyncRoot)
			{
				foreach (IMatch match in matches.Values)
				{
					if (match.MatchName == matchName)
					{
						returnMatchId = match.MatchId;
						break;
					}
				}
			}

			return returnMatchId;
		}

		# endregion

	}
}
