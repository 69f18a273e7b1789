using System;
using System.Data;

namespace Ixlarix.GameManagement.Gateways
{
    /// <summary>
    /// A trial guest as a row of aspnet_serials holds it. An unknown serial leaves the defaults,
    /// an empty Username among them.
    /// </summary>
    public class UserSerial
    {
        private string serialNumberPhysical = string.Empty;
        private DateTime firstAccessData = DateTime.MinValue;
        private int accessTimes;
        private DateTime banData = DateTime.MinValue;
        private int banDays;
        private int status;
        private string username = string.Empty;
        private string email = string.Empty;

        public UserSerial()
        {
        }

        /// <summary>
        /// Reads the reader's first row, if it has one.
        /// </summary>
        public UserSerial(IDataReader reader)
        {
            if (reader.Read())
            {
                serialNumberPhysical = Convert.ToString(reader["SerialNumberPhysical"]);
                if (reader["FirstAccessData"] != DBNull.Value) firstAccessData = Convert.ToDateTime(reader["FirstAccessData"]);
                accessTimes = Convert.ToInt32(reader["AccessTimes"]);
                if (reader["BanData"] != DBNull.Value) banData = Convert.ToDateTime(reader["BanData"]);
                banDays = Convert.ToInt32(reader["BanDays"]);
                status = Convert.ToInt32(reader["Status"]);
                username = Convert.ToString(reader["Username"]);
                email = Convert.ToString(reader["Email"]);
            }
        }

        public string SerialNumberPhysical { get { return serialNumberPhysical; } set { serialNumberPhysical = value; } }
        public DateTime FirstAccessData { get { return firstAccessData; } }
        public int AccessTimes { get { return accessTimes; } }
        public DateTime BanData { get { return banData; } }
        public int BanDays { get { return banDays; } }
        public int Status { get { return status; } }
        public string Username { get { return username; } }
        public string Email { get { return email; } set { email = value; } }
    }
}
