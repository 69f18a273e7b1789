/*
 * Implements the ASP.NET RoleProvider on MySQL tables aspnet_Roles and aspnet_UsersInRoles, with
 * every role scoped to one application id. That id comes from ApplicationDataGateway, which
 * creates the application row if needed, both in Initialize and when ApplicationName is set. User
 * ids come from UsersDataGateway; role ids come from GetRoleId, which returns -1 for an unknown
 * role and underlies RoleExists. Each public method opens its own connection. Multi-row changes
 * run in one transaction that is rolled back on any exception, and database errors surface as
 * ProviderException. Initialize must run first, since it sets the connection string and both
 * gateways.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Web;
using System.Web.Security;
using System.Collections.Specialized;
using System.Web.Hosting;
using System.Configuration;
using System.Configuration.Provider;
using MySql.Data;
using MySql.Data.MySqlClient;

using VelveMex.Providers.Gateways;
using System.Data;

namespace VelveMex.Providers
{
    public sealed class MySqlRoleProvider : RoleProvider
    {
        private static readonly string Roles_TableName = "aspnet_Roles";
        private static readonly string UsersInRoles_TableName = "aspnet_UsersInRoles";
        private static readonly string Users_TableName = "aspnet_Users";

        private string _connectionString;
        /// <summary>
        /// Restricts every role lookup and insert to the current application. Initialize sets it,
        /// and so does the ApplicationName setter.
        /// </summary>
        private int _applicationId;

        private string pApplicationName;
        private ApplicationDataGateway appDataGateway;
        /// <summary>
        /// Built once in Initialize with the application id current at that time.
        /// </summary>
        private UsersDataGateway usersDataGateway;
        
        public override string ApplicationName
        {
            get { return pApplicationName; }
            set
            {
                pApplicationName = value;
                // Assigning a name that has no row yet creates the application row and switches
                // the provider to its id.
                _applicationId = appDataGateway.CreateApplication(pApplicationName, String.Empty);
            }
        }

        //
        // System.Configuration.Provider.ProviderBase methods
        //
        public override void Initialize(string name, NameValueCollection config)
        {
            if (config == null)
                throw new ArgumentNullException("config");

            // A null or empty provider name falls back to a fixed default.
            if ((name == null) || (name.Length == 0))
                name = "VelveMexMySqlRoleProvider";

            // An empty description entry is removed before the default is added, so the collection
            // never holds two description values.
            if (String.IsNullOrEmpty(config["description"]))
            {
                config.Remove("description");
                config.Add("description", "VelveMex MySql Role Provider");
            }

            // Initialize the abstract base class.
            base.Initialize(name, config);

            // When applicationName is absent or empty, the hosting application's virtual path is
            // used.
            pApplicationName = Utility.GetConfigValue(config["applicationName"], HostingEnvironment.ApplicationVirtualPath);

            // Initialize connection,
            ConnectionStringSettings ConnectionStringSettings = ConfigurationManager.ConnectionStrings[config["connectionStringName"]];

            // Both a missing connection-string entry and one made only of whitespace are rejected.
            if (ConnectionStringSettings == null || ConnectionStringSettings.ConnectionString.Trim() == "")
            {
                throw new ProviderException("Connection string cannot be blank.");
            }

            _connectionString = ConnectionStringSettings.ConnectionString;

            // The order matters: the application gateway needs the connection string, and the
            // users gateway needs the application id it resolves.
            appDataGateway = new ApplicationDataGateway(_connectionString);
            _applicationId = appDataGateway.CreateApplication(pApplicationName, String.Empty);
            usersDataGateway = new UsersDataGateway(_connectionString, _applicationId);
        }

        //
        // RoleProvider methods
        //
        public override void AddUsersToRoles(string[] usernames, string[] roleNames)
        {
            string roleName;
            // Every role is validated and checked for existence before anything is written, so one
            // unknown role rejects the whole call.
            foreach (string rolename in roleNames)
            {
                roleName = rolename;
                Utility.CheckRoleName(roleName);

                if (!RoleExists(roleName))
                    throw new ProviderException("Role name not found.");
            }

            // Every user/role pair is checked up front; a single existing membership aborts the
            // call before the transaction starts.
            foreach (string username in usernames)
            {
                Utility.CheckUserName(username);

                foreach (string rolename in roleNames)
                {
                    roleName = rolename;
                    if (IsUserInRole(username, roleName))
                        throw new ProviderException("User is already in role.");
                }
            }

            MySqlConnection conn = new MySqlConnection(_connectionString);
            // One command is prepared once; only its two parameter values change per pair.
            MySqlCommand cmd = new MySqlCommand("INSERT INTO " + UsersInRoles_TableName + " (UserId, RoleId) VALUES (?UserId, ?RoleId)", conn);
            MySqlParameter userIdParm = cmd.Parameters.Add("?UserId", MySqlDbType.Int32);
            MySqlParameter roleIdParm = cmd.Parameters.Add("?RoleId", MySqlDbType.Int32);

            MySqlTransaction tran = null;

            try
            {
                conn.Open();
                // All inserts share one transaction. For 2 users and 3 roles, 6 rows are committed
                // together or none are.
                tran = conn.BeginTransaction();
                cmd.Transaction = tran;

                foreach (string username in usernames)
                {
                    foreach (string rolename in roleNames)
                    {
                        roleName = rolename;

                        // These lookups open their own connections and run outside the
                        // transaction.
                        int userId = usersDataGateway.GetUserId(username);
                        int roleId = GetRoleId(roleName);

                        userIdParm.Value = userId;
                        roleIdParm.Value = roleId;

                        cmd.ExecuteNonQuery();
                    }
                }

                tran.Commit();
            }
            catch (Exception e)
            {
                // tran is still null if Open or BeginTransaction failed, so Rollback is guarded.
                // Its own failure is ignored so that the original error is the one rethrown.
                try { tran.Rollback(); }
                catch { }

                throw new ProviderException(e.Message, e);
            }
            finally
            {
                conn.Close();
            }

        }

        public override void CreateRole(string roleName)
        {
            Utility.CheckRoleName(roleName);

            // Role existence is checked without regard to case within the current application, so
            // "Admin" and "admin" count as the same role.
            if (RoleExists(roleName))
            {
                throw new ProviderException("Role name already exists.");
            }

            int roleId = GetRoleId(roleName);

            MySqlConnection conn = new MySqlConnection(_connectionString);
            // LoweredRoleName is stored so that GetRoleId's case-insensitive lookup can match this
            // row.
            MySqlCommand cmd = new MySqlCommand("INSERT INTO " + Roles_TableName + " (ApplicationId, RoleName, LoweredRoleName) VALUES (?ApplicationId, ?RoleName, LOWER(?RoleName))", conn);
            cmd.Parameters.Add("?ApplicationId", MySqlDbType.Int32).Value = _applicationId;
            cmd.Parameters.Add("?RoleName", MySqlDbType.VarChar, 255).Value = roleName;

            try
            {
                conn.Open();

                int retVal = cmd.ExecuteNonQuery();
                if (retVal < 0)
                    throw new ProviderException("Unable to create role");
            }
            catch (Exception e)
            {
                throw new ProviderException(e.Message, e);
            }
            finally
            {
                conn.Close();
            }
        }

        public override bool DeleteRole(string roleName, bool throwOnPopulatedRole)
        {
            if (!RoleExists(roleName))
            {
                throw new ProviderException("Role does not exist.");
            }

            // GetUsersInRole is used as the population test, so only a role with at least one
            // member blocks deletion.
            if (throwOnPopulatedRole)
            {
                if (GetUsersInRole(roleName).Length > 0)
                {
                    throw new ProviderException("Cannot delete a populated role.");
                }
            }

            MySqlConnection conn = new MySqlConnection(_connectionString);
            MySqlCommand cmd = new MySqlCommand("DELETE FROM " + Roles_TableName + " WHERE RoleId = ?RoleId AND ApplicationId = ?ApplicationId", conn);

            int roleId = GetRoleId(roleName);

            cmd.Parameters.Add("?RoleId", MySqlDbType.Int32).Value = roleId;
            cmd.Parameters.Add("?ApplicationId", MySqlDbType.Int32).Value = _applicationId;

            // Membership rows for the role are deleted with the same connection as the role row.
            MySqlCommand cmd2 = new MySqlCommand("DELETE FROM " + UsersInRoles_TableName + " WHERE RoleId = ?RoleId", conn);
            cmd2.Parameters.Add("?RoleId", MySqlDbType.Int32).Value = roleId;

            MySqlTransaction tran = null;

            try
            {
                conn.Open();
                tran = conn.BeginTransaction();

                cmd.Transaction = tran;
                cmd2.Transaction = tran;

                // Memberships are deleted before the role, and both deletes share the transaction,
                // so either both go or neither does.
                cmd2.ExecuteNonQuery();
                cmd.ExecuteNonQuery();

                tran.Commit(); 

                // Success returns true; failures throw rather than returning false.
                return true;
            }
            catch (Exception e)
            {
                try { tran.Rollback(); }
                catch { }

                throw new ProviderException(e.Message, e);
            }
            finally
            {
                conn.Close();
            }
        }

        public override string[] FindUsersInRole(string roleName, string usernameToMatch)
        {
            Utility.CheckRoleName(roleName);

            MySqlConnection conn = new MySqlConnection(_connectionString);

            // usernameToMatch is bound unchanged as a LIKE pattern, so any wildcards such as %
            // must come from the caller. Results are sorted by user name.
            string sql = String.Format(@"SELECT UserName 
											FROM {0} U INNER JOIN {1} UR ON U.UserId = UR.UserId
											WHERE UserName LIKE ?UsernameSearch AND UR.RoleId = ?RoleId
											ORDER BY UserName Asc", Users_TableName, UsersInRoles_TableName);
            MySqlCommand cmd = new MySqlCommand(sql, conn);

            cmd.Parameters.Add("?UsernameSearch", MySqlDbType.VarChar, 255).Value = usernameToMatch;
            // The role id is resolved on a separate connection before this query opens its own.
            cmd.Parameters.Add("?RoleId", MySqlDbType.Int32).Value = GetRoleId(roleName);

            StringCollection sc = new StringCollection();

            MySqlDataReader reader = null;

            try
            {
                conn.Open();

                reader = cmd.ExecuteReader();

                while (reader.Read())
                {
                    string username = reader.GetString(0);
                    sc.Add(username);
                }
            }
            catch (Exception e)
            {
                throw new ProviderException(e.Message, e);
            }
            finally
            {
                if (reader != null) { reader.Close(); }
                conn.Close();
            }

            // A role with no matches yields an empty array, not null.
            string[] arr = Utility.ConvertToStringArray(sc);
            return arr;
        }

        public override string[] GetAllRoles()
        {
            MySqlConnection conn = new MySqlConnection(_connectionString);

            // Only roles of the current application are listed, ordered by name.
            string sql = String.Format(@"SELECT RoleName 
										FROM {0} 
										WHERE ApplicationId = ?ApplicationId
										ORDER BY RoleName Asc", 
                                        Roles_TableName);
            MySqlCommand cmd = new MySqlCommand(sql, conn);

            cmd.Parameters.Add("?ApplicationId", MySqlDbType.Int32).Value = _applicationId;

            StringCollection sc = new StringCollection();

            MySqlDataReader reader = null;

            try
            {
                conn.Open();

                reader = cmd.ExecuteReader();

                while (reader.Read())
                {
                    string username = reader.GetString(0);
                    sc.Add(username);
                }
            }
            catch (Exception e)
            {
                throw new ProviderException(e.Message, e);
            }
            finally
            {
                if (reader != null) { reader.Close(); }
                conn.Close();
            }

            string[] arr = Utility.ConvertToStringArray(sc);
            return arr;
        }

        public override string[] GetRolesForUser(string username)
        {
            Utility.CheckUserName(username);

            MySqlConnection conn = new MySqlConnection(_connectionString);

            string sql = String.Format(@"SELECT RoleName 
											FROM {0} R INNER JOIN {1} UR ON R.RoleId = UR.RoleId
											WHERE UR.UserId = ?UserId 
											ORDER BY RoleName Asc", 
                                            Roles_TableName, UsersInRoles_TableName);
            MySqlCommand cmd = new MySqlCommand(sql, conn);

            // The user id is resolved through the users gateway on its own connection before this
            // query's connection opens.
            cmd.Parameters.Add("?UserId", MySqlDbType.Int32).Value = usersDataGateway.GetUserId(username);

            StringCollection sc = new StringCollection();

            MySqlDataReader reader = null;

            try
            {
                conn.Open();

                reader = cmd.ExecuteReader();

                while (reader.Read())
                {
                    string roleName = reader.GetString(0);
                    sc.Add(roleName);
                }
            }
            catch (Exception e)
            {
                throw new ProviderException(e.Message, e);
            }
            finally
            {
                if (reader != null) { reader.Close(); }
                conn.Close();
            }

            string[] arr = Utility.ConvertToStringArray(sc);
            return arr;
        }

        public override string[] GetUsersInRole(string roleName)
        {
            Utility.CheckRoleName(roleName);

            MySqlConnection conn = new MySqlConnection(_connectionString);

            string sql = String.Format(@"SELECT UserName 
											FROM {0} U INNER JOIN {1} UR ON U.UserId = UR.UserId
											WHERE UR.RoleId = ?RoleId 
											ORDER BY UserName Asc",
                                            Users_TableName, UsersInRoles_TableName);

            MySqlCommand cmd = new MySqlCommand(sql, conn);

            cmd.Parameters.Add("?RoleId", MySqlDbType.Int32).Value = GetRoleId(roleName);

            StringCollection sc = new StringCollection();

            MySqlDataReader reader = null;

            try
            {
                conn.Open();

                reader = cmd.ExecuteReader();

                while (reader.Read())
                {
                    string username = reader.GetString(0);
                    sc.Add(username);
                }
            }
            catch (Exception e)
            {
                throw new ProviderException(e.Message, e);
            }
            finally
            {
                if (reader != null) { reader.Close(); }
                conn.Close();
            }

            string[] arr = Utility.ConvertToStringArray(sc);
            return arr;
        }

        public override bool IsUserInRole(string username, string roleName)
        {
            Utility.CheckUserName(username);
            Utility.CheckRoleName(roleName);

            bool userIsInRole = false;

            MySqlConnection conn = new MySqlConnection(_connectionString);

            try
            {
                // Counts membership rows for the pair; any count above zero means the user is in
                // the role.
                MySqlCommand cmd = new MySqlCommand("SELECT Count(*) FROM " + UsersInRoles_TableName + " WHERE UserId = ?UserId AND RoleId = ?RoleId", conn);
                cmd.Parameters.Add("?UserId", MySqlDbType.Int32).Value = usersDataGateway.GetUserId(username);
                cmd.Parameters.Add("?RoleId", MySqlDbType.Int32).Value = GetRoleId(roleName);

                conn.Open();

                // ExecuteScalar returns a boxed value, so Convert is used rather than a cast.
                int numRecs = Convert.ToInt32(cmd.ExecuteScalar());

                if (numRecs > 0)
                    userIsInRole = true;
            }
            catch (Exception e)
            {
                throw new ProviderException(e.Message, e);
            }
            finally
            {
                conn.Close();
            }

            return userIsInRole;
        }

        public override void RemoveUsersFromRoles(string[] usernames, string[] roleNames)
        {
            string roleName;
            // Roles are validated and must exist, but unlike adding, memberships are not checked
            // first. Deleting a pair that has no row affects zero rows and is not an error.
            foreach (string rolename in roleNames)
            {
                roleName = rolename;
                Utility.CheckRoleName(roleName);

                if (!RoleExists(roleName))
                    throw new ProviderException("Role name not found.");
            }

            MySqlConnection conn = new MySqlConnection(_connectionString);
            MySqlCommand cmd = new MySqlCommand("DELETE FROM " + UsersInRoles_TableName + " WHERE UserId = ?UserId AND RoleId = ?RoleId", conn);
            MySqlParameter userIdParm = cmd.Parameters.Add("?UserId", MySqlDbType.Int32);
            MySqlParameter roleIdParm = cmd.Parameters.Add("?RoleId", MySqlDbType.Int32);

            MySqlTransaction tran = null;

            try
            {
                conn.Open();
                // All deletes share one transaction, so they are committed or rolled back
                // together.
                tran = conn.BeginTransaction();
                cmd.Transaction = tran;

                foreach (string username in usernames)
                {
                    foreach (string rolename in roleNames)
                    {
                        roleName = rolename;

                        int userId = usersDataGateway.GetUserId(username);
                        int roleId = GetRoleId(roleName);

                        userIdParm.Value = userId;
                        roleIdParm.Value = roleId;

                        cmd.ExecuteNonQuery();
                    }
                }

                tran.Commit();
            }
            catch (Exception e)
            {
                // Guarded because tran is null when the connection failed to open; a rollback
                // failure is ignored so the original error is rethrown.
                try { tran.Rollback(); }
                catch { }

                throw new ProviderException(e.Message, e);
            }
            finally
            {
                conn.Close();
            }
        }

        public override bool RoleExists(string roleName)
        {
            Utility.CheckRoleName(roleName);

            bool exists = false;

            int roleId = GetRoleId(roleName);

            // Any id of zero or more counts as found; only the -1 sentinel means the role is
            // missing.
            if (roleId >= 0)
                exists = true;

            return exists;
        }

        /// <summary>
        /// Removes all of a user's memberships, across every role, on the caller's connection and
        /// transaction; it neither opens, commits nor closes them. It is static because it uses
        /// only the static table name, so no provider instance is needed.
        /// </summary>
        internal static void RemoveUserFromRoles(int userId, MySqlConnection conn, MySqlTransaction tran)
        {
            MySqlCommand cmd = new MySqlCommand("DELETE FROM " + UsersInRoles_TableName + " WHERE UserId = ?UserId", conn);
            cmd.Parameters.Add("?UserId", MySqlDbType.Int32).Value = userId;
            cmd.Transaction = tran;
            
            cmd.ExecuteNonQuery();
        }

        private int GetRoleId(string roleName)
        {
            Utility.CheckRoleName(roleName);

            int roleId = -1;

            MySqlConnection conn = new MySqlConnection(_connectionString);
            // The match ignores case, comparing the lowered parameter with LoweredRoleName, and is
            // limited to the current application id.
            MySqlCommand cmd = new MySqlCommand("SELECT RoleId FROM " + Roles_TableName + " WHERE LOWER(?RoleName) = LoweredRoleName AND ApplicationId = ?ApplicationId", conn);
            cmd.Parameters.Add("?RoleName", MySqlDbType.VarChar, 255).Value = roleName;
            cmd.Parameters.Add("?ApplicationId", MySqlDbType.Int32).Value = _applicationId;

            MySqlDataReader reader = null;

            try
            {
                conn.Open();

                // SingleRow reads at most the first matching row.
                reader = cmd.ExecuteReader(CommandBehavior.SingleRow);

                if (reader.HasRows)
                {
                    reader.Read();
                    roleId = reader.GetInt32(0);
                }
            }
            catch (Exception e)
            {
                throw new ProviderException(e.Message, e);
            }
            finally
            {
                if (reader != null)
                    reader.Close();

                conn.Close();
            }

            return roleId;
        }
    }
}
