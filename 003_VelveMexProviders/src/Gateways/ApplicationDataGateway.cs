/*
 * Looks up and creates rows in the aspnet_Applications table, mapping an application name to its
 * numeric id. Lookups ignore case: the name parameter is lowered in SQL and compared with the
 * stored LoweredApplicationName column. CreateApplication first asks GetApplicationId and inserts
 * only when that returns the -1 "not found" value. One overload opens its own connection and reads
 * the new id back by name. The other runs the insert on a caller's connection and transaction and
 * reads LAST_INSERT_ID instead. The gateway holds only the connection string; each lookup opens
 * and closes its own connection.
 */
using System;
using MySql.Data.MySqlClient;
using System.Configuration.Provider;
using System.Data;

namespace VelveMex.Providers.Gateways
{
    class ApplicationDataGateway
    {
        private static readonly string Applications_TableName = "aspnet_Applications";

        private string connectionString;

        public ApplicationDataGateway(string connectionString)
        {
            this.connectionString = connectionString;
        }

        public int GetApplicationId(string applicationName)
        {
            // -1 is the "not found" value; callers test for it with "< 0".
            int applicationId = -1;

            MySqlConnection connection = new MySqlConnection(connectionString);

            MySqlCommand appIdCmd =
                new MySqlCommand("SELECT ApplicationId FROM " + Applications_TableName + " WHERE LOWER(?ApplicationName) = LoweredApplicationName", connection);
            appIdCmd.Parameters.Add("?ApplicationName", MySqlDbType.VarChar, 255).Value = applicationName;

            MySqlDataReader reader = null;

            try
            {
                connection.Open();
                
                // SingleRow limits the reader to the first row, so if several rows matched, the
                // first one returned is used.
                reader = appIdCmd.ExecuteReader(CommandBehavior.SingleRow);

                if (reader.HasRows)
                {
                    reader.Read();
                    applicationId = reader.GetInt32(0);
                }
            }
            catch (MySqlException e)
            {
                throw e;
            }
            finally
            {
                // The reader is closed before the connection. The null check covers failures in
                // Open or ExecuteReader, where no reader was created.
                if (reader != null)
                    reader.Close();

                connection.Close();
            }

            return applicationId;
        }

        public int CreateApplication(string applicationName, string description)
        {
            Utility.CheckApplicationName(applicationName);
            
            // An existing application is returned as it is, without an insert, so repeated calls
            // with the same name give the same id.
            int applicationId = GetApplicationId(applicationName);

            if (applicationId < 0)
            {
                MySqlConnection connection = new MySqlConnection(connectionString);

                MySqlCommand cmd = 
                    new MySqlCommand("INSERT INTO " + Applications_TableName + " (ApplicationName, LoweredApplicationName, Description) VALUES (?ApplicationName, LOWER(?ApplicationName), ?Description)", connection);
                cmd.Parameters.Add("?ApplicationName", MySqlDbType.VarChar, 255).Value = applicationName;
                cmd.Parameters.Add("?Description", MySqlDbType.VarChar, 255).Value = description;


                try
                {
                    connection.Open();

                    int retVal = cmd.ExecuteNonQuery();
                    // ExecuteNonQuery returns the affected row count, so a successful single
                    // insert gives 1.
                    if (retVal < 0)
                        throw new ProviderException("Unable to create application");

                    // The insert does not return the generated id, so it is fetched by name
                    // through a fresh lookup connection.
                    applicationId = GetApplicationId(applicationName);
                    if (applicationId < 0)
                        throw new ProviderException("Unable to retrieve application ID");
                }
                catch (MySqlException e)
                {
                    throw e;
                }
                finally
                {
                    connection.Close();
                }
            }

            return applicationId;
        }

        /// <summary>
        /// Uses the caller's connection and transaction and neither opens, commits nor closes them;
        /// the caller owns their lifetime.
        /// </summary>
        public int CreateApplication(string applicationName, string description, MySqlConnection conn, MySqlTransaction tran)
        {
            Utility.CheckApplicationName(applicationName);

            // This existence check runs through GetApplicationId on its own connection, not inside
            // the caller's transaction.
            int applicationId = GetApplicationId(applicationName);

            if (applicationId < 0)
            {
                MySqlCommand cmd =
                    new MySqlCommand("INSERT INTO " + Applications_TableName + " (ApplicationName, LoweredApplicationName, Description) VALUES (?ApplicationName, LOWER(?ApplicationName), ?Description)", conn);
                cmd.Parameters.Add("?ApplicationName", MySqlDbType.VarChar, 255).Value = applicationName;
                cmd.Parameters.Add("?Description", MySqlDbType.VarChar, 255).Value = description;


                try
                {
                    cmd.Transaction = tran;

                    int retVal = cmd.ExecuteNonQuery();
                    if (retVal < 0)
                        throw new ProviderException("Unable to create application");

                    // LAST_INSERT_ID is tracked per connection, so reusing this command on the
                    // same connection returns the id generated by the insert just above. The old
                    // parameters are cleared because the new text has none.
                    cmd.CommandText = "SELECT LAST_INSERT_ID()";
                    cmd.Parameters.Clear();
                    // ExecuteScalar returns a boxed value, so it is converted rather than cast.
                    applicationId = Convert.ToInt32(cmd.ExecuteScalar());
                    if (applicationId < 0)
                        throw new ProviderException("Unable to retrieve application ID");
                }
                catch (MySqlException e)
                {
                    throw e;
                }
            }

            return applicationId;
        }

    }
}
