/*
 * Maps rows of the tblUser table to User objects and back, using MySQL through a provider class,
 * plain ADO.NET connections and SQL text built by string concatenation. Reads go through
 * GetDataReader or GetDT, and each row becomes a User via FillClass; writes build UPDATE, INSERT
 * or DELETE statements and run them on the per-thread Connection. AddNew, Update and Delete raise
 * the static OnUserChange event after their SQL has run. Most methods end by calling Destroy on
 * the thread-static provider, so the next use of Connection builds a new one. Username checks may
 * also query two further databases, named by configuration keys.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Configuration;
using MySql.Data.MySqlClient;
using CalmeTec;
using XDevelop.Providers;


namespace DataGateway
{
    /// <summary>
    /// One User instance holds one tblUser row in memory, and the static members do the data
    /// access. Instance state lives only in the private fields; nothing is written back until
    /// AddNew or Update is called.
    /// </summary>
    public class User
    {
        /// <summary>
        /// Every query in this class reads this key each time it is used, so a change to
        /// configuration takes effect on the next call.
        /// </summary>
        public static string connectionString
        {
            get
            {
                try
                {
                    // A missing key makes the AppSettings indexer return null rather than throw,
                    // so the empty string comes back only when reading the configuration itself
                    // fails.
                    return ConfigurationSettings.AppSettings["FreeConnectionString"];
                }
                catch (Exception ex)
                {
                    return "";
                }
            }
        }
        /// <summary>
        /// Each thread gets its own provider slot, so concurrent requests on different threads
        /// never share this object. The field starts as null on every thread.
        /// </summary>
        [ThreadStatic]
        private static MySqlProvider connection;
        /// <summary>
        /// Creates the provider lazily for the current thread. After a Destroy elsewhere, the field
        /// is still non-null, so the same object is reused.
        /// </summary>
        private static MySqlProvider Connection
        {
            get
            {
                if (connection == null)
                    connection = new MySqlProvider(connectionString);

                // OpenConnection runs on every access, not only on creation, so each ExecuteSql,
                // ExecuteScalar or GetDT call goes through it first.
                connection.OpenConnection();
                return connection;
            }
        }

        private int userId;
        public int UserId
        {
            get { return userId; }
            set { userId = value; }
        }

        private string username = "";
        public string Username
        {
            get { return username; }
            set { username = value; }
        }

        private string password = "";
        public string Password
        {
            get { return password; }
            set { password = value; }
        }

        private int isAdmin;
        public int IsAdmin
        {
            get { return isAdmin; }
            set { isAdmin = value; }
        }

        private int isHiddenObserver;
        public int IsHiddenObserver
        {
            get { return isHiddenObserver; }
            set { isHiddenObserver = value; }
        }

        private string email = "";
        public string Email
        {
            get { return email; }
            set { email = value; }
        }

        private string passwordQuestion = "";
        public string PasswordQuestion
        {
            get { return passwordQuestion; }
            set { passwordQuestion = value; }
        }

        private string passwordAnswer = "";
        public string PasswordAnswer
        {
            get { return passwordAnswer; }
            set { passwordAnswer = value; }
        }

        private UserStatusEnum accountStatus;
        public UserStatusEnum AccountStatus
        {
            get { return accountStatus; }
            set { accountStatus = value; }
        }

        private int sendEmailNotify;
        public int SendEmailNotify
        {
            get { return sendEmailNotify; }
            set { sendEmailNotify = value; }
        }

        private DateTime lastLoginDate;
        public DateTime LastLoginDate
        {
            get { return lastLoginDate; }
            set { lastLoginDate = value; }
        }

        private DateTime lastActivityDate;
        public DateTime LastActivityDate
        {
            get { return lastActivityDate; }
            set { lastActivityDate = value; }
        }

        private DateTime lastLockoutDate;
        public DateTime LastLockoutDate
        {
            get { return lastLockoutDate; }
            set { lastLockoutDate = value; }
        }

        private DateTime creationDate;
        public DateTime CreationDate
        {
            get { return creationDate; }
            set { creationDate = value; }
        }

        private string avatarURL = "";
        public string AvatarURL
        {
            get { return avatarURL; }
            set { avatarURL = value; }
        }

        private string photoURL = "";
        public string PhotoURL
        {
            get { return photoURL; }
            set { photoURL = value; }
        }

        private string activationCode = "";
        public string ActivationCode
        {
            get { return activationCode; }
            set { activationCode = value; }
        }

        /// <summary>
        /// Leaves every string field as "", every int as 0, AccountStatus as NotApproved (0) and
        /// every date as DateTime.MinValue. AddNew writes these defaults as-is.
        /// </summary>
        public User()
        {
        }

        /// <summary>
        /// Loads the row through GetItem and copies each field across. If no row has this id, the
        /// copy is all defaults, so UserId ends up as 0 rather than the requested value.
        /// </summary>
        public User(int userId)
        {
            User objFill = GetItem(userId);

            this.userId = objFill.userId;
            this.username = objFill.username;
            this.password = objFill.password;
            this.isAdmin = objFill.isAdmin;
            this.isHiddenObserver = objFill.isHiddenObserver;
            this.email = objFill.email;
            this.passwordQuestion = objFill.passwordQuestion;
            this.passwordAnswer = objFill.passwordAnswer;
            this.accountStatus = objFill.accountStatus;
            this.sendEmailNotify = objFill.sendEmailNotify;
            this.lastLoginDate = objFill.lastLoginDate;
            this.lastActivityDate = objFill.lastActivityDate;
            this.lastLockoutDate = objFill.lastLockoutDate;
            this.creationDate = objFill.creationDate;
            this.avatarURL = objFill.avatarURL;
            this.photoURL = objFill.photoURL;
            this.activationCode = objFill.activationCode;
        }

        #region FILL/EXTRACT CLASS
        /// <summary>
        /// Expects the reader to be positioned on a row of tblUser. A NULL in IsAdmin,
        /// IsHiddenObserver, SendEmailNotify or any of the four date columns makes the conversion
        /// or cast throw.
        /// </summary>
        public static User FillClass(MySqlDataReader rowToFill)
        {
            User objFill = new User();
            // Convert.ToString turns DBNull into "", so a NULL id becomes 0 instead of throwing.
            // For example, a value of 42 gives "42" and then 42.
            objFill.userId = Convert.ToString(rowToFill["UserId"]) == "" ? 0 : Convert.ToInt32(rowToFill["UserId"]);
            objFill.username = Convert.ToString(rowToFill["Username"]);
            objFill.password = Convert.ToString(rowToFill["Password"]);
            objFill.isAdmin = Convert.ToInt32(rowToFill["IsAdmin"]);
            objFill.isHiddenObserver = Convert.ToInt32(rowToFill["IsHiddenObserver"]);
            objFill.email = Convert.ToString(rowToFill["Email"]);
            objFill.passwordQuestion = Convert.ToString(rowToFill["PasswordQuestion"]);
            objFill.passwordAnswer = Convert.ToString(rowToFill["PasswordAnswer"]);
            // Same empty-string test as UserId: NULL maps to 0 (NotApproved). Otherwise the
            // integer is cast straight to the enum, so 2 becomes Banned, and an out-of-range
            // number such as 9 is kept as an unnamed value.
            objFill.accountStatus = (UserStatusEnum)(Convert.ToString(rowToFill["AccountStatus"]) == "" ? 0 : Convert.ToInt32(rowToFill["AccountStatus"]));
            objFill.sendEmailNotify = Convert.ToInt32(rowToFill["SendEmailNotify"]);
            // A direct cast, so the column must arrive as a DateTime object; DBNull raises
            // InvalidCastException here.
            objFill.lastLoginDate = (DateTime)rowToFill["LastLoginDate"];
            objFill.lastActivityDate = (DateTime)rowToFill["LastActivityDate"];
            objFill.lastLockoutDate = (DateTime)rowToFill["LastLockoutDate"];
            objFill.creationDate = (DateTime)rowToFill["CreationDate"];
            objFill.avatarURL = Convert.ToString(rowToFill["AvatarURL"]);
            objFill.photoURL = Convert.ToString(rowToFill["PhotoURL"]);
            objFill.activationCode = Convert.ToString(rowToFill["ActivationCode"]);

            return objFill;
        }
        #endregion FILL/EXTRACT CLASS.

        #region GETDT
        /// <summary>
        /// filterString and sortString are pasted into the SQL as raw text, so callers must escape
        /// any values they embed (see EscapeSql). Neither may be null, because Trim is called on
        /// both. For example, ("UserID=5", "Username") gives "Select * from tblUser  where
        /// UserID=5 Order by Username".
        /// </summary>
        public static DataTable GetDT(string filterString, string sortString)
        {
            string _sql = "";
            DataTable dt = new DataTable();

            _sql = "Select * from tblUser ";
            // An empty or whitespace filter leaves out the WHERE clause, so every row is returned.
            if (filterString.Trim() != "")
                _sql += " where  " + filterString;

            if (sortString.Trim() != "")
                _sql += " Order by " + sortString;

            Connection.GetDT(_sql, out dt);
            return dt;
        }
        #endregion GETDT

        #region DATAREADERS
        /// <summary>
        /// Builds the same SQL text as GetDT but returns an open reader, which the caller must
        /// close. The reader comes from a new provider made for this call, not from the
        /// thread-static Connection.
        /// </summary>
        private static MySqlDataReader GetDataReader(string filterString, string sortString)
        {
            string _sql;
            _sql = "Select * from tblUser ";
            if (filterString.Trim() != "")
                _sql += " where  " + filterString;

            if (sortString.Trim() != "")
                _sql += " Order by " + sortString;

            MySqlDataReader dr;

            // A separate provider per reader lets this reader stay open while other statements run
            // on the shared Connection.
            MySqlProvider local_connection = new MySqlProvider(connectionString);
            local_connection.ExecuteReader(_sql, out dr);
            return dr;
        }

        /// <summary>
        /// Null becomes "" before escaping. The result carries no surrounding quotes, so every
        /// caller wraps it in single quotes itself.
        /// </summary>
        private static string EscapeSql(string value)
        {
            return MySqlHelper.EscapeString(value ?? "");
        }
        #endregion DATAREADERS

        #region GETITEM - GETITEMS
        /// <summary>
        /// Returns a default User (UserId 0) when no row matches; callers tell "not found" apart by
        /// checking that id.
        /// </summary>
        public static User GetItem(int userId)
        {
            User objFill = new User();
            // userId is an int, so concatenating it cannot add quotes or other SQL text.
            MySqlDataReader dr = GetDataReader("UserID=" + userId, "");
            if (dr.HasRows)
            {
                dr.Read();
                objFill = FillClass(dr);
            }
            if (dr != null)
                dr.Close();
            // This calls Destroy on the thread-static provider. The reader above belongs to the
            // local provider made in GetDataReader.
            if (connection != null)
                connection.Destroy();
            return objFill;
        }

        /// <summary>
        /// Keyed by UserId, so results come back keyed by id; the dictionary does not keep
        /// sortString's order as a guarantee. An empty filterString returns the whole table.
        /// </summary>
        public static Dictionary<int, User> GetItems(string filterString, string sortString)
        {
            User objFill = new User();
            Dictionary<int, User> objColl = new Dictionary<int, User>();
            MySqlDataReader dr = GetDataReader(filterString, sortString);
            while (dr.Read())
            {
                objFill = new User();
                objFill = FillClass(dr);
                // Dictionary.Add throws if two rows share a UserId.
                objColl.Add(objFill.userId, objFill);
            }
            if (dr != null)
                dr.Close();
            if (connection != null)
                connection.Destroy();
            return objColl;

        }
        #endregion GETITEM - GETITEMS

        #region DELETE
        /// <summary>
        /// Always returns true. Errors from ExecuteSql propagate as exceptions and are not turned
        /// into false.
        /// </summary>
        public static bool Delete(int userId)
        {
            string _sql = "Delete from tblUser where UserID=" + userId;
            Connection.ExecuteSql(_sql);
            if (connection != null)
                connection.Destroy();

            // The sender is a new placeholder object, and the event data carries no User instance,
            // only the deleted id.
            if (OnUserChange != null)
                OnUserChange(new object(), new ItemEventArgs(userId, new object(), ItemEventArgs.ChangeTypeEnum.Delete));

            return true;
        }
        #endregion DELETE

        #region STATIC FUNCTIONS
        /// <summary>
        /// Matches without regard to case by lower-casing both the column (LCase) and the argument.
        /// Returns a default User with UserId 0 when nothing matches. If several rows match, only
        /// the first read is used.
        /// </summary>
        public static User GetUserByUsername(string username)
        {
            User objFill = new User();
            MySqlDataReader dr = GetDataReader("LCase(username)='" + EscapeSql(username.ToLower()) + "'", "");
            if (dr.HasRows)
            {
                dr.Read();
                objFill = FillClass(dr);
            }
            if (dr != null)
                dr.Close();
            if (connection != null)
                connection.Destroy();
            return objFill;
        }

        /// <summary>
        /// Returns the matching User only when the account is Approved (AccountStatus=1) and the
        /// stored password equals Crypto.Encrypt of the given one. Otherwise it returns a default
        /// User with UserId 0, which is how callers detect a failed login.
        /// </summary>
        public static User Login(string username, string password)
        {
            User objFill = new User();
            // Unlike GetUserByUsername, the column is compared as stored, against the lower-cased
            // input.
            MySqlDataReader dr = GetDataReader("username='" + EscapeSql(username.ToLower()) + "' and AccountStatus=1", "");
            if (dr.HasRows)
            {
                dr.Read();
                objFill = FillClass(dr);
            }
            // With no row, objFill is still the default User, so the result is a default User
            // either way.
            if (objFill.password != Crypto.Encrypt(password))
                objFill = new User();

            if (dr != null)
                dr.Close();
            if (connection != null)
                connection.Destroy();
            return objFill;
        }

        /// <summary>
        /// Reports whether the name is taken in any of three places, checked in order: tblUser,
        /// then aspnet_users in the database named by LorraNorConnectionString, then aspnet_users
        /// in the one named by LorraNorOldConnectionString. The first hit ends the search.
        /// </summary>
        public static bool ExistUsername(string username)
        {
            bool res = false;
            User objFill = new User();
            MySqlDataReader dr = GetDataReader("LCase(username)='" + EscapeSql(username.ToLower()) + "'", "");
            if (dr.HasRows)
            {
                res = true;
            }
            else
            {
                // These connections bypass the provider class and use MySqlConnection directly. A
                // null key value passes straight into the MySqlConnection constructor.
                string connection_old = ConfigurationSettings.AppSettings["LorraNorConnectionString"];
                MySqlConnection mySqlConn = new MySqlConnection(connection_old);
                string sql = "Select * from aspnet_users where LCase(username)='" + EscapeSql(username.ToLower()) + "'";
                MySqlCommand cmd = new MySqlCommand(sql, mySqlConn);
                mySqlConn.Open();
                // The tblUser reader is closed before dr is reassigned to the new command's
                // reader; otherwise it would stay open with no reference to it.
                dr.Close();
                dr = cmd.ExecuteReader();
                if (dr.HasRows)
                {
                    res = true;
                }
                else
                {
                    dr.Close();
                    mySqlConn.Close();
                    // Only reached when the first fallback database has no match. Its reader and
                    // connection are closed first, before the variables are reused for the second
                    // database.
                    connection_old = ConfigurationSettings.AppSettings["LorraNorOldConnectionString"];
                    mySqlConn = new MySqlConnection(connection_old);
                    sql = "Select * from aspnet_users where LCase(username)='" + EscapeSql(username.ToLower()) + "'";
                    cmd = new MySqlCommand(sql, mySqlConn);
                    mySqlConn.Open();
                    dr = cmd.ExecuteReader();
                    if (dr.HasRows)
                    {
                        res = true;
                    }
                }
                // Closes whichever fallback connection is current. Any exception from Close is
                // swallowed, so cleanup never hides the result.
                if (mySqlConn != null)
                {
                    try
                    {
                        if (mySqlConn.State != ConnectionState.Closed)//State = Closed = 0
                            mySqlConn.Close();
                    }
                    catch
                    {
 
                    }
                }             
            }
            if (dr != null)
                dr.Close();
            if (connection != null)
                connection.Destroy();
            return res;
        }
        /// <summary>
        /// Same three-step lookup as ExistUsername, but it also reports where the name was found.
        /// platform is 2 for tblUser, 1 for the first aspnet_users database, and stays 0 for the
        /// second; it is also 0 when nothing is found. Both out values start at 0.
        /// </summary>
        public static bool ExistUsername(string username, out int platform, out int userID)
        {
            bool res = false;
            platform = 0;
            userID = 0;
            User objFill = new User();
            MySqlDataReader dr = GetDataReader("LCase(username)='" + EscapeSql(username.ToLower()) + "'", "");
            if (dr.HasRows)
            {
                // Only the first matching row's id is returned, read from the USerID column.
                platform = 2;
                dr.Read();
                userID = Convert.ToInt32(dr["USerID"]);
                res =  true;
            }
            else
            {
                string connection_old = ConfigurationSettings.AppSettings["LorraNorConnectionString"];
                MySqlConnection mySqlConn = new MySqlConnection(connection_old);
                string sql = "Select * from aspnet_users where LCase(username)='" + EscapeSql(username.ToLower()) + "'";
                MySqlCommand cmd = new MySqlCommand(sql, mySqlConn);
                mySqlConn.Open();
                dr.Close();
                dr = cmd.ExecuteReader();
                if (dr.HasRows)
                {
                    // platform 1 marks the first aspnet_users database; userID comes from its
                    // first matching row.
                    platform = 1;
                    dr.Read();
                    userID = Convert.ToInt32(dr["USerID"]);
                    res = true;
                }
                else
                {
                    dr.Close();
                    mySqlConn.Close();
                    connection_old = ConfigurationSettings.AppSettings["LorraNorOldConnectionString"];
                    mySqlConn = new MySqlConnection(connection_old);
                    sql = "Select * from aspnet_users where LCase(username)='" + EscapeSql(username.ToLower()) + "'";
                    cmd = new MySqlCommand(sql, mySqlConn);
                    mySqlConn.Open();
                    dr = cmd.ExecuteReader();
                    // A hit in the second aspnet_users database sets only res, so the caller gets
                    // true with platform 0 and userID 0.
                    if (dr.HasRows)
                    {
                        res = true;
                    }
                }
                if (mySqlConn != null)
                {
                    try
                    {
                        if (mySqlConn.State != ConnectionState.Closed)//State = Closed = 0
                            mySqlConn.Close();
                    }
                    catch
                    {
 
                    }
                }             
            }
            if (dr != null)
                dr.Close();
            if (connection != null)
                connection.Destroy();
            return res;
        }
        
        /// <summary>
        /// Uses GetDT instead of a reader, so the query runs on the thread-static Connection before
        /// it is destroyed. The comparison ignores case on both sides.
        /// </summary>
        public static bool ExistEmail(string email)
        {
            bool res = false;
            User objFill = new User();
            // Only the row count is used; the rows themselves are discarded.
            DataTable dt = GetDT("LCase(email)='" + EscapeSql(email.ToLower()) + "'", "");
            if (dt.Rows.Count > 0)
            {
                res = true;
            }
            if (connection != null)
                connection.Destroy();
            return res;
        }

        /// <summary>
        /// True only if the id, the activation code and AccountStatus=0 (NotApproved) all match one
        /// row. Once an account has left NotApproved, the same code no longer confirms.
        /// </summary>
        public static bool CheckConfirm(int userId, string AC)
        {
            User objFill = new User();
            // AC is escaped and then quoted, so it is compared as an exact string literal.
            MySqlDataReader dr = GetDataReader("UserId=" + userId + " and ActivationCode='" + EscapeSql(AC) + "' and AccountStatus=0", "");
            if (dr.HasRows)
            {
                // This early return closes the reader but skips the Destroy call further down.
                dr.Close();
                return true;
            }

            if (dr != null)
                dr.Close();
            if (connection != null)
                connection.Destroy();
            return false;
        }

        /// <summary>
        /// Writes the enum's integer value. For example, Banned with id 7 gives "AccountStatus=2
        /// where UserID=7". Nothing is checked about whether the row exists.
        /// </summary>
        public static void UpdateUserStatus(int userId, UserStatusEnum userStatus)
        {
            string _sql = "";
            _sql = "Update TblUser set \r\n ";
            _sql += "AccountStatus=" + (int)userStatus + " \r\n";
            _sql += "where UserID=" + userId;
            Connection.ExecuteSql(_sql);
        }

        /// <summary>
        /// Each member's name is used as a column name by UpdateDate, so a new member must match a
        /// tblUser column. MySQL column names ignore case, so LastLockOutDate matches
        /// LastLockoutDate.
        /// </summary>
        public enum DataTypeEnum
        {
            LastLoginDate,
            LastActivityDate,
            LastLockOutDate,
            CreationDate
        }
        /// <summary>
        /// Stamps the chosen column with the server's local current time, formatted as yyyy-MM-dd
        /// HH:mm:ss. That format drops fractions of a second.
        /// </summary>
        public static void UpdateDate(int userId, DataTypeEnum dataType)
        {
            string _sql = "";
            _sql = "Update TblUser set \r\n ";
            // The enum's ToString result becomes the column name, for example
            // "LastActivityDate='…'".
            _sql += dataType.ToString() + "='" + System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "' \r\n";
            _sql += "where UserID=" + userId;
            Connection.ExecuteSql(_sql);
        }

        /// <summary>
        /// Same as the overload above, but uses the given date, formatted the same way. Its Kind is
        /// ignored, so no time-zone conversion happens.
        /// </summary>
        public static void UpdateDate(int userId, DataTypeEnum dataType, DateTime date)
        {
            string _sql = "";
            _sql = "Update TblUser set \r\n ";
            _sql += dataType.ToString() + "='" + date.ToString("yyyy-MM-dd HH:mm:ss") + "' \r\n";
            _sql += "where UserID=" + userId;
            Connection.ExecuteSql(_sql);
        }

        /// <summary>
        /// Encrypts here, unlike Update and AddNew, which store the password field exactly as held.
        /// Callers of those two must already hold the encrypted value, or Login's comparison with
        /// Crypto.Encrypt will fail.
        /// </summary>
        public static void ChangePassword(int userId, string password)
        {
            string _sql = "";
            _sql = "Update TblUser set \r\n ";
            // Encrypts first and then escapes, so whatever characters Crypto.Encrypt produces
            // still form a valid literal.
            _sql += "Password='" + EscapeSql(Crypto.Encrypt(password)) + "' \r\n";
            _sql += "where UserID=" + userId;
            Connection.ExecuteSql(_sql);
        }

        public static void UpdatePhoto(int userId, string PhotoVirtualPath)
        {
            string _sql = "";
            _sql = "Update TblUser set \r\n ";
            _sql += "PhotoURL='" + EscapeSql(PhotoVirtualPath) + "' \r\n";
            _sql += "where UserID=" + userId;
            Connection.ExecuteSql(_sql);
        }

        public static void UpdateAvatar(int userId, string AvatarVirtualPath)
        {
            string _sql = "";
            _sql = "Update TblUser set \r\n ";
            _sql += "AvatarURL='" + EscapeSql(AvatarVirtualPath) + "' \r\n";
            _sql += "where UserID=" + userId;
            Connection.ExecuteSql(_sql);
        }
        #endregion STATIC FUNCTIONS

        #region UPDATE/ADD
        /// <summary>
        /// Inserts every field except UserId, then stores the id generated by the database in
        /// userId and returns it. Date fields still at DateTime.MinValue are written as 0001-01-01
        /// 00:00:00.
        /// </summary>
        public int AddNew()
        {
            string _sql = "";
            _sql = "Insert into TblUser (";
            _sql += "Username,\r\n";
            _sql += "Password,\r\n";
            _sql += "IsAdmin,\r\n";
            _sql += "IsHiddenObserver,\r\n";
            _sql += "Email,\r\n";
            _sql += "PasswordQuestion,\r\n";
            _sql += "PasswordAnswer,\r\n";
            _sql += "AccountStatus,\r\n";
            _sql += "SendEmailNotify,\r\n";
            _sql += "LastLoginDate,\r\n";
            _sql += "LastActivityDate,\r\n";
            _sql += "LastLockoutDate,\r\n";
            _sql += "CreationDate,\r\n";
            _sql += "AvatarURL,\r\n";
            _sql += "PhotoURL, \r\n";
            _sql += "ActivationCode \r\n";
            _sql += " ) values (";
            _sql += "'" + EscapeSql(username) + "',\r\n";
            _sql += "'" + EscapeSql(password) + "',\r\n";
            // Numeric fields are written as quoted literals such as '1'; MySQL converts them back
            // to numbers for numeric columns.
            _sql += "'" + isAdmin + "',\r\n";
            _sql += "'" + isHiddenObserver + "',\r\n";
            _sql += "'" + EscapeSql(email) + "',\r\n";
            _sql += "'" + EscapeSql(passwordQuestion) + "',\r\n";
            _sql += "'" + EscapeSql(passwordAnswer) + "',\r\n";
            _sql += "'" + (int)accountStatus + "',\r\n";
            _sql += "'" + sendEmailNotify + "',\r\n";
            _sql += "'" + lastLoginDate.ToString("yyyy-MM-dd HH:mm:ss") + "',\r\n";
            _sql += "'" + lastActivityDate.ToString("yyyy-MM-dd HH:mm:ss") + "',\r\n";
            _sql += "'" + lastLockoutDate.ToString("yyyy-MM-dd HH:mm:ss") + "',\r\n";
            _sql += "'" + creationDate.ToString("yyyy-MM-dd HH:mm:ss") + "',\r\n";
            _sql += "'" + EscapeSql(avatarURL) + "',\r\n";
            _sql += "'" + EscapeSql(photoURL) + "', \r\n";
            _sql += "'" + EscapeSql(activationCode) + "' \r\n";
            _sql += ")";
            // The SELECT runs in the same batch on the same connection as the INSERT, so
            // LAST_INSERT_ID returns the id that insert generated.
            _sql += "; \r\nSELECT LAST_INSERT_ID();";
            // ExecuteScalar writes straight into the userId field, so the instance carries its new
            // id before the event is raised.
            Connection.ExecuteScalar(_sql, out userId);

            // Handlers receive this instance with its new id already set. The event is raised
            // before Destroy runs.
            if (OnUserChange != null)
                OnUserChange(this, new ItemEventArgs(userId, this, ItemEventArgs.ChangeTypeEnum.Insert));
            if (connection != null)
                connection.Destroy();
            return userId;
        }

        /// <summary>
        /// Overwrites every column of the row whose UserID equals userId with the in-memory values.
        /// With userId 0, or an id that does not exist, it returns true without changing anything.
        /// Unlike AddNew, it does not call Destroy.
        /// </summary>
        public bool Update()
        {
            string _sql = "";
            _sql = "Update TblUser set \r\n ";
            _sql += "Username='" + EscapeSql(username) + "',\r\n";
            // The password is stored exactly as held, with no encryption here; see ChangePassword.
            _sql += "Password='" + EscapeSql(password) + "',\r\n";
            _sql += "IsAdmin='" + isAdmin + "',\r\n";
            _sql += "IsHiddenObserver='" + isHiddenObserver + "',\r\n";
            _sql += "Email='" + EscapeSql(email) + "',\r\n";
            _sql += "PasswordQuestion='" + EscapeSql(passwordQuestion) + "',\r\n";
            _sql += "PasswordAnswer='" + EscapeSql(passwordAnswer) + "',\r\n";
            _sql += "AccountStatus=" + (int)accountStatus + ",\r\n";
            _sql += "SendEmailNotify='" + sendEmailNotify + "',\r\n";
            _sql += "LastLoginDate='" + lastLoginDate.ToString("yyyy-MM-dd HH:mm:ss") + "',\r\n";
            _sql += "LastActivityDate='" + lastActivityDate.ToString("yyyy-MM-dd HH:mm:ss") + "',\r\n";
            _sql += "LastLockoutDate='" + lastLockoutDate.ToString("yyyy-MM-dd HH:mm:ss") + "',\r\n";
            _sql += "CreationDate='" + creationDate.ToString("yyyy-MM-dd HH:mm:ss") + "',\r\n";
            _sql += "AvatarURL='" + EscapeSql(avatarURL) + "',\r\n";
            _sql += "PhotoURL='" + EscapeSql(photoURL) + "', \r\n";
            _sql += "ActivationCode='" + EscapeSql(activationCode) + "' \r\n";
            _sql += "where UserID=" + userId;
            Connection.ExecuteSql(_sql);
            if (OnUserChange != null)
                OnUserChange(this, new ItemEventArgs(userId, this, ItemEventArgs.ChangeTypeEnum.Update));
            // Always returns true. A failing ExecuteSql surfaces as an exception before this
            // point, and the event is not raised in that case.
            return true;
           
        }

        /// <summary>
        /// ItemEventArgs carries the id, an object and a change kind: Insert, Update or Delete.
        /// </summary>
        public delegate void ItemEventHandler(object sender, ItemEventArgs e);
        /// <summary>
        /// Static, so one subscription receives changes from every User instance and from Delete.
        /// Handlers run synchronously, inside the calling method, after its SQL has run.
        /// </summary>
        public static event ItemEventHandler OnUserChange;

        /// <summary>
        /// Stored as integers in order: NotApproved 0, Approved 1, Banned 2, Blocked 3, Expired 4.
        /// Login matches only 1, and CheckConfirm only 0, so reordering these members changes which
        /// accounts those two methods accept.
        /// </summary>
        public enum UserStatusEnum
        {
            NotApproved,
            Approved,
            Banned,
            Blocked,
            Expired
        }
        #endregion UPDATE/ADD
    }
}
