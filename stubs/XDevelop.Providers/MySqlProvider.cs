// Stand-in for XDevelop.Providers.MySqlProvider, an outside data-access helper that cannot be had:
// a thin working wrapper over MySql.Data with only the members 006 DataGateway calls.
using System.Data;
using MySql.Data.MySqlClient;

namespace XDevelop.Providers
{
    public class MySqlProvider
    {
        private string connectionString;
        private MySqlConnection connection;

        public MySqlProvider(string connectionString)
        {
            this.connectionString = connectionString;
        }

        /// <summary>
        /// Opens the connection unless it is open already; after Destroy a new one is made.
        /// </summary>
        public void OpenConnection()
        {
            if (connection == null)
                connection = new MySqlConnection(connectionString);
            if (connection.State != ConnectionState.Open)
                connection.Open();
        }

        public void GetDT(string sql, out DataTable dt)
        {
            OpenConnection();
            dt = new DataTable();
            using (MySqlDataAdapter da = new MySqlDataAdapter(sql, connection))
                da.Fill(dt);
        }

        /// <summary>
        /// The reader stays open; closing it closes this provider's connection too.
        /// </summary>
        public void ExecuteReader(string sql, out MySqlDataReader dr)
        {
            OpenConnection();
            MySqlCommand cmd = new MySqlCommand(sql, connection);
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection);
        }

        public void ExecuteSql(string sql)
        {
            OpenConnection();
            using (MySqlCommand cmd = new MySqlCommand(sql, connection))
                cmd.ExecuteNonQuery();
        }

        /// <summary>
        /// Runs the batch and gives the first column of its first row, e.g. the id that
        /// "INSERT ...; SELECT LAST_INSERT_ID();" selects.
        /// </summary>
        public void ExecuteScalar(string sql, out int value)
        {
            OpenConnection();
            using (MySqlCommand cmd = new MySqlCommand(sql, connection))
                value = System.Convert.ToInt32(cmd.ExecuteScalar());
        }

        public void Destroy()
        {
            if (connection != null)
            {
                connection.Close();
                connection.Dispose();
                connection = null;
            }
        }
    }
}
