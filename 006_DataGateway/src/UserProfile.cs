using System;
using MySql.Data.MySqlClient;
using XDevelop.Providers;


namespace DataGateway
{
    /// <summary>
    /// Profile of a free user (tblUserProfile, one row per tblUser row).
    /// </summary>
    public class UserProfile
    {
        public static string connectionString
        {
            get { return User.connectionString; }
        }

        private int userId;
        public int UserId
        {
            get { return userId; }
            set { userId = value; }
        }

        private int gender;
        public int Gender
        {
            get { return gender; }
            set { gender = value; }
        }

        public UserProfile()
        {
        }

        #region FILL/EXTRACT CLASS
        public static UserProfile FillClass(MySqlDataReader rowToFill)
        {
            UserProfile objFill = new UserProfile();
            objFill.userId = Convert.ToInt32(rowToFill["UserID"]);
            objFill.gender = Convert.ToInt32(rowToFill["Gender"]);

            return objFill;
        }
        #endregion FILL/EXTRACT CLASS.

        #region DATAREADERS
        private static MySqlDataReader GetDataReader(string filterString, string sortString)
        {
            string _sql;
            _sql = "Select * from tblUserProfile ";
            if (filterString.Trim() != "")
                _sql += " where  " + filterString;

            if (sortString.Trim() != "")
                _sql += " Order by " + sortString;

            MySqlDataReader dr;

            MySqlProvider local_connection = new MySqlProvider(connectionString);
            local_connection.ExecuteReader(_sql, out dr);
            return dr;
        }
        #endregion DATAREADERS

        #region STATIC FUNCTIONS
        /// <summary>
        /// Null when the user has no profile row.
        /// </summary>
        public static UserProfile GetProfileByUserId(int userId)
        {
            UserProfile objFill = null;
            MySqlDataReader dr = GetDataReader("UserID=" + userId, "");
            if (dr.HasRows)
            {
                dr.Read();
                objFill = FillClass(dr);
            }
            if (dr != null)
                dr.Close();
            return objFill;
        }
        #endregion STATIC FUNCTIONS
    }
}
