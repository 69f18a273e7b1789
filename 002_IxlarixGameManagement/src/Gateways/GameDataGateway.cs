/*
 * Reads and inserts rows in the MySQL "games" table, keyed by game name. GetGameId opens its own
 * connection and returns the matching id, or -1. Both CreateGame overloads first validate the name
 * with Utility.CheckGameName, then call GetGameId so that an existing game's id comes back without
 * a second insert. They only insert when that id is negative. One overload manages its own
 * connection and reads the new id back by name. The other runs on a caller's open connection and
 * transaction, reads the id with LAST_INSERT_ID, and leaves opening, closing, commit and rollback
 * to the caller.
 */
using System;
using System.Configuration.Provider;

using MySql.Data.MySqlClient;

using VelveMex.Debug;

using Ixlarix.GameManagement.Types;

namespace Ixlarix.GameManagement.Gateways
{
    public class GameDataGateway
    {
        private static readonly string Games_TableName = "games";

        private string connectionString;

        public GameDataGateway(string connectionString)
        {
            this.connectionString = connectionString;
        }

        public int GetGameId(string gameName)
        {
            // Stays -1 when no row matches or when a MySqlException is caught, so callers see a
            // negative value for both cases.
            int gameId = -1;

            MySqlConnection cn = new MySqlConnection(connectionString);

            // The parameter is on the left of the equality, but it still binds to gameName.
            MySqlCommand cmd = new MySqlCommand(String.Format("SELECT GameID FROM {0} WHERE ?GameName = GameName",
                Games_TableName),
                cn);

            cmd.Parameters.Add("?GameName", MySqlDbType.VarChar, 60).Value = gameName;

            MySqlDataReader dr = null;

            try
            {
                cn.Open();

                // SingleRow reads only the first matching row, so if several rows share a name,
                // only the first id is returned.
                dr = cmd.ExecuteReader(System.Data.CommandBehavior.SingleRow);

                if (dr.HasRows)
                {
                    dr.Read();

                    gameId = dr.GetInt32(0);
                }
            }
            catch (MySqlException ex)
            {
                // The error is logged and swallowed, and the method returns -1. CreateGame then
                // treats the failed lookup as a missing game and tries the insert.
                ExceptionLogger.Instance.Log(ex.ToString(), "GetGameId");
            }
            finally
            {
                // The reader is closed before its connection, and both are closed on every path,
                // including after a logged exception.
                if (dr != null) dr.Close();

                cn.Close();
            }
            return gameId;
        }

        public int CreateGame(string gameName, string description)
        {
            Utility.CheckGameName(gameName);

            // When the game already exists, its id is returned and nothing is inserted.
            int gameId = GetGameId(gameName);

            if (gameId < 0)
            {
                MySqlConnection cn = new MySqlConnection(connectionString);

                MySqlCommand cmd = new MySqlCommand(String.Format("INSERT INTO {0} (GameName, Description) VALUES (?GameName, ?Description)",
                    Games_TableName),
                    cn);

                cmd.Parameters.Add("?GameName", MySqlDbType.VarChar, 60).Value = gameName;
                cmd.Parameters.Add("?Description", MySqlDbType.VarChar, 255).Value = description;

                try
                {
                    cn.Open();

                    int numberOfRows = cmd.ExecuteNonQuery();

                    if (numberOfRows < 0)
                    {
                        throw new ProviderException("Non è possibile creare il gioco");
                    }

                    // The new id is read back by name through GetGameId, which opens a second,
                    // separate connection.
                    gameId = GetGameId(gameName);
                    if (gameId < 0)
                    {
                        throw new ProviderException("Non è possibile restituire il gameID");
                    }
                }
                catch (MySqlException ex)
                {
                    throw ex;
                }
                finally
                {
                    cn.Close();
                }
            }

            return gameId;
        }

        public int CreateGame(string gameName, string description, MySqlConnection conn, MySqlTransaction tran)
        {
            Utility.CheckGameName(gameName);

            int gameId = GetGameId(gameName);

            if (gameId < 0)
            {
                MySqlCommand cmd = new MySqlCommand(String.Format("INSERT INTO {0} (GameName, Description) VALUES (?GameName, ?Description)",
                    Games_TableName),
                    conn);

                cmd.Parameters.Add("?GameName", MySqlDbType.VarChar, 60).Value = gameName;
                cmd.Parameters.Add("?Description", MySqlDbType.VarChar, 255).Value = description;

                try
                {
                    // The command is enlisted in the caller's transaction. The connection must
                    // already be open, because this overload never opens or closes it.
                    cmd.Transaction = tran;

                    int numberOfRows = cmd.ExecuteNonQuery();

                    if (numberOfRows < 0)
                    {
                        throw new ProviderException("Non è possibile creare il gioco");
                    }

                    // The same command is reused on the same connection. LAST_INSERT_ID is scoped
                    // to a connection, so it returns the id generated by the insert just above.
                    cmd.CommandText = "SELECT LAST_INSERT_ID()";
                    // The old parameters are cleared because the new query text takes none.
                    cmd.Parameters.Clear();
                    gameId = Convert.ToInt32(cmd.ExecuteScalar());

                    if (gameId < 0)
                    {
                        throw new ProviderException("Impossibile restituire l'id del gioco");
                    }
                }
                catch (MySqlException ex)
                {
                    throw ex;
                }
            }

            return gameId;
        }
    }
}
