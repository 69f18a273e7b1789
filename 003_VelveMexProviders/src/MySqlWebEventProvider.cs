/*
 * Writes ASP.NET health-monitoring events as rows in the aspnet_WebEvent_Events table over MySQL,
 * while reusing the buffering of the SqlWebEventProvider base class. With buffering off,
 * ProcessEvent inserts each event at once. With buffering on, the event goes to the base class,
 * which later hands batches to ProcessEventFlush; there each event is inserted one at a time.
 * Initialize resolves the connection string from the configured connectionStringName. Every insert
 * opens its own connection, and any exception during an insert is swallowed, so a failed write
 * loses that event without notice.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Web.Management;
using MySql.Data;
using System.Configuration;
using System.Configuration.Provider;
using MySql.Data.MySqlClient;

namespace VelveMex.Providers
{
    public sealed class MySqlWebEventProvider : SqlWebEventProvider
    {
        private static readonly string WebEvent_TableName = "aspnet_WebEvent_Events";

        private string _connectionString;

        public MySqlWebEventProvider() 
        {
        }

        public override void Initialize(string name, NameValueCollection config)
        {
            if (config == null)
                throw new ArgumentNullException("config");

            if ((name == null) || (name.Length == 0))
                name = "VelveMexMySqlWebEventProvider";

            if (String.IsNullOrEmpty(config["description"]))
            {
                config.Remove("description");
                config.Add("description", "VelveMex MySql Web Event Provider");
            }

            // Read before base.Initialize, so the lookup below uses the name as it was passed in.
            string connectionStringName = config["connectionStringName"];

            // Initialize the abstract base class.
            base.Initialize(name, config);

            // Initialize connection,
            ConnectionStringSettings ConnectionStringSettings = ConfigurationManager.ConnectionStrings[connectionStringName];

            // A missing entry and one made only of whitespace are both rejected.
            if (ConnectionStringSettings == null || ConnectionStringSettings.ConnectionString.Trim() == "")
            {
                throw new ProviderException("Connection string cannot be blank.");
            }

            _connectionString = ConnectionStringSettings.ConnectionString;
        }

        /// <summary>
        /// The body is empty, so calling Flush, including through Shutdown, writes nothing itself.
        /// </summary>
        public override void Flush()
        {
        }

        // Process the raised event.
        public override void ProcessEvent(WebBaseEvent raisedEvent)
        {
            // UseBuffering comes from the base class's configuration.
            if (UseBuffering)
                base.ProcessEvent(raisedEvent);
            else
            {
                StoreToDatabase(raisedEvent);
            }
        }

        public override void ProcessEventFlush(WebEventBufferFlushInfo flushInfo)
        {
            // Events in a batch are inserted separately, each on its own connection and with no
            // shared transaction, so a failure drops only that event.
            foreach (WebBaseEvent webEvent in flushInfo.Events)
            {
                StoreToDatabase(webEvent);
            }
        }

        public override void Shutdown()
        {
            Flush();
        }

        private void StoreToDatabase(WebBaseEvent raisedEvent)
        {
            MySqlConnection conn = new MySqlConnection(_connectionString);
            MySqlCommand dbCommand = new MySqlCommand("INSERT INTO " + WebEvent_TableName + " " +
              "(EventId, EventTimeUtc, EventTime, EventType, EventSequence, EventOccurrence, " +
              "EventCode, EventDetailCode, Message, ApplicationPath, ApplicationVirtualPath, " +
              "MachineName, RequestUrl, ExceptionType, Details) " +
              "VALUES " +
              "(?EventId, ?EventTimeUtc, ?EventTime, ?EventType, ?EventSequence, ?EventOccurrence, " +
              "?EventCode, ?EventDetailCode, ?Message, ?ApplicationPath, ?ApplicationVirtualPath, " +
              "?MachineName, ?RequestUrl, ?ExceptionType, ?Details) ", conn);

            try
            {
                // The Guid is stored in its default 36-character string form.
                dbCommand.Parameters.Add("?EventId", MySqlDbType.VarChar, 36).Value = raisedEvent.EventID.ToString();
                dbCommand.Parameters.Add("?EventTimeUtc", MySqlDbType.DateTime).Value = raisedEvent.EventTimeUtc;
                dbCommand.Parameters.Add("?EventTime", MySqlDbType.DateTime).Value = raisedEvent.EventTime;
                // The full type name of the raised event class is recorded as its type.
                dbCommand.Parameters.Add("?EventType", MySqlDbType.VarChar, 255).Value = raisedEvent.GetType().ToString();
                dbCommand.Parameters.Add("?EventSequence", MySqlDbType.Int64).Value = raisedEvent.EventSequence;
                dbCommand.Parameters.Add("?EventOccurrence", MySqlDbType.Int64).Value = raisedEvent.EventOccurrence;
                dbCommand.Parameters.Add("?EventCode", MySqlDbType.Int32).Value = raisedEvent.EventCode;
                dbCommand.Parameters.Add("?EventDetailCode", MySqlDbType.Int32).Value = raisedEvent.EventDetailCode;
                dbCommand.Parameters.Add("?Message", MySqlDbType.VarString).Value = raisedEvent.Message;
                // These six columns are filled with empty strings, not with data taken from the
                // event.
                dbCommand.Parameters.Add("?ApplicationPath", MySqlDbType.VarChar, 255).Value = String.Empty;
                dbCommand.Parameters.Add("?ApplicationVirtualPath", MySqlDbType.VarChar, 255).Value = String.Empty;
                dbCommand.Parameters.Add("?MachineName", MySqlDbType.VarChar, 255).Value = String.Empty;
                dbCommand.Parameters.Add("?RequestUrl", MySqlDbType.VarString).Value = String.Empty;
                dbCommand.Parameters.Add("?ExceptionType", MySqlDbType.VarChar, 255).Value = String.Empty;
                dbCommand.Parameters.Add("?Details", MySqlDbType.VarString).Value = String.Empty;

                conn.Open();

                dbCommand.ExecuteNonQuery();
            }
            catch { }
            finally
            {
                conn.Close();
            }
        }
 
    }
}
