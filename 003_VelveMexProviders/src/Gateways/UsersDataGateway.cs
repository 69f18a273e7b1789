/*
 * Reads and writes rows of the users table in MySQL: it looks up a user's id by name, creates,
 * updates and deletes users. Each public operation has two forms. One opens its own connection
 * from the stored connection string and closes it in a finally block. The other runs on a
 * connection and transaction that the caller passes in, and leaves opening, committing and closing
 * to that caller. Name lookups ignore case: the name is compared through its lowered form.
 */
using System;
using System.Data;
using MySql.Data.MySqlClient;
using System.Configuration.Provider;

namespace VelveMex.Providers.Gateways {

	class UsersDataGateway {
		/// <summary>
		/// Only the table name is joined into the SQL text; every value goes in through a typed
		/// parameter.
		/// </summary>
		private static readonly string Users_TableName = "aspnet_Users";
	
		private string connectionString;
		/// <summary>
		/// Written only when a row is inserted; the lookups and updates here do not filter on it.
		/// </summary>
		private int applicationId;
		
		
		public UsersDataGateway(string connectionString, int applicationId) {
			this.connectionString = connectionString;
			this.applicationId = applicationId;
		}
		
		
		
		/// <summary>
		/// Returns the id of the first matching row, or -1 when none matches. The input is lowered
		/// on the server and compared with the stored LoweredUserName, so "Bob" and "bob" give the
		/// same id.
		/// </summary>
		public int GetUserId(string userName) {
			Utility.CheckUserName(userName);
			
			// -1 is the "not found" marker; callers here test for it with userId < 0.
			int userId = -1;
			MySqlConnection conn = new MySqlConnection(connectionString);
			MySqlCommand cmd = new MySqlCommand("SELECT UserId " +
			                                    "FROM " + Users_TableName + " " +
			                                    "WHERE LOWER(?UserName) = LoweredUserName",
			                                    conn);
			cmd.Parameters.Add("?UserName", MySqlDbType.VarChar, 255).Value = userName;
			
			MySqlDataReader reader = null;
			try {
				conn.Open();
				reader = cmd.ExecuteReader(CommandBehavior.SingleRow);
				if (reader.HasRows) {
					reader.Read();
					userId = reader.GetInt32(0);
				}
			}
			catch (MySqlException ex) {
				throw ex;
			}
			finally {
				// Runs on success and on failure, and closes the reader before its connection.
				if (reader != null) reader.Close();
				conn.Close();
			}
			
			return userId;
		}
		
		/// <summary>
		/// Get-or-create: if the name already resolves to an id, that id is returned and nothing is
		/// written. Otherwise a row is inserted with LoweredUserName computed by LOWER on the
		/// server, so GetUserId's lookup will match it.
		/// </summary>
		public int CreateUser(string userName, bool isAnonymous, DateTime lastActivityDate) {
			Utility.CheckUserName(userName);

			int userId = GetUserId(userName);
			if (userId < 0) {
				MySqlConnection conn = new MySqlConnection(connectionString);
				MySqlCommand cmd = new MySqlCommand("INSERT INTO " + Users_TableName + " " +
				                                    "(ApplicationId, UserName, LoweredUserName, IsAnonymous, LastActivityDate) " +
				                                    "VALUES (?ApplicationId, ?UserName, LOWER(?UserName), ?IsAnonymous, ?LastActivityDate)",
				                                    conn);
				cmd.Parameters.Add("?ApplicationId", MySqlDbType.Int32).Value = applicationId;
				cmd.Parameters.Add("?UserName", MySqlDbType.VarChar, 255).Value = userName;
				cmd.Parameters.Add("?IsAnonymous", MySqlDbType.Bit).Value = isAnonymous;
				cmd.Parameters.Add("?LastActivityDate", MySqlDbType.DateTime).Value = lastActivityDate;
				
				try {
					conn.Open();
					int recordsAffected = cmd.ExecuteNonQuery();
					if (recordsAffected < 0) throw new ProviderException("Unable to create user");
					
					// ExecuteNonQuery returns only a row count, so the new id is found by looking
					// the name up again.
					userId = GetUserId(userName);
					if (userId < 0) throw new ProviderException("Unable to retrieve user ID");
				}
				catch (MySqlException ex) {
					throw ex;
				}
				finally {
					conn.Close();
				}
			}
			
			return userId;
		}
		
		/// <summary>
		/// The caller must pass an open connection and its transaction, and must commit or roll
		/// back; nothing is closed here. The existence check still goes through GetUserId, which
		/// opens a connection of its own.
		/// </summary>
		public int CreateUser(string userName, bool isAnonymous, DateTime lastActivityDate, MySqlConnection conn, MySqlTransaction tran) {
			Utility.CheckUserName(userName);

			int userId = GetUserId(userName);
			if (userId < 0) {
				MySqlCommand cmd = new MySqlCommand("INSERT INTO " + Users_TableName + " " +
				                                    "(ApplicationId, UserName, LoweredUserName, IsAnonymous, LastActivityDate) " +
				                                    "VALUES (?ApplicationId, ?UserName, LOWER(?UserName), ?IsAnonymous, ?LastActivityDate)",
				                                    conn);
				cmd.Parameters.Add("?ApplicationId", MySqlDbType.Int32).Value = applicationId;
				cmd.Parameters.Add("?UserName", MySqlDbType.VarChar, 255).Value = userName;
				cmd.Parameters.Add("?IsAnonymous", MySqlDbType.Bit).Value = isAnonymous;
				cmd.Parameters.Add("?LastActivityDate", MySqlDbType.DateTime).Value = lastActivityDate;
				cmd.Transaction = tran;
				
				int recordsAffected = cmd.ExecuteNonQuery();
				if (recordsAffected < 0) throw new ProviderException("Unable to create user");

				// Reuses the same command and connection because MySQL's LAST_INSERT_ID is kept
				// per connection. The old parameters are cleared because the new text has none.
				cmd.CommandText = "SELECT LAST_INSERT_ID()";
				cmd.Parameters.Clear();
				userId = Convert.ToInt32(cmd.ExecuteScalar());
				if (userId < 0) throw new ProviderException("Unable to retrieve user ID");
			}
			
			return userId;
		}
		
		/// <summary>
		/// Sets only LastActivityDate. An unknown id affects 0 rows, and 0 is not below 0, so no
		/// exception is raised.
		/// </summary>
		public void UpdateUser(int userId, DateTime lastActivityDate) {
			MySqlConnection conn = new MySqlConnection(connectionString);
			MySqlCommand cmd = new MySqlCommand("UPDATE " + Users_TableName + " " +
			                                    "SET LastActivityDate = ?LastActivityDate " +
			                                    "WHERE UserId = ?UserId",
                                                 conn);
			cmd.Parameters.Add("?LastActivityDate", MySqlDbType.DateTime).Value = lastActivityDate;
			cmd.Parameters.Add("?UserId", MySqlDbType.Int32).Value = userId;
			
			try {
				conn.Open();
				int result = cmd.ExecuteNonQuery();
				if (result < 0) throw new ProviderException("Unable to update user");
			}
			catch (MySqlException ex) {
				throw ex;
			}
			finally {
				conn.Close();
			}
		}
		
		/// <summary>
		/// Same statement as the overload above, run inside the caller's transaction on the
		/// caller's connection, which stays open.
		/// </summary>
		public void UpdateUser(int userId, DateTime lastActivityDate, MySqlConnection conn, MySqlTransaction tran) {
			MySqlCommand cmd = new MySqlCommand("UPDATE " + Users_TableName + " " +
			                                    "SET LastActivityDate = ?LastActivityDate " +
			                                    "WHERE UserId = ?UserId",
                                                 conn);
			cmd.Parameters.Add("?LastActivityDate", MySqlDbType.DateTime).Value = lastActivityDate;
			cmd.Parameters.Add("?UserId", MySqlDbType.Int32).Value = userId;
			cmd.Transaction = tran;
			
			int result = cmd.ExecuteNonQuery();
			if (result < 0) throw new ProviderException("Unable to update user");
		}

		/// <summary>
		/// Writes the anonymous flag and the activity date in one statement, so both change
		/// together.
		/// </summary>
		public void UpdateUser(int userId, DateTime lastActivityDate, bool isAnonymous) {
			MySqlConnection conn = new MySqlConnection(connectionString);
			MySqlCommand cmd = new MySqlCommand("UPDATE " + Users_TableName + " " +
			                                    "SET IsAnonymous = ?IsAnonymous, LastActivityDate = ?LastActivityDate " +
			                                    "WHERE UserId = ?UserId",
			                                    conn);
			cmd.Parameters.Add("?IsAnonymous", MySqlDbType.Bit).Value = isAnonymous;
			cmd.Parameters.Add("?LastActivityDate", MySqlDbType.DateTime).Value = lastActivityDate;
			cmd.Parameters.Add("?UserId", MySqlDbType.Int32).Value = userId;
			
			try {
				conn.Open();
				int result = cmd.ExecuteNonQuery();
				if (result < 0) throw new ProviderException("Unable to update user");
			}
			catch (MySqlException ex) {
				throw ex;
			}
			finally {
				conn.Close();
			}
		}

		/// <summary>
		/// Deletes by id. A missing id deletes 0 rows and returns without error.
		/// </summary>
		public void DeleteUser(int userId) {
			MySqlConnection conn = new MySqlConnection(connectionString);
			MySqlCommand cmd = new MySqlCommand("DELETE FROM " + Users_TableName + " " +
			                                    "WHERE UserId = ?UserId",
			                                    conn);
			cmd.Parameters.Add("?UserId", MySqlDbType.Int32).Value = userId;
			
			try {
				conn.Open();
				int result = cmd.ExecuteNonQuery();
				if (result < 0) throw new ProviderException("Unable to delete user");
			}
			catch (MySqlException ex) {
				throw ex;
			}
			finally {
				conn.Close();
			}
		}

		/// <summary>
		/// Runs within the caller's transaction, so the row is removed for good only once the
		/// caller commits.
		/// </summary>
		public void DeleteUser(int userId, MySqlConnection conn, MySqlTransaction tran) {
			MySqlCommand cmd = new MySqlCommand("DELETE FROM " + Users_TableName + " " +
			                                    "WHERE UserId = ?UserId",
			                                    conn);
			cmd.Parameters.Add("?UserId", MySqlDbType.Int32).Value = userId;
			cmd.Transaction = tran;

			int result = cmd.ExecuteNonQuery();
			if (result < 0) throw new ProviderException("Unable to delete user");
		}
	}
}
