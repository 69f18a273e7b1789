using System;

namespace Ixlarix.GameManagement.Types
{
	/// <summary>
	/// This collection is used to store players...
	/// </summary>
	public class PlayersCollection : System.Collections.IEnumerable
	{
		#region private members
		private System.Collections.Hashtable players;
		#endregion

		#region public properties
		/// <summary>
		/// Gets players count.
		/// </summary>
		public int Count
		{
			get
			{
				return this.players.Count;
			}
		}

		/// <summary>
		/// Gets the sync root.
		/// </summary>
		/// <value>The sync root.</value>
		public Object SyncRoot
		{
			get
			{
				return this.players.SyncRoot;
			}
		}
		#endregion


		#region constructors

		/// <summary>
		/// Default constructor...
		/// </summary>
		public PlayersCollection()
		{
            // The synchronized wrapper makes single calls atomic. The explicit locks on SyncRoot
            // are still needed so that a check followed by an add or a remove happens as one step.
            players = System.Collections.Hashtable.Synchronized(new System.Collections.Hashtable());
		}
		#endregion

		#region public members
		/// <summary>
		/// Adds a player to the collection.
		/// </summary>
		/// <param name="player"></param>
		public void AddPlayer(IPlayer player)
		{
			lock (this.players.SyncRoot)
			{
				// A player whose id is already present is ignored rather than replaced, and no
				// exception is thrown.
				if (!this.ContainsPlayer(player.PlayerId))
				{
					this.players.Add(player.PlayerId, player);
				}
			}
		}

		/// <summary>
		/// Adds a list of players to this collection.
		/// </summary>
		/// <param name="playerCollection"></param>
		public void AddPlayers(System.Collections.ICollection playerCollection)
		{
			// Each player is added under its own lock, so the batch as a whole is not atomic;
			// another thread can act in between.
			foreach( IPlayer curr in playerCollection )
			{
				AddPlayer( curr );
			}
		}

		/// <summary>
		/// Clears this collection.
		/// </summary>
		public void ClearPlayers()
		{
		    this.players.Clear();
		}
		
		/// <summary>
		/// Removes a player from the collection given his key.
		/// </summary>
		/// <param name="playerId"></param>
		public void RemovePlayer(Guid playerId)
		{
			lock (this.players.SyncRoot)
			{
				if (this.ContainsPlayer(playerId))
				{
					this.players.Remove(playerId);
				}
			}
		}

		/// <summary>
		/// Removes the specified player from this collection.
		/// </summary>
		/// <param name="player"></param>
        public void RemovePlayer(IPlayer player)
		{
		    this.RemovePlayer(player.PlayerId);
		}

		/// <summary>
		/// Determines whether [contains player] [the specified player].
		/// </summary>
		/// <param name="player">The player.</param>
		/// <returns></returns>
        public bool ContainsPlayer(IPlayer player)
		{
			return this.ContainsPlayer(player.PlayerId);
		}

		/// <summary>
		/// Determines whether [contains player] [the specified player ID].
		/// </summary>
		/// <param name="playerId">The player ID.</param>
		/// <returns></returns>
		public bool ContainsPlayer(Guid playerId)
		{
			bool ret = false;
			
            lock (this.players.SyncRoot)
			{
				ret = this.players.ContainsKey(playerId);
			}

		    return ret;
		}


		/// <summary>
		/// Determines whether [contains player] [the specified username].
		/// </summary>
		/// <param name="username">The username.</param>
		/// <returns>
		/// 	<c>true</c> if [contains player] [the specified username]; otherwise, <c>false</c>.
		/// </returns>
		public bool ContainsPlayer(string username)
		{
            bool ret = false;
            IPlayer player = this.GetPlayerByUsername(username);
            if (player != null)
            {
                // This check runs outside the lock, so the player found by name may already have
                // been removed.
                ret = this.players.ContainsKey(player.PlayerId);
            }
            return ret;
		}

		/// <summary>
		/// Returns all the players stored within this collection.
		/// </summary>
		/// <returns></returns>
        public System.Collections.ICollection GetPlayers()
		{
		    // The returned Values view is live and unlocked, so enumerating it while another
		    // thread writes to the table can throw.
		    return this.players.Values;
		}

		/// <summary>
		/// Gets the enumerator.
		/// </summary>
		/// <returns></returns>
		public System.Collections.IEnumerator GetEnumerator()
		{
			return this.players.Values.GetEnumerator();
		}

		/// <summary>
		/// Restituisce il player con id <paramref name="playerId" />.
		/// </summary>
		/// <param name="playerId"></param>
		/// <returns></returns>
        public IPlayer GetPlayerById( Guid playerId )
		{
            IPlayer ret = null;
			
            if (this.ContainsPlayer(playerId))
			{
				// The contains check and this read are not under one lock, so a concurrent remove
				// can make this return null.
				ret = (IPlayer)players[playerId];
			}

			return ret;
		}

		/// <summary>
		/// Gets the player ID.
		/// </summary>
		/// <param name="username">The username.</param>
		/// <returns></returns>
		public Guid GetPlayerId(string username)
		{
			Guid ret = Guid.Empty;
			// The name comparison ignores case using the current culture; a null username throws
			// here.
			string userString = username.ToLower();
			
            lock (this.players.SyncRoot)
			{
				foreach (IPlayer player in this.players.Values)
				{
					if (player.Username.ToLower() == userString)
					{
						ret = player.PlayerId;
						break;
					}
				}
			}

			return ret;
		}

		/// <summary>
		/// Gets the player by username.
		/// </summary>
		/// <param name="username">The username.</param>
		/// <returns></returns>
		public IPlayer GetPlayerByUsername(string username)
		{
			IPlayer ret = null;
			string userString = username.ToLower();
			
			lock (this.players.SyncRoot)
			{
				foreach (IPlayer player in this.players.Values)
				{
					// There is no break here, so when names clash the last match is returned;
					// GetPlayerId returns the first.
					if (player.Username.ToLower() == userString)
					{
						ret = player;
					}
				}
			}

			return ret;
		}


		/// <summary>
		/// Gets the player by position.
		/// </summary>
		/// <param name="position">The position.</param>
		/// <returns></returns>
		public IPlayer GetPlayerByPosition(OnTablePosition position)
		{
            IPlayer ret = null;

			lock (this.players.SyncRoot)
			{
                foreach (IPlayer player in this.players.Values)
				{
					if (player.TablePosition == position)
					{
						// When two players share a position, the last one found in hashtable order
						// wins.
						ret = player;
					}
				}
			}

			return ret;
		}
		#endregion
	}
}
