/*
 * Records game statistics in MySQL for one game, keyed by a game id obtained at construction.
 * Initialize reads the default provider's connection string and game name from GameConfiguration.
 * Setting GameName then asks a GameDataGateway for the id that every later query filters on. Live
 * totals of matches and users sit in one row of the current table and are read or overwritten
 * directly. Event counters for matches created, started and completed per player count, and for
 * users connected and disconnected, go into hourly rows through IncrementValue. IncrementValue
 * reads and writes a single column over one connection, and each public method opens and closes
 * its own connection.
 */
using System;
using System.Configuration.Provider;
using MySql.Data.MySqlClient;
using VelveMex.Debug;
using log4net;
using Ixlarix.GameManagement.Types;

namespace Ixlarix.GameManagement.Gateways
{
    public class GameStatisticsDataGateway : ProviderBase
    {
        #region Variables

        /// <summary>
        /// Game id sent with every query. It stays 0 if no default provider is found, becomes 1 if
        /// Initialize throws, and otherwise holds whatever CreateGame returned.
        /// </summary>
        private int gameID;        

        private string pGameName;        

        /// <summary>
        /// Taken from the provider's connectionString attribute. It stays null when no default
        /// provider is configured.
        /// </summary>
        private string connectionString;

        private GameDataGateway gameDataGateway;

        /// <summary>
        /// Both table names are concatenated into the SQL text, not passed as parameters.
        /// </summary>
        private static readonly string CurrentStatistics_TableName = "stats_current";
        /// <summary>
        /// Rows here are addressed by GameID and an hour-truncated Date, with one column per
        /// counter name.
        /// </summary>
        private static readonly string HourlyStatistics_TableName = "stats_hourly";

        private ILog logger;

        #endregion

        #region Properties

        public string GameName
        {
            get
            {
                return pGameName;
            }
            // Setting the name also calls CreateGame and replaces gameID with its result. If no
            // default provider was found, gameDataGateway is still null and this setter throws
            // NullReferenceException.
            set
            {
                pGameName = value;

                gameID = gameDataGateway.CreateGame(pGameName, String.Empty);
            }
        }            

        #endregion

        #region Constructor

        public GameStatisticsDataGateway()
        {
            // Initialize runs before logger is assigned, so logger is null for its whole duration.
            Initialize();

            logger = LogManager.GetLogger(this.GetType());
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Looks up the default provider by name in the configuration's provider collection. A null
        /// entry leaves connectionString, gameDataGateway and gameID at their defaults.
        /// </summary>
        public void Initialize()
        {
            try
            {
                GameConfiguration config = GameConfiguration.GetConfig();

                Provider pAnag = (Provider)config.Providers[config.DefaultProvider];

                if (pAnag != null)
                {
                    connectionString = pAnag.Attributes["connectionString"];

                    gameDataGateway = new GameDataGateway(connectionString);

                    GameName = pAnag.Attributes["gameName"];
                }
            }
            catch
            {                
                // Any failure, whether in reading configuration or in CreateGame, falls back to
                // game id 1, keeping whatever connection string was already read.
                gameID = 1;
            }
        }

        /// <summary>
        /// Returns 0 both when the game has no row and when MySQL raises an error, which is logged.
        /// Only the first row is read. Exceptions of other types propagate after the finally block
        /// closes the reader and the connection.
        /// </summary>
        public int GetCurrentMatchesCount()
        {
            int CurrentMatchesCount = 0;

            MySqlConnection conn = new MySqlConnection(connectionString);

            MySqlCommand query = new MySqlCommand("SELECT CurrentMatchesCount FROM " + CurrentStatistics_TableName + " WHERE GameID = ?GameID", conn);
            query.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;

            MySqlDataReader dr = null;

            try
            {
                conn.Open();

                dr = query.ExecuteReader(System.Data.CommandBehavior.SingleRow);

                if (dr.HasRows)
                {
                    dr.Read();

                    CurrentMatchesCount = dr.GetInt32(0);
                }
            }
            catch (MySqlException ex)
            {
                ExceptionLogger.Instance.Log(ex, "GetCurrentMatchesCount");
            }
            finally
            {
                if(dr != null)
                    dr.Close();

                conn.Close();
            }

            return CurrentMatchesCount;
        }

        /// <summary>
        /// Same pattern as GetCurrentMatchesCount, reading the CurrentUsersCount column instead.
        /// </summary>
        public int GetCurrentUsersCount()
        {
            int CurrentUsersCount = 0;

            MySqlConnection conn = new MySqlConnection(connectionString);

            MySqlCommand query = new MySqlCommand("SELECT CurrentUsersCount FROM " + CurrentStatistics_TableName + " WHERE GameID = ?GameID", conn);
            query.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;

            MySqlDataReader dr = null;

            try
            {
                conn.Open();

                dr = query.ExecuteReader(System.Data.CommandBehavior.SingleRow);

                if (dr.HasRows)
                {
                    dr.Read();

                    CurrentUsersCount = dr.GetInt32(0);
                }
            }
            catch (MySqlException ex)
            {
                ExceptionLogger.Instance.Log(ex, "GetCurrentUsersCount");                
            }
            finally
            {
                if (dr != null)
                    dr.Close();

                conn.Close();
            }

            return CurrentUsersCount;
        }

        /// <summary>
        /// Overwrites the stored total rather than adding to it. If the game has no row, nothing is
        /// updated and no row is inserted.
        /// </summary>
        public void UpdateCurrentMatchesCount(int newMatchesCount)
        {
            MySqlConnection conn = new MySqlConnection(connectionString);

            MySqlCommand query = new MySqlCommand("UPDATE " + CurrentStatistics_TableName + 
                                                " SET CurrentMatchesCount = ?CurrentMatchesCount " + 
                                                " WHERE GameID = ?GameID", conn);

            query.Parameters.Add("?CurrentMatchesCount", MySqlDbType.Int32).Value = newMatchesCount;
            query.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;

            try
            {

                conn.Open();

                int count = query.ExecuteNonQuery();

                // ProviderException is not a MySqlException, so it escapes the catch below and
                // reaches the caller after the connection is closed.
                if (count < 0)
                {
                    throw new ProviderException("Non è possibile aggiornare il numero di partite in corso");
                }

            }
            catch (MySqlException ex)
            {
                ExceptionLogger.Instance.Log(ex, "UpdateCurrentMatchesCount ");                
            }
            finally
            {
                conn.Close();
            }
        }

        /// <summary>
        /// Mirrors UpdateCurrentMatchesCount for the CurrentUsersCount column, with the same no-row
        /// and exception behaviour.
        /// </summary>
        public void UpdateCurrentUsersCount(int newUsersCount)
        {
            MySqlConnection conn = new MySqlConnection(connectionString);

            MySqlCommand query = new MySqlCommand("UPDATE " + CurrentStatistics_TableName +
                                                " SET CurrentUsersCount = ?CurrentUsersCount " +
                                                " WHERE GameID = ?GameID", conn);

            query.Parameters.Add("?CurrentUsersCount", MySqlDbType.Int32).Value = newUsersCount;
            query.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;

            try
            {

                conn.Open();

                int count = query.ExecuteNonQuery();

                if (count < 0)
                {
                    throw new ProviderException("Non è possibile aggiornare il numero di utenti correnti");
                }

            }
            catch (MySqlException ex)
            {
                ExceptionLogger.Instance.Log(ex, "UpdateCurrentUsersCount ");                
            }
            finally
            {
                conn.Close();
            }
        }

        /// <summary>
        /// Maps the match type to the hourly column to increment. Any type other than three or four
        /// players counts toward the two-player column.
        /// </summary>
        public void IncrementMatchCreatedCount(MatchType matchType)
        {
            string valueName = "TwoPlayersMatchCreated";

            switch (matchType)
            {
                case MatchType.TwoPlayer:
                    valueName = "TwoPlayersMatchCreated";
                    break;
                case MatchType.ThreePlayer:
                    valueName = "ThreePlayersMatchCreated";
                    break;
                case MatchType.FourPlayer:
                    valueName = "FourPlayersMatchCreated";
                    break;
                default:
                    valueName = "TwoPlayersMatchCreated";
                    break;
            }

            this.IncrementValue(valueName);
        }

        /// <summary>
        /// Same mapping as IncrementMatchCreatedCount, onto the Started columns.
        /// </summary>
        public void IncrementMatchStartedCount(MatchType matchType)
        {
            string valueName = "TwoPlayersMatchStarted";

            switch (matchType)
            {
                case MatchType.TwoPlayer:
                    valueName = "TwoPlayersMatchStarted";
                    break;
                case MatchType.ThreePlayer:
                    valueName = "ThreePlayersMatchStarted";
                    break;
                case MatchType.FourPlayer:
                    valueName = "FourPlayersMatchStarted";
                    break;
                default:
                    valueName = "TwoPlayersMatchStarted";
                    break;
            }

            this.IncrementValue(valueName);
        }

        /// <summary>
        /// Same mapping again, onto the Completed columns.
        /// </summary>
        public void IncrementMatchCompletedCount(MatchType matchType)
        {
            string valueName = "TwoPlayersMatchCompleted";

            switch (matchType)
            {
                case MatchType.TwoPlayer:
                    valueName = "TwoPlayersMatchCompleted";
                    break;
                case MatchType.ThreePlayer:
                    valueName = "ThreePlayersMatchCompleted";
                    break;
                case MatchType.FourPlayer:
                    valueName = "FourPlayersMatchCompleted";
                    break;
                default:
                    valueName = "TwoPlayersMatchCompleted";
                    break;
            }

            this.IncrementValue(valueName);
        }

        /// <summary>
        /// Each call adds one to the current hour's UsersConnected column.
        /// </summary>
        public void IncrementUsersConnectedCount()
        {
            this.IncrementValue("UsersConnected");
        }

        public void IncrementUsersDisconnectedCount()
        {
            this.IncrementValue("UsersDisconnected");
        }

        /// <summary>
        /// Performs a read-increment-write on one column for the current hour, using a single open
        /// connection for both the read and the write.
        /// </summary>
        private void IncrementValue(string valueName)
        {
            MySqlConnection conn = new MySqlConnection(connectionString);

            try
            {
                // Truncates the local time to the hour, so 14:37:22 becomes 14:00:00. Every call
                // within the same hour therefore addresses the same row.
                DateTime date = new DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, DateTime.Now.Hour, 0, 0);

                conn.Open();

                bool existsRow;
                int value = this.GetValue(valueName, date, conn, out existsRow);

                // The first increment in an hour finds no row, so value goes from 0 to 1 and
                // SetValue inserts. The next call finds 1, writes 2 and updates.
                value++;

                this.SetValue(valueName, date, value, existsRow, conn);

            }
            catch (Exception ex)
            {
                // Every exception, including a ProviderException from SetValue, is logged under
                // "Increment" plus the column name and then swallowed. Callers never see a failed
                // increment.
                ExceptionLogger.Instance.Log(ex, "Increment" + valueName);                
            }
            finally
            {
                conn.Close();

            }
        }

        /// <summary>
        /// Expects conn to be open already. valueName is placed into the SQL as a column name, so
        /// it must name a column of the hourly table. existsRow tells SetValue whether to update or
        /// insert.
        /// </summary>
        private int GetValue(string valueName, DateTime time, MySqlConnection conn, out bool existsRow)
        {
            int value = 0;
            existsRow = false;

            MySqlCommand query = new MySqlCommand("SELECT " + valueName + 
                                                 " FROM " + HourlyStatistics_TableName + 
                                                 " WHERE GameID = ?GameID AND Date = ?Date", conn);

            query.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
            query.Parameters.Add("?Date", MySqlDbType.DateTime).Value = time;

            MySqlDataReader dr = null;

            try
            {
                dr = query.ExecuteReader(System.Data.CommandBehavior.SingleRow);

                if (dr.HasRows)
                {
                    dr.Read();

                    value = dr.GetInt32(0);

                    existsRow = true;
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
            }

            return value;
        }

        /// <summary>
        /// Chooses UPDATE when an hourly row exists and INSERT otherwise. The parameter is named
        /// after the column, for example ?UsersConnected, and the INSERT supplies only GameID, Date
        /// and that one column.
        /// </summary>
        private void SetValue(string valueName, DateTime time, int value, bool existsRow, MySqlConnection conn)
        {
            if (existsRow)
            {
                MySqlCommand query = new MySqlCommand("UPDATE " + HourlyStatistics_TableName +
                                                        " SET " + valueName + " = ?" + valueName +
                                                        " WHERE GameID = ?GameID AND Date = ?Date", conn);

                query.Parameters.Add("?" + valueName, MySqlDbType.Int32).Value = value;
                query.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
                query.Parameters.Add("?Date", MySqlDbType.DateTime).Value = time;

                int count = query.ExecuteNonQuery();

                if (count < 0)
                {
                    throw new ProviderException("Non è possibile aggiornare il valore " + valueName);
                }
            }
            else
            {
                MySqlCommand query = new MySqlCommand("INSERT INTO " + HourlyStatistics_TableName +
                                                        " (GameID, Date, " + valueName + ") VALUES (?GameID, ?Date, ?" + valueName + ")", conn);

                query.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
                query.Parameters.Add("?Date", MySqlDbType.DateTime).Value = time;
                query.Parameters.Add("?" + valueName, MySqlDbType.Int32).Value = value;

                int count = query.ExecuteNonQuery();

                if (count < 0)
                {
                    throw new ProviderException("Non è possibile inserire il valore " + valueName);
                }
            }
        }

        #endregion
    }
}
