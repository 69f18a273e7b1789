using System;

namespace Ixlarix.GameManagement.Types
{

    /// <summary>
    /// This class provide access to a list of player that are banned from the servers
    /// </summary>
    internal sealed class BannedPlayersDirectory
    {
        /// <summary>
        /// Volatile so the double-checked creation in Instance publishes a fully built object to
        /// other threads.
        /// </summary>
        private static volatile BannedPlayersDirectory instance = null;
        private log4net.ILog logger = null;
        private BannedPlayersCollection players = null;
        private static object syncRoot = new Object();


        /// <summary>
        /// Number of banned player
        /// </summary>
        public static int Count
        {
            get
            {
                // Read without taking syncRoot, so the count may be taken while another thread is
                // changing the list.
                return Instance.players.Count;
            }
        }

        /// <summary>
        /// Lazily creates the single shared directory; the second null check under the lock stops
        /// two threads from both creating it.
        /// </summary>
        private static BannedPlayersDirectory Instance
        {
            get
            {
                // Double null check
                if (instance == null)
                {
                    lock (syncRoot)
                    {
                        if (instance == null)
                            instance = new BannedPlayersDirectory();
                    }
                }

                return instance;
            }
        }


        private BannedPlayersDirectory()
        {
            this.players = new BannedPlayersCollection();
            this.logger = log4net.LogManager.GetLogger(this.GetType());
        }


        #region Public methods

        /// <summary>
        /// Check if the player is banned and if the suspension has been finised
        /// </summary>
        /// <param name="username"></param>
        /// <returns></returns>
        public static bool IsBanned(String username)
        {

            // The lookup and the later removal are separate steps, not one locked operation.
            if (ContainsPlayer(username))
            {
                BannedPlayer player = GetPlayerByUsername(username);
                // An expired ban is removed here, so checking a player also prunes the list as a
                // side effect.
                if (player.IsBanned())
                {
                    return true;
                }
                else
                {
                    // RemovePlayer takes the lock itself; since C# locks are re-entrant, calling
                    // it from code that already holds syncRoot is allowed.
                    RemovePlayer(username);
                    return false;
                }
            }

            return false;
        }


        /// <summary>
        /// Add player to the ban list
        /// </summary>
        /// <param name="player"></param>
        public static void AddPlayer(BannedPlayer player)
        {
            lock (syncRoot)
            {
                // A duplicate username replaces the stored entry, so the list never holds two
                // entries for one player.
                bool playerExists = Instance.players.ContainsPlayer(player.Username);
                if (!playerExists)
                {
                    Instance.players.AddPlayer(player);
                }
                else
                {
                    // If the player is already in the list the old reference is overwritten
                    RemovePlayer(player.Username);
                    // The replacement is added after the old entry is destroyed and removed, so
                    // the old object's resources are released first.
                    Instance.players.AddPlayer(player);
                }
            }
        }

        /// <summary>
        /// Add player, specified by his username, to the ban list
        /// </summary>
        /// <param name="username"></param>
        public static void AddPlayer(String username)
        {
            lock (syncRoot)
            {
                bool playerExists = Instance.players.ContainsPlayer(username);
                if (!playerExists)
                {
                    Instance.players.AddPlayer(username);
                }
                else
                {
                    // If the player is already in the list the old reference is overwritten
                    RemovePlayer(username);
                    Instance.players.AddPlayer(username);
                }

                // Any failure while starting the ban is swallowed, so the player stays listed even
                // if BanPlayer throws.
                try
                {
                    // Ban the players
                    instance.players.GetPlayerByUsername(username).BanPlayer();
                }
                catch { }
            } 
        }


        /// <summary>
        /// Wipe out the banned player list
        /// </summary>
        public static void ClearPlayers()
        {
            lock (syncRoot)
            {
                Instance.players.ClearPlayers();
            }
        }

        /// <summary>
        /// Remove banned player from the list
        /// </summary>
        /// <param name="username"></param>
        public static void RemovePlayer(String username)
        {
            lock (syncRoot)
            {
                if (Instance.players.ContainsPlayer(username))
                {
                    // Destroy runs before the entry leaves the list, while the object can still be
                    // found under its username.
                    BannedPlayer player = Instance.players.GetPlayerByUsername(username);
                    // Clear player resources before removing it
                    player.Destroy();
                    Instance.players.RemovePlayer(username);
                }
            }
        }

        /// <summary>
        /// Remove banned player from the list
        /// </summary>
        /// <param name="player"></param>
        public static void RemovePlayer(BannedPlayer player)
        {
            RemovePlayer(player.Username);
        }

        /// <summary>
        /// Check if player is in the ban list
        /// </summary>
        /// <param name="player"></param>
        /// <returns></returns>
        public static bool ContainsPlayer(BannedPlayer player)
        {
            return ContainsPlayer(player.Username);
        }

        /// <summary>
        /// Check if player is in the ban list
        /// </summary>
        /// <param name="username"></param>
        /// <returns></returns>
        public static bool ContainsPlayer(String username)
        {

            return Instance.players.ContainsPlayer(username);
        }


        /// <summary>
        /// Get banned player by username
        /// </summary>
        /// <param name="username"></param>
        /// <returns></returns>
        public static BannedPlayer GetPlayerByUsername(String username)
        {
            BannedPlayer player;

            player = Instance.players.GetPlayerByUsername(username);

            return player;
        }

        /// <summary>
        /// Get player collection
        /// </summary>
        /// <returns></returns>
        public static BannedPlayersCollection GetPlayers()
        {
            // Returns the live shared collection, so changes made through it bypass syncRoot.
            return Instance.players;
        }



        #endregion

    }
}
