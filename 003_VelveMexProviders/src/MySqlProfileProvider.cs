using System;
using System.Collections.Generic;
using System.Web.Profile;
using System.Collections.Specialized;
using System.Web.Hosting;
using System.Configuration;
using System.Configuration.Provider;
using System.Globalization;
using MySql.Data.MySqlClient;

using VelveMex.Debug;
using System.Data;

namespace VelveMex.Providers
{
    /// <summary>
    /// Reads a member's profile from aspnet_profile_searchable, one column per property, named as
    /// the property. Only reading is served: the profile is written by the web site.
    /// </summary>
    public sealed class MySqlProfileProvider : ProfileProvider
    {
        private static readonly string Profiles_TableName = "aspnet_profile_searchable";
        private static readonly string Users_TableName = "aspnet_Users";

        private string _connectionString;

        private string pApplicationName;

        public override string ApplicationName
        {
            get { return pApplicationName; }
            set { pApplicationName = value; }
        }

        //
        // System.Configuration.Provider.ProviderBase methods
        //
        public override void Initialize(string name, NameValueCollection config)
        {
            if (config == null)
                throw new ArgumentNullException("config");

            if ((name == null) || (name.Length == 0))
                name = "VelveMexMySqlProfileProvider";

            if (String.IsNullOrEmpty(config["description"]))
            {
                config.Remove("description");
                config.Add("description", "VelveMex MySql Profile Provider");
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
        }

        //
        // SettingsProvider methods
        //

        /// <summary>
        /// Each property takes the value of its column in the user's row; a user with no row, a
        /// property with no column and a NULL keep the property's default value.
        /// </summary>
        public override SettingsPropertyValueCollection GetPropertyValues(SettingsContext context, SettingsPropertyCollection collection)
        {
            SettingsPropertyValueCollection values = new SettingsPropertyValueCollection();
            foreach (SettingsProperty property in collection)
                values.Add(new SettingsPropertyValue(property));

            string username = (string)context["UserName"];
            if (String.IsNullOrEmpty(username))
                return values;

            MySqlConnection conn = new MySqlConnection(_connectionString);
            MySqlCommand cmd = new MySqlCommand("SELECT P.* FROM " + Profiles_TableName + " P INNER JOIN " + Users_TableName + " U ON U.UserId = P.UserID WHERE U.LoweredUserName = LOWER(?UserName)", conn);
            cmd.Parameters.Add("?UserName", MySqlDbType.VarChar, 255).Value = username;

            MySqlDataReader reader = null;

            try
            {
                conn.Open();

                reader = cmd.ExecuteReader(CommandBehavior.SingleRow);

                if (reader.HasRows)
                {
                    reader.Read();

                    Dictionary<string, int> columns = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
                    for (int i = 0; i < reader.FieldCount; i++)
                        columns[reader.GetName(i)] = i;

                    foreach (SettingsPropertyValue value in values)
                    {
                        int ordinal;
                        if (!columns.TryGetValue(value.Name, out ordinal) || reader.IsDBNull(ordinal))
                            continue;

                        // Enums (Gender, UserAccountStatus, ModerationLevel) are kept as their
                        // numbers.
                        Type type = value.Property.PropertyType;
                        object column = reader.GetValue(ordinal);
                        if (type.IsEnum)
                            value.PropertyValue = Enum.ToObject(type, Convert.ToInt32(column));
                        else
                            value.PropertyValue = Convert.ChangeType(column, type, CultureInfo.InvariantCulture);
                        value.IsDirty = false;
                    }
                }
            }
            catch (Exception e)
            {
                ExceptionLogger.Instance.Log(e, "MySqlProfileProvider - GetPropertyValues");
                throw new ProviderException(e.Message, e);
            }
            finally
            {
                if (reader != null) { reader.Close(); }
                conn.Close();
            }

            return values;
        }

        //
        // Members the server does not reach.
        //
        public override void SetPropertyValues(SettingsContext context, SettingsPropertyValueCollection collection) { throw new NotSupportedException(); }

        public override int DeleteInactiveProfiles(ProfileAuthenticationOption authenticationOption, DateTime userInactiveSinceDate) { throw new NotSupportedException(); }
        public override int DeleteProfiles(ProfileInfoCollection profiles) { throw new NotSupportedException(); }
        public override int DeleteProfiles(string[] usernames) { throw new NotSupportedException(); }
        public override ProfileInfoCollection FindInactiveProfilesByUserName(ProfileAuthenticationOption authenticationOption, string usernameToMatch, DateTime userInactiveSinceDate, int pageIndex, int pageSize, out int totalRecords) { throw new NotSupportedException(); }
        public override ProfileInfoCollection FindProfilesByUserName(ProfileAuthenticationOption authenticationOption, string usernameToMatch, int pageIndex, int pageSize, out int totalRecords) { throw new NotSupportedException(); }
        public override ProfileInfoCollection GetAllInactiveProfiles(ProfileAuthenticationOption authenticationOption, DateTime userInactiveSinceDate, int pageIndex, int pageSize, out int totalRecords) { throw new NotSupportedException(); }
        public override ProfileInfoCollection GetAllProfiles(ProfileAuthenticationOption authenticationOption, int pageIndex, int pageSize, out int totalRecords) { throw new NotSupportedException(); }
        public override int GetNumberOfInactiveProfiles(ProfileAuthenticationOption authenticationOption, DateTime userInactiveSinceDate) { throw new NotSupportedException(); }
    }
}
