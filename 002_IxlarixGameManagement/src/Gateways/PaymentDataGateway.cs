/*
 * Stores payment records in MySQL and links each payment to a membership user through a second
 * table. CreatePayment inserts the payment row, reads back its generated id, then calls AddPayment
 * to insert the link between user and payment. DeletePayment removes the payment row, then calls
 * DeletePaymentEntry to remove that user's link. Every method opens its own connection from the
 * stored connection string and closes it in a finally block. Errors reach the caller as a
 * ProviderException or a rethrown MySqlException.
 */
using System;
using System.Configuration.Provider;
using System.Web.Security;

using MySql.Data.MySqlClient;

namespace Ixlarix.GameManagement.Gateways
{
	public class PaymentDataGateway
	{
		/// <summary>
		/// Table names are concatenated into the SQL text, while every value is passed as a
		/// ?-prefixed parameter.
		/// </summary>
		private static readonly string Payment_TableName = "payment";
		private static readonly string UserPayment_TableName = "userpayments";

		private string connectionString;

		public PaymentDataGateway(string connectionString)
		{ 
			this.connectionString = connectionString; 
		}

		public int CreatePayment(string username, DateTime paymentDate, float amount, int subscriptionType)
		{
			int paymentID = 0;

			MySqlConnection cn = new MySqlConnection(this.connectionString);
			string psql = "INSERT INTO " + PaymentDataGateway.Payment_TableName + 
				" (PaymentDate, Amount, SubscriptionType) VALUES (?PaymentDate, ?Amount, ?SubscriptionType)";
			MySqlCommand cmd = new MySqlCommand(psql,cn);

			cmd.Parameters.Add("?PaymentDate",MySqlDbType.DateTime).Value = paymentDate;
			cmd.Parameters.Add("?Amount",MySqlDbType.Float).Value = amount;
			cmd.Parameters.Add("?SubscriptionType",MySqlDbType.Int32).Value = subscriptionType;
			
			try
			{
				cn.Open();
				int rows = cmd.ExecuteNonQuery();
				if (rows < 0)
				{
					throw new ProviderException("Non è possibile inserire il pagamento");
				}

				// In MySQL, LAST_INSERT_ID() is scoped to the connection, so it has to run on this
				// same open connection right after the insert. Clearing the parameters lets the
				// same command object be reused for the query.
				cmd.CommandText = "SELECT LAST_INSERT_ID()";
				cmd.Parameters.Clear();
				paymentID = Convert.ToInt32(cmd.ExecuteScalar());
				if (paymentID < 0)
				{
					throw new ProviderException("Impossibile restituire l'id del pagamento");
				}

				// The link row is written on a separate connection that AddPayment opens while
				// this one is still open. If AddPayment throws, the payment row inserted above
				// remains.
				this.AddPayment(username,paymentID);
			}
			catch (MySqlException ex)
			{
				throw ex;
			}
			finally
			{ cn.Close(); }

			return paymentID;
		}

		/// <summary>
		/// Overwrites the date, amount and subscription type of the payment with the given id. The
		/// user link table is left unchanged.
		/// </summary>
		public void UpdateMatch(int paymentID, DateTime paymentDate, float amount, int subscriptionType)
		{
			MySqlConnection cn = new MySqlConnection(this.connectionString);
			string psql = "UPDATE " + PaymentDataGateway.Payment_TableName + 
				" SET PaymentDate = ?PaymentDate, Amount = ?Amount, SubscriptionType = ?SubscriptionType WHERE PaymentID = ?PaymentID";
			MySqlCommand cmd = new MySqlCommand(psql, cn);

			cmd.Parameters.Add("?PaymentDate",MySqlDbType.DateTime).Value = paymentDate;
			cmd.Parameters.Add("?Amount",MySqlDbType.Float).Value = amount;
			cmd.Parameters.Add("?SubscriptionType",MySqlDbType.Int32).Value = subscriptionType;
			cmd.Parameters.Add("?PaymentID",MySqlDbType.Int32).Value = paymentID;
			
			try
			{
				cn.Open();
				int rows = cmd.ExecuteNonQuery();
				if (rows < 0)
				{
					throw new ProviderException("Non è possibile aggiornare il pagamento");
				}
			}
			catch (MySqlException ex)
			{
				throw ex;
			}
			finally
			{ cn.Close(); }
		}

		/// <summary>
		/// Looks up the membership user by name and stores its ProviderUserKey as UserId. For an
		/// unknown name GetUser returns null, so reading ProviderUserKey throws.
		/// </summary>
		private void AddPayment(string username, int paymentID)
		{
			MembershipUser membershipUser = Membership.GetUser(username);

			MySqlConnection cn = new MySqlConnection(this.connectionString);
			string psql = "INSERT INTO " + PaymentDataGateway.UserPayment_TableName + 
				" (UserId, PaymentID) VALUES (?UserId, ?PaymentID)";
			MySqlCommand cmd = new MySqlCommand(psql, cn);

			cmd.Parameters.Add("?UserId",MySqlDbType.Int32).Value = membershipUser.ProviderUserKey;
			cmd.Parameters.Add("?PaymentID",MySqlDbType.Int32).Value = paymentID;
			
			try
			{
				cn.Open();
				int rows = cmd.ExecuteNonQuery();
				if (rows < 0)
				{
					throw new ProviderException("Non è possibile aggiungere il pagamento per l'utente");
				}
			}
			catch (MySqlException ex)
			{
				throw ex;
			}
			finally
			{ cn.Close(); }
		}

		/// <summary>
		/// Deletes the payment row first and then the user's link. The link delete runs only if the
		/// first statement did not throw.
		/// </summary>
		public void DeletePayment(string username, int paymentID)
		{
			MySqlConnection cn = new MySqlConnection(this.connectionString);
			string psql = "DELETE FROM " + PaymentDataGateway.Payment_TableName +
				" WHERE PaymentID = ?PaymentID";
			MySqlCommand cmd = new MySqlCommand(psql, cn);

			cmd.Parameters.Add("?PaymentID",MySqlDbType.Int32).Value = paymentID;

			try
			{
				cn.Open();
				int rows = cmd.ExecuteNonQuery();
				if (rows < 0)
				{
					throw new ProviderException("Non è possibile cancellare il pagamento");
				}

				this.DeletePaymentEntry(username,paymentID);
			}
			catch (MySqlException ex)
			{
				throw ex;
			}
			finally
			{ cn.Close(); }
		}

		/// <summary>
		/// Public, so a link can also be removed on its own. It deletes only the row that matches
		/// both the payment id and this user's key, so links from other users to the same payment
		/// are kept.
		/// </summary>
		public void DeletePaymentEntry(string username, int paymentID)
		{
			MembershipUser membershipUser = Membership.GetUser(username);

			MySqlConnection cn = new MySqlConnection(this.connectionString);
			string psql = "DELETE FROM " + PaymentDataGateway.UserPayment_TableName +
				" WHERE PaymentID = ?PaymentID AND UserId = ?UserId";
			MySqlCommand cmd = new MySqlCommand(psql, cn);

			cmd.Parameters.Add("?PaymentID",MySqlDbType.Int32).Value = paymentID;
			cmd.Parameters.Add("?UserId",MySqlDbType.Int32).Value = membershipUser.ProviderUserKey;

			try
			{
				cn.Open();
				int rows = cmd.ExecuteNonQuery();
				if (rows < 0)
				{
					throw new ProviderException("Non è possibile cancellare il pagamento");
				}
			}
			catch (MySqlException ex)
			{
				throw ex;
			}
			finally
			{ cn.Close(); }
		}
	}
}
