/*
 * Reads and writes per-player game statistics, match membership, friend and blacklist lists,
 * sponsors, levels and trial-serial records in a MySQL database, using ASP.NET Membership to turn
 * user names into the numeric user ids the tables store. Instance methods use the connection
 * string and game id that Initialize resolves once from the game configuration's default provider,
 * and the statistics queries filter on that game id. The static methods instead read the
 * mySqlConnectionString application setting, so they work without an instance. Most calls open
 * their own connection and close it in a finally block; transactions are used only where several
 * match rows must be added or removed together. The trial methods form a chain: ValidateTrial
 * looks up or creates a serial row, ManageTrial applies ban, expiry and abandon rules to it, and
 * the ban, counter and email helpers record and announce the outcome.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Xml;
using MySql.Data.MySqlClient;
using System.Configuration.Provider;
using System.Web.Profile;
using System.Web.Security;
using System.Configuration;
using DataGateway;
using FenbeBex;
using VelveMex.Debug;
using CalmeTec;
using Ixlarix.CommunicationLayer;
using Ixlarix.GameManagement.Types;
using Ixlarix.GameManagement.Server;

namespace Ixlarix.GameManagement.Gateways
{
    /// <summary>
    /// Derives from ProviderBase, but its set-up happens in the parameterless constructor through
    /// its own Initialize, not through a provider initialisation override. Configuration is
    /// therefore read as soon as an instance is created.
    /// </summary>
    public class PlayerDataGateway : ProviderBase
    {
        #region TrialConnectResponse enum

        /// <summary>
        /// Result of a trial connection check, returned by ManageTrial and ValidateTrial. Banned
        /// comes from a running timed ban or from reaching the first abandon threshold.
        /// PermanentBanned is returned while the abandon count is above the second threshold.
        /// Expired is returned once the trial period has run out.
        /// </summary>
        public enum TrialConnectResponse
        {
            OK = 1,
            Banned = 2,
            PermanentBanned = 3,
            Expired = 4
        }

        #endregion

        #region Private Constants

        /// <summary>
        /// Rows that link a user id to a match id, with an optional seat number in TablePosition;
        /// every match-membership method reads or writes this table.
        /// </summary>
        private static readonly string Players_TableName = "playersinmatch";
        /// <summary>
        /// Running totals per user and game. InsertUserScore writes them, and the single-value
        /// getters, GetRanking and GetBestUsersScore read them.
        /// </summary>
        private static readonly string UserStats_TableName = "userstats";
        /// <summary>
        /// Same layout as the main stats table; it holds the secondary ranking written by
        /// InsertUserSecondaryScore and paged by GetBestUsersSecondaryScore.
        /// </summary>
        private static readonly string UserStatsSecondary_TableName = "userstats_secondary";
        /// <summary>
        /// Monthly archive rows, identified by ArchiveDate, that GetHallOfFame reads.
        /// </summary>
        private static readonly string UserStatsHallOfFame_TableName = "userstats_archive";
        /// <summary>
        /// Monthly archive of the secondary ranking, read by GetSecondaryHallOfFame.
        /// </summary>
        private static readonly string UserStatsSecondaryHallOfFame_TableName = "userstats_secondary_archive";
        /// <summary>
        /// Joined in GetPlayersInMatch, so players are listed only for match ids that also have a
        /// row here.
        /// </summary>
        private static readonly string Match_TableName = "match";
        /// <summary>
        /// Link rows from a user (UserID) to a friend (FriendID); the friend id is joined to
        /// aspnet_users to get the name.
        /// </summary>
        private static readonly string UserFriendsList_TableName = "community_user_friends";
        /// <summary>
        /// Link rows from a user (UserID) to a blocked user (BlackListedID), joined the same way as
        /// the friend list.
        /// </summary>
        private static readonly string UserBlackList_TableName = "community_user_blacklist";
        /// <summary>
        /// Membership user table. It is read for friend and blacklist names and, by lowered user
        /// name, for the admin and hidden-observer flags.
        /// </summary>
        private static readonly string AspNetUsers_TableName = "aspnet_users";
        /// <summary>
        /// Profile table that is inner joined in the leaderboards and hall of fame, so only users
        /// whose UserAccountStatus is 1 appear there.
        /// </summary>
        private static readonly string AspNetProfilesSearchable_TableName = "aspnet_profile_searchable";

        #endregion

        #region private fields

        /// <summary>
        /// Set from the id that CreateGame returns for the configured game name. It is 1 when
        /// Initialize throws and 0 when no default provider is found. It is bound as ?GameID in the
        /// statistics queries and compared with ApplicationId in the friend and blacklist queries.
        /// </summary>
        private int gameID;

        /// <summary>
        /// Backing field for GameName; writing it directly would not update gameID.
        /// </summary>
        private string pGameName;

        /// <summary>
        /// Taken from the default provider's connectionString attribute and shared by every
        /// instance method; the static methods ignore it.
        /// </summary>
        private string connectionString;

        /// <summary>
        /// Created in Initialize from connectionString. The GameName setter calls it, so it must
        /// exist before GameName is assigned.
        /// </summary>
        private GameDataGateway gameDataGateway;

        #endregion

        #region public properties

        /// <summary>
        /// Setting the name has a side effect: CreateGame is called with the name and an empty
        /// second argument, and the id it returns becomes gameID. Changing the name therefore
        /// switches every later per-game query to that game's rows.
        /// </summary>
        public string GameName
        {
            get { return pGameName; }
            set
            {
                pGameName = value;
                // With gameDataGateway still null this throws NullReferenceException. Initialize
                // creates the gateway on the line before it assigns GameName.
                gameID = gameDataGateway.CreateGame(pGameName, string.Empty);
            }
        }

        #endregion

        #region public methods

        /// <summary>
        /// Inizializza il manager del gioco
        /// </summary>
        public PlayerDataGateway() : base()
        {
            // Runs during construction. Configuration or database errors in set-up are absorbed by
            // Initialize's catch and do not make construction fail.
            Initialize();
        }

        /// <summary>
        /// Resolves the default provider from the game configuration section, keeps its
        /// connectionString and gameName attributes, and resolves the game id through the GameName
        /// setter. Any exception leaves gameID at 1, with connectionString set only if it was read
        /// before the failure. If the default provider entry is null, nothing is assigned and
        /// gameID stays 0.
        /// </summary>
        public void Initialize()
        {
            try
            {
                GameConfiguration settings = GameConfiguration.GetConfig();
                
                // The entry is the one named by DefaultProvider; a null result skips all of the
                // assignments below.
                Provider providerSettings = (Provider)settings.Providers[settings.DefaultProvider];

                if (providerSettings != null)
                {
                    connectionString = providerSettings.Attributes["connectionString"];

                    gameDataGateway = new GameDataGateway(connectionString);

                    // Must come after the GameDataGateway is created above, because the setter
                    // calls CreateGame on it.
                    GameName = providerSettings.Attributes["gameName"];
                }
            }
            catch
            {
                // Fallback game id used when any step of set-up throws; later queries then run
                // against game 1.
                gameID = 1;
            }
        }

        /// <summary>
        /// recupera il numero di partite giocate dall'utente
        /// </summary>
        /// <param name="userName"></param>
        /// <returns></returns>
        public int GetMatchPlayedCount(string userName)
        {
            // Turns the name into the numeric ProviderUserKey that the stats table stores. For an
            // unknown name mu is null, and reading the key below throws a NullReferenceException,
            // which the MySqlException catch does not handle.
            System.Web.Security.MembershipUser mu = System.Web.Security.Membership.GetUser(userName);

            // -1 is returned when the user has no stats row for this game, so callers can tell
            // that apart from a real count of 0.
            int outCount = -1;

            // Each call creates its own connection and closes it in finally; no connection is kept
            // between calls.
            MySqlConnection conn = new MySqlConnection(connectionString);

            string sql = string.Concat("SELECT MatchPlayedCount FROM ",
                    UserStats_TableName,
                    " WHERE GameID = ?GameID AND UserId = ?UserId ");

            MySqlCommand cmd = new MySqlCommand(sql, conn);

            // Both keys are needed because every writer here keys the stats rows by game id and
            // user id.
            cmd.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;

            cmd.Parameters.Add("?UserId", MySqlDbType.Int32).Value = mu.ProviderUserKey;

            MySqlDataReader dr = null;

            try
            {
                conn.Open();

                // SingleRow asks the provider for at most one row, which matches the game-and-user
                // key.
                dr = cmd.ExecuteReader(System.Data.CommandBehavior.SingleRow);

                if (dr.HasRows)
                {
                    dr.Read();

                    // GetInt32 reads the first and only selected column.
                    outCount = dr.GetInt32(0);
                }
            }
            catch (MySqlException ex)
            {
                // Only MySqlException is caught and thrown again; the finally block still closes
                // the reader and the connection before it leaves.
                throw ex;
            }
            finally
            {
                // The reader is still null if Open or ExecuteReader threw, so it is checked before
                // it is closed.
                if (dr != null)
                    dr.Close();

                conn.Close();
            }

            return outCount;
        }

        /// <summary>
        /// Same lookup as GetMatchPlayedCount, applied to WonMatchCount: -1 when the user has no
        /// row for the current game, otherwise the stored count. MySQL errors reach the caller.
        /// </summary>
        public int GetWonMatchCount(string userName)
        {
            System.Web.Security.MembershipUser mu = System.Web.Security.Membership.GetUser(userName);

            int outCount = -1;

            MySqlConnection conn = new MySqlConnection(connectionString);

            string sql = string.Concat("SELECT WonMatchCount FROM ",
                                        UserStats_TableName,
                                        " WHERE GameID = ?GameID AND UserId = ?UserId ");

            MySqlCommand cmd = new MySqlCommand(sql, conn);

            cmd.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;

            cmd.Parameters.Add("?UserId", MySqlDbType.Int32).Value = mu.ProviderUserKey;

            MySqlDataReader dr = null;

            try
            {
                conn.Open();

                dr = cmd.ExecuteReader(System.Data.CommandBehavior.SingleRow);

                if (dr.HasRows)
                {
                    dr.Read();

                    outCount = (int)dr.GetInt32(0);
                }
            }
            catch (MySqlException ex)
            {
                throw ex;
            }
            finally
            {
                if (dr != null)
                    dr.Close();

                conn.Close();
            }

            // Nothing here keeps WonMatchCount in line with MatchPlayedCount; the value is
            // whatever the last writer stored.
            return outCount;
        }

        /// <summary>
        /// Get the total number of losts matches
        /// </summary>
        /// <param name="userName"></param>
        /// <returns></returns>
        public int GetLostMatchCount(string userName)
        {
            // Same game-and-user lookup as the other count getters, applied to LostMatchCount,
            // with the same -1 default.
            System.Web.Security.MembershipUser mu = System.Web.Security.Membership.GetUser(userName);

            int outCount = -1;

            MySqlConnection conn = new MySqlConnection(connectionString);

            // LostMatchCount is read as stored. It is not derived from played minus won.
            string sql = string.Concat("SELECT LostMatchCount FROM ",
                                            UserStats_TableName,
                                            " WHERE GameID = ?GameID AND UserId = ?UserId ");

            MySqlCommand cmd = new MySqlCommand(sql, conn);

            cmd.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;

            cmd.Parameters.Add("?UserId", MySqlDbType.Int32).Value = mu.ProviderUserKey;

            MySqlDataReader dr = null;

            try
            {
                conn.Open();

                dr = cmd.ExecuteReader(System.Data.CommandBehavior.SingleRow);

                if (dr.HasRows)
                {
                    dr.Read();

                    outCount = dr.GetInt32(0);
                }
            }
            catch (MySqlException ex)
            {
                throw ex;
            }
            finally
            {
                if (dr != null)
                    dr.Close();

                conn.Close();
            }

            return outCount;
        }

        /// <summary>
        /// Recupera la valore del punteggio 
        /// </summary>
        /// <param name="userName"></param>
        /// <returns></returns>
        public double GetScore(string userName)
        {
            System.Web.Security.MembershipUser mu = System.Web.Security.Membership.GetUser(userName);

            // Defaults to 0, not -1, so a user without a stats row looks the same as one whose
            // score is zero. GetRanking uses this value as it comes.
            double outScore = 0;

            MySqlConnection conn = new MySqlConnection(connectionString);

            string sql = string.Concat("SELECT Score FROM ",
                                            UserStats_TableName,
                                            " WHERE GameID = ?GameID AND UserId = ?UserId ");

            MySqlCommand cmd = new MySqlCommand(sql, conn);

            cmd.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;

            cmd.Parameters.Add("?UserId", MySqlDbType.Int32).Value = mu.ProviderUserKey;

            MySqlDataReader dr = null;

            try
            {
                conn.Open();

                dr = cmd.ExecuteReader(System.Data.CommandBehavior.SingleRow);

                if (dr.HasRows)
                {
                    dr.Read();

                    // Writers bind Score as MySqlDbType.Float; the value is returned widened to
                    // double.
                    outScore = dr.GetDouble(0);
                }
            }
            catch (MySqlException ex)
            {
                throw ex;
            }
            finally
            {
                if (dr != null)
                    dr.Close();

                conn.Close();
            }

            return outScore;
        }

        /// <summary>
        /// Recupera la classifica dell'utente
        /// </summary>
        /// <param name="userName"></param>
        /// <returns></returns>
        public int GetRanking(string userName)
        {
            System.Web.Security.MembershipUser mu = System.Web.Security.Membership.GetUser(userName);

            // The rank depends on the user's own score, which is fetched first with a separate
            // query and connection.
            double userScore = GetScore(userName);

            int outRank = 0;

            MySqlConnection conn = new MySqlConnection(connectionString);

            // Counts users in the same game whose score is strictly higher, and the rank is that
            // count plus one. Example: scores 90, 80, 80 and 70 give each 80 a count of 1 and rank
            // 2, and the 70 gets rank 4. Tied users share a rank and the following rank is
            // skipped.
            string sql = string.Concat("SELECT COUNT(UserId) FROM ",
                                        UserStats_TableName,
                                        " WHERE GameID = ?GameID AND Score > ?Score ORDER BY Score,MatchPlayedCount,WonMatchCount  DESC "
                                        );

            MySqlCommand cmd = new MySqlCommand(sql, conn);

            cmd.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;

            // A user with no stats row has a score of 0 here, so their rank is one more than the
            // number of users scoring above zero.
            cmd.Parameters.Add("?Score", MySqlDbType.Double).Value = userScore;

            MySqlDataReader dr = null;

            try
            {
                conn.Open();

                dr = cmd.ExecuteReader(System.Data.CommandBehavior.SingleRow);

                if (dr.HasRows)
                {
                    dr.Read();

                    // COUNT returns one row even when nobody scores higher; the count is then 0
                    // and the rank is 1.
                    outRank = dr.GetInt32(0) + 1;
                }
                else
                {
                    outRank = 1;
                }
            }
            catch (MySqlException ex)
            {
                throw ex;
            }
            finally
            {
                if (dr != null)
                    dr.Close();

                conn.Close();
            }

            return outRank;
        }

        /// <summary>
        /// Recupera il numero di volte che l'utente ha abbandonato una partita
        /// </summary>
        /// <param name="userName"></param>
        /// <returns></returns>
        public int GetAbandonCount(string userName)
        {
            System.Web.Security.MembershipUser mu = System.Web.Security.Membership.GetUser(userName);

            // -1 marks a missing stats row, as in the other count getters.
            int outCount = -1;

            MySqlConnection conn = new MySqlConnection(connectionString);

            // The InsertUserScore overloads write AbandonCount from their abandonCount argument;
            // the obsolete one copies it from the player's profile.
            string sql = string.Concat("SELECT AbandonCount FROM ",
                                        UserStats_TableName,
                                        " WHERE GameID = ?GameID AND UserId = ?UserId ");

            MySqlCommand cmd = new MySqlCommand(sql, conn);

            cmd.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;

            cmd.Parameters.Add("?UserId", MySqlDbType.Int32).Value = mu.ProviderUserKey;

            MySqlDataReader dr = null;

            try
            {
                conn.Open();

                dr = cmd.ExecuteReader(System.Data.CommandBehavior.SingleRow);

                if (dr.HasRows)
                {
                    dr.Read();

                    outCount = dr.GetInt32(0);
                }
            }
            catch (MySqlException ex)
            {
                throw ex;
            }
            finally
            {
                if (dr != null)
                    dr.Close();

                conn.Close();
            }

            return outCount;
        }

        /// <summary>
        /// Recupara il numero di abbandoni tecnici da parte dell'utente
        /// </summary>
        /// <param name="userName"></param>
        /// <returns></returns>
        public int GetTecnichalAbandonCount(string userName)
        {
            System.Web.Security.MembershipUser mu = System.Web.Security.Membership.GetUser(userName);

            // Same -1 convention for a missing row.
            int outCount = -1;

            MySqlConnection conn = new MySqlConnection(connectionString);

            // The non-obsolete writers always store 0 in TechnicalAbandonCount. Rows last written
            // by them read 0 here, whatever happened in play.
            string sql = string.Concat("SELECT TechnicalAbandonCount FROM ",
                                        UserStats_TableName,
                                        " WHERE GameID = ?GameID AND UserId = ?UserId ");

            MySqlCommand cmd = new MySqlCommand(sql, conn);

            cmd.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;

            cmd.Parameters.Add("?UserId", MySqlDbType.Int32).Value = mu.ProviderUserKey;

            MySqlDataReader dr = null;

            try
            {
                conn.Open();

                dr = cmd.ExecuteReader(System.Data.CommandBehavior.SingleRow);

                if (dr.HasRows)
                {
                    dr.Read();

                    outCount = dr.GetInt32(0);
                }
            }
            catch (MySqlException ex)
            {
                throw ex;
            }
            finally
            {
                if (dr != null)
                    dr.Close();

                conn.Close();
            }

            return outCount;
        }

        /// <summary>
        /// Recupara il livello di aderenza o fedelta dell'utente
        /// </summary>
        /// <param name="userName"></param>
        /// <returns></returns>
        public float GetFidelityIndex(string userName)
        {
            System.Web.Security.MembershipUser mu = System.Web.Security.Membership.GetUser(userName);

            // 0 is returned when the user has no stats row, the same as for a stored zero.
            float outIndex = (float)0;

            MySqlConnection conn = new MySqlConnection(connectionString);

            string sql = string.Concat("SELECT FidelityIndex FROM ",
                                        UserStats_TableName,
                                        " WHERE GameID = ?GameID AND UserId = ?UserId ");

            MySqlCommand cmd = new MySqlCommand(sql, conn);

            cmd.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;

            cmd.Parameters.Add("?UserId", MySqlDbType.Int32).Value = mu.ProviderUserKey;

            MySqlDataReader dr = null;

            try
            {
                conn.Open();

                dr = cmd.ExecuteReader(System.Data.CommandBehavior.SingleRow);

                if (dr.HasRows)
                {
                    dr.Read();

                    // GetFloat reads the column as single precision, the same width the writers
                    // bind it with.
                    outIndex = (float)dr.GetFloat(0);
                }
            }
            catch (MySqlException ex)
            {
                throw ex;
            }
            finally
            {
                if (dr != null)
                    dr.Close();

                conn.Close();
            }

            return outIndex;
        }

        /// <summary>
        /// Recupara l'indica di sospensione per eccessivo numero di abbandoni tecnici da parte dell'utente
        /// </summary>
        /// <param name="userName"></param>
        /// <returns></returns>
        public float GetSuspensionMatchIndex(string userName)
        {
            System.Web.Security.MembershipUser mu = System.Web.Security.Membership.GetUser(userName);

            // 0 when no row exists for the user and game.
            float outIndex = (float)0;

            MySqlConnection conn = new MySqlConnection(connectionString);

            // The schema column is spelled SuspentionMatchIndex. Every writer except the obsolete
            // InsertUserScore stores 0 in it.
            string sql = string.Concat("SELECT SuspentionMatchIndex FROM ",
                                        UserStats_TableName,
                                        " WHERE GameID = ?GameID AND UserId = ?UserId ");

            MySqlCommand cmd = new MySqlCommand(sql, conn);

            cmd.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;

            cmd.Parameters.Add("?UserId", MySqlDbType.Int32).Value = mu.ProviderUserKey;

            MySqlDataReader dr = null;

            try
            {
                conn.Open();

                dr = cmd.ExecuteReader(System.Data.CommandBehavior.SingleRow);

                if (dr.HasRows)
                {
                    dr.Read();

                    outIndex = (float)dr.GetFloat(0);
                }
            }
            catch (MySqlException ex)
            {
                throw ex;
            }
            finally
            {
                if (dr != null)
                    dr.Close();

                conn.Close();
            }

            return outIndex;
        }

        /// <summary>
        /// Recupera se il giocatore è nella tavola per la partita richiesta
        /// </summary>
        /// <param name="userName"></param>
        /// <param name="matchID"></param>
        /// <returns>True se è nella tabella per la partita richiesta oppure False se non è nella tabella </returns>
        public bool IsPlayerInMatch(string userName, int matchID)
        {
            // There is no game filter here: the match id alone identifies the rows, unlike the
            // statistics queries.
            System.Web.Security.MembershipUser mu = System.Web.Security.Membership.GetUser(userName);

            bool outIsPlayerInMatch = false;

            MySqlConnection conn = new MySqlConnection(connectionString);
            try
            {
                // Counts rows for this user id and match id; any count above zero means the user
                // is in the match, so duplicate rows still give true.
                MySqlCommand cmd = new MySqlCommand("SELECT Count(*) FROM " + Players_TableName + " WHERE UserId = ?UserId AND MatchID = ?MatchID", conn);
                cmd.Parameters.Add("?UserId", MySqlDbType.Int32).Value = mu.ProviderUserKey;
                cmd.Parameters.Add("?MatchID", MySqlDbType.Int32).Value = matchID;

                conn.Open();

                // COUNT comes back as a 64-bit integer, so it is converted before the comparison.
                int playerInMatch = Convert.ToInt32(cmd.ExecuteScalar());
                
                if (playerInMatch > 0)
                    outIsPlayerInMatch = true;
            }
            catch (Exception ex)
            {
                // Every exception is thrown again, including the NullReferenceException for an
                // unknown user name; the connection still closes in finally.
                throw ex;
            }
            finally
            {
                conn.Close();
            }

            return outIsPlayerInMatch;
        }

        /// <summary>
        /// Add each player contained into the array of usernames into the new match  
        /// </summary>
        /// <param name="usernames"></param>
        /// <param name="matchID"></param>
        public void AddPlayersToMatch(string[] usernames, int matchID)
        {
            MySqlConnection conn = new MySqlConnection(connectionString);

            // One parameterised INSERT is prepared once and run again for each user with new
            // parameter values, all inside one transaction.
            MySqlCommand cmd = new MySqlCommand("INSERT INTO " + Players_TableName + " (UserId, MatchID, TablePosition) VALUES (?UserId, ?MatchID, ?TablePosition)", conn);

            MySqlParameter paramUserId = cmd.Parameters.Add("?UserId", MySqlDbType.Int32);

            MySqlParameter paramMatchID = cmd.Parameters.Add("?MatchID", MySqlDbType.Int32);

            MySqlParameter paramTablePosition = cmd.Parameters.Add("?TablePosition", MySqlDbType.Int32);

            // Declared outside try so the catch can roll back. It is still null if Open fails.
            MySqlTransaction transaction = null;
            try
            {
                conn.Open();

                // Binding the command to the transaction makes every insert in the loop part of
                // it.
                transaction = conn.BeginTransaction();

                cmd.Transaction = transaction;

                // The array index gives the seat. For usernames [a, b, c], a gets TablePosition 1,
                // b gets 2 and c gets 3, which is the order GetPlayersInMatch returns them in.
                for (int i = 0; i < usernames.Length; i++)
                {
                    string username = usernames[i];

                    // The check runs on its own connection and is not part of this transaction.
                    // Throwing here rolls back every insert made earlier in the loop, so either
                    // all names are added or none.
                    if (IsPlayerInMatch(username, matchID))
                        throw new Exception("Il giocatore è già nella partita.");
                    
                    MembershipUser mu = Membership.GetUser(username);
                    // Convert.ToInt32 accepts whatever numeric type the provider key is boxed as.
                    // An unknown name makes mu null and throws here, which also rolls back the
                    // batch.
                    int username_int = Convert.ToInt32(mu.ProviderUserKey);
                    paramUserId.Value = username_int;
                    paramMatchID.Value = matchID;
                    paramTablePosition.Value = i + 1;

                    cmd.ExecuteNonQuery();
                }

                // None of the new rows are committed before this point, so a failure anywhere in
                // the loop leaves the table unchanged.
                transaction.Commit();
            }
            catch (Exception ex)
            {
                try
                {
                    // Rollback can itself throw, for example when transaction is still null
                    // because Open failed. The empty catch keeps that error from replacing the
                    // original one thrown below.
                    transaction.Rollback();
                }
                catch { }

                // The message is copied into a new plain Exception with the original as
                // InnerException. Callers must look inside it to find the database error.
                throw new Exception(ex.Message, ex);
            }
            finally
            {
                conn.Close();
            }
        }

        /// <summary>
        /// Adds one user to a match. The membership check uses a separate connection; an existing
        /// row makes the method throw before it opens a connection of its own.
        /// </summary>
        public void AddPlayerToMatch(string username, int matchID)
        {
            //se l'utente è già presente esce dal metodo altrimenti prosegue l'esecuzione
            if (IsPlayerInMatch(username, matchID))
                throw new Exception("Il giocatore è già nella partita.");

            MySqlConnection conn = new MySqlConnection(connectionString);

            // The match id is written into the MatchID column and TablePosition is left unset. Rows
            // added here are not ordered by GetPlayersInMatch the way AddPlayersToMatch rows are.
            MySqlCommand cmd = new MySqlCommand("INSERT INTO " + Players_TableName + " (UserId, MatchID) VALUES (?UserId, ?MatchID)", conn);

            MySqlParameter paramUserId = cmd.Parameters.Add("?UserId", MySqlDbType.Int32);

            MySqlParameter paramMatchID = cmd.Parameters.Add("?MatchID", MySqlDbType.Int32);

            MySqlTransaction transaction = null;
            try
            {
                conn.Open();

                // The transaction covers a single insert. On failure the catch rolls it back
                // before throwing again.
                transaction = conn.BeginTransaction();

                cmd.Transaction = transaction;

                // The (int) cast unboxes ProviderUserKey, so the key must be a boxed int, a
                // stricter rule than the Convert.ToInt32 in AddPlayersToMatch. A null user from an
                // unknown name throws here, and that error is rolled back and wrapped below.
                int username_int = (int)Membership.GetUser(username).ProviderUserKey;

                paramUserId.Value = username_int;

                paramMatchID.Value = matchID;

                cmd.ExecuteNonQuery();

                transaction.Commit();
            }
            catch (Exception ex)
            {
                try
                {
                    transaction.Rollback();
                }
                catch { }

                // Wrapped in a plain Exception, as in AddPlayersToMatch, with the original kept as
                // InnerException.
                throw new Exception(ex.Message, ex);
            }
            finally
            {
                conn.Close();
            }
        }

        /// <summary>
        /// Reports whether a stats row exists for the user in the current game. Unlike the count
        /// getters it logs a MySqlException and returns false, so a database error looks the same
        /// as a missing row.
        /// </summary>
        public bool ExistsUserScore(string userName)
        {
            MembershipUser mu = Membership.GetUser(userName);

            bool outExists = false;

            MySqlConnection conn = new MySqlConnection(connectionString);

            string sql = string.Concat("SELECT UserId FROM ",
                                        UserStats_TableName,
                                        " WHERE GameID = ?GameID AND UserId = ?UserId ");

            MySqlCommand cmd = new MySqlCommand(sql, conn);

            cmd.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;

            cmd.Parameters.Add("?UserId", MySqlDbType.Int32).Value = mu.ProviderUserKey;

            MySqlDataReader dr = null;

            try
            {
                conn.Open();

                dr = cmd.ExecuteReader(System.Data.CommandBehavior.SingleRow);

                // HasRows alone decides the result; the selected UserId is never read.
                if (dr.HasRows)
                    outExists = true;

            }
            catch (MySqlException ex)
            {
                ExceptionLogger.Instance.Log(ex, " ExistsUserScore ");
            }
            finally
            {
                if (dr != null)
                    dr.Close();

                conn.Close();
            }
            
            return outExists;
        }

        /// <summary>
        /// Copies the statistics held in the user's profile into the stats table, and uses
        /// ExistsUserScore to choose between insert and update. Unlike the newer overload it keeps
        /// the user name's original case and copies TechnicalAbandonCount and SuspensionMatchIndex
        /// from the profile instead of writing 0.
        /// </summary>
        [Obsolete("use InsertUserScore(string username, bool isNew, int matchPlayedCount, int wonMatchCount, int lostMatchCount, float score, int abandonCount, float fidelityIndex) instead")]
        public void InsertUserScore(string username)
        {
            MembershipUser mu = Membership.GetUser(username);

            // An unknown user name leaves mu null, and the method then writes nothing.
            if (mu != null)
            {
                // ProfileBase.Create builds the profile through the configured profile class, so
                // the cast requires that class to be ServerPlayerProfile or a type derived from
                // it.
                ServerPlayerProfile serverPlayerProfile = (ServerPlayerProfile)ProfileBase.Create(username);

                // When ExistsUserScore swallows a database error it returns false, and this method
                // takes the insert path.
                if (!ExistsUserScore(username))
                {
                    // insert
                    MySqlConnection conn = new MySqlConnection(connectionString);

                    // Writes all twelve columns, with LastUpdateDate set to the current UTC time.
                    MySqlCommand cmd = new MySqlCommand("INSERT INTO " + UserStats_TableName + " (GameID, UserId, MatchPlayedCount, WonMatchCount, LostMatchCount, Score, AbandonCount, TechnicalAbandonCount, FidelityIndex, SuspentionMatchIndex, LastUpdateDate, Username) " +
                        " VALUES (?GameID, ?UserId, ?MatchPlayedCount, ?WonMatchCount, ?LostMatchCount, ?Score, ?AbandonCount, ?TechnicalAbandonCount, ?FidelityIndex, ?SuspentionMatchIndex, ?LastUpdateDate, ?Username)", conn);

                    cmd.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
                    cmd.Parameters.Add("?UserId", MySqlDbType.Int32).Value = mu.ProviderUserKey;
                    cmd.Parameters.Add("?MatchPlayedCount", MySqlDbType.Int32).Value = serverPlayerProfile.MatchPlayedCount;
                    cmd.Parameters.Add("?WonMatchCount", MySqlDbType.Int32).Value = serverPlayerProfile.WonMatchCount;
                    cmd.Parameters.Add("?LostMatchCount", MySqlDbType.Int32).Value = serverPlayerProfile.LostMatchCount;
                    cmd.Parameters.Add("?Score", MySqlDbType.Float).Value = serverPlayerProfile.Score;
                    cmd.Parameters.Add("?AbandonCount", MySqlDbType.Int32).Value = serverPlayerProfile.AbandonCount;
                    cmd.Parameters.Add("?TechnicalAbandonCount", MySqlDbType.Int32).Value = serverPlayerProfile.TecnichalAbandonCount;
                    cmd.Parameters.Add("?FidelityIndex", MySqlDbType.Float).Value = serverPlayerProfile.FidelityIndex;
                    cmd.Parameters.Add("?SuspentionMatchIndex", MySqlDbType.Float).Value = serverPlayerProfile.SuspensionMatchIndex;
                    cmd.Parameters.Add("?LastUpdateDate", MySqlDbType.DateTime).Value = DateTime.UtcNow;
                    cmd.Parameters.Add("?Username", MySqlDbType.VarChar, 255).Value = username;

                    try
                    {
                        conn.Open();

                        int rowAffected = cmd.ExecuteNonQuery();

                        // The ProviderException thrown here is not a MySqlException, so it would
                        // pass the catch below and reach the caller.
                        if (rowAffected < 0)
                            throw new ProviderException("Impossibile creare il punteggio per l'utente");
                    }
                    catch (MySqlException ex)
                    {
                        // MySQL errors are logged and swallowed, so the caller gets no sign that
                        // the write failed.
                        ExceptionLogger.Instance.Log(ex, "InsertUserScore ");
                    }
                    finally
                    {
                        conn.Close();
                    }
                }
                else
                {
                    //update
                    MySqlConnection conn = new MySqlConnection(connectionString);

                    // The update replaces the stored totals with the profile's values; it does not
                    // add to them. The row is located by game id and user id.
                    MySqlCommand cmd = new MySqlCommand("UPDATE " + UserStats_TableName + " SET MatchPlayedCount = ?MatchPlayedCount, " +
                        " WonMatchCount = ?WonMatchCount, " +
                        " LostMatchCount = ?LostMatchCount, " +
                        " Score = ?Score, " +
                        " AbandonCount = ?AbandonCount, " +
                        " TechnicalAbandonCount = ?TechnicalAbandonCount , " +
                        " FidelityIndex = ?FidelityIndex, " +
                        " SuspentionMatchIndex = ?SuspentionMatchIndex, " +
                        " LastUpdateDate = ?LastUpdateDate, " +
                        " Username = ?Username " +
                        " WHERE GameID = ?GameID AND UserId = ?UserId", conn);
                    
                    cmd.Parameters.Add("?MatchPlayedCount", MySqlDbType.Int32).Value = serverPlayerProfile.MatchPlayedCount;
                    cmd.Parameters.Add("?WonMatchCount", MySqlDbType.Int32).Value = serverPlayerProfile.WonMatchCount;
                    cmd.Parameters.Add("?LostMatchCount", MySqlDbType.Int32).Value = serverPlayerProfile.LostMatchCount;
                    cmd.Parameters.Add("?Score", MySqlDbType.Float).Value = serverPlayerProfile.Score;
                    cmd.Parameters.Add("?AbandonCount", MySqlDbType.Int32).Value = serverPlayerProfile.AbandonCount;
                    cmd.Parameters.Add("?TechnicalAbandonCount", MySqlDbType.Int32).Value = serverPlayerProfile.TecnichalAbandonCount;
                    cmd.Parameters.Add("?FidelityIndex", MySqlDbType.Float).Value = serverPlayerProfile.FidelityIndex;
                    cmd.Parameters.Add("?SuspentionMatchIndex", MySqlDbType.Float).Value = serverPlayerProfile.SuspensionMatchIndex;
                    cmd.Parameters.Add("?LastUpdateDate", MySqlDbType.DateTime).Value = DateTime.UtcNow;
                    cmd.Parameters.Add("?Username", MySqlDbType.VarChar, 255).Value = username;
                    // The WHERE parameters are added last. Parameters are matched by name, so the
                    // order in which they are added does not matter.
                    cmd.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
                    cmd.Parameters.Add("?UserId", MySqlDbType.Int32).Value = mu.ProviderUserKey;

                    try
                    {
                        conn.Open();

                        int rowAffected = cmd.ExecuteNonQuery();

                        if (rowAffected < 0)
                            throw new ProviderException("Non è possibile aggiornare il punteggio per l'utente");

                    }
                    catch (MySqlException ex)
                    {
                        ExceptionLogger.Instance.Log(ex, "InsertUserScore ");
                    }
                    finally
                    {
                        conn.Close();
                    }
                }
            }
        }

        /// <summary>
        /// Recupera la classifica completa di tutti gli utenti
        /// </summary>
        /// <returns></returns>
        public ArrayList GetBestUsersScore(int pageIndex, int pageSize, SortUserStatsBy sortBy, out int totalRecords)
        {
            ArrayList outBestUsers = new ArrayList();

            // Starts at 0 so a failed count query still leaves a defined value in the out
            // parameter.
            totalRecords = 0;

            // lowerBound is the zero-based row offset used by LIMIT. Page 3 with pageSize 20 gives
            // (3 - 1) * 20 = 40, so rows 41 to 60 are returned. A pageIndex of 0 or below is
            // treated as the first page.
            int lowerBound = 0;

            if (pageIndex > 0)
                lowerBound = (pageIndex - 1) * pageSize;

            string sql = string.Empty;
            string sqlCount = string.Empty;
            
            // sortBy only changes the ORDER BY. Each order uses the remaining columns to break
            // ties, and any value not listed sorts like Score.
            switch (sortBy)
            {
                case SortUserStatsBy.Score:
                    // The offset and page size are integers formatted into the SQL text as LIMIT
                    // literals; only the game id is a bound parameter.
                    sql = string.Format("SELECT *" +
                        " FROM {0} U INNER JOIN {3} P ON U.UserId = P.UserID" +
                        " WHERE U.GameID = ?GameID AND P.UserAccountStatus = 1 " +
                        " ORDER BY U.Score DESC, MatchPlayedCount DESC, WonMatchCount DESC, FidelityIndex DESC LIMIT {1},{2}",
                                        UserStats_TableName,
                                        lowerBound,
                                        pageSize,
                                        AspNetProfilesSearchable_TableName);
                    break;
                case SortUserStatsBy.MatchPlayedCount:
                    sql = string.Format("SELECT *" +
                        " FROM {0} U INNER JOIN {3} P ON U.UserId = P.UserID" +
                        " WHERE U.GameID = ?GameID AND P.UserAccountStatus = 1 " +
                        " ORDER BY MatchPlayedCount DESC, U.Score DESC, WonMatchCount DESC, FidelityIndex DESC LIMIT {1},{2}",
                                        UserStats_TableName,
                                        lowerBound,
                                        pageSize,
                                        AspNetProfilesSearchable_TableName);
                    break;
                case SortUserStatsBy.FidelityIndex:
                    sql = string.Format("SELECT *" +
                        " FROM {0} U INNER JOIN {3} P ON U.UserId = P.UserID" +
                        " WHERE U.GameID = ?GameID AND P.UserAccountStatus = 1 " +
                        " ORDER BY FidelityIndex DESC, MatchPlayedCount DESC, U.Score DESC, WonMatchCount DESC LIMIT {1},{2}",
                                        UserStats_TableName,
                                        lowerBound,
                                        pageSize,
                                        AspNetProfilesSearchable_TableName);
                    break;
                default:
                    sql = string.Format("SELECT *" +
                        " FROM {0} U INNER JOIN {3} P ON U.UserId = P.UserID" +
                        " WHERE U.GameID = ?GameID AND P.UserAccountStatus = 1 " +
                        " ORDER BY U.Score DESC, MatchPlayedCount DESC, WonMatchCount DESC, FidelityIndex DESC LIMIT {1},{2}",
                                        UserStats_TableName,
                                        lowerBound,
                                        pageSize,
                                        AspNetProfilesSearchable_TableName);
                    break;
            }

            // Counts the same joined and filtered rows without LIMIT, so the caller can work out
            // the number of pages.
            sqlCount = string.Format("SELECT COUNT(*)" +
                        " FROM {0} U INNER JOIN {1} P ON U.UserId = P.UserID" +
                        " WHERE U.GameID = ?GameID AND P.UserAccountStatus = 1 ",
                                        UserStats_TableName,
                                        AspNetProfilesSearchable_TableName);

            MySqlConnection conn = new MySqlConnection(connectionString);

            MySqlCommand cmd = new MySqlCommand(sql, conn);

            cmd.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;

            MySqlDataReader dr = null;

            // position is the 1-based rank of the first row on this page. Page 1 starts at 1, and
            // page 3 of 20 starts at 40 + 1 = 41. Each row then adds one, so users tied in the
            // sort still get different positions.
            int position = 0;

            if (pageIndex == 1)
                position = pageIndex;
            else
                position = lowerBound + 1;

            try
            {
                conn.Open();

                dr = cmd.ExecuteReader();

                while (dr.Read())
                {
                    UserStats userStats = new UserStats();
                    userStats.GameID = gameID;
                    userStats.UserId = Convert.ToInt32(dr["UserId"]);
                    userStats.Username = Convert.ToString(dr["Username"]);
                    userStats.MatchPlayedCount = Convert.ToInt32(dr["MatchPlayedCount"]);
                    userStats.WonMatchCount = Convert.ToInt32(dr["WonMatchCount"]);
                    userStats.LostMatchCount = Convert.ToInt32(dr["LostMatchCount"]);
                    // Score is stored as a float but turned into a whole number here.
                    // Convert.ToInt32 rounds to the nearest integer and sends halves to the even
                    // neighbour, so 12.5 becomes 12 and 13.5 becomes 14.
                    userStats.Score = Convert.ToInt32(dr["Score"]);
                    userStats.AbandonCount = Convert.ToInt32(dr["AbandonCount"]);
                    userStats.TechnicalAbandonCount = Convert.ToInt32(dr["TechnicalAbandonCount"]);
                    // The cast unboxes the value, so the column must come back as a
                    // single-precision value; any other boxed type throws InvalidCastException.
                    userStats.FidelityIndex = (float)dr["FidelityIndex"];
                    userStats.SuspentionMatchIndex = (float)dr["SuspentionMatchIndex"];
                    userStats.LastUpdateDate = Convert.ToDateTime(dr["LastUpdateDate"]);
                    // Positions are handed out in read order, after the SQL sort and paging.
                    userStats.Position = position;

                    outBestUsers.Add(userStats);

                    position++;
                }

                // The first reader must be closed before the count command runs, because the
                // connection serves only one open reader at a time.
                dr.Close();

                cmd = new MySqlCommand(sqlCount, conn);

                cmd.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;

                dr = cmd.ExecuteReader();

                // COUNT(*) always produces one row, so the result of Read is not checked.
                dr.Read();

                totalRecords = Convert.ToInt32(dr[0]);
            }
            catch (MySqlException ex)
            {
                // Errors are logged and swallowed. The caller gets the rows read so far, and
                // totalRecords stays 0 if the count query did not finish.
                ExceptionLogger.Instance.Log(ex.ToString(), "PlayerDataGateway - GetBestUsersScore");
            }
            finally
            {
                if (dr != null)
                    dr.Close();

                conn.Close();
            }

            return outBestUsers;
        }

        /// <summary>
        /// Insert the user score
        /// </summary>
        /// <param name="username"></param>
        /// <param name="isNew"></param>
        /// <param name="matchPlayedCount"></param>
        /// <param name="wonMatchCount"></param>
        /// <param name="lostMatchCount"></param>
        /// <param name="score"></param>
        /// <param name="abandonCount"></param>
        /// <param name="fidelityIndex"></param>
        public void InsertUserScore(string username, bool isNew, int matchPlayedCount, int wonMatchCount, int lostMatchCount, float score, int abandonCount, float fidelityIndex)
        {
            // An unknown user name is ignored and nothing is written.
            MembershipUser mu = Membership.GetUser(username);

            if (mu != null)
            {
                // isNew picks INSERT or UPDATE without looking at the table. With isNew false and
                // no existing row, the UPDATE matches nothing and the call writes nothing without
                // reporting it.
                if (isNew)
                {
                    // insert
                    MySqlConnection conn = new MySqlConnection(connectionString);

                    MySqlCommand cmd = new MySqlCommand("INSERT INTO " + UserStats_TableName + " (GameID, UserId, MatchPlayedCount, WonMatchCount, LostMatchCount, Score, AbandonCount, TechnicalAbandonCount, FidelityIndex, SuspentionMatchIndex, LastUpdateDate, Username) " +
                        " VALUES (?GameID, ?UserId, ?MatchPlayedCount, ?WonMatchCount, ?LostMatchCount, ?Score, ?AbandonCount, ?TechnicalAbandonCount, ?FidelityIndex, ?SuspentionMatchIndex, ?LastUpdateDate, ?Username)", conn);

                    cmd.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
                    cmd.Parameters.Add("?UserId", MySqlDbType.Int32).Value = mu.ProviderUserKey;
                    cmd.Parameters.Add("?MatchPlayedCount", MySqlDbType.Int32).Value = matchPlayedCount;
                    cmd.Parameters.Add("?WonMatchCount", MySqlDbType.Int32).Value = wonMatchCount;
                    cmd.Parameters.Add("?LostMatchCount", MySqlDbType.Int32).Value = lostMatchCount;
                    cmd.Parameters.Add("?Score", MySqlDbType.Float).Value = score;
                    cmd.Parameters.Add("?AbandonCount", MySqlDbType.Int32).Value = abandonCount;
                    // This overload always writes 0 to TechnicalAbandonCount and
                    // SuspentionMatchIndex, on insert and on update.
                    cmd.Parameters.Add("?TechnicalAbandonCount", MySqlDbType.Int32).Value = 0;
                    cmd.Parameters.Add("?FidelityIndex", MySqlDbType.Float).Value = fidelityIndex;
                    cmd.Parameters.Add("?SuspentionMatchIndex", MySqlDbType.Float).Value = 0;
                    cmd.Parameters.Add("?LastUpdateDate", MySqlDbType.DateTime).Value = DateTime.UtcNow;
                    // The user name is stored in lower case, which matches the LCase(Username)
                    // lookups in the daily and monthly score readers.
                    cmd.Parameters.Add("?Username", MySqlDbType.VarChar, 255).Value = username.ToLower();

                    try
                    {
                        conn.Open();

                        int rowAffected = cmd.ExecuteNonQuery();

                        if (rowAffected < 0)
                            throw new ProviderException("Impossibile creare il punteggio per l'utente");
                    }
                    catch (MySqlException ex)
                    {
                        ExceptionLogger.Instance.Log(ex, "InsertUserScore ");
                    }
                    finally
                    {
                        conn.Close();
                    }
                }
                else
                {
                    //update
                    MySqlConnection conn = new MySqlConnection(connectionString);

                    // The arguments replace the stored totals, so they must already be cumulative
                    // figures rather than per-match increments.
                    MySqlCommand cmd = new MySqlCommand("UPDATE " + UserStats_TableName + " SET MatchPlayedCount = ?MatchPlayedCount, " +
                        " WonMatchCount = ?WonMatchCount, " +
                        " LostMatchCount = ?LostMatchCount, " +
                        " Score = ?Score, " +
                        " AbandonCount = ?AbandonCount, " +
                        " TechnicalAbandonCount = ?TechnicalAbandonCount , " +
                        " FidelityIndex = ?FidelityIndex, " +
                        " SuspentionMatchIndex = ?SuspentionMatchIndex, " +
                        " LastUpdateDate = ?LastUpdateDate, " +
                        " Username = ?Username " +
                        " WHERE GameID = ?GameID AND UserId = ?UserId", conn);

                    cmd.Parameters.Add("?MatchPlayedCount", MySqlDbType.Int32).Value = matchPlayedCount;
                    cmd.Parameters.Add("?WonMatchCount", MySqlDbType.Int32).Value = wonMatchCount;
                    cmd.Parameters.Add("?LostMatchCount", MySqlDbType.Int32).Value = lostMatchCount;
                    cmd.Parameters.Add("?Score", MySqlDbType.Float).Value = score;
                    cmd.Parameters.Add("?AbandonCount", MySqlDbType.Int32).Value = abandonCount;
                    cmd.Parameters.Add("?TechnicalAbandonCount", MySqlDbType.Int32).Value = 0;
                    cmd.Parameters.Add("?FidelityIndex", MySqlDbType.Float).Value = fidelityIndex;
                    cmd.Parameters.Add("?SuspentionMatchIndex", MySqlDbType.Float).Value = 0;
                    cmd.Parameters.Add("?LastUpdateDate", MySqlDbType.DateTime).Value = DateTime.UtcNow;
                    cmd.Parameters.Add("?Username", MySqlDbType.VarChar, 255).Value = username.ToLower();
                    cmd.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
                    cmd.Parameters.Add("?UserId", MySqlDbType.Int32).Value = mu.ProviderUserKey;

                    try
                    {
                        conn.Open();

                        int rowAffected = cmd.ExecuteNonQuery();

                        if (rowAffected < 0)
                            throw new ProviderException("Non è possibile aggiornare il punteggio per l'utente");

                    }
                    catch (MySqlException ex)
                    {
                        ExceptionLogger.Instance.Log(ex, "InsertUserScore ");
                    }
                    finally
                    {
                        conn.Close();
                    }
                }
            }
        }

        /// <summary>
        /// Writes today's figures to userstats_daily, keyed by game id, user id and a Day string
        /// built from today's local date. isNew chooses insert or update, and the partners list is
        /// stored in lower case with the row.
        /// </summary>
        public void InsertUserDailyScore(string username, bool isNew, int matchPlayedCount, int wonMatchCount, int lostMatchCount, float score, int abandonCount, float fidelityIndex, string partners)
        {
            MembershipUser mu = Membership.GetUser(username);

            if (mu != null)
            {
                // FormatData turns the local short date string into the Day key, bound below as an
                // 8-character VarChar. GetUserDailyScore builds its key the same way, so both
                // refer to the same day. Day uses local time while LastUpdateDate uses UTC, so
                // near midnight the two can fall on different dates.
                string roundDate = DBFunctions.FormatData(DateTime.Now.ToShortDateString());

                if (isNew)
                {
                    // insert
                    MySqlConnection conn = new MySqlConnection(connectionString);

                    MySqlCommand cmd = new MySqlCommand("INSERT INTO userstats_daily " +
                        " (GameID,UserId, Day,MatchPlayedCount, WonMatchCount, LostMatchCount, Score, AbandonCount, TechnicalAbandonCount, FidelityIndex, SuspentionMatchIndex, LastUpdateDate, Username,Partners) " +
                        " VALUES (?GameID, ?UserId, ?Day, ?MatchPlayedCount, ?WonMatchCount, ?LostMatchCount, ?Score, ?AbandonCount, ?TechnicalAbandonCount, ?FidelityIndex, ?SuspentionMatchIndex, ?LastUpdateDate, ?Username, ?Partners)", conn);

                    cmd.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
                    cmd.Parameters.Add("?UserId", MySqlDbType.Int32).Value = mu.ProviderUserKey;
                    cmd.Parameters.Add("?MatchPlayedCount", MySqlDbType.Int32).Value = matchPlayedCount;
                    cmd.Parameters.Add("?WonMatchCount", MySqlDbType.Int32).Value = wonMatchCount;
                    cmd.Parameters.Add("?LostMatchCount", MySqlDbType.Int32).Value = lostMatchCount;
                    cmd.Parameters.Add("?Score", MySqlDbType.Float).Value = score;
                    cmd.Parameters.Add("?AbandonCount", MySqlDbType.Int32).Value = abandonCount;
                    cmd.Parameters.Add("?TechnicalAbandonCount", MySqlDbType.Int32).Value = 0;
                    cmd.Parameters.Add("?FidelityIndex", MySqlDbType.Float).Value = fidelityIndex;
                    cmd.Parameters.Add("?SuspentionMatchIndex", MySqlDbType.Float).Value = 0;
                    cmd.Parameters.Add("?LastUpdateDate", MySqlDbType.DateTime).Value = DateTime.UtcNow;
                    cmd.Parameters.Add("?Username", MySqlDbType.VarChar, 255).Value = username.ToLower();
                    // A null partners argument throws NullReferenceException here, before any
                    // connection opens. Up to 2000 characters are bound.
                    cmd.Parameters.Add("?Partners", MySqlDbType.VarChar, 2000).Value = partners.ToLower();
                    cmd.Parameters.Add("?Day", MySqlDbType.VarChar, 8).Value = roundDate;
                    
                    try
                    {
                        conn.Open();

                        int rowAffected = cmd.ExecuteNonQuery();

                        if (rowAffected < 0)
                            throw new ProviderException("Impossibile creare il punteggio per l'utente");
                    }
                    catch (MySqlException ex)
                    {
                        ExceptionLogger.Instance.Log(ex, "InsertUserScore ");
                    }
                    finally
                    {
                        conn.Close();
                    }

                   // Returning here means the update below runs only when isNew is false.
                   return;
                }
                //update
                MySqlConnection conn2 = new MySqlConnection(connectionString);

                // Day is part of the WHERE clause with GameID and UserId, so only today's row is
                // replaced and earlier days keep their figures for the monthly sums.
                MySqlCommand cmd2 = new MySqlCommand("UPDATE userstats_daily " +
                                                     " SET MatchPlayedCount = ?MatchPlayedCount, " +
                                                     " WonMatchCount = ?WonMatchCount, " +
                                                     " LostMatchCount = ?LostMatchCount, " +
                                                     " Score = ?Score, " +
                                                     " AbandonCount = ?AbandonCount, " +
                                                     " TechnicalAbandonCount = ?TechnicalAbandonCount , " +
                                                     " FidelityIndex = ?FidelityIndex, " +
                                                     " SuspentionMatchIndex = ?SuspentionMatchIndex, " +
                                                     " LastUpdateDate = ?LastUpdateDate, " +
                                                     " Username = ?Username, " +
                                                     " Partners= ?Partners " +
                                                     " WHERE GameID = ?GameID AND UserId = ?UserId AND Day = ?Day", conn2);

                cmd2.Parameters.Add("?MatchPlayedCount", MySqlDbType.Int32).Value = matchPlayedCount;
                cmd2.Parameters.Add("?WonMatchCount", MySqlDbType.Int32).Value = wonMatchCount;
                cmd2.Parameters.Add("?LostMatchCount", MySqlDbType.Int32).Value = lostMatchCount;
                cmd2.Parameters.Add("?Score", MySqlDbType.Float).Value = score;
                cmd2.Parameters.Add("?AbandonCount", MySqlDbType.Int32).Value = abandonCount;
                cmd2.Parameters.Add("?TechnicalAbandonCount", MySqlDbType.Int32).Value = 0;
                cmd2.Parameters.Add("?FidelityIndex", MySqlDbType.Float).Value = fidelityIndex;
                cmd2.Parameters.Add("?SuspentionMatchIndex", MySqlDbType.Float).Value = 0;
                cmd2.Parameters.Add("?LastUpdateDate", MySqlDbType.DateTime).Value = DateTime.UtcNow;
                cmd2.Parameters.Add("?Username", MySqlDbType.VarChar, 255).Value = username.ToLower();
                cmd2.Parameters.Add("?Partners", MySqlDbType.VarChar, 2000).Value = partners.ToLower();
                cmd2.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
                cmd2.Parameters.Add("?UserId", MySqlDbType.Int32).Value = mu.ProviderUserKey;
                cmd2.Parameters.Add("?Day", MySqlDbType.VarChar, 8).Value = roundDate;

                try
                {
                    conn2.Open();

                    int rowAffected = cmd2.ExecuteNonQuery();

                    if (rowAffected < 0)
                        throw new ProviderException("Non è possibile aggiornare il punteggio per l'utente");

                }
                catch (MySqlException ex)
                {
                    ExceptionLogger.Instance.Log(ex, "InsertUserScore ");
                }
                finally
                {
                    conn2.Close();
                }

            }
        }

        /// <summary>
        /// Recupera il punteggio per un utente
        /// </summary>
        /// <param name="userID"></param>
        /// <param name="exists"></param>
        /// <returns></returns>
        public static UserStats GetUserScore(int userID, out bool exists)
        {
            // exists stays false unless a grouped row is read in full.
            exists = false;

            UserStats userScore = new UserStats();
            // Sums every daily row of the user in game 1, across all days. The counters and Score
            // are SUM aggregates, while FidelityIndex, LastUpdateDate and Username come ungrouped
            // from the derived table and are not totals.
            string sql = "SELECT `GameID`, `UserID`, SUM(`MatchPlayedCount`) MatchPlayedCount, SUM(`WonMatchCount`) WonMatchCount, SUM(`LostMatchCount`) LostMatchCount, SUM(`Score`) Score, SUM(`AbandonCount`) AbandonCount, SUM(`TechnicalAbandonCount`) TechnicalAbandonCount, `FidelityIndex`, SUM(`SuspentionMatchIndex`) SuspentionMatchIndex, `LastUpdateDate`, `Username` FROM (select * from `lorranor`.`userstats_daily` \t\t\twhere UserID=?UserID and GameID = ?GameID order by day desc) T Group By UserId";
            // This method is static, so it reads the mySqlConnectionString entry instead of the
            // instance's connection string.
            string connString = ConfigurationManager.ConnectionStrings["mySqlConnectionString"].ConnectionString;
            // The game id is fixed at 1 here instead of coming from configuration.
            int gameID = 1;

            MySqlConnection conn = new MySqlConnection(connString);
            MySqlCommand cmd = new MySqlCommand(sql, conn);

            cmd.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
            cmd.Parameters.Add("?UserID", MySqlDbType.Int32).Value = userID;

            MySqlDataReader dr = null;

            try
            {
                conn.Open();

                // Filtering on one user and grouping by UserId gives at most one row. With no
                // daily rows the query returns nothing and exists stays false.
                dr = cmd.ExecuteReader(System.Data.CommandBehavior.SingleRow);

                if (dr.HasRows)
                {
                    dr.Read();

                    userScore.GameID = gameID;
                    userScore.UserId = Convert.ToInt32(dr["UserId"]);
                    userScore.Username = Convert.ToString(dr["Username"]);
                    userScore.MatchPlayedCount = Convert.ToInt32(dr["MatchPlayedCount"]);
                    userScore.WonMatchCount = Convert.ToInt32(dr["WonMatchCount"]);
                    userScore.LostMatchCount = Convert.ToInt32(dr["LostMatchCount"]);
                    // SUM over the score column yields a double, which Convert.ToInt32 rounds to
                    // the nearest whole number.
                    userScore.Score = Convert.ToInt32(dr["Score"]);
                    userScore.AbandonCount = Convert.ToInt32(dr["AbandonCount"]);
                    userScore.TechnicalAbandonCount = Convert.ToInt32(dr["TechnicalAbandonCount"]);
                    userScore.FidelityIndex = (float)dr["FidelityIndex"];
                    userScore.SuspentionMatchIndex = (float)Convert.ToDouble(dr["SuspentionMatchIndex"]);
                    userScore.LastUpdateDate = Convert.ToDateTime(dr["LastUpdateDate"]);

                    exists = true;
                }
            }
            catch (Exception ex)
            {
                // All exceptions are logged. The caller then sees exists false and a UserStats
                // with default values, possibly partly filled if reading stopped midway.
                ExceptionLogger.Instance.Log(ex, "GetUserScore ");
            }
            finally
            {
                if (dr != null)
                    dr.Close();

                conn.Close();
            }

            return userScore;
        }

        /// <summary>
        /// Totals the user's daily rows for the current calendar month in this instance's game,
        /// matching the user by lower-cased name rather than by id.
        /// </summary>
        public UserStats GetUserScore(string username, out bool exists)
        {
            exists = false;

            UserStats userScore = new UserStats();
            var yyyy = DateTime.Now.Year.ToString();
            // "{00}" is an ordinary format item for argument 0, not a two-digit pattern, so month
            // 3 comes out as "3". The next line pads it to "03".
            var mm = string.Format("{00}", DateTime.Now.Month);
            // Number of days in the current month as text (28 or 29 for February, 30 or 31
            // otherwise); it is the upper bound of the filter.
            var maxDD = DateTime.DaysInMonth(DateTime.Now.Year, DateTime.Now.Month).ToString();

            if (mm.Length == 1) mm = "0" + mm;
            // Builds the day range as text: for month 3 the filter is Day from the year followed
            // by 0301 up to the year followed by 0331. This relies on Day being stored as year,
            // month and day digits, so that text order equals date order.
            var strFilter = string.Format(@" and Day>='{0}{1}01' and Day<='{0}{1}{2}' ", yyyy, mm, maxDD);
            
            // The filter is formatted into the SQL text and contains only digits taken from the
            // current date; the user name and game id remain bound parameters.
            string sql = string.Format("SELECT `GameID`, `UserID`, SUM(`MatchPlayedCount`) MatchPlayedCount, SUM(`WonMatchCount`) WonMatchCount, SUM(`LostMatchCount`) LostMatchCount, SUM(`Score`) Score, SUM(`AbandonCount`) AbandonCount, SUM(`TechnicalAbandonCount`) TechnicalAbandonCount, `FidelityIndex`, SUM(`SuspentionMatchIndex`) SuspentionMatchIndex, `LastUpdateDate`, `Username` FROM (select * from `lorranor`.`userstats_daily` \t\t\twhere LCase(Username) = ?Username and GameID = ?GameID {0} order by day desc) T Group By UserId", strFilter);

            MySqlConnection conn = new MySqlConnection(connectionString);
            MySqlCommand cmd = new MySqlCommand(sql, conn);

            cmd.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
            // LCase on the column and ToLower on the argument make the name match
            // case-insensitive.
            cmd.Parameters.Add("?Username", MySqlDbType.VarChar, 255).Value = username.ToLower();

            MySqlDataReader dr = null;

            try
            {
                conn.Open();

                dr = cmd.ExecuteReader(System.Data.CommandBehavior.SingleRow);

                if (dr.HasRows)
                {
                    dr.Read();

                    userScore.GameID = gameID;
                    userScore.UserId = Convert.ToInt32(dr["UserId"]);
                    userScore.Username = Convert.ToString(dr["Username"]);
                    userScore.MatchPlayedCount = Convert.ToInt32(dr["MatchPlayedCount"]);
                    userScore.WonMatchCount = Convert.ToInt32(dr["WonMatchCount"]);
                    userScore.LostMatchCount = Convert.ToInt32(dr["LostMatchCount"]);
                    // The summed score is rounded to a whole number, as in the static overload.
                    userScore.Score = Convert.ToInt32(dr["Score"]);
                    userScore.AbandonCount = Convert.ToInt32(dr["AbandonCount"]);
                    userScore.TechnicalAbandonCount = Convert.ToInt32(dr["TechnicalAbandonCount"]);
                    userScore.FidelityIndex = (float)dr["FidelityIndex"];
                    userScore.SuspentionMatchIndex = (float)Convert.ToDouble(dr["SuspentionMatchIndex"]);
                    userScore.LastUpdateDate = Convert.ToDateTime(dr["LastUpdateDate"]);

                    exists = true;
                }
            }
            catch (Exception ex)
            {
                ExceptionLogger.Instance.Log(ex, "GetUserScore ");
            }
            finally
            {
                if (dr != null)
                    dr.Close();

                conn.Close();
            }

            return userScore;
        }

        /// <summary>
        /// Reads today's single daily row for the user, using the same Day key as
        /// InsertUserDailyScore, and also returns Partners. exists reports whether that row is
        /// present, which is the condition InsertUserDailyScore's isNew flag must reflect.
        /// </summary>
        public UserStats GetUserDailyScore(string username, out bool exists)
        {
            exists = false;

            UserStats userScore = new UserStats();

            // Same key construction as InsertUserDailyScore, so reads and writes on the same local
            // day meet on the same row.
            string roundDate = DBFunctions.FormatData(DateTime.Now.ToShortDateString());

            string sql = string.Format("SELECT * FROM {0} WHERE GameID = ?GameID AND LCase(Username) = ?Username AND Day = ?Day", "userstats_daily");

            MySqlConnection conn = new MySqlConnection(connectionString);
            MySqlCommand cmd = new MySqlCommand(sql, conn);

            cmd.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
            cmd.Parameters.Add("?Username", MySqlDbType.VarChar, 255).Value = username.ToLower();
            cmd.Parameters.Add("?Day", MySqlDbType.VarChar, 8).Value = roundDate;


            MySqlDataReader dr = null;

            try
            {
                conn.Open();

                dr = cmd.ExecuteReader(System.Data.CommandBehavior.SingleRow);

                if (dr.HasRows)
                {
                    dr.Read();

                    userScore.GameID = gameID;
                    userScore.UserId = Convert.ToInt32(dr["UserId"]);
                    userScore.Username = Convert.ToString(dr["Username"]);
                    userScore.MatchPlayedCount = Convert.ToInt32(dr["MatchPlayedCount"]);
                    userScore.WonMatchCount = Convert.ToInt32(dr["WonMatchCount"]);
                    userScore.LostMatchCount = Convert.ToInt32(dr["LostMatchCount"]);
                    userScore.Score = Convert.ToInt32(dr["Score"]);
                    userScore.AbandonCount = Convert.ToInt32(dr["AbandonCount"]);
                    userScore.TechnicalAbandonCount = Convert.ToInt32(dr["TechnicalAbandonCount"]);
                    userScore.FidelityIndex = (float)dr["FidelityIndex"];
                    // Read without aggregation here, so the column is unboxed directly as a float,
                    // unlike the monthly sums that arrive as doubles.
                    userScore.SuspentionMatchIndex = (float)dr["SuspentionMatchIndex"];
                    userScore.LastUpdateDate = Convert.ToDateTime(dr["LastUpdateDate"]);
                    // Partners holds the lower-cased text that InsertUserDailyScore stored.
                    userScore.Partners = Convert.ToString(dr["Partners"]);

                    exists = true;
                }
            }
            catch (Exception ex)
            {
                ExceptionLogger.Instance.Log(ex, "GetUserScore ");
            }
            finally
            {
                if (dr != null)
                    dr.Close();

                conn.Close();
            }

            return userScore;
        }


        /// <summary>
        /// Inserisce o aggiorna il punteggio secondario relativo al nuovo ranking
        /// </summary>
        /// <param name="username"></param>
        /// <param name="isNew"></param>
        public void InsertUserSecondaryScore(string username, bool isNew, int matchPlayedCount, int wonMatchCount, int lostMatchCount, float score, int abandonCount, float fidelityIndex)
        {
            // Same insert-or-update logic as the newer InsertUserScore, applied to the secondary
            // stats table that GetBestUsersSecondaryScore pages. The isNew flag, the zeroed
            // columns and the lower-cased name behave the same way.
            MembershipUser mu = Membership.GetUser(username);

            if (mu != null)
            {
                if (isNew)
                {
                    // insert
                    MySqlConnection conn = new MySqlConnection(connectionString);

                    MySqlCommand cmd = new MySqlCommand("INSERT INTO " + UserStatsSecondary_TableName + " (GameID, UserId, MatchPlayedCount, WonMatchCount, LostMatchCount, Score, AbandonCount, TechnicalAbandonCount, FidelityIndex, SuspentionMatchIndex, LastUpdateDate, Username) " +
                        " VALUES (?GameID, ?UserId, ?MatchPlayedCount, ?WonMatchCount, ?LostMatchCount, ?Score, ?AbandonCount, ?TechnicalAbandonCount, ?FidelityIndex, ?SuspentionMatchIndex, ?LastUpdateDate, ?Username)", conn);

                    cmd.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
                    cmd.Parameters.Add("?UserId", MySqlDbType.Int32).Value = mu.ProviderUserKey;
                    cmd.Parameters.Add("?MatchPlayedCount", MySqlDbType.Int32).Value = matchPlayedCount;
                    cmd.Parameters.Add("?WonMatchCount", MySqlDbType.Int32).Value = wonMatchCount;
                    cmd.Parameters.Add("?LostMatchCount", MySqlDbType.Int32).Value = lostMatchCount;
                    cmd.Parameters.Add("?Score", MySqlDbType.Float).Value = score;
                    cmd.Parameters.Add("?AbandonCount", MySqlDbType.Int32).Value = abandonCount;
                    cmd.Parameters.Add("?TechnicalAbandonCount", MySqlDbType.Int32).Value = 0;
                    cmd.Parameters.Add("?FidelityIndex", MySqlDbType.Float).Value = fidelityIndex;
                    cmd.Parameters.Add("?SuspentionMatchIndex", MySqlDbType.Float).Value = 0;
                    cmd.Parameters.Add("?LastUpdateDate", MySqlDbType.DateTime).Value = DateTime.UtcNow;
                    cmd.Parameters.Add("?Username", MySqlDbType.VarChar, 255).Value = username.ToLower();

                    try
                    {
                        conn.Open();

                        int rowAffected = cmd.ExecuteNonQuery();

                        if (rowAffected < 0)
                            throw new ProviderException("Impossibile creare il punteggio per l'utente");
                    }
                    catch (MySqlException ex)
                    {
                        // Errors are logged under this method's name and are not thrown again.
                        ExceptionLogger.Instance.Log(ex, "InsertUserSecondaryScore ");
                    }
                    finally
                    {
                        conn.Close();
                    }
                }
                else
                {
                    //update
                    MySqlConnection conn = new MySqlConnection(connectionString);

                    MySqlCommand cmd = new MySqlCommand("UPDATE " + UserStatsSecondary_TableName + " SET MatchPlayedCount = ?MatchPlayedCount, " +
                        " WonMatchCount = ?WonMatchCount, " +
                        " LostMatchCount = ?LostMatchCount, " +
                        " Score = ?Score, " +
                        " AbandonCount = ?AbandonCount, " +
                        " TechnicalAbandonCount = ?TechnicalAbandonCount , " +
                        " FidelityIndex = ?FidelityIndex, " +
                        " SuspentionMatchIndex = ?SuspentionMatchIndex, " +
                        " LastUpdateDate = ?LastUpdateDate, " +
                        " Username = ?Username " +
                        " WHERE GameID = ?GameID AND UserId = ?UserId", conn);

                    cmd.Parameters.Add("?MatchPlayedCount", MySqlDbType.Int32).Value = matchPlayedCount;
                    cmd.Parameters.Add("?WonMatchCount", MySqlDbType.Int32).Value = wonMatchCount;
                    cmd.Parameters.Add("?LostMatchCount", MySqlDbType.Int32).Value = lostMatchCount;
                    cmd.Parameters.Add("?Score", MySqlDbType.Float).Value = score;
                    cmd.Parameters.Add("?AbandonCount", MySqlDbType.Int32).Value = abandonCount;
                    cmd.Parameters.Add("?TechnicalAbandonCount", MySqlDbType.Int32).Value = 0;
                    cmd.Parameters.Add("?FidelityIndex", MySqlDbType.Float).Value = fidelityIndex;
                    cmd.Parameters.Add("?SuspentionMatchIndex", MySqlDbType.Float).Value = 0;
                    cmd.Parameters.Add("?LastUpdateDate", MySqlDbType.DateTime).Value = DateTime.UtcNow;
                    cmd.Parameters.Add("?Username", MySqlDbType.VarChar, 255).Value = username.ToLower();
                    cmd.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
                    cmd.Parameters.Add("?UserId", MySqlDbType.Int32).Value = mu.ProviderUserKey;

                    try
                    {
                        conn.Open();

                        int rowAffected = cmd.ExecuteNonQuery();

                        // As in the other writers, a ProviderException from this check would pass
                        // the MySqlException catch.
                        if (rowAffected < 0)
                            throw new ProviderException("Non è possibile aggiornare il punteggio per l'utente");
                    }
                    catch (MySqlException ex)
                    {
                        ExceptionLogger.Instance.Log(ex, "InsertUserSecondaryScore ");
                    }
                    finally
                    {
                        conn.Close();
                    }
                }
            }
        }

        /// <summary>
        /// Daily writer for the secondary ranking, keyed by game, user and today's Day string like
        /// InsertUserDailyScore but without a partners column. GetSecondaryDailyUserScore reads the
        /// row it writes for the same day.
        /// </summary>
        public void InsertUserSecondaryDailyScore(string username, bool isNew, int matchPlayedCount, int wonMatchCount, int lostMatchCount, float score, int abandonCount, float fidelityIndex)
        {
            MembershipUser mu = Membership.GetUser(username);

            if (mu != null)
            {
                // Same Day key construction as the other daily methods.
                string roundDate = DBFunctions.FormatData(DateTime.Now.ToShortDateString());

                if (isNew)
                {
                    // insert
                    MySqlConnection conn = new MySqlConnection(connectionString);

                    MySqlCommand cmd = new MySqlCommand("INSERT INTO userstats_secondary_Daily " +
                        " (GameID, UserId, Day, MatchPlayedCount, WonMatchCount, LostMatchCount, Score, AbandonCount, TechnicalAbandonCount, FidelityIndex, SuspentionMatchIndex, LastUpdateDate, Username) " +
                        " VALUES (?GameID, ?UserId, ?Day, ?MatchPlayedCount, ?WonMatchCount, ?LostMatchCount, ?Score, ?AbandonCount, ?TechnicalAbandonCount, ?FidelityIndex, ?SuspentionMatchIndex, ?LastUpdateDate, ?Username)", conn);

                    cmd.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
                    cmd.Parameters.Add("?UserId", MySqlDbType.Int32).Value = mu.ProviderUserKey;
                    cmd.Parameters.Add("?MatchPlayedCount", MySqlDbType.Int32).Value = matchPlayedCount;
                    cmd.Parameters.Add("?WonMatchCount", MySqlDbType.Int32).Value = wonMatchCount;
                    cmd.Parameters.Add("?LostMatchCount", MySqlDbType.Int32).Value = lostMatchCount;
                    cmd.Parameters.Add("?Score", MySqlDbType.Float).Value = score;
                    cmd.Parameters.Add("?AbandonCount", MySqlDbType.Int32).Value = abandonCount;
                    cmd.Parameters.Add("?TechnicalAbandonCount", MySqlDbType.Int32).Value = 0;
                    cmd.Parameters.Add("?FidelityIndex", MySqlDbType.Float).Value = fidelityIndex;
                    cmd.Parameters.Add("?SuspentionMatchIndex", MySqlDbType.Float).Value = 0;
                    cmd.Parameters.Add("?LastUpdateDate", MySqlDbType.DateTime).Value = DateTime.UtcNow;
                    cmd.Parameters.Add("?Username", MySqlDbType.VarChar, 255).Value = username.ToLower();
                    cmd.Parameters.Add("?Day", MySqlDbType.VarChar, 8).Value = roundDate;

                    try
                    {
                        conn.Open();

                        int rowAffected = cmd.ExecuteNonQuery();

                        if (rowAffected < 0)
                            throw new ProviderException("Impossibile creare il punteggio per l'utente");
                    }
                    catch (MySqlException ex)
                    {
                        ExceptionLogger.Instance.Log(ex, "InsertUserSecondaryScore ");
                    }
                    finally
                    {
                        conn.Close();
                    }

                }
                else
                {
                    //update
                    MySqlConnection conn = new MySqlConnection(connectionString);

                    MySqlCommand cmd = new MySqlCommand("UPDATE userstats_secondary_daily " +
                        " SET MatchPlayedCount = ?MatchPlayedCount, " +
                        " WonMatchCount = ?WonMatchCount, " +
                        " LostMatchCount = ?LostMatchCount, " +
                        " Score = ?Score, " +
                        " AbandonCount = ?AbandonCount, " +
                        " TechnicalAbandonCount = ?TechnicalAbandonCount , " +
                        " FidelityIndex = ?FidelityIndex, " +
                        " SuspentionMatchIndex = ?SuspentionMatchIndex, " +
                        " LastUpdateDate = ?LastUpdateDate, " +
                        " Username = ?Username " +
                        " WHERE GameID = ?GameID AND UserId = ?UserId and Day = ?Day "
                        , conn);

                    cmd.Parameters.Add("?MatchPlayedCount", MySqlDbType.Int32).Value = matchPlayedCount;
                    cmd.Parameters.Add("?WonMatchCount", MySqlDbType.Int32).Value = wonMatchCount;
                    cmd.Parameters.Add("?LostMatchCount", MySqlDbType.Int32).Value = lostMatchCount;
                    cmd.Parameters.Add("?Score", MySqlDbType.Float).Value = score;
                    cmd.Parameters.Add("?AbandonCount", MySqlDbType.Int32).Value = abandonCount;
                    cmd.Parameters.Add("?TechnicalAbandonCount", MySqlDbType.Int32).Value = 0;
                    cmd.Parameters.Add("?FidelityIndex", MySqlDbType.Float).Value = fidelityIndex;
                    cmd.Parameters.Add("?SuspentionMatchIndex", MySqlDbType.Float).Value = 0;
                    cmd.Parameters.Add("?LastUpdateDate", MySqlDbType.DateTime).Value = DateTime.UtcNow;
                    cmd.Parameters.Add("?Username", MySqlDbType.VarChar, 255).Value = username.ToLower();
                    cmd.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
                    cmd.Parameters.Add("?UserId", MySqlDbType.Int32).Value = mu.ProviderUserKey;
                    // Binding Day limits the update to today's row.
                    cmd.Parameters.Add("?Day", MySqlDbType.VarChar, 8).Value = roundDate;

                    try
                    {
                        conn.Open();

                        int rowAffected = cmd.ExecuteNonQuery();

                        if (rowAffected < 0)
                            throw new ProviderException("Non è possibile aggiornare il punteggio per l'utente");
                    }
                    catch (MySqlException ex)
                    {
                        ExceptionLogger.Instance.Log(ex, "InsertUserSecondaryScore ");
                    }
                    finally
                    {
                        conn.Close();
                    }
                }
            }
        }
        /// <summary>
        /// Monthly totals from the secondary daily table, built the same way as
        /// GetUserScore(string): a text day range for the current month, a case-insensitive name
        /// match and SUM aggregates.
        /// </summary>
        public UserStats GetSecondaryUserScore(string username, out bool exists)
        {
            var yyyy = DateTime.Now.Year.ToString();
            var mm = string.Format("{00}", DateTime.Now.Month);
            var maxDD = DateTime.DaysInMonth(DateTime.Now.Year, DateTime.Now.Month).ToString();

            if (mm.Length == 1) mm = "0" + mm;
            var strFilter = string.Format(@" and Day>='{0}{1}01' and Day<='{0}{1}{2}' ", yyyy, mm, maxDD);

            string sql = string.Format("SELECT `GameID`, `UserID`, SUM(`MatchPlayedCount`) MatchPlayedCount, SUM(`WonMatchCount`) WonMatchCount, SUM(`LostMatchCount`) LostMatchCount, SUM(`Score`) Score, SUM(`AbandonCount`) AbandonCount, SUM(`TechnicalAbandonCount`) TechnicalAbandonCount, `FidelityIndex`, SUM(`SuspentionMatchIndex`) SuspentionMatchIndex, `LastUpdateDate`, `Username` FROM (select * from `lorranor`.`userstats_secondary_daily` \t\t\twhere LCase(Username) = ?Username and GameID = ?GameID {0} order by day desc) T Group By UserId", strFilter);

            exists = false;

            UserStats userScore = new UserStats();

            MySqlConnection conn = new MySqlConnection(connectionString);
            MySqlCommand cmd = new MySqlCommand(sql, conn);

            cmd.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
            cmd.Parameters.Add("?Username", MySqlDbType.VarChar, 255).Value = username.ToLower();

            MySqlDataReader dr = null;

            try
            {
                conn.Open();

                dr = cmd.ExecuteReader(System.Data.CommandBehavior.SingleRow);

                if (dr.HasRows)
                {
                    dr.Read();

                    userScore.GameID = gameID;
                    userScore.UserId = Convert.ToInt32(dr["UserId"]);
                    userScore.Username = Convert.ToString(dr["Username"]);
                    userScore.MatchPlayedCount = Convert.ToInt32(dr["MatchPlayedCount"]);
                    userScore.WonMatchCount = Convert.ToInt32(dr["WonMatchCount"]);
                    userScore.LostMatchCount = Convert.ToInt32(dr["LostMatchCount"]);
                    userScore.Score = Convert.ToInt32(dr["Score"]);
                    userScore.AbandonCount = Convert.ToInt32(dr["AbandonCount"]);
                    userScore.TechnicalAbandonCount = Convert.ToInt32(dr["TechnicalAbandonCount"]);
                    userScore.FidelityIndex = (float)dr["FidelityIndex"];
                    userScore.SuspentionMatchIndex = (float)Convert.ToDouble(dr["SuspentionMatchIndex"]);
                    userScore.LastUpdateDate = Convert.ToDateTime(dr["LastUpdateDate"]);

                    exists = true;
                }
            }
            catch (Exception ex)
            {
                ExceptionLogger.Instance.Log(ex, "GetSecondaryUserScore ");
            }
            finally
            {
                if (dr != null)
                    dr.Close();

                conn.Close();
            }

            return userScore;
        }

        /// <summary>
        /// Reads today's row from the secondary daily table, with the same key as GetUserDailyScore
        /// but without Partners.
        /// </summary>
        public UserStats GetSecondaryDailyUserScore(string username, out bool exists)
        {
            exists = false;

            UserStats userScore = new UserStats();

            // Today's key is built as in InsertUserSecondaryDailyScore, so both refer to the same
            // row.
            string roundDate = DBFunctions.FormatData(DateTime.Now.ToShortDateString());

            string sql = string.Format("SELECT * FROM {0} WHERE GameID = ?GameID AND LCase(Username) = ?Username AND Day = ?Day", "userstats_secondary_daily");

            MySqlConnection conn = new MySqlConnection(connectionString);
            MySqlCommand cmd = new MySqlCommand(sql, conn);

            cmd.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
            cmd.Parameters.Add("?Username", MySqlDbType.VarChar, 255).Value = username.ToLower();
            cmd.Parameters.Add("?Day", MySqlDbType.VarChar, 8).Value = roundDate;

            MySqlDataReader dr = null;

            try
            {
                conn.Open();

                dr = cmd.ExecuteReader(System.Data.CommandBehavior.SingleRow);

                if (dr.HasRows)
                {
                    dr.Read();

                    userScore.GameID = gameID;
                    userScore.UserId = Convert.ToInt32(dr["UserId"]);
                    userScore.Username = Convert.ToString(dr["Username"]);
                    userScore.MatchPlayedCount = Convert.ToInt32(dr["MatchPlayedCount"]);
                    userScore.WonMatchCount = Convert.ToInt32(dr["WonMatchCount"]);
                    userScore.LostMatchCount = Convert.ToInt32(dr["LostMatchCount"]);
                    userScore.Score = Convert.ToInt32(dr["Score"]);
                    userScore.AbandonCount = Convert.ToInt32(dr["AbandonCount"]);
                    userScore.TechnicalAbandonCount = Convert.ToInt32(dr["TechnicalAbandonCount"]);
                    userScore.FidelityIndex = (float)dr["FidelityIndex"];
                    userScore.SuspentionMatchIndex = (float)dr["SuspentionMatchIndex"];
                    userScore.LastUpdateDate = Convert.ToDateTime(dr["LastUpdateDate"]);

                    exists = true;
                }
            }
            catch (Exception ex)
            {
                ExceptionLogger.Instance.Log(ex, "GetSecondaryDailyUserScore ");
            }
            finally
            {
                if (dr != null)
                    dr.Close();

                conn.Close();
            }

            return userScore;
        }

        /// <summary>
        /// Recupera la classifica completa a punteggio secondario di tutti gli utenti
        /// </summary>
        /// <returns></returns>
        public ArrayList GetBestUsersSecondaryScore(int pageIndex, int pageSize, SortUserStatsBy sortBy, out int totalRecords)
        {
            ArrayList outBestUsers = new ArrayList();

            totalRecords = 0;

            int lowerBound = 0;

            if (pageIndex > 0)
                lowerBound = (pageIndex - 1) * pageSize;

            string sql = string.Empty;

            string sqlCount = string.Empty;

            // Same paging, sort choices and position numbering as GetBestUsersScore, applied to
            // the secondary stats table. Page 2 with pageSize 25 returns rows 26 to 50, numbered
            // from 26.
            switch (sortBy)
            {
                case SortUserStatsBy.Score:
                    sql = string.Format("SELECT *" +
                        " FROM {0} U INNER JOIN {3} P ON U.UserId = P.UserID" +
                        " WHERE U.GameID = ?GameID AND P.UserAccountStatus = 1 " +
                        " ORDER BY U.Score DESC, MatchPlayedCount DESC, WonMatchCount DESC, FidelityIndex DESC LIMIT {1},{2}",
                                        UserStatsSecondary_TableName,
                                        lowerBound,
                                        pageSize,
                                        AspNetProfilesSearchable_TableName);
                    break;
                case SortUserStatsBy.MatchPlayedCount:
                    sql = string.Format("SELECT *" +
                        " FROM {0} U INNER JOIN {3} P ON U.UserId = P.UserID" +
                        " WHERE U.GameID = ?GameID AND P.UserAccountStatus = 1 " +
                        " ORDER BY MatchPlayedCount DESC, U.Score DESC, WonMatchCount DESC, FidelityIndex DESC LIMIT {1},{2}",
                                        UserStatsSecondary_TableName,
                                        lowerBound,
                                        pageSize,
                                        AspNetProfilesSearchable_TableName);
                    break;
                case SortUserStatsBy.FidelityIndex:
                    sql = string.Format("SELECT *" +
                        " FROM {0} U INNER JOIN {3} P ON U.UserId = P.UserID" +
                        " WHERE U.GameID = ?GameID AND P.UserAccountStatus = 1 " +
                        " ORDER BY FidelityIndex DESC, MatchPlayedCount DESC, U.Score DESC, WonMatchCount DESC LIMIT {1},{2}",
                                        UserStatsSecondary_TableName,
                                        lowerBound,
                                        pageSize,
                                        AspNetProfilesSearchable_TableName);
                    break;
                default:
                    sql = string.Format("SELECT *" +
                        " FROM {0} U INNER JOIN {3} P ON U.UserId = P.UserID" +
                        " WHERE U.GameID = ?GameID AND P.UserAccountStatus = 1 " +
                        " ORDER BY U.Score DESC, MatchPlayedCount DESC, WonMatchCount DESC, FidelityIndex DESC LIMIT {1},{2}",
                                        UserStatsSecondary_TableName,
                                        lowerBound,
                                        pageSize,
                                        AspNetProfilesSearchable_TableName);
                    break;
            }

            // The total ignores paging and counts all active users in the secondary table for this
            // game.
            sqlCount = string.Format("SELECT COUNT(*)" +
                        " FROM {0} U INNER JOIN {1} P ON U.UserId = P.UserID" +
                        " WHERE U.GameID = ?GameID AND P.UserAccountStatus = 1 ",
                                        UserStatsSecondary_TableName,
                                        AspNetProfilesSearchable_TableName);

            MySqlConnection conn = new MySqlConnection(connectionString);

            MySqlCommand cmd = new MySqlCommand(sql, conn);

            cmd.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;

            MySqlDataReader dr = null;

            int position = 0;

            if (pageIndex == 1)
                position = pageIndex;
            else
                position = lowerBound + 1;

            try
            {
                conn.Open();

                dr = cmd.ExecuteReader();

                while (dr.Read())
                {
                    UserStats userStats = new UserStats();
                    userStats.GameID = gameID;
                    userStats.UserId = Convert.ToInt32(dr["UserId"]);
                    userStats.Username = Convert.ToString(dr["Username"]);
                    userStats.MatchPlayedCount = Convert.ToInt32(dr["MatchPlayedCount"]);
                    userStats.WonMatchCount = Convert.ToInt32(dr["WonMatchCount"]);
                    userStats.LostMatchCount = Convert.ToInt32(dr["LostMatchCount"]);
                    userStats.Score = Convert.ToInt32(dr["Score"]);
                    userStats.AbandonCount = Convert.ToInt32(dr["AbandonCount"]);
                    userStats.TechnicalAbandonCount = Convert.ToInt32(dr["TechnicalAbandonCount"]);
                    userStats.FidelityIndex = (float)dr["FidelityIndex"];
                    userStats.SuspentionMatchIndex = (float)dr["SuspentionMatchIndex"];
                    userStats.LastUpdateDate = Convert.ToDateTime(dr["LastUpdateDate"]);
                    userStats.Position = position;

                    outBestUsers.Add(userStats);

                    position++;
                }

                // Closed before the count command because the connection allows one open reader at
                // a time.
                dr.Close();

                cmd = new MySqlCommand(sqlCount, conn);

                cmd.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;

                dr = cmd.ExecuteReader();

                dr.Read();

                totalRecords = Convert.ToInt32(dr[0]);
            }
            catch (MySqlException ex)
            {
                // Errors are logged; the list and totalRecords hold whatever was read before the
                // failure.
                ExceptionLogger.Instance.Log(ex.ToString(), "PlayerDataGateway - GetBestUsersSecondaryScore");
            }
            finally
            {
                if (dr != null)
                    dr.Close();

                conn.Close();
            }

            return outBestUsers;
        }

        /// <summary>
        /// Recupera le classifiche per l'hall of fame aggregando il mese e l'anno forniti come parametri
        /// </summary>
        /// <param name="month"></param>
        /// <param name="year"></param>
        /// <param name="totalRecords"></param>
        /// <returns></returns>
        public ArrayList GetHallOfFame(int month, int year, out int totalRecords)
        {
            ArrayList outBestUsers = new ArrayList();

            totalRecords = 0;

            // Returns the top ten archived entries for one month. Users are ordered by archived
            // score, then by PWon, the share of played matches that were won (6 won of 10 played
            // gives 0.6). With zero matches played, MySQL's division gives NULL, which sorts below
            // every number in this descending order.
            string sql = string.Format("SELECT *, U.Score AS UserScore, (WonMatchCount / MatchPlayedCount) AS PWon" +
                        " FROM {0} U INNER JOIN {1} P ON U.UserId = P.UserID" +
                        " WHERE U.GameID = ?GameID AND P.UserAccountStatus = 1 AND U.ArchiveDate = ?ArchiveDate " +
                        " ORDER BY UserScore DESC, PWon DESC, MatchPlayedCount DESC, WonMatchCount DESC LIMIT 10",
                                        UserStatsHallOfFame_TableName,
                                        AspNetProfilesSearchable_TableName);

            MySqlConnection conn = new MySqlConnection(connectionString);

            MySqlCommand cmd = new MySqlCommand(sql, conn);

            cmd.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
            // ArchiveDate must equal midnight on the first day of the month exactly. new DateTime
            // throws ArgumentOutOfRangeException for a month outside 1 to 12, before any
            // connection opens.
            cmd.Parameters.Add("?ArchiveDate", MySqlDbType.DateTime).Value = new DateTime(year, month, 1);

            MySqlDataReader dr = null;

            // Positions start at 1 and follow the sort order, one per row.
            int position = 1;

            try
            {
                conn.Open();

                dr = cmd.ExecuteReader();

                while (dr.Read())
                {
                    UserStats userStats = new UserStats();
                    userStats.GameID = gameID;
                    userStats.UserId = Convert.ToInt32(dr["UserId"]);
                    userStats.Username = Convert.ToString(dr["Username"]);
                    userStats.MatchPlayedCount = Convert.ToInt32(dr["MatchPlayedCount"]);
                    userStats.WonMatchCount = Convert.ToInt32(dr["WonMatchCount"]);
                    userStats.LostMatchCount = Convert.ToInt32(dr["LostMatchCount"]);
                    // The score is read through the UserScore alias defined in the SELECT and
                    // rounded to a whole number.
                    userStats.Score = Convert.ToInt32(dr["UserScore"]);
                    userStats.AbandonCount = Convert.ToInt32(dr["AbandonCount"]);
                    userStats.TechnicalAbandonCount = Convert.ToInt32(dr["TechnicalAbandonCount"]);
                    userStats.FidelityIndex = (float)dr["FidelityIndex"];
                    userStats.SuspentionMatchIndex = (float)dr["SuspentionMatchIndex"];
                    userStats.LastUpdateDate = Convert.ToDateTime(dr["LastUpdateDate"]);
                    userStats.Position = position;

                    outBestUsers.Add(userStats);

                    position++;

                    // totalRecords counts the rows actually returned, so it is at most 10, not the
                    // size of the archive.
                    totalRecords++;
                }
            }
            catch (MySqlException ex)
            {
                ExceptionLogger.Instance.Log(ex.ToString(), "PlayerDataGateway - GetHallOfFame");
            }
            finally
            {
                if (dr != null)
                    dr.Close();

                conn.Close();
            }

            return outBestUsers;
        }

        /// <summary>
        /// Recupera le classifiche per l'hall of fame a punteggio secondario aggregando il mese e l'anno forniti come parametri
        /// </summary>
        /// <param name="month"></param>
        /// <param name="year"></param>
        /// <param name="totalRecords"></param>
        /// <returns></returns>
        public ArrayList GetSecondaryHallOfFame(int month, int year, out int totalRecords)
        {
            ArrayList outBestUsers = new ArrayList();

            totalRecords = 0;

            // Same query and ranking as GetHallOfFame, applied to the secondary archive table,
            // with the same 10-row limit.
            string sql = string.Format("SELECT *, U.Score AS UserScore, (WonMatchCount / MatchPlayedCount) AS PWon" +
                        " FROM {0} U INNER JOIN {1} P ON U.UserId = P.UserID" +
                        " WHERE U.GameID = ?GameID AND P.UserAccountStatus = 1 AND U.ArchiveDate = ?ArchiveDate " +
                        " ORDER BY UserScore DESC, PWon DESC, MatchPlayedCount DESC, WonMatchCount DESC LIMIT 10",
                                        UserStatsSecondaryHallOfFame_TableName,
                                        AspNetProfilesSearchable_TableName);

            MySqlConnection conn = new MySqlConnection(connectionString);

            MySqlCommand cmd = new MySqlCommand(sql, conn);

            cmd.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
            cmd.Parameters.Add("?ArchiveDate", MySqlDbType.DateTime).Value = new DateTime(year, month, 1);

            MySqlDataReader dr = null;

            int position = 1;

            try
            {
                conn.Open();

                dr = cmd.ExecuteReader();

                while (dr.Read())
                {
                    UserStats userStats = new UserStats();
                    userStats.GameID = gameID;
                    userStats.UserId = Convert.ToInt32(dr["UserId"]);
                    userStats.Username = Convert.ToString(dr["Username"]);
                    userStats.MatchPlayedCount = Convert.ToInt32(dr["MatchPlayedCount"]);
                    userStats.WonMatchCount = Convert.ToInt32(dr["WonMatchCount"]);
                    userStats.LostMatchCount = Convert.ToInt32(dr["LostMatchCount"]);
                    userStats.Score = Convert.ToInt32(dr["UserScore"]);
                    userStats.AbandonCount = Convert.ToInt32(dr["AbandonCount"]);
                    userStats.TechnicalAbandonCount = Convert.ToInt32(dr["TechnicalAbandonCount"]);
                    userStats.FidelityIndex = (float)dr["FidelityIndex"];
                    userStats.SuspentionMatchIndex = (float)dr["SuspentionMatchIndex"];
                    userStats.LastUpdateDate = Convert.ToDateTime(dr["LastUpdateDate"]);
                    userStats.Position = position;

                    outBestUsers.Add(userStats);

                    position++;

                    // Also capped at 10 by the LIMIT.
                    totalRecords++;
                }
            }
            catch (MySqlException ex)
            {
                ExceptionLogger.Instance.Log(ex.ToString(), "PlayerDataGateway - GetSecondaryHallOfFame");
            }
            finally
            {
                if (dr != null)
                    dr.Close();

                conn.Close();
            }

            return outBestUsers;
        }

        /// <summary>
        /// Rimuove tutti i giocatori da una partita
        /// </summary>
        /// <param name="matchID"></param>
        public void RemovePlayersFromMatch(int matchID)
        {
            MySqlConnection conn = new MySqlConnection(connectionString);

            // Deletes every membership row for the match, whatever the user.
            MySqlCommand cmd = new MySqlCommand(string.Concat("DELETE FROM `",
                                                                     Players_TableName,
                                                                     "` WHERE `MatchID` = ?MatchID "), conn);

            cmd.Parameters.Add("?MatchID", MySqlDbType.Int32).Value = matchID;

            try
            {
                conn.Open();

                cmd.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                // Any error is wrapped in a plain Exception with the original kept as
                // InnerException.
                throw new Exception(ex.Message, ex);
            }
            finally
            {
                conn.Close();
            }
        }

        /// <summary>
        /// Remove each player contained into the array of usernames from the specified match  
        /// </summary>
        /// <param name="usernames"></param>
        /// <param name="matchID"></param>
        public void RemovePlayersFromMatch(string[] usernames, int matchID)
        {
            MySqlConnection conn = new MySqlConnection(connectionString);

            // One DELETE is prepared once and run for each listed user that is in the match,
            // inside one transaction, so either all the removals happen or none do.
            MySqlCommand cmd = new MySqlCommand("DELETE FROM " + Players_TableName + " WHERE UserId = ?UserId AND MatchID = ?MatchID ", conn);

            MySqlParameter paramUserId = cmd.Parameters.Add("?UserId", MySqlDbType.Int32);

            MySqlParameter paramMatchID = cmd.Parameters.Add("?MatchID", MySqlDbType.Int32);

            MySqlTransaction transaction = null;
            try
            {
                conn.Open();
                transaction = conn.BeginTransaction();

                cmd.Transaction = transaction;

                // Names not in the match are skipped instead of causing a failure. Each check
                // opens its own connection outside this transaction.
                foreach (string username in usernames)
                {
                    if (IsPlayerInMatch(username, matchID))
                    {
                        // Reaching this line means IsPlayerInMatch has already resolved the name.
                        // The cast still requires the key to be a boxed int.
                        int username_int = (int)Membership.GetUser(username).ProviderUserKey;
                        paramUserId.Value = username_int;
                        paramMatchID.Value = matchID;

                        cmd.ExecuteNonQuery();
                    }
                }

                // Nothing is deleted from other connections' point of view until this commit.
                transaction.Commit();
            }
            catch (Exception ex)
            {
                try
                {
                    // The empty catch around Rollback keeps a null or dead transaction from hiding
                    // the original error.
                    transaction.Rollback();
                }
                catch { }

                throw new Exception(ex.Message, ex);
            }
            finally
            {
                conn.Close();
            }
        }

        /// <summary>
        /// Remove the player with the given username from the given match
        /// </summary>
        /// <param name="username"></param>
        /// <param name="matchID"></param>
        public void RemovePlayerFromMatch(string username, int matchID)
        {
            // Nothing happens when the user is not in the match. An unknown name throws from
            // IsPlayerInMatch before this method opens a connection.
            if (IsPlayerInMatch(username, matchID))
            {
                MySqlConnection conn = new MySqlConnection(connectionString);

                MySqlCommand cmd = new MySqlCommand("DELETE FROM " + Players_TableName + " WHERE UserId = ?UserId AND MatchID = ?MatchID ", conn);

                MySqlParameter paramUserId = cmd.Parameters.Add("?UserId", MySqlDbType.Int32);

                MySqlParameter paramMatchID = cmd.Parameters.Add("?MatchID", MySqlDbType.Int32);

                MySqlTransaction transaction = null;

                try
                {
                    conn.Open();
                    transaction = conn.BeginTransaction();

                    cmd.Transaction = transaction;

                    int username_int = (int)Membership.GetUser(username).ProviderUserKey;
                    paramUserId.Value = username_int;
                    paramMatchID.Value = matchID;

                    cmd.ExecuteNonQuery();

                    transaction.Commit();
                }
                catch (Exception ex)
                {
                    try
                    {
                        transaction.Rollback();
                    }
                    catch { }

                    throw new Exception(ex.Message, ex);
                }
                finally
                {
                    conn.Close();
                }
            }
        }

        /// <summary>
        /// Get the username of all the players into the given match
        /// </summary>
        /// <param name="matchID"></param>
        /// <returns></returns>
        public string[] GetPlayersInMatch(int matchID)
        {
            MySqlConnection conn = new MySqlConnection(connectionString);

            // The inner join with the match table returns players only for a match id that also
            // exists there. Rows are sorted by TablePosition, so seats set by AddPlayersToMatch
            // come back in seat order.
            String sql = string.Format("SELECT `UserId` " +
                                   " FROM `{0}` P INNER JOIN `{1}` M ON P.`MatchID` = M.`MatchID`" +
                                   " WHERE M.`MatchID` = ?MatchID " +
                                   " ORDER BY P.`TablePosition` ",
                                     Players_TableName,
                                     Match_TableName);

            MySqlCommand cmd = new MySqlCommand(sql, conn);

            cmd.Parameters.Add("?MatchID", MySqlDbType.Int32).Value = matchID;

            StringCollection userNames = new StringCollection();

            MySqlDataReader dr = null;

            try
            {
                conn.Open();

                dr = cmd.ExecuteReader();

                while (dr.Read())
                {
                    int userID = dr.GetInt32(0);
                    // Each user id is turned back into a name with a separate Membership lookup
                    // per row. An id with no user gives null, and the UserName read throws; that
                    // error is wrapped below.
                    userNames.Add(Membership.GetUser((object)userID).UserName);
                }
            }
            catch (Exception ex)
            {
                // Errors become a ProviderException with the original error inside.
                throw new ProviderException(ex.Message, ex);
            }
            finally
            {
                if (dr != null)
                    dr.Close();

                conn.Close();
            }

            // Converted to an array only after the connection is closed.
            string[] results = Utility.ConvertToStringArray(userNames);

            return results;
        }

        /// <summary>
        /// Returns the user names in the user's friend list: link rows whose UserID is this user
        /// point at friends through FriendID, which is joined to aspnet_users for the name. Errors,
        /// including an unknown user name, are logged and give an empty list.
        /// </summary>
        public ArrayList GetUserFriendsList(string userName)
        {
            ArrayList list = new ArrayList();

            MySqlConnection connection = new MySqlConnection(connectionString);
            MySqlDataReader reader = null;

            try
            {
                MembershipUser objUser = Membership.GetUser(userName);

                MySqlCommand cmd = new MySqlCommand("SELECT UserName FROM " + AspNetUsers_TableName + " U " +
                                                               " INNER JOIN " + UserFriendsList_TableName + " UF ON U.UserId = UF.FriendID" +
                                                               " WHERE U.ApplicationId = ?GameID AND UF.UserID = ?UserId ", connection);

                // The game id is compared with aspnet_users.ApplicationId, so a friend is listed
                // only when their account's application id equals this instance's game id.
                cmd.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
                cmd.Parameters.Add("?UserId", MySqlDbType.Int32).Value = objUser.ProviderUserKey;

                connection.Open();

                reader = cmd.ExecuteReader();

                while (reader.Read())
                {
                    list.Add(reader.GetString(0));
                }
            }
            catch (Exception ex)
            {
                ExceptionLogger.Instance.Log(ex, " GetUserFriendsList ");
            }
            finally
            {
                if (reader != null)
                    reader.Close();

                connection.Close();
            }

            return list;
        }

        /// <summary>
        /// Returns only active sponsors (Attivo = 1), in the order set by the Ordine column. Errors
        /// are logged and give an empty or partial list.
        /// </summary>
        public List<Sponsor> GetSponsorsList()
        {
            List<Sponsor> list = new List<Sponsor>();

            MySqlConnection connection = new MySqlConnection(connectionString);
            MySqlDataReader reader = null;

            try
            {
                // The select takes every column, and only the ones named below are read.
                MySqlCommand cmd = new MySqlCommand("select * from tblsponsor where Attivo=1 order by Ordine", connection);

                connection.Open();

                reader = cmd.ExecuteReader();

                while (reader.Read())
                {
                    Sponsor spons = new Sponsor();
                    spons.Descrizione = Convert.ToString(reader["Descrizione"]);
                    spons.ImagePath = Convert.ToString(reader["ImagePath"]);
                    spons.Nome = Convert.ToString(reader["Nome"]);
                    spons.Ordine = Convert.ToInt32(reader["Ordine"]);
                    spons.SponsorID = Convert.ToInt32(reader["sponsorID"]);
                    spons.WebsiteLink = Convert.ToString(reader["WebsiteLink"]);

                    list.Add(spons);
                }
            }
            catch (Exception ex)
            {
                ExceptionLogger.Instance.Log(ex, " GetsponsorsList ");
            }
            finally
            {
                if (reader != null)
                    reader.Close();

                connection.Close();
            }

            return list;
        }

        /// <summary>
        /// Works like GetUserFriendsList but over the blacklist table, joining BlackListedID to the
        /// user table; it has the same ApplicationId filter and the same logged, empty result on
        /// error.
        /// </summary>
        public ArrayList GetUserBlackList(string userName)
        {
            ArrayList list = new ArrayList();

            MySqlConnection connection = new MySqlConnection(connectionString);
            MySqlDataReader reader = null;

            try
            {
                MembershipUser objUser = Membership.GetUser(userName);

                MySqlCommand cmd = new MySqlCommand("SELECT UserName FROM " + AspNetUsers_TableName + " U " +
                                                               " INNER JOIN " + UserBlackList_TableName + " UF ON U.UserId = UF.BlackListedID" +
                                                               " WHERE U.ApplicationId = ?GameID AND UF.UserID = ?UserId ", connection);

                cmd.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
                cmd.Parameters.Add("?UserId", MySqlDbType.Int32).Value = objUser.ProviderUserKey;

                connection.Open();

                reader = cmd.ExecuteReader();

                while (reader.Read())
                {
                    list.Add(reader.GetString(0));
                }
            }
            catch (Exception ex)
            {
                ExceptionLogger.Instance.Log(ex, " GetUserBlackList ");
            }
            finally
            {
                if (reader != null)
                    reader.Close();

                connection.Close();
            }

            return list;
        }

        /// <summary>
        /// True only when the user's isadmin column holds exactly 1. ifnull turns a NULL column
        /// into 0, and an unknown user or a database error gives false.
        /// </summary>
        public static bool GetUserIsAdmin(string username)
        {
            bool isAdmin = false;

            var strSql = string.Format("SELECT ifnull(isadmin,0) IsAdmin FROM {0} WHERE loweredusername = ?Username", AspNetUsers_TableName);

            string connString = ConfigurationManager.ConnectionStrings["mySqlConnectionString"].ConnectionString;
     
            MySqlConnection conn = new MySqlConnection(connString);
            MySqlCommand cmd = new MySqlCommand(strSql, conn);
            // The name is matched against loweredusername, so the argument is lower-cased. A null
            // username throws here, outside the try.
            cmd.Parameters.Add("?Username", MySqlDbType.VarChar, 255).Value = username.ToLower();

            MySqlDataReader dr = null;

            try
            {
                conn.Open();

                dr = cmd.ExecuteReader(System.Data.CommandBehavior.SingleRow);

                if (dr.HasRows)
                {
                    dr.Read();
                    // ifnull in the query keeps the value from being DBNull, so the conversion
                    // below always gets a number.
                    if (dr["IsAdmin"] != null)
                    {
                        if (Convert.ToInt32(dr["IsAdmin"]) == 1)
                            isAdmin = true;
                    }
                }
            }
            catch (Exception ex)
            {
                ExceptionLogger.Instance.Log(ex, "GetUserIsAdmin ");
            }
            finally
            {
                if (dr != null)
                    dr.Close();

                conn.Close();
            }

            return isAdmin;
        }

        /// <summary>
        /// Same shape as GetUserIsAdmin for the ISHiddenObserver column: only a stored 1 makes the
        /// result true, and errors give false.
        /// </summary>
        public static bool GetUserIsHiddenObserver(string username)
        {
            bool ishiddenObserver = false;

            var strSql = string.Format("SELECT ifnull(ISHiddenObserver,0) ISHiddenObserver FROM {0} WHERE loweredusername = ?Username", AspNetUsers_TableName);

            string connString = ConfigurationManager.ConnectionStrings["mySqlConnectionString"].ConnectionString;

            MySqlConnection conn = new MySqlConnection(connString);
            MySqlCommand cmd = new MySqlCommand(strSql, conn);
            cmd.Parameters.Add("?Username", MySqlDbType.VarChar, 255).Value = username.ToLower();

            MySqlDataReader dr = null;

            try
            {
                conn.Open();

                dr = cmd.ExecuteReader(System.Data.CommandBehavior.SingleRow);

                if (dr.HasRows)
                {
                    dr.Read();
                    if (dr["IsHiddenObserver"] != null)
                    {
                        if (Convert.ToInt32(dr["IsHiddenObserver"]) == 1)
                            ishiddenObserver = true;
                    }
                }
            }
            catch (Exception ex)
            {
                ExceptionLogger.Instance.Log(ex, "GetUserHiddenObserver ");
            }
            finally
            {
                if (dr != null)
                    dr.Close();

                conn.Close();
            }

            return ishiddenObserver;
        }

        /// <summary>
        /// Compares the member's ScadenzaData from TblSocio with the current local time; a date in
        /// the past means the user has expired. No matching row, or any parse or database error,
        /// gives false.
        /// </summary>
        public static bool IsExpiredUser(string username)
        {
            bool outIsExpiredUser = false;

            // Implicit join of TblSocio and aspnet_users on user id, filtered by the lowered user
            // name.
            string strSql = "select ScadenzaData ";
            strSql += "from TblSocio,aspnet_users ";
            strSql += "where TblSocio.userid = aspnet_users.UserId ";
            strSql += "and loweredusername = ?Username ";

            string connString = ConfigurationManager.ConnectionStrings["mySqlConnectionString"].ConnectionString;
     
            MySqlConnection conn = new MySqlConnection(connString);
            MySqlCommand cmd = new MySqlCommand(strSql, conn);
            cmd.Parameters.Add("?Username", MySqlDbType.VarChar, 255).Value = username.ToLower();

            MySqlDataReader dr = null;

            try
            {
                conn.Open();

                dr = cmd.ExecuteReader(System.Data.CommandBehavior.SingleRow);

                if (dr.HasRows)
                {
                    dr.Read();
                    // ScadenzaData is read as a string, normalised by DBFunctions.FormatData and
                    // parsed by Convert.ToDateTime under the current culture. A date equal to now
                    // is not expired.
                    if (Convert.ToDateTime(DBFunctions.FormatData(Convert.ToString(dr["ScadenzaData"]))) < DateTime.Now)
                    {
                        outIsExpiredUser = true;
                    }
                }
            }
            catch (Exception ex)
            {
                ExceptionLogger.Instance.Log(ex, "GetUserIsAdmin ");
            }
            finally
            {
                if (dr != null)
                    dr.Close();

                conn.Close();
            }

            return outIsExpiredUser;
        }

        /// <summary>
        /// Proposes the next guest user name from the highest aspnet_serials id. The name is only
        /// computed, not stored, and any error returns an empty string.
        /// </summary>
        public static string GetTrialUsername()
        {
            string strUserName = "";
            string strSql = "SELECT ifnull(Max(aspnet_serialsID),0) FROM aspnet_serials ";

            string connString = ConfigurationManager.ConnectionStrings["mySqlConnectionString"].ConnectionString;
     
            MySqlConnection conn = new MySqlConnection(connString);
            MySqlCommand cmd = new MySqlCommand(strSql, conn);

            try
            {
                conn.Open();
                var id = Convert.ToInt32(cmd.ExecuteScalar());

                // The highest id plus one, padded to five digits: a maximum of 41 gives
                // guest_00042, and an empty table gives guest_00001 because ifnull turns the NULL
                // maximum into 0. Ids past 99999 simply get more digits.
                strUserName = "guest_" + string.Format("{0:00000}", Convert.ToInt32(id) + 1);

            }
            catch (Exception)
            {
            }
            finally
            {

                conn.Close();
            }

            return strUserName;
        }

        /// <summary>
        /// Overwrites SerialNumberPhysical on every serial row whose username equals the argument.
        /// Errors are logged and not thrown.
        /// </summary>
        public static void UpdateSerialNumberPhysical(string username, string serialNumberPhysical)
        {
            string strsql = "update aspnet_serials ";
            strsql = strsql + "set SerialNumberPhysical = ?SerialNumberPhysical ";
            strsql = strsql + "where username = ?Username";

            string connString = ConfigurationManager.ConnectionStrings["mySqlConnectionString"].ConnectionString;
     
            MySqlConnection conn = new MySqlConnection(connString);
            MySqlCommand cmd = new MySqlCommand(strsql, conn);
            cmd.Parameters.Add("?SerialNumberPhysical", MySqlDbType.VarChar).Value = serialNumberPhysical;
            cmd.Parameters.Add("?Username", MySqlDbType.VarChar).Value = username;

            try
            {
                conn.Open();
                cmd.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                ExceptionLogger.Instance.Log(ex, "UpdateSerialNumberPhysical ");
            }
            finally
            {
                conn.Close();
            }

        }

        /// <summary>
        /// Applies the trial rules to an existing serial row and returns the response for the
        /// client. A ban that is still running returns Banned, while an expired ban is lifted and
        /// counted as one more abandon. Otherwise the trial length and the abandon count decide
        /// between OK, Expired, Banned and PermanentBanned, sending notice emails along the way,
        /// and an OK visit records the access. Any exception is swallowed and the response reached
        /// so far is returned.
        /// </summary>
        public static TrialConnectResponse ManageTrial(UserSerial userSerial, string hdSerial, string Email, out string username)
        {

            string connString = ConfigurationManager.ConnectionStrings["mySqlConnectionString"].ConnectionString;
            // Holds the ban length while the ban is checked, and later the trial length.
            int MaxTrialDays = 30;
            DateTime BanDate;
            long diffDays;
            string strsql;
            MySqlConnection conn;
            MySqlCommand cmd;

            // Starts as OK, so a row that is not banned goes straight to the expiry checks.
            TrialConnectResponse outResponse = TrialConnectResponse.OK;

            string email = Email;
            username = "";

            try
            {
                // The row's stored email replaces the Email argument for every notice sent below.
                // ValidateTrial fills a blank stored email from its own argument before calling.
                email = Convert.ToString(userSerial.Email);

                //check in banned trialers
                if (Convert.ToInt32(userSerial.Status) == 1)
                {
                    // Status 1 marks a row that BanGuest banned; BanDays from the row is the
                    // length of the ban.
                    MaxTrialDays = userSerial.BanDays;

                    BanDate = userSerial.BanData;
                    // Whole days between the ban date and now. Example: with BanDays 1 and a ban
                    // set 1 day ago, 1 <= 1 keeps the response Banned; on day 2 the ban is lifted.
                    diffDays = DateAndTime.DateDiff(DateInterval.Day, Convert.ToDateTime(BanDate), DateTime.Now);

                    //if trialer is banned - procced with banned response to client
                    if (diffDays <= MaxTrialDays)
                        outResponse = TrialConnectResponse.Banned;
                    else
                    {
                        //free the ban
                        strsql = "Update aspnet_serials set ";
                        // Setting BanDays and Status to 0 lifts the ban for the row identified by
                        // the hdSerial argument.
                        strsql = strsql + "BanDays=0,";
                        strsql = strsql + "Status=0 ";
                        strsql = strsql + " where SerialNumber = ?SerialNumber";

                        conn = new MySqlConnection(connString);
                        conn.Open();
                        cmd = new MySqlCommand(strsql, conn);
                        cmd.Parameters.Add("?SerialNumber", MySqlDbType.VarChar).Value = hdSerial;
                        cmd.ExecuteNonQuery();
                        cmd.Dispose();
                        // After this the lifted ban is counted as one more abandon, and the
                        // abandon check further down reads that new count back.
                        conn.Close();
                        //add abbandon counter-----------------
                        AddGuestAbbandon(hdSerial);
                        //------------------------------

                        outResponse = TrialConnectResponse.OK;
                    }
                }
                else
                {
                    outResponse = TrialConnectResponse.OK;
                }


                // Reached for rows that were never banned and for rows whose ban was just lifted.
                // A ban that is still running skips everything below, including the access update.
                if (outResponse == TrialConnectResponse.OK)
                {
                    //calculate if trial is expired ------------------------------------
                    MaxTrialDays = 15;
                    // The trial lasts 15 days from FirstAccessData.
                    DateTime FirstAccessDate;

                    FirstAccessDate = userSerial.FirstAccessData;

                    // Days since first access; ixDiffDays below is the number of days left.
                    // Example: a first access 12 days ago leaves 15 - 12 = 3 and sends the
                    // three-day notice, 10 days ago leaves 5 and sends the five-day notice, and
                    // any other count sends nothing here.
                    diffDays = DateAndTime.DateDiff(DateInterval.Day, Convert.ToDateTime(FirstAccessDate), DateTime.Now);

                    // The row's access counter; the update below stores it plus one.
                    var TimesofeUse = userSerial.AccessTimes;

                    int ixDiffDays = Convert.ToInt32(MaxTrialDays - diffDays);
                    if (ixDiffDays == 3 || ixDiffDays == 5)
                    {
                        SendEmailNotify(ixDiffDays, email);
                    }

                    //if trailer is expired - procced with expired response to client
                    if (diffDays >= MaxTrialDays)
                    {
                        // From day 15 on, the expired notice goes out on every call, and the
                        // response becomes Expired unless the abandon checks below replace it.
                        SendEmailNotify(0, email);
                        outResponse = TrialConnectResponse.Expired;
                    }


                    // The row's user name is returned even when the response is not OK.
                    username = userSerial.Username;


                    //calculate if trial is banned to competition for too high abandon times-----------------
                    int Abandons = GetGuestAbbandon(hdSerial);

                    // These starting values are replaced by GetFirstSecondBan, which itself falls
                    // back to 8 and 12 when Version.config cannot be read.
                    int nAbbandonsFirstMax = 8;
                    int nAbbandonsSecondMax = 12;
                    GetFirstSecondBan(out nAbbandonsFirstMax, out nAbbandonsSecondMax);

                    // The first check is for equality, not at-least. With thresholds 8 and 12, a
                    // count of exactly 8 bans the guest for one day, counts of 9 to 12 take the
                    // normal path, and 13 or more returns PermanentBanned. A ban lifted at 8 adds
                    // one abandon above, so the next visit reads 9 and is not banned again until
                    // the count passes 12.
                    if (Abandons == nAbbandonsFirstMax)
                    {
                        BanGuest(hdSerial, 1);
                        SendEmailNotify(-5, email);
                        outResponse = TrialConnectResponse.Banned;
                    }
                    else if (Abandons > nAbbandonsSecondMax)
                    {
                        // In the database this is still a one-day ban. Each time it is lifted
                        // another abandon is added and the count stays above the second threshold,
                        // so the guest is banned again and keeps getting PermanentBanned.
                        BanGuest(hdSerial, 1);
                        SendEmailNotify(-8, email);
                        outResponse = TrialConnectResponse.PermanentBanned;
                    }
                    else
                    {
                        // Only a visit that has not expired is recorded; an expired trial keeps
                        // the Expired response and leaves its access data unchanged.
                        if (outResponse != TrialConnectResponse.Expired)
                        {
                            strsql = "Update aspnet_serials set ";
                            // AccessTimes is written as a number computed from the value read
                            // earlier, so the stored count is that value plus one, not an
                            // increment performed by the database.
                            strsql = strsql + "LastAccessData=now()," + "AccessTimes=" + (TimesofeUse + 1).ToString() + ", ";
                            strsql = strsql + "Email = ?Email ";
                            strsql = strsql + " where SerialNumber = ?SerialNumber";

                            conn = new MySqlConnection(connString);
                            conn.Open();
                            cmd = new MySqlCommand(strsql, conn);
                            // The email is bound from the row again, which may hold the argument
                            // ValidateTrial copied in.
                            cmd.Parameters.Add("?Email", MySqlDbType.VarChar).Value = userSerial.Email;
                            cmd.Parameters.Add("?SerialNumber", MySqlDbType.VarChar).Value = hdSerial;
                            cmd.ExecuteNonQuery();

                            outResponse = TrialConnectResponse.OK;

                            cmd.Dispose();
                            conn.Close();
                        }
                    }
                }
                //-------------------------------------------------------
            }
            catch
            {
            }


            return outResponse;

        }

        /// <summary>
        /// Loads the aspnet_serials row for a serial number into a UserSerial built from the open
        /// reader. Any failure returns the UserSerial from the parameterless constructor instead.
        /// </summary>
        public static UserSerial GetTrialerBySerial(string hdSerial)
        {
            UserSerial outTrialer = new UserSerial();


            MySqlDataReader dr = null;



            string strSql = "Select * from aspnet_serials where SerialNumber = ?SerialNumber";

            string connString = ConfigurationManager.ConnectionStrings["mySqlConnectionString"].ConnectionString;
     
            MySqlConnection conn = new MySqlConnection(connString);
            MySqlCommand cmd = new MySqlCommand(strSql, conn);
            cmd.Parameters.Add("?SerialNumber", MySqlDbType.VarChar).Value = hdSerial;

            try
            {
                conn.Open();

                dr = cmd.ExecuteReader(System.Data.CommandBehavior.SingleRow);

                // The reader is handed over before any row has been read; the UserSerial
                // constructor consumes it, and finally closes it right after.
                outTrialer = new UserSerial(dr);

            }
            catch
            {
            }
            finally
            {
                if (dr != null)
                    dr.Close();

                conn.Close();
            }

            return outTrialer;
        }
        /// <summary>
        /// Splits a password that may carry a hardware-serial suffix. Text before &lt;HDSerial&gt;
        /// is the password part. The rest, with its tags removed, is split on **|** into a disk
        /// part and a CPU part joined by a hyphen. Example:
        /// pw&lt;HDSerial&gt;AAA**|**BBB&lt;\HDSerial&gt; gives cleanPassword pw and returns
        /// AAA-BBB. Without the tag the whole input is the password and the result is empty.
        /// </summary>
        public static string RetriveSerialFromPassword(string password, out string cleanPassword)
        {


            string s1 = password;
            int i = -1;

            if (s1.Contains("<HDSerial>"))
            {
                i = s1.IndexOf("<HDSerial>");
                // A tag at index 0 means there is no password part, so cleanPassword becomes
                // empty.
                if (i > 0)
                {
                    cleanPassword = s1.Substring(0, i);
                }
                else
                {
                    cleanPassword = "";
                }

            }
            else
            {
                cleanPassword = password;
                return "";
            }

            // Takes the text from the tag onward, removing the opening tag and the closing tag
            // written with a backslash.
            string xSerial = s1.Substring(i).Replace("<HDSerial>", "").Replace("<\\HDSerial>", "");
            string s2 = xSerial;


            // RemoveEmptyEntries drops blank pieces. A missing CPU part gives a result ending in a
            // hyphen, such as AAA-, and a blank disk part moves the CPU value into the first slot.
            string[] sSerialable = s2.Split(new string[] { "**|**" }, System.StringSplitOptions.RemoveEmptyEntries);

            string sHdd = "";
            string sCpu = "";
            if (sSerialable.Length > 0)
            {
                sHdd = "" + sSerialable[0];
            }
            if (sSerialable.Length > 1)
            {
                sCpu = "" + sSerialable[1];
            }


            string xSerialNumber = sHdd + "-" + sCpu;

            return xSerialNumber;
        }

        /// <summary>
        /// Entry point of the trial check for a serial number. A known serial goes through
        /// ManageTrial. An unknown one gets a new aspnet_serials row with the given user name and
        /// email, a welcome email and OK. The response starts as Expired, which is what the caller
        /// sees if an exception is logged before any response is chosen.
        /// </summary>
        public static TrialConnectResponse ValidateTrial(string hdSerial, string Email, string usernameIn, out string username)
        {
            string connString = ConfigurationManager.ConnectionStrings["mySqlConnectionString"].ConnectionString;

            TrialConnectResponse outResponse = TrialConnectResponse.Expired;

            string email = Email;

            username = usernameIn;
            // Removes the opening tag and the backslash closing tag. Unlike
            // RetriveSerialFromPassword, it does not split the disk and CPU parts.
            string xSerial = hdSerial.Replace("<HDSerial>", "").Replace("<\\HDSerial>", "");

            string xSerialNumber = xSerial;

            // A serial with no row comes back as the default UserSerial, and its Username decides
            // the branch below.
            var oTrialer = GetTrialerBySerial(xSerialNumber);
            //se non è mai stato una trial uso l'email di registrazione
            if (oTrialer.Email.Trim() == "")
            {
                // The argument replaces a blank stored email in memory only; ManageTrial then
                // sends to it and stores it when it records the access.
                oTrialer.Email = email;
            }

            try
            {
                // A non-empty stored user name marks a serial seen before, and the out username
                // then comes from the row.
                if (oTrialer.Username != "")
                {
                    outResponse = ManageTrial(oTrialer, xSerialNumber, Email, out username);
                }
                else
                {


                    //consider a visitor in trial
                    string strEmail = Email;

                    // The new row stores the serial in both SerialNumber and SerialNumberPhysical,
                    // starts AccessTimes at 1, sets both access dates and BanData to now, and
                    // leaves BanDays and Status at 0. The next visit therefore goes through
                    // ManageTrial as unbanned.
                    var strsql = "Insert into aspnet_serials (SerialNumber,SerialNumberPhysical,FirstAccessData,";
                    strsql += "LastAccessData,AccessTimes,BanData,BanDays,Status,Username,Email)";
                    strsql += " values (";
                    strsql += "?SerialNumber,";
                    strsql += "?SerialNumber,";
                    strsql += "now(),";

                    strsql += "now(),";
                    strsql += "1,";
                    strsql += "now(),";
                    strsql += "0,";
                    strsql += "0,";
                    strsql += "?Username,";
                    strsql += "?Email)";

                    var conn = new MySqlConnection(connString);
                    conn.Open();
                    var cmd = new MySqlCommand(strsql, conn);
                    cmd.Parameters.Add("?SerialNumber", MySqlDbType.VarChar).Value = xSerialNumber;
                    // The user name and email are stored in lower case. A null usernameIn throws
                    // here, and the catch logs it.
                    cmd.Parameters.Add("?Username", MySqlDbType.VarChar).Value = username.ToLower();
                    cmd.Parameters.Add("?Email", MySqlDbType.VarChar).Value = strEmail.ToLower();
                    cmd.ExecuteNonQuery();
                    outResponse = TrialConnectResponse.OK;

                    // Code -1 selects the welcome template in SendEmailNotify.
                    SendEmailNotify(-1, Email);
                    cmd.Dispose();
                    conn.Close();
                }
            }
            catch (Exception ex)
            {
                ExceptionLogger.Instance.Log(ex, "ValidateTrial ");
            }


            return outResponse;
        }

        /// <summary>
        /// Retrieve the first and second parameters used to calculate user trial ban
        /// </summary>
        /// <param name="FirstBan"></param>
        /// <param name="SecondBan"></param>
        protected static void GetFirstSecondBan(out int FirstBan, out int SecondBan)
        {
            try
            {
                // The ChannelEventArgs instance is created only to find the directory of the
                // assembly that defines it, where Version.config is expected.
                Ixlarix.CommunicationLayer.ChannelEventArgs oStack = new Ixlarix.CommunicationLayer.ChannelEventArgs();

                //read version config
                FileStream oFile = new FileStream(System.IO.Path.GetDirectoryName(oStack.GetType().Assembly.Location) + "\\Version.config", FileMode.Open, FileAccess.Read, FileShare.ReadWrite);

                // The file is opened with ReadWrite sharing, so it can be read while another
                // process holds it open for writing.
                ConfigXmlDocument baseConfig = new ConfigXmlDocument();
                baseConfig.Load(oFile);

                // Takes the first FirstBan and SecondBan elements and their value attributes. A
                // missing element or attribute throws and falls through to the defaults below.
                XmlNode xLItem = baseConfig.GetElementsByTagName("FirstBan")[0];
                XmlNode xLItem2 = baseConfig.GetElementsByTagName("SecondBan")[0];

                FirstBan = Convert.ToInt32(xLItem.Attributes["value"].Value);
                SecondBan = Convert.ToInt32(xLItem2.Attributes["value"].Value);

                baseConfig = null;
                oFile.Close();
                oStack = null;
            }
            catch (Exception ex)
            {
                // Defaults used on any failure: a missing file, a missing element or a value that
                // is not a number.
                FirstBan = 8;
                SecondBan = 12;
                ExceptionLogger.Instance.Log(ex, "GetFirstSecondBan");
            }
        }

        /// <summary>
        /// Add abandon if user exits without having finished match
        /// </summary>
        /// <param name="hdSerial"></param>
        public static void AddGuestAbbandon(string hdSerial)
        {
            // The counter is incremented in SQL. An unknown serial changes nothing, and a NULL
            // Abandon stays NULL after + 1, which GetGuestAbbandon reads as 0.
            string strsql = "update aspnet_serials ";
            strsql += "set Abandon = Abandon +1 ";
            strsql = strsql + "where SerialNumber = ?SerialNumber";

            string connString = ConfigurationManager.ConnectionStrings["mySqlConnectionString"].ConnectionString;

            MySqlConnection conn = new MySqlConnection(connString);
            MySqlCommand cmd = new MySqlCommand(strsql, conn);
            cmd.Parameters.Add("?SerialNumber", MySqlDbType.VarChar).Value = hdSerial;

            try
            {
                conn.Open();
                cmd.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                ExceptionLogger.Instance.Log(ex, "AddGuestAbbandon ");
            }
            finally
            {
                conn.Close();
            }

        }

        /// <summary>
        /// Remove abandon if user exits without having finished match
        /// </summary>
        /// <param name="hdSerial"></param>
        public static void RemoveGuestAbbandon(string hdSerial)
        {
            // Decrements with no lower limit, so repeated calls can take the counter below zero.
            // An unknown serial changes nothing.
            string strsql = "update aspnet_serials ";
            strsql += "set Abandon = Abandon - 1 ";
            strsql = strsql + "where SerialNumber = ?SerialNumber";

            string connString = ConfigurationManager.ConnectionStrings["mySqlConnectionString"].ConnectionString;

            MySqlConnection conn = new MySqlConnection(connString);
            MySqlCommand cmd = new MySqlCommand(strsql, conn);
            cmd.Parameters.Add("?SerialNumber", MySqlDbType.VarChar).Value = hdSerial;

            try
            {
                conn.Open();
                cmd.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                ExceptionLogger.Instance.Log(ex, "RemoveGuestAbbandon");
            }
            finally
            {
                conn.Close();
            }

        }

        /// <summary>
        /// Retrieve abandoned matches times for guest users
        /// </summary>
        /// <param name="hdSerial"></param>
        /// <returns></returns>
        public static int GetGuestAbbandon(string hdSerial)
        {
            // An unknown serial also gives 0, because ExecuteScalar then returns null and
            // Convert.ToInt32 maps null to 0. ifnull turns a NULL column into 0.
            int nAbandons = 0;

            string strSql = "select ifnull(Abandon,0) ";
            strSql += "from aspnet_serials ";
            strSql = strSql + "where SerialNumber = ?SerialNumber";

            string connString = ConfigurationManager.ConnectionStrings["mySqlConnectionString"].ConnectionString;
     
            MySqlConnection conn = new MySqlConnection(connString);
            MySqlCommand cmd = new MySqlCommand(strSql, conn);
            cmd.Parameters.Add("?SerialNumber", MySqlDbType.VarChar).Value = hdSerial;

            try
            {
                conn.Open();
                nAbandons=Convert.ToInt32(cmd.ExecuteScalar());

            }
            catch (Exception ex)
            {
                ExceptionLogger.Instance.Log(ex, "AddGuestAbbandon ");
            }
            finally
            {
                conn.Close();
            }
            return nAbandons;
        }

        /// <summary>
        /// Ban a user from online tournament
        /// </summary>
        /// <param name="hdSerial"></param>
        /// <param name="Days"></param>
        public static void BanGuest(string hdSerial, int Days)
        {
            // Status 1, BanData set to now and BanDays are exactly the fields ManageTrial checks
            // on the next visit. Days is an int concatenated into the SQL text.
            string strsql = "Update aspnet_serials set ";
            strsql += "BanData=now()," + "BanDays=" + Days +",";
            strsql = strsql + "Status=1 ";
            strsql = strsql + " where SerialNumber = ?SerialNumber";

            string connString = ConfigurationManager.ConnectionStrings["mySqlConnectionString"].ConnectionString;
            MySqlConnection conn = new MySqlConnection(connString);
            MySqlCommand cmd = new MySqlCommand(strsql, conn);
            cmd.Parameters.Add("?SerialNumber", MySqlDbType.VarChar).Value = hdSerial;

            try
            {
                conn.Open();
                cmd.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                ExceptionLogger.Instance.Log(ex, "AddGuestAbbandon ");
            }
            finally
            {
                conn.Close();
            }
        }



        /// <summary>
        /// Sends one of six templated emails chosen by code: -1 welcome, -5 abandon warning, -8
        /// expulsion, 0 trial expired, 3 expiring in three days, and any other value the five-day
        /// template. Every failure, including a missing template file or a mail error, is
        /// swallowed.
        /// </summary>
        private static void SendEmailNotify(int MrktDays, string EmailTo)
        {
            string mailTemplate = "";
            try
            {
                // Templates are read from an Emails folder next to this assembly.
                mailTemplate = Path.GetDirectoryName(typeof(PlayerDataGateway).Assembly.Location);

                if (MrktDays == -1)
                {
                    mailTemplate += "\\Emails\\Welcome.htm";
                }
                else if (MrktDays == -5)
                {
                    mailTemplate += "\\Emails\\Ban5.htm";
                }
                else if (MrktDays == -8)
                {
                    mailTemplate += "\\Emails\\Ban8.htm";
                }
                else if (MrktDays == 0)
                {
                    mailTemplate += "\\Emails\\TrialExpired.htm";
                }
                else if (MrktDays == 3)
                {
                    mailTemplate += "\\Emails\\TrialExpiring3.htm";
                }
                else
                {
                    mailTemplate += "\\Emails\\TrialExpiring5.htm";
                }

                StreamReader sr = new StreamReader(mailTemplate);
                string strBody = sr.ReadToEnd();
                sr.Close();

                // The |**DAYS**| placeholder is replaced by the code itself with a space on each
                // side, so the ban codes insert their negative numbers too.
                strBody = strBody.Replace("|**DAYS**|", " " + MrktDays + " ");

                CalmeTec.Mail email = new CalmeTec.Mail();
                // The sender address and SMTP server come from the sendEmail and smtpServer app
                // settings.
                email.EmailFrom = System.Configuration.ConfigurationManager.AppSettings["sendEmail"];
                email.EmailTo = EmailTo;
                if (MrktDays == -1)
                {
                    email.EmailSubjet = "LorraNor : Benvenuto nella nostra community";
                }
                else if (MrktDays == -5)
                {
                    email.EmailSubjet = "LorraNor : Avviso ban per abbandono";
                }
                else if (MrktDays == -8)
                {
                    email.EmailSubjet = "LorraNor : Espulsione per abbandono";
                }
                else if (MrktDays == 0)
                {
                    email.EmailSubjet = "LorraNor : Il periodo di valutazione è scaduto";
                }
                else
                {
                    // Any code not matched above gets a subject that states the number of days;
                    // ManageTrial passes only 3 or 5 on this path.
                    email.EmailSubjet = "LorraNor : Il periodo di valutazione scade tra " + MrktDays + " giorni ";
                }

                email.EmailBody = strBody;
                email.EmailServer = System.Configuration.ConfigurationManager.AppSettings["smtpServer"];
                email.EmailSend(true);

            }
            catch (Exception)
            {

            }

        }
        /// <summary>
        /// Reads the value attribute of the LevelStartDate element from the same Version.config
        /// that GetFirstSecondBan uses, and parses it with Convert.ToDateTime under the current
        /// culture. On any failure it logs and returns the current local time.
        /// </summary>
        public static void GetLevelStartDate(out DateTime LevelStartDate)
        {
            try
            {
                // Created only to locate the assembly directory that holds Version.config.
                Ixlarix.CommunicationLayer.ChannelEventArgs oStack = new Ixlarix.CommunicationLayer.ChannelEventArgs();

                //read version config
                FileStream oFile = new FileStream(System.IO.Path.GetDirectoryName(oStack.GetType().Assembly.Location) + "\\Version.config", FileMode.Open, FileAccess.Read, FileShare.ReadWrite);

                ConfigXmlDocument baseConfig = new ConfigXmlDocument();
                baseConfig.Load(oFile);

                XmlNode xLItem = baseConfig.GetElementsByTagName("LevelStartDate")[0];

                LevelStartDate = Convert.ToDateTime(xLItem.Attributes["value"].Value);

                baseConfig = null;
                oFile.Close();
                oStack = null;
            }
            catch (Exception ex)
            {
                LevelStartDate = DateTime.Now;
                ExceptionLogger.Instance.Log(ex, "GetLevelStartDate");
            }
        }
        /// <summary>
        /// Loads every TblLevel row into a SortedList keyed by each level's MaxPoints, so iteration
        /// runs in ascending points order whatever the SQL order. Two levels with the same
        /// MaxPoints make Add throw ArgumentException, which is wrapped in a ProviderException like
        /// any database error.
        /// </summary>
        public SortedList<int, Level> GetLevels()
        {
            MySqlConnection conn = new MySqlConnection(connectionString);

            string sql = string.Format("SELECT *" +
                    " FROM `{0}` ORDER BY `MAxPoints` ",
                                    "TblLevel");

            MySqlCommand cmd = new MySqlCommand(sql, conn);

            SortedList<int, Level> outBestUsers = new SortedList<int, Level>();

            MySqlDataReader dr = null;

            try
            {
                conn.Open();

                dr = cmd.ExecuteReader();


                while (dr.Read())
                {
                    // Columns are read by position, so the first four columns of TblLevel, in
                    // table order, feed the Level constructor; adding or reordering columns
                    // changes what each argument receives.
                    Level level = new Level(Convert.ToInt32(dr[0]), Convert.ToInt32(dr[1]), Convert.ToString(dr[2]), Convert.ToString(dr[3]));
                    outBestUsers.Add(level.MaxPoints, level);

                }

            }
            catch (Exception ex)
            {
                throw new ProviderException(ex.Message, ex);
            }
            finally
            {
                if (dr != null) { dr.Close(); }

                conn.Close();
            }

            return outBestUsers;
        }
        #endregion

    }
}
