namespace Ixlarix.GameManagement.Types
{
	using System;
	using System.Collections;


	/// <summary>
	/// A collection used to store the list of banned players
	/// </summary>
	public class BannedPlayersCollection : IEnumerable
	{

		/// <summary>
		/// Keyed by username, so a second player with the same username is never stored twice.
		/// </summary>
		private Hashtable bannedPlayers;

		/// <summary>
		/// Returns the count of banned players
		/// </summary>
		public int Count
		{
			get { return bannedPlayers.Count; }
		}

		/// <summary>
		/// Returns an object that can be used to synchronize access to the BannedPlayersCollection
		/// </summary>
		public object SyncRoot
		{
			get { return bannedPlayers.SyncRoot; }
		}

		/// <summary>
		/// Initializes a new instance of the BannedPlayersCollection class
		/// </summary>
		public BannedPlayersCollection()
		{
			// The synchronized wrapper makes single calls atomic, but check-then-act sequences
			// still lock SyncRoot explicitly.
			bannedPlayers = Hashtable.Synchronized( new Hashtable() );
		}

		/// <summary>
		/// Adds a player to the ones currently stored
		/// </summary>
		/// <param name="player">The BannedPlayer object to be added</param>
		/// <remarks>This method is thread safe</remarks>
		public void AddPlayer( BannedPlayer player )
		{
			// Lock spans the check and the Add so two threads cannot both pass the check and then
			// collide on Hashtable.Add, which throws on a duplicate key.
			lock( bannedPlayers.SyncRoot )
			{
				// A duplicate username is silently ignored and the first stored object is kept.
				if( !ContainsPlayer( player.Username ) )
				{
					bannedPlayers.Add( player.Username, player );
				}
			}
		}

		/// <summary>
		/// Adds a player to the ones currently stored
		/// </summary>
		/// <param name="username">The player's username to be added</param>
		/// <remarks>This method is thread safe</remarks>
		public void AddPlayer( string username )
		{
			BannedPlayer newPlayer = new BannedPlayer( username );
			AddPlayer( newPlayer );
		}

		/// <summary>
		/// Removes all the players stored in the collection
		/// </summary>
		public void ClearPlayers()
		{
			bannedPlayers.Clear();
		}

		/// <summary>
		/// Removes a player from the ones currently stored
		/// </summary>
		/// <param name="username">The player's username to be removed</param>
		/// <remarks>This method is thread safe</remarks>
		public void RemovePlayer( string username )
		{
			// Lock spans the check and the Remove; an unknown username is a no-op.
			lock( bannedPlayers.SyncRoot )
			{
				if( ContainsPlayer( username ) )
				{
					bannedPlayers.Remove( username );
				}
			}
		}

		/// <summary>
		/// Removes a player from the ones currently stored
		/// </summary>
		/// <param name="player">The BannedPlayer object to be removed</param>
		/// <remarks>This method is thread safe</remarks>
		public void RemovePlayer( BannedPlayer player )
		{
			RemovePlayer( player.Username );
		}

		/// <summary>
		/// Checks to see if a certain player is present in the collection
		/// </summary>
		/// <param name="player">The player Object</param>
		/// <returns>TRUE if the player is present, otherwise FALSE</returns>
		public bool ContainsPlayer( BannedPlayer player )
		{
			return ContainsPlayer( player.Username );
		}

		/// <summary>
		/// Checks to see if a certain player is present in the collection
		/// </summary>
		/// <param name="username">The player's username</param>
		/// <returns>TRUE if the player is present, otherwise FALSE</returns>
		public  bool ContainsPlayer( string username )
		{
			bool found = false;
			// Monitor locks are reentrant, so this is fine when called from inside AddPlayer or
			// RemovePlayer holding the same lock.
			lock( bannedPlayers.SyncRoot )
			{
				found = bannedPlayers.ContainsKey( username );
			}

			return found;
		}

		/// <summary>
		/// Returns the current players list
		/// </summary>
		/// <returns>An ICollection containing all the users currently stored</returns>
		public ICollection GetPlayers()
		{
			// Returns the live values view, not a snapshot; enumerating it while another thread
			// adds or removes throws unless callers lock SyncRoot.
			return bannedPlayers.Values;
		}

		/// <summary>
		/// Returns an IEnumerator for the current collection
		/// </summary>
		/// <returns>An IEnumerator object used to iterate the collection</returns>
		public IEnumerator GetEnumerator()
		{
			return bannedPlayers.Values.GetEnumerator();
		}

		/// <summary>
		/// Returns a BannedPlayer object searching by the player's username
		/// </summary>
		/// <param name="username">The player's username</param>
		/// <returns>BannedPlayer object if the username was found, otherwise NULL</returns>
		public BannedPlayer GetPlayerByUsername( string username )
		{
			BannedPlayer player = null;
			// The check and the read are not under one lock, so a concurrent removal between them
			// yields null from the indexer.
			if( ContainsPlayer( username ) )
			{
				player = (BannedPlayer)bannedPlayers[ username ];
			}

			return player;
		}
	}
}
