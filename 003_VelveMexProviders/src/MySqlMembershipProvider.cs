using System;
using System.Web.Security;
using System.Collections.Specialized;
using System.Web.Hosting;
using System.Configuration;
using System.Configuration.Provider;
using MySql.Data.MySqlClient;

using CalmeTec;
using VelveMex.Debug;
using VelveMex.Providers.Gateways;
using System.Data;

namespace VelveMex.Providers
{
    /// <summary>
    /// Members are the rows of aspnet_Users with their password in aspnet_membership; the web site
    /// makes them. Only the login's calls are served: ValidateUser and GetUser by name or
    /// by key.
    /// </summary>
    public sealed class MySqlMembershipProvider : MembershipProvider
    {
        private static readonly string Membership_TableName = "aspnet_membership";
        private static readonly string Users_TableName = "aspnet_Users";
        private static readonly string Profiles_TableName = "aspnet_profile_searchable";

        private string _connectionString;
        private int _applicationId;

        private string pApplicationName;
        private ApplicationDataGateway appDataGateway;
        private UsersDataGateway usersDataGateway;

        public override string ApplicationName
        {
            get { return pApplicationName; }
            set { pApplicationName = value; }
        }

        /// <summary>
        /// Passwords are kept as CalmeTec.Crypto.Encrypt gives them, the way 006 keeps the free
        /// users' ones.
        /// </summary>
        public override MembershipPasswordFormat PasswordFormat
        {
            get { return MembershipPasswordFormat.Encrypted; }
        }

        //
        // System.Configuration.Provider.ProviderBase methods
        //
        public override void Initialize(string name, NameValueCollection config)
        {
            if (config == null)
                throw new ArgumentNullException("config");

            if ((name == null) || (name.Length == 0))
                name = "VelveMexMySqlMembershipProvider";

            if (String.IsNullOrEmpty(config["description"]))
            {
                config.Remove("description");
                config.Add("description", "VelveMex MySql Membership Provider");
            }

            // Initialize the abstract base class.
            base.Initialize(name, config);

            pApplicationName = Utility.GetConfigValue(config["applicationName"], HostingEnvironment.ApplicationVirtualPath);

            // Initialize connection,
            ConnectionStringSettings ConnectionStringSettings = ConfigurationManager.ConnectionStrings[config["connectionStringName"]];

            if (ConnectionStringSettings == null || ConnectionStringSettings.ConnectionString.Trim() == "")
            {
                throw new ProviderException("Connection string cannot be blank.");
            }

            _connectionString = ConnectionStringSettings.ConnectionString;

            appDataGateway = new ApplicationDataGateway(_connectionString);
            _applicationId = appDataGateway.CreateApplication(pApplicationName, String.Empty);
            usersDataGateway = new UsersDataGateway(_connectionString, _applicationId);
        }

        //
        // MembershipProvider methods
        //

        /// <summary>
        /// True when the name has a membership row whose password matches; the account status is
        /// the profile's, which the caller checks.
        /// </summary>
        public override bool ValidateUser(string username, string password)
        {
            Utility.CheckUserName(username);

            bool isValid = false;

            MySqlConnection conn = new MySqlConnection(_connectionString);
            MySqlCommand cmd = new MySqlCommand("SELECT M.UserId, M.Password FROM " + Membership_TableName + " M INNER JOIN " + Users_TableName + " U ON U.UserId = M.UserId WHERE U.LoweredUserName = LOWER(?UserName)", conn);
            cmd.Parameters.Add("?UserName", MySqlDbType.VarChar, 255).Value = username;

            MySqlDataReader reader = null;

            try
            {
                conn.Open();

                int userId = -1;
                string storedPassword = null;
                reader = cmd.ExecuteReader(CommandBehavior.SingleRow);
                if (reader.HasRows)
                {
                    reader.Read();
                    userId = reader.GetInt32(0);
                    storedPassword = reader.GetString(1);
                }
                reader.Close();

                if (storedPassword != null && storedPassword == Crypto.Encrypt(password))
                {
                    isValid = true;

                    MySqlCommand updateCmd = new MySqlCommand("UPDATE " + Membership_TableName + " SET LastLoginDate = ?LastLoginDate WHERE UserId = ?UserId", conn);
                    updateCmd.Parameters.Add("?LastLoginDate", MySqlDbType.DateTime).Value = DateTime.Now;
                    updateCmd.Parameters.Add("?UserId", MySqlDbType.Int32).Value = userId;
                    updateCmd.ExecuteNonQuery();
                }
            }
            catch (Exception e)
            {
                ExceptionLogger.Instance.Log(e, "MySqlMembershipProvider - ValidateUser");
                throw new ProviderException(e.Message, e);
            }
            finally
            {
                if (reader != null) { reader.Close(); }
                conn.Close();
            }

            return isValid;
        }

        /// <summary>
        /// Null for a name with no membership row. ProviderUserKey is the Int32 UserId; a member is
        /// approved when the profile's UserAccountStatus is 1 (Approved).
        /// </summary>
        public override MembershipUser GetUser(string username, bool userIsOnline)
        {
            Utility.CheckUserName(username);

            return GetUser("U.LoweredUserName = LOWER(?UserName)", "?UserName", username, userIsOnline);
        }

        /// <summary>
        /// By the Int32 UserId (the stored matches list their players by it).
        /// </summary>
        public override MembershipUser GetUser(object providerUserKey, bool userIsOnline)
        {
            return GetUser("U.UserId = ?UserId", "?UserId", Convert.ToInt32(providerUserKey), userIsOnline);
        }

        private MembershipUser GetUser(string condition, string parameter, object value, bool userIsOnline)
        {
            MembershipUser user = null;

            MySqlConnection conn = new MySqlConnection(_connectionString);
            string sql = String.Format(@"SELECT U.UserId, U.UserName, M.Email, IFNULL(P.UserAccountStatus, 0) = 1,
											M.CreateDate, M.LastLoginDate, U.LastActivityDate
											FROM {0} M INNER JOIN {1} U ON U.UserId = M.UserId
											LEFT JOIN {2} P ON P.UserID = U.UserId
											WHERE " + condition,
                                            Membership_TableName, Users_TableName, Profiles_TableName);
            MySqlCommand cmd = new MySqlCommand(sql, conn);
            cmd.Parameters.AddWithValue(parameter, value);

            MySqlDataReader reader = null;

            try
            {
                conn.Open();

                reader = cmd.ExecuteReader(CommandBehavior.SingleRow);

                if (reader.HasRows)
                {
                    reader.Read();
                    DateTime createDate = reader.GetDateTime(4);
                    DateTime lastLoginDate = reader.IsDBNull(5) ? createDate : reader.GetDateTime(5);
                    DateTime lastActivityDate = reader.IsDBNull(6) ? createDate : reader.GetDateTime(6);

                    // There is no password change or lockout here: the password dates from the
                    // account, and the lockout date is the minimum, as for a member never locked out.
                    user = new MembershipUser(Name, reader.GetString(1), reader.GetInt32(0), reader.GetString(2),
                                              null, null, Convert.ToInt32(reader.GetValue(3)) == 1, false,
                                              createDate, lastLoginDate, lastActivityDate, createDate, DateTime.MinValue);
                }
            }
            catch (Exception e)
            {
                ExceptionLogger.Instance.Log(e, "MySqlMembershipProvider - GetUser");
                throw new ProviderException(e.Message, e);
            }
            finally
            {
                if (reader != null) { reader.Close(); }
                conn.Close();
            }

            if (user != null && userIsOnline)
                usersDataGateway.UpdateUser((int)user.ProviderUserKey, DateTime.Now);

            return user;
        }

        //
        // Members the login does not reach.
        //
        public override bool EnablePasswordReset { get { throw new NotSupportedException(); } }
        public override bool EnablePasswordRetrieval { get { throw new NotSupportedException(); } }
        public override int MaxInvalidPasswordAttempts { get { throw new NotSupportedException(); } }
        public override int MinRequiredNonAlphanumericCharacters { get { throw new NotSupportedException(); } }
        public override int MinRequiredPasswordLength { get { throw new NotSupportedException(); } }
        public override int PasswordAttemptWindow { get { throw new NotSupportedException(); } }
        public override string PasswordStrengthRegularExpression { get { throw new NotSupportedException(); } }
        public override bool RequiresQuestionAndAnswer { get { throw new NotSupportedException(); } }
        public override bool RequiresUniqueEmail { get { throw new NotSupportedException(); } }

        public override bool ChangePassword(string username, string oldPassword, string newPassword) { throw new NotSupportedException(); }
        public override bool ChangePasswordQuestionAndAnswer(string username, string password, string newPasswordQuestion, string newPasswordAnswer) { throw new NotSupportedException(); }
        public override MembershipUser CreateUser(string username, string password, string email, string passwordQuestion, string passwordAnswer, bool isApproved, object providerUserKey, out MembershipCreateStatus status) { throw new NotSupportedException(); }
        public override bool DeleteUser(string username, bool deleteAllRelatedData) { throw new NotSupportedException(); }
        public override MembershipUserCollection FindUsersByEmail(string emailToMatch, int pageIndex, int pageSize, out int totalRecords) { throw new NotSupportedException(); }
        public override MembershipUserCollection FindUsersByName(string usernameToMatch, int pageIndex, int pageSize, out int totalRecords) { throw new NotSupportedException(); }
        public override MembershipUserCollection GetAllUsers(int pageIndex, int pageSize, out int totalRecords) { throw new NotSupportedException(); }
        public override int GetNumberOfUsersOnline() { throw new NotSupportedException(); }
        public override string GetPassword(string username, string answer) { throw new NotSupportedException(); }
        public override string GetUserNameByEmail(string email) { throw new NotSupportedException(); }
        public override string ResetPassword(string username, string answer) { throw new NotSupportedException(); }
        public override bool UnlockUser(string userName) { throw new NotSupportedException(); }
        public override void UpdateUser(MembershipUser user) { throw new NotSupportedException(); }
    }
}
