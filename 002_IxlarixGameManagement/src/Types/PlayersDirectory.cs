/*
 * Keeps one process-wide directory of players, built lazily on first use and reached through
 * static methods that forward to its PlayersCollection. Adding, removing and clearing run under
 * syncRoot and call Initialize or Destroy on the players they touch. Lookups and GetPlayers read
 * the collection without that lock.
 */
using System;
using log4net;
using System.Collections.Generic;

namespace Ixlarix.GameManagement.Types
{
	internal sealed class PlayersDirectory 
	{
		#region Members
	
		private static volatile PlayersDirectory instance = null;
		private static object syncRoot = new Object();

		private ILog logger;
		private PlayersCollection players;
		#endregion
		
		#region Properties
		public static int Count
		{
			get
			{
				return Instance.players.Count;
			}
		}
		/// <summary>
		/// Restituisce l'istanza del singleton "PlayersDirectory"
		/// </summary>
		private static PlayersDirectory Instance
		{
			// Double-checked creation: the outer test skips the lock once the instance exists, and
			// the inner test stops two threads that both saw null from building two instances.
			// volatile makes the finished instance visible to other threads.
			get
			{
				if (instance == null)
				{
					lock (syncRoot)
					{
						// Con questo lock perchè non è detto che sia stata 
						// creata un altra istanza nel frattempo
						if( instance == null )
						{
							instance = new PlayersDirectory();
						}
					}
				} 
				return instance;
			}
		}
		#endregion Properties
		#region Constructors

		private PlayersDirectory()
		{
			players = new PlayersCollection();
			logger = LogManager.GetLogger(this.GetType());
		}
		#endregion
		#region Public Methods

		public static void AddPlayer(IPlayer player)
		{
			lock(syncRoot)
			{
				bool contains = Instance.players.ContainsPlayer(player.PlayerId);

				if (!contains)
				{
					player.Initialize();
					Instance.players.AddPlayer(player);	
				}
				else
				{
					// A player with the same id is replaced: the stored player is destroyed and
					// removed, then the new one is initialized and added. If both are the same
					// object, it is destroyed and then initialized again. The nested lock in
					// RemovePlayer is re-entered by the same thread.
					PlayersDirectory.RemovePlayer(player.PlayerId);
					player.Initialize();
					Instance.players.AddPlayer(player);	
				}
			}
		}

		/// <summary>
		/// Add a player collection in the directory 
		/// </summary>
		/// <param name="playersCollection">Player Collection to add.</param>
		public static void AddPlayers(PlayersCollection playersCollection)
		{
			// Holding syncRoot for the whole loop keeps other locked calls from running between
			// the adds.
			lock(syncRoot)
			{
				foreach(IPlayer player in playersCollection)
				{
					PlayersDirectory.AddPlayer(player);
				}
			}
		}

		/// <summary>
		/// Clear the directory.
		/// </summary>
		public static void ClearPlayers()
		{
			lock(syncRoot)
			{
				foreach(IPlayer player in Instance.players)
				{
					player.Destroy();
				}

				Instance.players.ClearPlayers();	
			}
		}

		public static void RemovePlayer(Guid playerId)
		{
			lock(syncRoot)
			{
				if (Instance.players.ContainsPlayer(playerId))
				{
					IPlayer player = Instance.players.GetPlayerById(playerId);
					player.Destroy();

					Instance.players.RemovePlayer(playerId);	
				}
			}
		}
		public static void RemovePlayer(IPlayer player)
		{
			RemovePlayer(player.PlayerId);
		}

		public static bool ContainsPlayer(IPlayer player)
		{
			return ContainsPlayer(player.PlayerId);
		}
		public static bool ContainsPlayer(Guid playerId)
		{
			return Instance.players.ContainsPlayer(playerId); 
		}

		public static bool ContainsPlayer(string username)
		{
			bool result = false;
			result = Instance.players.ContainsPlayer(username); 
			return result;
		}

		public static IPlayer GetPlayerById(Guid playerId)
		{
			return Instance.players.GetPlayerById(playerId);
		}

		public static Guid GetPlayerId(string username)
		{
			return Instance.players.GetPlayerId(username);
		}

		/// <summary>
		/// Returns the live collection, not a copy, so callers see later changes and can alter it
		/// without syncRoot.
		/// </summary>
		public static PlayersCollection GetPlayers()
		{
			return Instance.players;
		}

		/// <summary>
		/// Ids for which GetPlayerById gives null are skipped, so the result may hold fewer players
		/// than there are ids.
		/// </summary>
		public static PlayersCollection GetPlayers(List<Guid> playerIds)
		{
			PlayersCollection players = new PlayersCollection();

			foreach (Guid playerId in playerIds)
			{
				IPlayer player = PlayersDirectory.GetPlayerById(playerId);
				if (player != null)
				{
					players.AddPlayer(player);
				}
			}

			return players;
		}


		#endregion Public Methods
	}
}
