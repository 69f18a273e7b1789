/*
 * Reads and writes per-player game data in a MySQL database using parameterized commands: who sits
 * in which match, cumulative, daily and secondary statistics, paged leaderboards, monthly
 * archives, friend and block lists, account flags and trial-serial records. Instance methods use
 * the connection string and game id that Initialize reads from the game configuration. The static
 * methods read the mySqlConnectionString configuration entry instead, and either fix the game id
 * at 1 or do not use it. Every database method builds its own MySqlConnection per call, so no
 * connection, reader or transaction is shared between calls. Trial access starts in ValidateTrial,
 * which finds or creates the serial record, and continues in ManageTrial, which applies bans,
 * expiry and abandon limits and sends template e-mails through SendEmailNotify. Some reads rethrow
 * database errors, others log them and return defaults, and the match membership writes roll back
 * and rethrow.
 */
using System;
using System.Data;
using System.Web;
using System.IO;
using System.Xml;
using System.Configuration;
using System.Text.RegularExpressions;
using System.Web.Configuration;
using System.Collections;
using System.Web.Profile;
using System.Web.Security;
using MySql.Data.MySqlClient;
using System.Collections.Specialized;
using System.Collections.Generic;
using System.Configuration.Provider;

using Ixlarix.GameManagement.Server;
using Ixlarix.GameManagement.Types;
using Ixlarix.CommunicationLayer;
using VelveMex.Debug;

namespace Ixlarix.GameManagement.Gateways
{
	/// <summary>
	/// Questa classe gestisce il database dei giocatori e penstistenza in generale
	/// </summary>
	public class TresettePlayerDataGateway : ProviderBase
	{
		#region Variabili Locali
		/// <summary>
		/// Game id that the statistics queries use as their GameID filter and column value. It
		/// stays 0 until Initialize sets it through the GameName setter, and it falls back to 1 if
		/// Initialize throws.
		/// </summary>
		private int gameID;
		/// <summary>
		/// Backing value of GameName. Assigning this field directly does not refresh gameID; only
		/// the property setter does.
		/// </summary>
		private string pGameName;
		/// <summary>
		/// Taken from the provider's connectionString attribute, and every instance method builds a
		/// fresh MySqlConnection from it. It stays null when no provider entry is found. The static
		/// methods ignore it and read the mySqlConnectionString configuration entry.
		/// </summary>
		private string connectionString;
		/// <summary>
		/// Created in Initialize from the same connection string. The GameName setter calls it, so
		/// it must be assigned before GameName is set.
		/// </summary>
		private GameDataGateway gameDataGateway;

		/// <summary>
		/// Membership rows linking a UserId to a MatchID, with an optional TablePosition. The add,
		/// remove and list methods for match players all work on this table.
		/// </summary>
		private static readonly string Players_TableName = "playersinmatch";
		/// <summary>
		/// Cumulative statistics, one row per GameID and UserId. It is read by the per-user
		/// getters, the ranking and the main leaderboard, and written by both InsertUserScore
		/// overloads.
		/// </summary>
		private static readonly string UserStats_TableName = "tblstats"; 
		/// <summary>
		/// Secondary statistics with the same columns as the cumulative table, written by
		/// InsertUserSecondaryScore and paged by GetBestUsersSecondaryScore.
		/// </summary>
		private static readonly string UserStatsSecondary_TableName = "tblstatssecondary";  
		/// <summary>
		/// Monthly archive read by GetHallOfFame, filtered on the ArchiveDate of the month's first
		/// day.
		/// </summary>
		private static readonly string UserStatsHallOfFame_TableName = "userstats_archive";
		/// <summary>
		/// Monthly archive of the secondary statistics, read by GetSecondaryHallOfFame in the same
		/// way.
		/// </summary>
		private static readonly string UserStatsSecondaryHallOfFame_TableName = "userstats_secondary_archive";  
		/// <summary>
		/// Joined in GetPlayersInMatch, so only players of a match that still has a match row are
		/// returned.
		/// </summary>
		private static readonly string Match_TableName ="match";
		/// <summary>
		/// Friend links with UserID as owner and FriendID as the other user, joined to the user
		/// table to return names.
		/// </summary>
		private static readonly string UserFriendsList_TableName = "tbluserfriends";
		/// <summary>
		/// Block links with UserID as owner and BlackListedID as the blocked user.
		/// </summary>
		private static readonly string UserBlackList_TableName = "tbluserblacklist";

		/// <summary>
		/// User table, queried by loweredusername in the admin and hidden-observer lookups and
		/// joined on UserId for friend and block names.
		/// </summary>
		private static readonly string AspNetUsers_TableName = "tbluser" ;
		/// <summary>
		/// Profile table joined on UserID by the leaderboards and hall-of-fame queries, which keep
		/// only rows whose UserAccountStatus is 1.
		/// </summary>
		private static readonly string AspNetProfilesSearchable_TableName = "tbluserprofile";
		#endregion

		#region Proprietà
		///<summary>
		///Il nome del gioco utilizzato.
		///</summary>
		public string GameName
		{
			// Setting the name also asks GameDataGateway.CreateGame for the id that matches it, so
			// gameID always follows the name set here. The call needs gameDataGateway to be
			// assigned first.
			set
			{
				pGameName = value;
				gameID = gameDataGateway.CreateGame(pGameName, String.Empty);
			}
			get { return pGameName; }
		}
		#endregion

		#region Costruttore
		/// <summary>
		/// Costruttore
		/// </summary>
		public TresettePlayerDataGateway()
		{
			// Configuration is read as soon as the object is built, so an instance can be queried
			// right away. A missing provider entry leaves the connection string null instead of
			// failing here.
			Initialize();
		}
		#endregion

		#region Public Methods

		/// <summary>
		/// Inizializza l'oggetto
		/// </summary>
		public void Initialize()
		{
			// Any exception here is swallowed and leaves gameID at 1. This covers a missing
			// configuration section, a provider that is not a Provider, and a failing CreateGame
			// call.
			try
			{
				GameConfiguration gameConfiguration = GameConfiguration.GetConfig();
				Provider provider = (Provider)gameConfiguration.Providers["TresetteGameDataGateway"];
				
				// Without a TresetteGameDataGateway provider nothing is assigned: gameID stays 0
				// and connectionString stays null for every later query.
				if(provider != null)
				{
					connectionString = provider.Attributes["connectionString"];
					// The gateway must exist before the next line, because the GameName setter
					// calls it to obtain gameID.
					gameDataGateway = new GameDataGateway(connectionString);
					GameName = provider.Attributes["gameName"];
				}
			}
			catch
			{
				// Fallback game id, used only when configuration or game lookup threw.
				gameID = 1;
			}
		}


		/// <summary>
		/// Ritorna il numero di partite giocate di un utente.
		/// </summary>
		/// <param name="userName">Username dell'utente</param>
		public int GetMatchPlayedCount(string userName)
		{
			// userName must resolve to a membership user. ProviderUserKey is read a few lines
			// below without a null check, so an unknown name raises NullReferenceException before
			// any query runs.
			System.Web.Security.MembershipUser user = System.Web.Security.Membership.GetUser(userName);
			// -1 is returned when the user has no statistics row for this game, so callers can
			// tell a missing row apart from zero matches.
			int matchPlayed = -1;
			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);
			
			// Create Command
			MySqlCommand mySqlCommand = new MySqlCommand(	String.Format("SELECT MatchPlayedCount FROM " + UserStats_TableName + " " +
				"WHERE GameID = ?GameID AND UserId = ?UserId " ), mySqlConnection);
			// gameID scopes the lookup to the configured game, because the statistics table holds
			// one row per game for the same user.
			mySqlCommand.Parameters.Add("?GameID", MySqlDbType.Int32 ).Value = gameID;
			mySqlCommand.Parameters.Add("?UserId", MySqlDbType.Int32 ).Value = user.ProviderUserKey;

			MySqlDataReader reader = null;
			try 
			{
				// Open Connection
				mySqlConnection.Open();

				// Execute Command and retrieve results
				reader = mySqlCommand.ExecuteReader(CommandBehavior.SingleRow);
				// SingleRow limits the result to the first matching row. HasRows guards the Read,
				// so a missing row keeps the -1 default.
				if(reader.HasRows)
				{
					reader.Read();
					matchPlayed = reader.GetInt32(0);					
				}								
			}
			catch (MySqlException ex) 
			{
				// Database errors reach the caller; the finally block still runs and closes the
				// reader and the connection.
				throw ex;
			}
			finally 
			{
				// The reader is still null when Open or ExecuteReader failed, so it is closed only
				// if it was created.
				if(reader != null)
					reader.Close();
				
				//chiudo sempre la connessione
				mySqlConnection.Close();
			}
			return matchPlayed;
		}
		
		/// <summary>
		/// Ritorna il numero di partite vinte di un utente.
		/// </summary>
		/// <param name="userName">Username dell'utente</param>
		public int GetWonMatchCount(string userName)
		{
			System.Web.Security.MembershipUser user = System.Web.Security.Membership.GetUser(userName);
			// Same lookup as GetMatchPlayedCount, reading the WonMatchCount column. -1 again means
			// this user has no row for the configured game.
			int wonMatchs = -1;
			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);
			
			// Create Command
			MySqlCommand mySqlCommand = new MySqlCommand(	String.Format("SELECT WonMatchCount FROM " + UserStats_TableName + " " +
				"WHERE GameID = ?GameID AND UserId = ?UserId " ), mySqlConnection);
			mySqlCommand.Parameters.Add("?GameID", MySqlDbType.Int32 ).Value = gameID;
			mySqlCommand.Parameters.Add("?UserId", MySqlDbType.Int32 ).Value = user.ProviderUserKey;

			MySqlDataReader reader = null;
			try 
			{
				// Open Connection
				mySqlConnection.Open();

				// Execute Command and retrieve results
				reader = mySqlCommand.ExecuteReader(CommandBehavior.SingleRow);
				if(reader.HasRows)
				{
					reader.Read();
					wonMatchs = reader.GetInt32(0);					
				}								
			}
			catch (MySqlException ex) 
			{
				// Only MySqlException is caught and rethrown. Other exceptions, such as a cast
				// failure in GetInt32, pass through unchanged, and the finally block still runs.
				throw ex;
			}
			finally 
			{
				if(reader != null)
					reader.Close();
				
				//chiudo sempre la connessione
				mySqlConnection.Close();
			}
			return wonMatchs;
		}

		/// <summary>
		/// Ritorna il numero di partite perse di un utente.
		/// </summary>
		/// <param name="userName">Username dell'utente</param>
		public int GetLostMatchCount(string userName)
		{
			System.Web.Security.MembershipUser user = System.Web.Security.Membership.GetUser(userName);
			// -1 marks a user without a statistics row. A stored LostMatchCount of 0 is returned
			// as 0.
			int lostMatchs = -1;
			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);
			
			// Create Command
			MySqlCommand mySqlCommand = new MySqlCommand(	String.Format("SELECT LostMatchCount FROM " + UserStats_TableName + " " +
				"WHERE GameID = ?GameID AND UserId = ?UserId " ), mySqlConnection);
			mySqlCommand.Parameters.Add("?GameID", MySqlDbType.Int32 ).Value = gameID;
			mySqlCommand.Parameters.Add("?UserId", MySqlDbType.Int32 ).Value = user.ProviderUserKey;

			MySqlDataReader reader = null;
			try 
			{
				// Open Connection
				mySqlConnection.Open();

				// Execute Command and retrieve results
				reader = mySqlCommand.ExecuteReader(CommandBehavior.SingleRow);
				if(reader.HasRows)
				{
					reader.Read();
					lostMatchs = reader.GetInt32(0);					
				}								
			}
			catch (MySqlException ex) 
			{
				throw ex;
			}
			finally 
			{
				if(reader != null)
					reader.Close();
				
				//chiudo sempre la connessione
				mySqlConnection.Close();
			}
			return lostMatchs;
		}

		/// <summary>
		/// Ritorna il punteggio di un utente.
		/// </summary>
		/// <param name="userName">Username dell'utente</param>
		public double GetScore(string userName)
		{
			System.Web.Security.MembershipUser user = System.Web.Security.Membership.GetUser(userName);
			// Defaults to 0, so a user without a statistics row cannot be told apart from one
			// whose stored score is 0.
			double score = 0;
			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);
			
			// Create Command
			MySqlCommand mySqlCommand = new MySqlCommand(	String.Format("SELECT Score FROM " + UserStats_TableName + " " +
				"WHERE GameID = ?GameID AND UserId = ?UserId " ), mySqlConnection);
			mySqlCommand.Parameters.Add("?GameID", MySqlDbType.Int32 ).Value = gameID;
			mySqlCommand.Parameters.Add("?UserId", MySqlDbType.Int32 ).Value = user.ProviderUserKey;

			MySqlDataReader reader = null;
			try 
			{
				// Open Connection
				mySqlConnection.Open();

				// Execute Command and retrieve results
				reader = mySqlCommand.ExecuteReader(CommandBehavior.SingleRow);
				if(reader.HasRows)
				{
					reader.Read();
					// The score is read as a double. GetRanking compares against this value with a
					// Double parameter.
					score = reader.GetDouble(0);					
				}								
			}
			catch (MySqlException ex) 
			{
				throw ex;
			}
			finally 
			{
				if(reader != null)
					reader.Close();
				
				//chiudo sempre la connessione
				mySqlConnection.Close();
			}
			return score;
		}

		/// <summary>
		/// Ritorna la posizione di un utente in classifica ordinata in base al punteggio ed al successo delle partite.
		/// </summary>
		/// <param name="userName">Username dell'utente</param>
		public int GetRanking(string userName)
		{
			System.Web.Security.MembershipUser user = System.Web.Security.Membership.GetUser(userName);
			// The user's own score is fetched first, on a separate connection. A user without a
			// statistics row gets 0 and is ranked against every player scoring above 0.
			double userscore = this.GetScore(userName);
			int rank = 0;
			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);
			
			// Create Command
			MySqlCommand mySqlCommand = new MySqlCommand(	String.Format("SELECT COUNT(UserId) FROM " + UserStats_TableName + " " +
				"WHERE GameID = ?GameID AND Score > ?Score ORDER BY Score,MatchPlayedCount,WonMatchCount  DESC "), mySqlConnection);
			// The rank counts the players of this game with a strictly higher score and adds one.
			// With four players above, the result is 5. Players with equal scores get the same
			// rank, so two users tied for second both get 2 and the next user gets 4.
			mySqlCommand.Parameters.Add("?GameID", MySqlDbType.Int32 ).Value = gameID;
			mySqlCommand.Parameters.Add("?Score", MySqlDbType.Double ).Value = userscore;

			MySqlDataReader reader = null;
			try 
			{
				// Open Connection
				mySqlConnection.Open();

				// Execute Command and retrieve results
				reader = mySqlCommand.ExecuteReader(CommandBehavior.SingleRow);
				if(reader.HasRows)
				{
					reader.Read();
					// COUNT returns a 64-bit value. GetInt32 reads it as a 32-bit value before the
					// one is added.
					rank = reader.GetInt32(0) + 1;					
				}
				else
				{
					// If the query returns no row at all, the user is placed first.
					rank = 1;
				}
			}
			catch (MySqlException ex) 
			{
				throw ex;
			}
			finally 
			{
				if(reader != null)
					reader.Close();
				
				//chiudo sempre la connessione
				mySqlConnection.Close();
			}
			return rank;
		}

		/// <summary>
		/// Ritorna il numero di partite dall'inizio del gioco abbandonate dall'utente.
		/// </summary>
		/// <param name="userName">Username dell'utente</param>
		public int GetAbandonCount(string userName)
		{
			System.Web.Security.MembershipUser user = System.Web.Security.Membership.GetUser(userName);
			// -1 means no statistics row for this user and game. Any stored count, including 0, is
			// returned as is.
			int abandons = -1;
			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);
			
			// Create Command
			MySqlCommand mySqlCommand = new MySqlCommand(	String.Format("SELECT AbandonCount FROM " + UserStats_TableName + " " +
				"WHERE GameID = ?GameID AND UserId = ?UserId " ), mySqlConnection);
			mySqlCommand.Parameters.Add("?GameID", MySqlDbType.Int32 ).Value = gameID;
			mySqlCommand.Parameters.Add("?UserId", MySqlDbType.Int32 ).Value = user.ProviderUserKey;

			MySqlDataReader reader = null;
			try 
			{
				// Open Connection
				mySqlConnection.Open();

				// Execute Command and retrieve results
				reader = mySqlCommand.ExecuteReader(CommandBehavior.SingleRow);
				if(reader.HasRows)
				{
					reader.Read();
					abandons = reader.GetInt32(0);					
				}								
			}
			catch (MySqlException ex) 
			{
				throw ex;
			}
			finally 
			{
				if(reader != null)
					reader.Close();
				
				//chiudo sempre la connessione
				mySqlConnection.Close();
			}
			return abandons;
		}
		/// <summary>
		/// Ritorna il numero di partite dall'inizio del gioco abbandonate dall'utente per motivi tecnici.
		/// </summary>
		/// <param name="userName">Username dell'utente</param>
		public int GetTecnichalAbandonCount(string userName)
		{
			System.Web.Security.MembershipUser user = System.Web.Security.Membership.GetUser(userName);
			// The method name's spelling differs from the column it reads, TechnicalAbandonCount.
			// -1 again marks a missing row.
			int abandons = -1;
			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);
			
			// Create Command
			MySqlCommand mySqlCommand = new MySqlCommand(	String.Format("SELECT TechnicalAbandonCount FROM " + UserStats_TableName + " " +
				"WHERE GameID = ?GameID AND UserId = ?UserId " ), mySqlConnection);
			mySqlCommand.Parameters.Add("?GameID", MySqlDbType.Int32 ).Value = gameID;
			mySqlCommand.Parameters.Add("?UserId", MySqlDbType.Int32 ).Value = user.ProviderUserKey;

			MySqlDataReader reader = null;
			try 
			{
				// Open Connection
				mySqlConnection.Open();

				// Execute Command and retrieve results
				reader = mySqlCommand.ExecuteReader(CommandBehavior.SingleRow);
				if(reader.HasRows)
				{
					reader.Read();
					abandons = reader.GetInt32(0);					
				}								
			}
			catch (MySqlException ex) 
			{
				throw ex;
			}
			finally 
			{
				if(reader != null)
					reader.Close();
				
				//chiudo sempre la connessione
				mySqlConnection.Close();
			}
			return abandons;
		}

		/// <summary>
		/// Ritorna l'indice di fedeltà di un utente.
		/// </summary>
		/// <param name="userName">Username dell'utente</param>
		public float GetFidelityIndex(string userName)
		{
			System.Web.Security.MembershipUser user = System.Web.Security.Membership.GetUser(userName);
			// Defaults to 0.0f when the user has no row. GetFloat reads the stored FidelityIndex,
			// which InsertUserScore writes as a Float parameter.
			float fidelity = 0.0f;
			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);
			
			// Create Command
			MySqlCommand mySqlCommand = new MySqlCommand(	String.Format("SELECT FidelityIndex FROM " + UserStats_TableName + " " +
				"WHERE GameID = ?GameID AND UserId = ?UserId " ), mySqlConnection);
			mySqlCommand.Parameters.Add("?GameID", MySqlDbType.Int32 ).Value = gameID;
			mySqlCommand.Parameters.Add("?UserId", MySqlDbType.Int32 ).Value = user.ProviderUserKey;

			MySqlDataReader reader = null;
			try 
			{
				// Open Connection
				mySqlConnection.Open();

				// Execute Command and retrieve results
				reader = mySqlCommand.ExecuteReader(CommandBehavior.SingleRow);
				if(reader.HasRows)
				{
					reader.Read();
					fidelity = reader.GetFloat(0);					
				}								
			}
			catch (MySqlException ex) 
			{
				throw ex;
			}
			finally 
			{
				if(reader != null)
					reader.Close();
				
				//chiudo sempre la connessione
				mySqlConnection.Close();
			}
			return fidelity;
		}

		/// <summary>
		/// Ritorna l'indice di sospensione di un utente.
		/// </summary>
		/// <param name="userName">Username dell'utente</param>
		public float GetSuspensionMatchIndex(string userName)
		{
			System.Web.Security.MembershipUser user = System.Web.Security.Membership.GetUser(userName);
			// Reads the SuspentionMatchIndex column, spelled as it is stored. 0.0f means either no
			// row or a stored 0, since the newer InsertUserScore overloads always write 0 to this
			// column.
			float suspension = 0.0f;
			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);

			// Create Command
			MySqlCommand mySqlCommand = new MySqlCommand(
				String.Format("SELECT SuspentionMatchIndex FROM " + UserStats_TableName + " "+ 
					"WHERE GameID = ?GameID AND UserId = ?UserId "), mySqlConnection);
			mySqlCommand.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
			mySqlCommand.Parameters.Add("?UserId", MySqlDbType.Int32).Value = user.ProviderUserKey;

			MySqlDataReader reader = null;
			try
			{
				// Open Connection
				mySqlConnection.Open();

				// Execute Command and retrieve results
				reader = mySqlCommand.ExecuteReader(CommandBehavior.SingleRow);
				if(reader.HasRows)
				{
					reader.Read();
					suspension = reader.GetFloat(0);					
				}
			}
			catch (MySqlException ex)
			{
				throw ex;
			}
			finally
			{
				if(reader != null)
					reader.Close();
				
				//chiudo sempre la connessione
				mySqlConnection.Close();
			}
			return suspension;
		}

		/// <summary>
		/// Verifica se un utente è in una partita
		/// </summary>
		/// <param name="userName">Username dell'utente</param>
		/// <param name="matchID">Id della partita</param>
		public bool IsPlayerInMatch(string userName, int matchID)
		{
			// Resolved outside the try. A null user only fails inside the try, where
			// ProviderUserKey is read, and that error is rethrown.
			System.Web.Security.MembershipUser user = System.Web.Security.Membership.GetUser(userName);
			// imposto a false di default
			bool isPlayer = false;

			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);
			// Unlike the statistics getters, any exception here is rethrown, not only database
			// errors. The connection is closed in the finally block.
			try { 
				// Create Command
				MySqlCommand mySqlCommand = new MySqlCommand(	String.Format("SELECT Count(*) FROM " + Players_TableName + 
					" WHERE UserId = ?UserId AND MatchID = ?MatchID"), mySqlConnection);

				mySqlCommand.Parameters.Add("?UserId", MySqlDbType.Int32).Value = user.ProviderUserKey;
				mySqlCommand.Parameters.Add("?MatchID", MySqlDbType.Int32).Value = matchID;
				// Open Connection
				mySqlConnection.Open();
		
				// ExecuteScalar returns the row count boxed as a 64-bit value, so Convert.ToInt32
				// is used instead of a cast. Any positive count, including a duplicate row, counts
				// as present.
				int count = System.Convert.ToInt32(mySqlCommand.ExecuteScalar());
				if(count > 0)
				{
					isPlayer = true;
				}
			} 
			catch (Exception ex) 
			{
				throw ex;
			}
			finally
			{
				//chiudo sempre la connessione
				mySqlConnection.Close();
			}
			return isPlayer;
		}

		/// <summary>
		/// Aggiunge degli utenti ad una partita
		/// </summary>
		/// <param name="usernames">Username degli utenti</param>
		/// <param name="matchID">Id della partita</param>
		public void AddPlayersToMatch(string[] usernames, int matchID)
		{	
			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);
			
			// Create Command
			MySqlCommand mySqlCommand = new MySqlCommand(	"INSERT INTO " + Players_TableName + 
				" (UserId, MatchID, TablePosition) VALUES (?UserId, ?MatchID, ?TablePosition)", mySqlConnection);

			// The three parameters are created once, and only their values change for each user,
			// so a single INSERT command serves the whole loop.
			MySqlParameter pUserId = mySqlCommand.Parameters.Add("?UserId", MySqlDbType.Int32);
			MySqlParameter pMatchID = mySqlCommand.Parameters.Add("?MatchID", MySqlDbType.Int32);
			MySqlParameter pTablePosition = mySqlCommand.Parameters.Add("?TablePosition", MySqlDbType.Int32);

			// per le prestazioni mi dichiaro qui la transazione
			MySqlTransaction mySqlTransaction = null;

			// Every insert shares one transaction. If any user is already in the match or any
			// insert fails, none of this call's rows are kept.
			try
			{	
				// Open Connection
				mySqlConnection.Open();

				// begin transaction
				mySqlTransaction = mySqlConnection.BeginTransaction();
				// associate transaction with command object
				mySqlCommand.Transaction = mySqlTransaction;
	
				// se gli invii vanno a buon fine eseguo il commit
				for(int i=0; i<usernames.Length; i++)
				{
					// The check below runs through IsPlayerInMatch, which opens its own connection
					// outside this transaction.
					string username = usernames[i];

					// verifico prima se il giocatore non è già in una partita
					if(IsPlayerInMatch(username, matchID))
					{
						// Throwing here jumps to the catch, which rolls back the rows already
						// inserted for earlier usernames.
						throw new Exception("Il giocatore è già nella partita.");
					}

					MembershipUser user = Membership.GetUser(username);
					// Convert.ToInt32 accepts any convertible key type. The single-user
					// AddPlayerToMatch uses a direct (int) unbox instead.
					int userID = System.Convert.ToInt32(user.ProviderUserKey);

					pUserId.Value = userID;
					pMatchID.Value = matchID;
					// Table positions are 1-based and follow array order: usernames[0] sits at
					// position 1 and usernames[2] at position 3. GetPlayersInMatch returns players
					// sorted by this value.
					pTablePosition.Value = i+1;

					mySqlCommand.ExecuteNonQuery();
				}

				// commit transaction
				mySqlTransaction.Commit();
			}
			catch (Exception ex)
			{
				// se c'è un problema eseguo il rollback
				try 
				{
					// The rollback is wrapped so that its own failure cannot hide the original
					// error. This includes a null transaction when Open failed. The original
					// exception is then rethrown wrapped in a new Exception with the same message.
					mySqlTransaction.Rollback();
				}
				catch{}

				// passo l'eccezione superiore
				throw new Exception(ex.Message, ex);
			}
			finally
			{
				// chiudo sempre la connection
				mySqlConnection.Close();
			}
		}

		/// <summary>
		/// Aggiunge un utente ad una partita
		/// </summary>
		/// <param name="username">Username dell'utente</param>
		/// <param name="matchID">Id della partita</param>
		public void AddPlayerToMatch(string username, int matchID)
		{
			// verifico prima se il giocatore non è già in una partita
			if(IsPlayerInMatch(username, matchID))
			{
				// The duplicate check runs before any connection is opened, so a user already in
				// the match throws without a transaction being started.
				throw new Exception("Il giocatore è già nella partita.");
			}
			
			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);
			
			// Create Command
			MySqlCommand mySqlCommand = new MySqlCommand(	"INSERT INTO " + Players_TableName + 
				" (UserId, MatchID) VALUES (?UserId, ?MatchID)", mySqlConnection);

			// Only UserId and MatchID are inserted. No TablePosition is supplied, unlike
			// AddPlayersToMatch.
			MySqlParameter pUserId = mySqlCommand.Parameters.Add("?UserId", MySqlDbType.Int32);
			MySqlParameter pMatchID = mySqlCommand.Parameters.Add("?MatchID", MySqlDbType.Int32);

			// per le prestazioni mi dichiaro qui la transazione
			MySqlTransaction mySqlTransaction = null;

			try
			{	
				// Open Connection
				mySqlConnection.Open();

				// begin transaction
				mySqlTransaction = mySqlConnection.BeginTransaction();
				// associate transaction with command object
				mySqlCommand.Transaction = mySqlTransaction;
	
				// se gli invii vanno a buon fine eseguo il commit
				MembershipUser user = Membership.GetUser(username);
				// (int) unboxes ProviderUserKey, so the key must be a boxed Int32. Any other key
				// type throws InvalidCastException, which is rolled back and rethrown wrapped.
				int userID = (int)user.ProviderUserKey;

				pUserId.Value = userID;
				pMatchID.Value = matchID;

				mySqlCommand.ExecuteNonQuery();
				// A single insert still gets its own transaction, so a failure leaves no partial
				// row behind.
				mySqlTransaction.Commit();
			}
			catch (Exception ex)
			{
				// se c'è un problema eseguo il rollback
				try 
				{
					mySqlTransaction.Rollback();
				}
				catch{}

				// passo l'eccezione superiore
				throw new Exception(ex.Message, ex);
			}
			finally
			{
				// chiudo sempre la connection
				mySqlConnection.Close();
			}
		}

		/// <summary>
		/// Ritorna true se esiste lo username
		/// </summary>
		/// <param name="userName">Username dell'utente</param>
		public bool ExistsUserScore(string userName)
		{
			// Resolved outside the try, so an unknown username throws NullReferenceException to
			// the caller instead of being logged.
			System.Web.Security.MembershipUser user = System.Web.Security.Membership.GetUser(userName);
			// Stays false unless a row is found. It is also false when the query fails, because
			// database errors are only logged.
			bool exists = false;
			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);
			
			// Create Command
			MySqlCommand mySqlCommand = new MySqlCommand(
				String.Format("SELECT UserId FROM " + UserStats_TableName + " WHERE GameID = ?GameID AND UserId = ?UserId "), mySqlConnection);
			mySqlCommand.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
			mySqlCommand.Parameters.Add("?UserId", MySqlDbType.Int32 ).Value = user.ProviderUserKey;

			MySqlDataReader reader = null;
			try 
			{
				// Open Connection
				mySqlConnection.Open();

				// Execute Command and retrieve results
				reader = mySqlCommand.ExecuteReader(CommandBehavior.SingleRow);
				// A row's presence is enough, and no column is read. The row is looked up by
				// UserId and gameID, not by username.
				if(reader.HasRows)
				{
					exists = true;					
				}								
			}
			catch (MySqlException ex)
			{
				// Database errors are logged and swallowed, so a failed lookup answers false. The
				// obsolete InsertUserScore then tries an INSERT.
				VelveMex.Debug.ExceptionLogger.Instance.Log(ex,
					" ExistsUserScore ");
			}
			finally 
			{
				if(reader != null)
					reader.Close();
				
				//chiudo sempre la connessione
				mySqlConnection.Close();
			}
			return exists;
		}

		/// <summary>
		/// Inserisce o aggiorna il punteggio e le statistiche di un utente.
		/// </summary>
		/// <param name="username">Username dell'utente</param>
		[Obsolete("use InsertUserScore(string username, bool isNew, int matchPlayedCount, int wonMatchCount, int lostMatchCount, float score, int abandonCount, float fidelityIndex) instead")]
		public void  InsertUserScore (string username)
		{
			// An unknown username makes the call a silent no-op.
			System.Web.Security.MembershipUser user = System.Web.Security.Membership.GetUser(username);
			if (user != null)
			{
				// Statistics come from the user's profile, which must be a ServerPlayerProfile or
				// the cast throws InvalidCastException.
				ServerPlayerProfile serverPlayerProfile = (ServerPlayerProfile)ProfileBase.Create(username);

				// Insert or update is chosen by checking for an existing row first, so this
				// overload needs no isNew flag from the caller. A failed check also leads to the
				// INSERT path.
				if(!this.ExistsUserScore(username))
				{
					// Create Instance of Connection
					MySqlConnection mySqlConnection = new MySqlConnection(connectionString);

					// Create Command
					MySqlCommand mySqlCommand = new MySqlCommand(	"INSERT INTO " + UserStats_TableName +
						" (GameID, UserId, MatchPlayedCount, WonMatchCount, LostMatchCount, Score, AbandonCount, TechnicalAbandonCount, FidelityIndex, SuspentionMatchIndex, LastUpdateDate, Username) "+
						" VALUES (?GameID, ?UserId, ?MatchPlayedCount, ?WonMatchCount, ?LostMatchCount, ?Score, ?AbandonCount, ?TechnicalAbandonCount, ?FidelityIndex, ?SuspentionMatchIndex, ?LastUpdateDate, ?Username)", mySqlConnection);
	
					mySqlCommand.Parameters.Add("?GameID", MySqlDbType.Int32 ).Value = gameID;
					// ProviderUserKey is bound as Int32, the same key the getters use to find this
					// row.
					mySqlCommand.Parameters.Add("?UserId", MySqlDbType.Int32 ).Value = user.ProviderUserKey;
					mySqlCommand.Parameters.Add("?MatchPlayedCount", MySqlDbType.Int32 ).Value = serverPlayerProfile.MatchPlayedCount;
					mySqlCommand.Parameters.Add("?WonMatchCount", MySqlDbType.Int32 ).Value = serverPlayerProfile.WonMatchCount;
					mySqlCommand.Parameters.Add("?LostMatchCount", MySqlDbType.Int32 ).Value = serverPlayerProfile.LostMatchCount;
					mySqlCommand.Parameters.Add("?Score", MySqlDbType.Float ).Value = serverPlayerProfile.Score;
					mySqlCommand.Parameters.Add("?AbandonCount", MySqlDbType.Int32 ).Value = serverPlayerProfile.AbandonCount;
					mySqlCommand.Parameters.Add("?TechnicalAbandonCount", MySqlDbType.Int32).Value = serverPlayerProfile.TecnichalAbandonCount;
					mySqlCommand.Parameters.Add("?FidelityIndex", MySqlDbType.Float ).Value = serverPlayerProfile.FidelityIndex;
					mySqlCommand.Parameters.Add("?SuspentionMatchIndex", MySqlDbType.Float ).Value = serverPlayerProfile.SuspensionMatchIndex;
					mySqlCommand.Parameters.Add("?LastUpdateDate", MySqlDbType.DateTime ).Value = DateTime.UtcNow;
					// Username is stored exactly as passed. The newer overloads store
					// username.ToLower().
					mySqlCommand.Parameters.Add("?Username", MySqlDbType.VarChar, 255).Value = username;

					try 
					{
						// Open Connection
						mySqlConnection.Open();

						// Execute Command and retrieve results
						int affetedRow = mySqlCommand.ExecuteNonQuery();
						// ExecuteNonQuery returns a row count, so this guard fires only on a
						// negative count. The ProviderException it throws is not a MySqlException,
						// so it passes through the catch below to the caller.
						if (affetedRow < 0)
						{
							throw new ProviderException("Impossibile creare il punteggio per l'utente");
						}
					}
					catch (MySqlException ex) 
					{
						// Database errors are only logged. The caller gets no sign that the write
						// failed.
						VelveMex.Debug.ExceptionLogger.Instance.Log(ex,
							"InsertUserScore ");
					}
					finally 
					{
						mySqlConnection.Close();
					}
				}
				else
				{
					// Create Instance of Connection
					MySqlConnection mySqlConnection = new MySqlConnection(connectionString);

					// Create Command
					MySqlCommand mySqlCommand = new MySqlCommand("UPDATE " + UserStats_TableName +
						" SET MatchPlayedCount = ?MatchPlayedCount, "+ 
						" WonMatchCount = ?WonMatchCount, " +
						" LostMatchCount = ?LostMatchCount, " + 
						" Score = ?Score, " + 
						" AbandonCount = ?AbandonCount, " + 
						" TechnicalAbandonCount = ?TechnicalAbandonCount, " +
						" FidelityIndex = ?FidelityIndex, " + 
						" SuspentionMatchIndex = ?SuspentionMatchIndex, "+ 
						" LastUpdateDate = ?LastUpdateDate, "+ 
						" Username = ?Username "+ 
						" WHERE GameID = ?GameID AND UserId = ?UserId", mySqlConnection);
	
					// The UPDATE copies every profile statistic over the stored row, including
					// TechnicalAbandonCount and SuspentionMatchIndex. The newer overload forces
					// those two columns to 0.
					mySqlCommand.Parameters.Add("?MatchPlayedCount", MySqlDbType.Int32 ).Value = serverPlayerProfile.MatchPlayedCount;
					mySqlCommand.Parameters.Add("?WonMatchCount", MySqlDbType.Int32 ).Value = serverPlayerProfile.WonMatchCount;
					mySqlCommand.Parameters.Add("?LostMatchCount", MySqlDbType.Int32 ).Value = serverPlayerProfile.LostMatchCount;
					mySqlCommand.Parameters.Add("?Score", MySqlDbType.Float ).Value = serverPlayerProfile.Score;
					mySqlCommand.Parameters.Add("?AbandonCount", MySqlDbType.Int32 ).Value = serverPlayerProfile.AbandonCount;
					mySqlCommand.Parameters.Add("?TechnicalAbandonCount", MySqlDbType.Int32).Value = serverPlayerProfile.TecnichalAbandonCount;
					mySqlCommand.Parameters.Add("?FidelityIndex", MySqlDbType.Float ).Value = serverPlayerProfile.FidelityIndex;
					mySqlCommand.Parameters.Add("?SuspentionMatchIndex", MySqlDbType.Float ).Value = serverPlayerProfile.SuspensionMatchIndex;
					mySqlCommand.Parameters.Add("?LastUpdateDate", MySqlDbType.DateTime ).Value = DateTime.UtcNow;
					mySqlCommand.Parameters.Add("?Username", MySqlDbType.VarChar, 255).Value = username;
					// Parameters are bound by name, so adding GameID and UserId last still fills
					// the WHERE clause.
					mySqlCommand.Parameters.Add("?GameID", MySqlDbType.Int32 ).Value = gameID;
					mySqlCommand.Parameters.Add("?UserId", MySqlDbType.Int32 ).Value = user.ProviderUserKey;

					try 
					{
						// Open Connection
						mySqlConnection.Open();

						// Execute Command and retrieve results
						int affetedRow = mySqlCommand.ExecuteNonQuery();
						if (affetedRow < 0)
						{
							throw new ProviderException("Non è possibile aggiornare il punteggio per l'utente");
						}
					}
					catch (MySqlException ex) 
					{
						VelveMex.Debug.ExceptionLogger.Instance.Log(ex,
							"InsertUserScore ");
					}
					finally 
					{
						mySqlConnection.Close();
					}
				}
			}
		}


		/// <summary>
		/// Ritorna la lista dei migliori giocatori a seconda del criterio passato.
		/// </summary>
		/// <param name="pageIndex">L'indice della pagina corrente.</param>
		/// <param name="pageSize">La dimensione della pagina.</param>
		/// <param name="sortBy">Il criterio di ordinamento</param>
		/// <param name="totalRecords">Numero totale di record</param>
		public ArrayList GetBestUsersScore(int pageIndex, int pageSize, SortUserStatsBy sortBy, out int totalRecords)
		{
			// Returned even when the query fails, in that case empty or partly filled.
			ArrayList bestUsersList = new ArrayList();
			totalRecords = 0;
			
			int startIndex = 0;
			// Pages are 1-based: pageIndex 3 with pageSize 10 gives startIndex 20, so LIMIT 20,10
			// returns rows 21 to 30. A pageIndex of 0 or below is treated as the first page.
			if(pageIndex > 0) startIndex = (pageIndex - 1) * pageSize;
		
			string sqlSelectCommand = string.Empty;
			string sqlCountCommand = string.Empty;

			// Each sort key puts its own column first and uses the other statistics as
			// tie-breakers. An unlisted SortUserStatsBy value falls back to the Score ordering.
			switch(sortBy)
			{
				case SortUserStatsBy.Score:
					// startIndex and pageSize are formatted into LIMIT as integers; only GameID is
					// a bound parameter. The join keeps only profiles whose UserAccountStatus is
					// 1.
					sqlSelectCommand = String.Format("SELECT *  FROM {0} U INNER JOIN {3} P ON U.UserId = P.UserID WHERE U.GameID = ?GameID AND P.UserAccountStatus = 1  ORDER BY U.Score DESC, MatchPlayedCount DESC, WonMatchCount DESC, FidelityIndex DESC LIMIT {1},{2}",
						UserStats_TableName, startIndex, pageSize, AspNetProfilesSearchable_TableName);
					break;
				case SortUserStatsBy.MatchPlayedCount:
					sqlSelectCommand = String.Format("SELECT *  FROM {0} U INNER JOIN {3} P ON U.UserId = P.UserID WHERE U.GameID = ?GameID AND P.UserAccountStatus = 1  ORDER BY MatchPlayedCount DESC, U.Score DESC, WonMatchCount DESC, FidelityIndex DESC LIMIT {1},{2}",
						UserStats_TableName, startIndex, pageSize, AspNetProfilesSearchable_TableName);
					break;
				case SortUserStatsBy.FidelityIndex:
					sqlSelectCommand = String.Format("SELECT *  FROM {0} U INNER JOIN {3} P ON U.UserId = P.UserID WHERE U.GameID = ?GameID AND P.UserAccountStatus = 1  ORDER BY FidelityIndex DESC, MatchPlayedCount DESC, U.Score DESC, WonMatchCount DESC LIMIT {1},{2}",
						UserStats_TableName, startIndex, pageSize, AspNetProfilesSearchable_TableName);
					break;
				default:
					sqlSelectCommand = String.Format("SELECT *  FROM {0} U INNER JOIN {3} P ON U.UserId = P.UserID WHERE U.GameID = ?GameID AND P.UserAccountStatus = 1  ORDER BY U.Score DESC, MatchPlayedCount DESC, WonMatchCount DESC, FidelityIndex DESC LIMIT {1},{2}",
						UserStats_TableName, startIndex, pageSize, AspNetProfilesSearchable_TableName);
					break;
			}

			// The count uses the same join and filters as the page query but has no LIMIT, so
			// totalRecords is the number of eligible rows across all pages.
			sqlCountCommand = String.Format("SELECT COUNT(*)  FROM {0} U INNER JOIN {1} P ON U.UserId = P.UserID  WHERE U.GameID = ?GameID AND P.UserAccountStatus = 1 ", UserStats_TableName, AspNetProfilesSearchable_TableName);
			
			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);
			
			// Create Command
			MySqlCommand mySqlCommand = new MySqlCommand(sqlSelectCommand, mySqlConnection);
			mySqlCommand.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;

			MySqlDataReader reader = null;
			int j = 0;
			// Position numbering continues across pages: page 1 starts at 1, and page 3 of size 10
			// starts at startIndex + 1 = 21. pageIndex 0 also starts at 1, through startIndex + 1.
			if(pageIndex == 1)
				j = pageIndex;
			else
				j = startIndex + 1;
			try 
			{
				// Open Connection
				mySqlConnection.Open();

				// Execute Command and retrieve results
				reader = mySqlCommand.ExecuteReader();
				while(reader.Read())
				{
						UserStats us = new UserStats();
						us.GameID = gameID;
						// Columns are read by name from SELECT * over the join. A name present in
						// both tables is resolved by the reader, so renaming profile columns can
						// change what is read here.
						us.UserId = Convert.ToInt32(reader["UserId"]);
						us.Username = Convert.ToString(reader["Username"]);
						us.MatchPlayedCount = Convert.ToInt32(reader["MatchPlayedCount"]);
						us.WonMatchCount = Convert.ToInt32(reader["WonMatchCount"]);
						us.LostMatchCount = Convert.ToInt32(reader["LostMatchCount"]);
						// Convert.ToInt32 rounds a fractional score to the nearest integer and
						// rounds halves to even: 12.5 becomes 12, 13.5 becomes 14.
						us.Score = Convert.ToInt32(reader["Score"]);
						us.AbandonCount = Convert.ToInt32(reader["AbandonCount"]);
						us.TechnicalAbandonCount = Convert.ToInt32(reader["TechnicalAbandonCount"]);
						// The direct (float) cast unboxes, so FidelityIndex and
						// SuspentionMatchIndex must come back from the driver as single-precision
						// values or the cast throws.
						us.FidelityIndex = (float)reader["FidelityIndex"];
						us.SuspentionMatchIndex = (float)reader["SuspentionMatchIndex"];
						us.LastUpdateDate = Convert.ToDateTime(reader["LastUpdateDate"]);
						us.Position = j;
					bestUsersList.Add(us);
					j++;
				}
				// The first reader must be closed before the count command can run on the same
				// connection.
				reader.Close();
				
				// A new command is built for the count, with its own GameID parameter, on the
				// still-open connection.
				mySqlCommand = new MySqlCommand(sqlCountCommand, mySqlConnection);
				mySqlCommand.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
				reader = mySqlCommand.ExecuteReader();
				reader.Read();
				totalRecords = Convert.ToInt32(reader[0]);
			}
			catch (MySqlException ex) 
			{
				// After a database error, the rows read so far are returned and totalRecords stays
				// 0 if the count query never finished.
				VelveMex.Debug.ExceptionLogger.Instance.Log(ex.ToString(), "PlayerDataGateway - GetBestUsersScore");
			}
			finally 
			{
				if(reader != null) reader.Close();
				mySqlConnection.Close();
			}
			
			return bestUsersList;
		}


		/// <summary>
		/// Inserisce o aggiorna il punteggio e le statistiche di un utente.
		/// </summary>
		/// <param name="username"></param>
		/// <param name="isNew"></param>
		/// <param name="matchPlayedCount"></param>
		/// <param name="wonMatchCount"></param>
		/// <param name="lostMatchCount"></param>
		/// <param name="score"></param>
		/// <param name="abandonCount"></param>
		/// <param name="fidelityIndex"></param>
		public void InsertUserScore (string username, bool isNew, int matchPlayedCount,int wonMatchCount,int lostMatchCount,float score,int abandonCount, float fidelityIndex)
		{
			// An unknown username makes the call a no-op. isNew is trusted as given: true always
			// INSERTs and false always UPDATEs, with no existence check.
			System.Web.Security.MembershipUser user = System.Web.Security.Membership.GetUser(username);
			if (user != null)
			{
				if(isNew)
				{
					// se è un nuovo punteggio eseguo una INSERT
					MySqlConnection mySqlConnection = new MySqlConnection(connectionString);
					MySqlCommand mySqlCommand = new MySqlCommand("INSERT INTO " + UserStats_TableName +
						" (GameID, UserId, MatchPlayedCount, WonMatchCount, LostMatchCount, Score, AbandonCount, TechnicalAbandonCount, FidelityIndex, SuspentionMatchIndex, LastUpdateDate, Username) "+
						" VALUES (?GameID, ?UserId, ?MatchPlayedCount, ?WonMatchCount, ?LostMatchCount, ?Score, ?AbandonCount, ?TechnicalAbandonCount, ?FidelityIndex, ?SuspentionMatchIndex, ?LastUpdateDate, ?Username)", mySqlConnection);
	
					mySqlCommand.Parameters.Add("?GameID", MySqlDbType.Int32 ).Value = gameID;
					mySqlCommand.Parameters.Add("?UserId", MySqlDbType.Int32 ).Value = user.ProviderUserKey;
					mySqlCommand.Parameters.Add("?MatchPlayedCount", MySqlDbType.Int32 ).Value = matchPlayedCount;
					mySqlCommand.Parameters.Add("?WonMatchCount", MySqlDbType.Int32 ).Value = wonMatchCount;
					mySqlCommand.Parameters.Add("?LostMatchCount", MySqlDbType.Int32 ).Value = lostMatchCount;
					mySqlCommand.Parameters.Add("?Score", MySqlDbType.Float ).Value = score;
					mySqlCommand.Parameters.Add("?AbandonCount", MySqlDbType.Int32 ).Value = abandonCount;
					// This overload always writes 0 for TechnicalAbandonCount and
					// SuspentionMatchIndex, on insert and on update alike.
					mySqlCommand.Parameters.Add("?TechnicalAbandonCount", MySqlDbType.Int32).Value = 0;
					mySqlCommand.Parameters.Add("?FidelityIndex", MySqlDbType.Float ).Value = fidelityIndex;
					mySqlCommand.Parameters.Add("?SuspentionMatchIndex", MySqlDbType.Float).Value = 0;
					mySqlCommand.Parameters.Add("?LastUpdateDate", MySqlDbType.DateTime ).Value = DateTime.UtcNow;
					// The username is stored lowered, so the stored name keeps no casing from the
					// caller.
					mySqlCommand.Parameters.Add("?Username", MySqlDbType.VarChar, 255).Value = username.ToLower();

					try 
					{
						// Open Connection
						mySqlConnection.Open();

						// Execute Command and retrieve results
						int affetedRow = mySqlCommand.ExecuteNonQuery();
						// Only a negative affected-row count is treated as failure. An INSERT that
						// breaks a key raises MySqlException instead, which is logged below.
						if (affetedRow < 0)
						{
							throw new ProviderException("Impossibile creare il punteggio per l'utente");
						}
					}
					catch (MySqlException ex) 
					{
						VelveMex.Debug.ExceptionLogger.Instance.Log(ex,
							"InsertUserScore ");
					}
					finally 
					{
						mySqlConnection.Close();
					}
				}
				else
				{
					// se il punteggio esiste già eseguo una UPDATE
					MySqlConnection mySqlConnection = new MySqlConnection(connectionString);
					MySqlCommand mySqlCommand = new MySqlCommand("UPDATE " + UserStats_TableName +
						" SET MatchPlayedCount = ?MatchPlayedCount, "+ 
						" WonMatchCount = ?WonMatchCount, " +
						" LostMatchCount = ?LostMatchCount, " + 
						" Score = ?Score, " + 
						" AbandonCount = ?AbandonCount, " + 
						" TechnicalAbandonCount = ?TechnicalAbandonCount, " +
						" FidelityIndex = ?FidelityIndex, " + 
						" SuspentionMatchIndex = ?SuspentionMatchIndex, "+ 
						" LastUpdateDate = ?LastUpdateDate, "+ 
						" Username = ?Username "+ 
						" WHERE GameID = ?GameID AND UserId = ?UserId", mySqlConnection);
	
					mySqlCommand.Parameters.Add("?MatchPlayedCount", MySqlDbType.Int32 ).Value = matchPlayedCount;
					mySqlCommand.Parameters.Add("?WonMatchCount", MySqlDbType.Int32 ).Value = wonMatchCount;
					mySqlCommand.Parameters.Add("?LostMatchCount", MySqlDbType.Int32 ).Value = lostMatchCount;
					mySqlCommand.Parameters.Add("?Score", MySqlDbType.Float ).Value = score;
					mySqlCommand.Parameters.Add("?AbandonCount", MySqlDbType.Int32 ).Value = abandonCount;
					// The update overwrites any stored technical abandon count with 0, the same as
					// the insert path.
					mySqlCommand.Parameters.Add("?TechnicalAbandonCount", MySqlDbType.Int32).Value = 0;
					mySqlCommand.Parameters.Add("?FidelityIndex", MySqlDbType.Float ).Value = fidelityIndex;
					mySqlCommand.Parameters.Add("?SuspentionMatchIndex", MySqlDbType.Float).Value = 0;
					mySqlCommand.Parameters.Add("?LastUpdateDate", MySqlDbType.DateTime ).Value = DateTime.UtcNow;
					mySqlCommand.Parameters.Add("?Username", MySqlDbType.VarChar, 255).Value = username.ToLower();
					mySqlCommand.Parameters.Add("?GameID", MySqlDbType.Int32 ).Value = gameID;
					mySqlCommand.Parameters.Add("?UserId", MySqlDbType.Int32 ).Value = user.ProviderUserKey;

					try 
					{
						// Open Connection
						mySqlConnection.Open();

						// Execute Command and retrieve results
						int affetedRow = mySqlCommand.ExecuteNonQuery();
						// An UPDATE that matches no row returns 0, which passes this check. So
						// isNew = false for a user without a row writes nothing and raises
						// nothing.
						if (affetedRow < 0)
						{
							throw new ProviderException("Non è possibile aggiornare il punteggio per l'utente");
						}
					}
					catch (MySqlException ex) 
					{
						VelveMex.Debug.ExceptionLogger.Instance.Log(ex,
							"InsertUserScore ");
					}
					finally 
					{
						mySqlConnection.Close();
					}
				}
			}
		}

		/// <summary>
		/// Inserisce o aggiorna il punteggio e le statistiche di un utente.
		/// </summary>
		/// <param name="username"></param>
		/// <param name="isNew"></param>
		/// <param name="matchPlayedCount"></param>
		/// <param name="wonMatchCount"></param>
		/// <param name="lostMatchCount"></param>
		/// <param name="score"></param>
		/// <param name="abandonCount"></param>
		/// <param name="fidelityIndex"></param>
		public void InsertUserDailyScore (string username, bool isNew, int matchPlayedCount,int wonMatchCount,int lostMatchCount,float score,int abandonCount, float fidelityIndex)
		{
			// An unknown username skips both writes.
			System.Web.Security.MembershipUser user = System.Web.Security.Membership.GetUser(username);

			if (user != null)
			{
				// The day key comes from local time through the FormatData helper, while
				// LastUpdateDate below uses UTC.
				string day = CalmeTec.DBFunctions.FormatData(DateTime.Now.ToShortDateString());
				
				if (isNew)
				{
					// se è un nuovo punteggio eseguo una INSERT
					MySqlConnection mySqlConnection = new MySqlConnection(connectionString);
					// Daily rows go to userstats_daily, keyed by GameID, UserId and Day.
					// GetUserScore sums them, and GetUserDailyScore reads back today's row.
					MySqlCommand mySqlCommand = new MySqlCommand("INSERT INTO userstats_daily " +
						" (GameID,UserId, Day,MatchPlayedCount, WonMatchCount, LostMatchCount, Score, AbandonCount, TechnicalAbandonCount, FidelityIndex, SuspentionMatchIndex, LastUpdateDate, Username) "+
						" VALUES (?GameID, ?UserId, ?Day, ?MatchPlayedCount, ?WonMatchCount, ?LostMatchCount, ?Score, ?AbandonCount, ?TechnicalAbandonCount, ?FidelityIndex, ?SuspentionMatchIndex, ?LastUpdateDate, ?Username)", mySqlConnection);
	
					mySqlCommand.Parameters.Add("?GameID", MySqlDbType.Int32 ).Value = gameID;
					mySqlCommand.Parameters.Add("?UserId", MySqlDbType.Int32 ).Value = user.ProviderUserKey;
					mySqlCommand.Parameters.Add("?MatchPlayedCount", MySqlDbType.Int32 ).Value = matchPlayedCount;
					mySqlCommand.Parameters.Add("?WonMatchCount", MySqlDbType.Int32 ).Value = wonMatchCount;
					mySqlCommand.Parameters.Add("?LostMatchCount", MySqlDbType.Int32 ).Value = lostMatchCount;
					mySqlCommand.Parameters.Add("?Score", MySqlDbType.Float ).Value = score;
					mySqlCommand.Parameters.Add("?AbandonCount", MySqlDbType.Int32 ).Value = abandonCount;
					mySqlCommand.Parameters.Add("?TechnicalAbandonCount", MySqlDbType.Int32).Value = 0;
					mySqlCommand.Parameters.Add("?FidelityIndex", MySqlDbType.Float ).Value = fidelityIndex;
					mySqlCommand.Parameters.Add("?SuspentionMatchIndex", MySqlDbType.Float).Value = 0;
					mySqlCommand.Parameters.Add("?LastUpdateDate", MySqlDbType.DateTime ).Value = DateTime.UtcNow;
					mySqlCommand.Parameters.Add("?Username", MySqlDbType.VarChar, 255).Value = username.ToLower();
					// Day is bound as an 8-character VarChar, the same width as the year, month
					// and day strings in the monthly filter of GetUserScore.
					mySqlCommand.Parameters.Add("?Day", MySqlDbType.VarChar,8 ).Value = day;

					try 
					{
						// Open Connection
						mySqlConnection.Open();

						// Execute Command and retrieve results
						int affetedRow = mySqlCommand.ExecuteNonQuery();
						if (affetedRow < 0)
						{
							throw new ProviderException("Impossibile creare il punteggio per l'utente");
						}
					}
					catch (MySqlException ex) 
					{
						VelveMex.Debug.ExceptionLogger.Instance.Log(ex,
							"InsertUserScore ");
					}
					finally 
					{
						mySqlConnection.Close();
					}
				}
				else
				{
					// se il punteggio esiste già eseguo una UPDATE
					MySqlConnection mySqlConnection = new MySqlConnection(connectionString);
					// The UPDATE also matches on Day, so it touches only today's row. isNew must
					// be true for the first write of each day, or nothing is stored.
					MySqlCommand mySqlCommand = new MySqlCommand("UPDATE userstats_daily " +
						" SET MatchPlayedCount = ?MatchPlayedCount, "+ 
						" WonMatchCount = ?WonMatchCount, " +
						" LostMatchCount = ?LostMatchCount, " + 
						" Score = ?Score, " + 
						" AbandonCount = ?AbandonCount, " + 
						" TechnicalAbandonCount = ?TechnicalAbandonCount, " +
						" FidelityIndex = ?FidelityIndex, " + 
						" SuspentionMatchIndex = ?SuspentionMatchIndex, "+ 
						" LastUpdateDate = ?LastUpdateDate, "+ 
						" Username = ?Username "+ 
						" WHERE GameID = ?GameID AND UserId = ?UserId AND Day = ?Day", mySqlConnection);
	
					mySqlCommand.Parameters.Add("?MatchPlayedCount", MySqlDbType.Int32 ).Value = matchPlayedCount;
					mySqlCommand.Parameters.Add("?WonMatchCount", MySqlDbType.Int32 ).Value = wonMatchCount;
					mySqlCommand.Parameters.Add("?LostMatchCount", MySqlDbType.Int32 ).Value = lostMatchCount;
					mySqlCommand.Parameters.Add("?Score", MySqlDbType.Float ).Value = score;
					mySqlCommand.Parameters.Add("?AbandonCount", MySqlDbType.Int32 ).Value = abandonCount;
					mySqlCommand.Parameters.Add("?TechnicalAbandonCount", MySqlDbType.Int32).Value = 0;
					mySqlCommand.Parameters.Add("?FidelityIndex", MySqlDbType.Float ).Value = fidelityIndex;
					mySqlCommand.Parameters.Add("?SuspentionMatchIndex", MySqlDbType.Float).Value = 0;
					mySqlCommand.Parameters.Add("?LastUpdateDate", MySqlDbType.DateTime ).Value = DateTime.UtcNow;
					mySqlCommand.Parameters.Add("?Username", MySqlDbType.VarChar, 255).Value = username.ToLower();
					mySqlCommand.Parameters.Add("?GameID", MySqlDbType.Int32 ).Value = gameID;
					mySqlCommand.Parameters.Add("?UserId", MySqlDbType.Int32 ).Value = user.ProviderUserKey;
					mySqlCommand.Parameters.Add("?Day", MySqlDbType.VarChar,8 ).Value = day;

					try 
					{
						// Open Connection
						mySqlConnection.Open();

						// Execute Command and retrieve results
						int affetedRow = mySqlCommand.ExecuteNonQuery();
						if (affetedRow < 0)
						{
							throw new ProviderException("Non è possibile aggiornare il punteggio per l'utente");
						}
					}
					catch (MySqlException ex) 
					{
						VelveMex.Debug.ExceptionLogger.Instance.Log(ex,
							"InsertUserScore ");
					}
					finally 
					{
						mySqlConnection.Close();
					}
				}			
			}
		}
		/// <summary>
		/// Restituisce il punteggio di un giocatore
		/// </summary>
		public static UserStats GetUserScore(int userID, out bool exists)
		{
			// exists tells the caller whether a row was found, because the returned UserStats is
			// never null.
			exists = false;
			UserStats us = new UserStats();
			string sqlSelectCommand;

			// Sums every daily row of the user across all days, giving all-time totals.
			// FidelityIndex, LastUpdateDate and Username are not aggregated and come from a row
			// within the group.
			sqlSelectCommand = "SELECT `GameID`, `UserID`, SUM(`MatchPlayedCount`) MatchPlayedCount, SUM(`WonMatchCount`) WonMatchCount, SUM(`LostMatchCount`) LostMatchCount, SUM(`Score`) Score, SUM(`AbandonCount`) AbandonCount, SUM(`TechnicalAbandonCount`) TechnicalAbandonCount, `FidelityIndex`, SUM(`SuspentionMatchIndex`) SuspentionMatchIndex, `LastUpdateDate`, `Username` FROM (select * from `lorranor`.`userstats_daily` "+
				"where UserID=?UserID and GameID = ?GameID order by day desc) T Group By UserId";
			// Being static, this overload cannot use the instance connection string or gameID. It
			// reads the mySqlConnectionString entry and fixes the game id at 1.
			string connectionString = System.Configuration.ConfigurationManager.ConnectionStrings["mySqlConnectionString"].ConnectionString;
			int gameID = 1;

			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);

			// Create Command
			MySqlCommand cmd = new MySqlCommand(sqlSelectCommand, mySqlConnection);
			cmd.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
			// The user is matched by id, unlike the instance overload, which matches the lowered
			// username.
			cmd.Parameters.Add("?UserID", MySqlDbType.Int32).Value = userID;

			MySqlDataReader reader = null;
			try 
			{
				// Open Connection
				mySqlConnection.Open();

				// Execute Command and retrieve results
				reader = cmd.ExecuteReader(CommandBehavior.SingleRow);
				// GROUP BY UserId yields at most one row. With no daily rows there is no row, so
				// exists stays false and a default UserStats is returned.
				if (reader.HasRows)
				{
					reader.Read();
					us.GameID = gameID;
					us.UserId = Convert.ToInt32(reader["UserId"]);
					us.Username = Convert.ToString(reader["Username"]);
					us.MatchPlayedCount = Convert.ToInt32(reader["MatchPlayedCount"]);
					us.WonMatchCount = Convert.ToInt32(reader["WonMatchCount"]);
					us.LostMatchCount = Convert.ToInt32(reader["LostMatchCount"]);
					// Summed scores are rounded to an integer with halves to even, as in the
					// leaderboard.
					us.Score = Convert.ToInt32(reader["Score"]);
					us.AbandonCount = Convert.ToInt32(reader["AbandonCount"]);
					us.TechnicalAbandonCount = Convert.ToInt32(reader["TechnicalAbandonCount"]);
					us.FidelityIndex = (float)reader["FidelityIndex"];
					us.SuspentionMatchIndex = (float)Convert.ToDouble(reader["SuspentionMatchIndex"]);
					us.LastUpdateDate = Convert.ToDateTime(reader["LastUpdateDate"]);

					exists = true;
				}
			}
			catch (Exception ex) 
			{
				// exists is set only after every column is read, so a failure while reading leaves
				// it false even if some fields of the returned object were filled.
				VelveMex.Debug.ExceptionLogger.Instance.Log(ex,
					"GetUserScore ");
			}
			finally 
			{
				if(reader != null)
					reader.Close();

				mySqlConnection.Close();
			}
			
			return us;
		}

		/// <summary>
		/// Restituisce il punteggio del mese corrente di un giocatore
		/// </summary>
		public UserStats GetUserScore(string username, out bool exists)
		{
			exists = false;
			UserStats us = new UserStats();

			// The next lines build an inclusive range of day strings for the current local month,
			// compared as text. In month 3, month becomes "03" and lastDay "31", so Day is kept
			// from yyyy0301 to yyyy0331.
			string year = DateTime.Now.Year.ToString();
			// {00} is just argument 0 without a format, so month 3 formats as "3". The length
			// check below adds the leading zero.
			string month = String.Format("{00}", DateTime.Now.Month);
			string lastDay = DateTime.DaysInMonth(DateTime.Now.Year, DateTime.Now.Month).ToString();
			if(month.Length == 1)
			{
				month = "0" + month;
			}
			// The filter is built only from the year, month and day-count numbers, so it is added
			// to the SQL as text, while username and game stay bound parameters.
			string monthFilter = " and Day>='" + year + month + "01' and Day<='" + year + month + lastDay + "' ";

			// Same aggregation as the static overload, but limited to the current month, matched
			// on LCase(Username) and scoped by the instance gameID.
			string sqlSelectCommand = "SELECT `GameID`, `UserID`, SUM(`MatchPlayedCount`) MatchPlayedCount, SUM(`WonMatchCount`) WonMatchCount, SUM(`LostMatchCount`) LostMatchCount, SUM(`Score`) Score, SUM(`AbandonCount`) AbandonCount, SUM(`TechnicalAbandonCount`) TechnicalAbandonCount, `FidelityIndex`, SUM(`SuspentionMatchIndex`) SuspentionMatchIndex, `LastUpdateDate`, `Username` FROM (select * from `lorranor`.`userstats_daily` "+
				"where LCase(Username) = ?Username and GameID = ?GameID " + monthFilter + " order by day desc) T Group By UserId";

			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);

			// Create Command
			MySqlCommand mySqlCommand = new MySqlCommand(sqlSelectCommand, mySqlConnection);
			mySqlCommand.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
			// The name is lowered here to match LCase(Username) on the database side, so the
			// lookup ignores case.
			mySqlCommand.Parameters.Add("?Username", MySqlDbType.VarChar, 255).Value = username.ToLower();

			MySqlDataReader reader = null;
			try 
			{
				// Open Connection
				mySqlConnection.Open();

				// Execute Command and retrieve results
				reader = mySqlCommand.ExecuteReader(CommandBehavior.SingleRow);
				if (reader.HasRows)
				{
					reader.Read();
					us.GameID = gameID;
					us.UserId = Convert.ToInt32(reader["UserId"]);
					us.Username = Convert.ToString(reader["Username"]);
					us.MatchPlayedCount = Convert.ToInt32(reader["MatchPlayedCount"]);
					us.WonMatchCount = Convert.ToInt32(reader["WonMatchCount"]);
					us.LostMatchCount = Convert.ToInt32(reader["LostMatchCount"]);
					us.Score = Convert.ToInt32(reader["Score"]);
					us.AbandonCount = Convert.ToInt32(reader["AbandonCount"]);
					us.TechnicalAbandonCount = Convert.ToInt32(reader["TechnicalAbandonCount"]);
					us.FidelityIndex = (float)reader["FidelityIndex"];
					us.SuspentionMatchIndex = (float)Convert.ToDouble(reader["SuspentionMatchIndex"]);
					us.LastUpdateDate = Convert.ToDateTime(reader["LastUpdateDate"]);

					exists = true;
				}
			}
			catch (Exception ex) 
			{
				VelveMex.Debug.ExceptionLogger.Instance.Log(ex,
					"GetUserScore ");
			}
			finally 
			{
				if(reader != null)
					reader.Close();

				mySqlConnection.Close();
			}
			
			return us;
		}

		/// <summary>
		/// Restituisce il punteggio giornaliero di un giocatore
		/// </summary>
		public UserStats GetUserDailyScore(string username, out bool exists)
		{
			exists = false;
			UserStats us = new UserStats();
			// Today's key is built the same way as in InsertUserDailyScore, so both methods
			// address the same daily row.
			string day = CalmeTec.DBFunctions.FormatData(DateTime.Now.ToShortDateString());

			// Reads the single raw row for today, so there is no SUM and the columns are read as
			// stored.
			string sqlSelectCommand = String.Format("SELECT * FROM {0} WHERE GameID = ?GameID AND LCase(Username) = ?Username AND Day = ?Day", "userstats_daily");

			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);

			// Create Command
			MySqlCommand mySqlCommand = new MySqlCommand(sqlSelectCommand, mySqlConnection);
			mySqlCommand.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
			mySqlCommand.Parameters.Add("?Username", MySqlDbType.VarChar, 255).Value = username.ToLower();
			mySqlCommand.Parameters.Add("?Day", MySqlDbType.VarChar, 8).Value = day;

			MySqlDataReader reader = null;
			try 
			{
				// Open Connection
				mySqlConnection.Open();

				// Execute Command and retrieve results
				reader = mySqlCommand.ExecuteReader(CommandBehavior.SingleRow);
				if (reader.HasRows)
				{
					reader.Read();
					us.GameID = gameID;
					us.UserId = Convert.ToInt32(reader["UserId"]);
					us.Username = Convert.ToString(reader["Username"]);
					us.MatchPlayedCount = Convert.ToInt32(reader["MatchPlayedCount"]);
					us.WonMatchCount = Convert.ToInt32(reader["WonMatchCount"]);
					us.LostMatchCount = Convert.ToInt32(reader["LostMatchCount"]);
					us.Score = Convert.ToInt32(reader["Score"]);
					us.AbandonCount = Convert.ToInt32(reader["AbandonCount"]);
					us.TechnicalAbandonCount = Convert.ToInt32(reader["TechnicalAbandonCount"]);
					us.FidelityIndex = (float)reader["FidelityIndex"];
					// The raw column is unboxed directly here. This works only if
					// SuspentionMatchIndex comes back as a single-precision value, unlike the
					// summed double in the monthly readers.
					us.SuspentionMatchIndex = (float)reader["SuspentionMatchIndex"];
					us.LastUpdateDate = Convert.ToDateTime(reader["LastUpdateDate"]);

					exists = true;
				}
			}
			catch (Exception ex) 
			{
				VelveMex.Debug.ExceptionLogger.Instance.Log(ex,
					"GetUserScore ");
			}
			finally 
			{
				if(reader != null)
					reader.Close();

				mySqlConnection.Close();
			}
			
			return us;
		}

		/// <summary>
		/// Inserisce o aggiorna il punteggio secondario e le statistiche di un utente.
		/// </summary>
		/// <param name="username"></param>
		/// <param name="isNew"></param>
		/// <param name="matchPlayedCount"></param>
		/// <param name="wonMatchCount"></param>
		/// <param name="lostMatchCount"></param>
		/// <param name="score"></param>
		/// <param name="abandonCount"></param>
		/// <param name="fidelityIndex"></param>
		public void InsertUserSecondaryScore (string username, bool isNew, int matchPlayedCount,int wonMatchCount,int lostMatchCount,float score,int abandonCount, float fidelityIndex)
		{
			// Works like InsertUserScore(username, isNew, ...) but writes the secondary statistics
			// table. The caller chooses INSERT or UPDATE, technical abandons and the suspension
			// index are forced to 0, and the username is lowered.
			System.Web.Security.MembershipUser user = System.Web.Security.Membership.GetUser(username);
			if (user != null)
			{
				if(isNew)
				{
					// se è un nuovo punteggio eseguo una INSERT
					MySqlConnection mySqlConnection = new MySqlConnection(connectionString);
					MySqlCommand mySqlCommand = new MySqlCommand("INSERT INTO " + UserStatsSecondary_TableName +
						" (GameID, UserId, MatchPlayedCount, WonMatchCount, LostMatchCount, Score, AbandonCount, TechnicalAbandonCount, FidelityIndex, SuspentionMatchIndex, LastUpdateDate, Username) "+
						" VALUES (?GameID, ?UserId, ?MatchPlayedCount, ?WonMatchCount, ?LostMatchCount, ?Score, ?AbandonCount, ?TechnicalAbandonCount, ?FidelityIndex, ?SuspentionMatchIndex, ?LastUpdateDate, ?Username)", mySqlConnection);
	
					mySqlCommand.Parameters.Add("?GameID", MySqlDbType.Int32 ).Value = gameID;
					mySqlCommand.Parameters.Add("?UserId", MySqlDbType.Int32 ).Value = user.ProviderUserKey;
					mySqlCommand.Parameters.Add("?MatchPlayedCount", MySqlDbType.Int32 ).Value = matchPlayedCount;
					mySqlCommand.Parameters.Add("?WonMatchCount", MySqlDbType.Int32 ).Value = wonMatchCount;
					mySqlCommand.Parameters.Add("?LostMatchCount", MySqlDbType.Int32 ).Value = lostMatchCount;
					mySqlCommand.Parameters.Add("?Score", MySqlDbType.Float ).Value = score;
					mySqlCommand.Parameters.Add("?AbandonCount", MySqlDbType.Int32 ).Value = abandonCount;
					mySqlCommand.Parameters.Add("?TechnicalAbandonCount", MySqlDbType.Int32).Value = 0;
					mySqlCommand.Parameters.Add("?FidelityIndex", MySqlDbType.Float ).Value = fidelityIndex;
					mySqlCommand.Parameters.Add("?SuspentionMatchIndex", MySqlDbType.Float).Value = 0;
					mySqlCommand.Parameters.Add("?LastUpdateDate", MySqlDbType.DateTime ).Value = DateTime.UtcNow;
					mySqlCommand.Parameters.Add("?Username", MySqlDbType.VarChar, 255).Value = username.ToLower();

					try 
					{
						// Open Connection
						mySqlConnection.Open();

						// Execute Command and retrieve results
						int affetedRow = mySqlCommand.ExecuteNonQuery();
						if (affetedRow < 0)
						{
							throw new ProviderException("Impossibile creare il punteggio per l'utente");
						}
					}
					catch (MySqlException ex) 
					{
						// Errors are logged under this method's name and swallowed. The
						// ProviderException for a negative row count still reaches the caller.
						VelveMex.Debug.ExceptionLogger.Instance.Log(ex,
							"InsertUserSecondaryScore ");
					}
					finally 
					{
						mySqlConnection.Close();
					}
				}
				else
				{
					// se il punteggio esiste già eseguo una UPDATE
					MySqlConnection mySqlConnection = new MySqlConnection(connectionString);
					MySqlCommand mySqlCommand = new MySqlCommand("UPDATE " + UserStatsSecondary_TableName +
						" SET MatchPlayedCount = ?MatchPlayedCount, "+ 
						" WonMatchCount = ?WonMatchCount, " +
						" LostMatchCount = ?LostMatchCount, " + 
						" Score = ?Score, " + 
						" AbandonCount = ?AbandonCount, " + 
						" TechnicalAbandonCount = ?TechnicalAbandonCount, " +
						" FidelityIndex = ?FidelityIndex, " + 
						" SuspentionMatchIndex = ?SuspentionMatchIndex, "+ 
						" LastUpdateDate = ?LastUpdateDate, "+ 
						" Username = ?Username "+ 
						" WHERE GameID = ?GameID AND UserId = ?UserId", mySqlConnection);
	
					mySqlCommand.Parameters.Add("?MatchPlayedCount", MySqlDbType.Int32 ).Value = matchPlayedCount;
					mySqlCommand.Parameters.Add("?WonMatchCount", MySqlDbType.Int32 ).Value = wonMatchCount;
					mySqlCommand.Parameters.Add("?LostMatchCount", MySqlDbType.Int32 ).Value = lostMatchCount;
					mySqlCommand.Parameters.Add("?Score", MySqlDbType.Float ).Value = score;
					mySqlCommand.Parameters.Add("?AbandonCount", MySqlDbType.Int32 ).Value = abandonCount;
					// Writes 0 over any stored technical abandon count, as the primary overload
					// does.
					mySqlCommand.Parameters.Add("?TechnicalAbandonCount", MySqlDbType.Int32).Value = 0;
					mySqlCommand.Parameters.Add("?FidelityIndex", MySqlDbType.Float ).Value = fidelityIndex;
					mySqlCommand.Parameters.Add("?SuspentionMatchIndex", MySqlDbType.Float).Value = 0;
					mySqlCommand.Parameters.Add("?LastUpdateDate", MySqlDbType.DateTime ).Value = DateTime.UtcNow;
					mySqlCommand.Parameters.Add("?Username", MySqlDbType.VarChar, 255).Value = username.ToLower();
					mySqlCommand.Parameters.Add("?GameID", MySqlDbType.Int32 ).Value = gameID;
					mySqlCommand.Parameters.Add("?UserId", MySqlDbType.Int32 ).Value = user.ProviderUserKey;

					try 
					{
						// Open Connection
						mySqlConnection.Open();

						// Execute Command and retrieve results
						int affetedRow = mySqlCommand.ExecuteNonQuery();
						// An UPDATE for a user without a secondary row affects 0 rows and passes
						// this check silently.
						if (affetedRow < 0)
						{
							throw new ProviderException("Non è possibile aggiornare il punteggio per l'utente");
						}
					}
					catch (MySqlException ex) 
					{
						VelveMex.Debug.ExceptionLogger.Instance.Log(ex,
							"InsertUserSecondaryScore ");
					}
					finally 
					{
						mySqlConnection.Close();
					}
				}
			}
		}

		/// <summary>
		/// Inserisce o aggiorna il punteggio secondario giornaliero di un utente.
		/// </summary>
		/// <param name="username"></param>
		/// <param name="isNew"></param>
		/// <param name="matchPlayedCount"></param>
		/// <param name="wonMatchCount"></param>
		/// <param name="lostMatchCount"></param>
		/// <param name="score"></param>
		/// <param name="abandonCount"></param>
		/// <param name="fidelityIndex"></param>
		public void InsertUserSecondaryDailyScore (string username, bool isNew, int matchPlayedCount,int wonMatchCount,int lostMatchCount,float score,int abandonCount, float fidelityIndex)
		{
			System.Web.Security.MembershipUser user = System.Web.Security.Membership.GetUser(username);

			if (user != null)
			{
				// Local-date key shared with GetSecondaryDailyUserScore, so reads and writes made
				// on the same day meet on one row.
				string day = CalmeTec.DBFunctions.FormatData(DateTime.Now.ToShortDateString());
				
				if (isNew)
				{
					// se è un nuovo punteggio eseguo una INSERT
					MySqlConnection mySqlConnection = new MySqlConnection(connectionString);
					// The INSERT names the table userstats_secondary_Daily, while the UPDATE and
					// the readers use userstats_secondary_daily.
					MySqlCommand mySqlCommand = new MySqlCommand("INSERT INTO userstats_secondary_Daily" +
						" (GameID, UserId, Day, MatchPlayedCount, WonMatchCount, LostMatchCount, Score, AbandonCount, TechnicalAbandonCount, FidelityIndex, SuspentionMatchIndex, LastUpdateDate, Username) "+
						" VALUES (?GameID, ?UserId, ?Day, ?MatchPlayedCount, ?WonMatchCount, ?LostMatchCount, ?Score, ?AbandonCount, ?TechnicalAbandonCount, ?FidelityIndex, ?SuspentionMatchIndex, ?LastUpdateDate, ?Username)", mySqlConnection);
	
					mySqlCommand.Parameters.Add("?GameID", MySqlDbType.Int32 ).Value = gameID;
					mySqlCommand.Parameters.Add("?UserId", MySqlDbType.Int32 ).Value = user.ProviderUserKey;
					mySqlCommand.Parameters.Add("?MatchPlayedCount", MySqlDbType.Int32 ).Value = matchPlayedCount;
					mySqlCommand.Parameters.Add("?WonMatchCount", MySqlDbType.Int32 ).Value = wonMatchCount;
					mySqlCommand.Parameters.Add("?LostMatchCount", MySqlDbType.Int32 ).Value = lostMatchCount;
					mySqlCommand.Parameters.Add("?Score", MySqlDbType.Float ).Value = score;
					mySqlCommand.Parameters.Add("?AbandonCount", MySqlDbType.Int32 ).Value = abandonCount;
					mySqlCommand.Parameters.Add("?TechnicalAbandonCount", MySqlDbType.Int32).Value = 0;
					mySqlCommand.Parameters.Add("?FidelityIndex", MySqlDbType.Float ).Value = fidelityIndex;
					mySqlCommand.Parameters.Add("?SuspentionMatchIndex", MySqlDbType.Float).Value = 0;
					mySqlCommand.Parameters.Add("?LastUpdateDate", MySqlDbType.DateTime ).Value = DateTime.UtcNow;
					mySqlCommand.Parameters.Add("?Username", MySqlDbType.VarChar, 255).Value = username.ToLower();
					mySqlCommand.Parameters.Add("?Day", MySqlDbType.VarChar,8 ).Value = day;

					try 
					{
						// Open Connection
						mySqlConnection.Open();

						// Execute Command and retrieve results
						int affetedRow = mySqlCommand.ExecuteNonQuery();
						if (affetedRow < 0)
						{
							throw new ProviderException("Impossibile creare il punteggio per l'utente");
						}
					}
					catch (MySqlException ex) 
					{
						VelveMex.Debug.ExceptionLogger.Instance.Log(ex,
							"InsertUserSecondaryScore ");
					}
					finally 
					{
						mySqlConnection.Close();
					}
				}
				else
				{
					// se il punteggio esiste già eseguo una UPDATE
					MySqlConnection mySqlConnection = new MySqlConnection(connectionString);
					// Restricted to today's Day, so earlier days keep their own rows and are
					// summed by GetSecondaryUserScore.
					MySqlCommand mySqlCommand = new MySqlCommand("UPDATE userstats_secondary_daily " +
						" SET MatchPlayedCount = ?MatchPlayedCount, "+ 
						" WonMatchCount = ?WonMatchCount, " +
						" LostMatchCount = ?LostMatchCount, " + 
						" Score = ?Score, " + 
						" AbandonCount = ?AbandonCount, " + 
						" TechnicalAbandonCount = ?TechnicalAbandonCount, " +
						" FidelityIndex = ?FidelityIndex, " + 
						" SuspentionMatchIndex = ?SuspentionMatchIndex, "+ 
						" LastUpdateDate = ?LastUpdateDate, "+ 
						" Username = ?Username "+ 
						" WHERE GameID = ?GameID AND UserId = ?UserId and Day = ?Day ", mySqlConnection);
	
					mySqlCommand.Parameters.Add("?MatchPlayedCount", MySqlDbType.Int32 ).Value = matchPlayedCount;
					mySqlCommand.Parameters.Add("?WonMatchCount", MySqlDbType.Int32 ).Value = wonMatchCount;
					mySqlCommand.Parameters.Add("?LostMatchCount", MySqlDbType.Int32 ).Value = lostMatchCount;
					mySqlCommand.Parameters.Add("?Score", MySqlDbType.Float ).Value = score;
					mySqlCommand.Parameters.Add("?AbandonCount", MySqlDbType.Int32 ).Value = abandonCount;
					mySqlCommand.Parameters.Add("?TechnicalAbandonCount", MySqlDbType.Int32).Value = 0;
					mySqlCommand.Parameters.Add("?FidelityIndex", MySqlDbType.Float ).Value = fidelityIndex;
					mySqlCommand.Parameters.Add("?SuspentionMatchIndex", MySqlDbType.Float).Value = 0;
					mySqlCommand.Parameters.Add("?LastUpdateDate", MySqlDbType.DateTime ).Value = DateTime.UtcNow;
					mySqlCommand.Parameters.Add("?Username", MySqlDbType.VarChar, 255).Value = username.ToLower();
					mySqlCommand.Parameters.Add("?GameID", MySqlDbType.Int32 ).Value = gameID;
					mySqlCommand.Parameters.Add("?UserId", MySqlDbType.Int32 ).Value = user.ProviderUserKey;
					mySqlCommand.Parameters.Add("?Day", MySqlDbType.VarChar,8 ).Value = day;

					try 
					{
						// Open Connection
						mySqlConnection.Open();

						// Execute Command and retrieve results
						int affetedRow = mySqlCommand.ExecuteNonQuery();
						if (affetedRow < 0)
						{
							throw new ProviderException("Non è possibile aggiornare il punteggio per l'utente");
						}
					}
					catch (MySqlException ex) 
					{
						VelveMex.Debug.ExceptionLogger.Instance.Log(ex,
							"InsertUserSecondaryScore ");
					}
					finally 
					{
						mySqlConnection.Close();
					}
				}			
			}
		}

		/// <summary>
		/// Restituisce il punteggio secondario del mese corrente di un giocatore
		/// </summary>
		public UserStats GetSecondaryUserScore(string username, out bool exists)
		{
			// Current-month bounds built as in GetUserScore: month 3 gives "03", lastDay "31", and
			// the range runs from the first to the last day of that month.
			string year = DateTime.Now.Year.ToString();
			string month = String.Format("{00}", DateTime.Now.Month);
			string lastDay = DateTime.DaysInMonth(DateTime.Now.Year, DateTime.Now.Month).ToString();
			if(month.Length == 1)
			{
				month = "0" + month;
			}
			string monthFilter = " and Day>='" + year + month + "01' and Day<='" + year + month + lastDay + "' ";

			exists = false;
			UserStats us = new UserStats();

			// Sums the user's secondary daily rows for the current month. The columns that are not
			// summed come from a row within the group.
			string sqlSelectCommand = "SELECT `GameID`, `UserID`, SUM(`MatchPlayedCount`) MatchPlayedCount, SUM(`WonMatchCount`) WonMatchCount, SUM(`LostMatchCount`) LostMatchCount, SUM(`Score`) Score, SUM(`AbandonCount`) AbandonCount, SUM(`TechnicalAbandonCount`) TechnicalAbandonCount, `FidelityIndex`, SUM(`SuspentionMatchIndex`) SuspentionMatchIndex, `LastUpdateDate`, `Username` FROM (select * from `lorranor`.`userstats_secondary_daily` "+
				"where LCase(Username) = ?Username and GameID = ?GameID " + monthFilter + " order by day desc) T Group By UserId";

			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);

			// Create Command
			MySqlCommand mySqlCommand = new MySqlCommand(sqlSelectCommand, mySqlConnection);
			mySqlCommand.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
			// Lowered to match LCase(Username), so the lookup ignores case.
			mySqlCommand.Parameters.Add("?Username", MySqlDbType.VarChar, 255).Value = username.ToLower();

			MySqlDataReader reader = null;
			try 
			{
				// Open Connection
				mySqlConnection.Open();

				// Execute Command and retrieve results
				reader = mySqlCommand.ExecuteReader(CommandBehavior.SingleRow);
				if (reader.HasRows)
				{
					reader.Read();
					us.GameID = gameID;
					us.UserId = Convert.ToInt32(reader["UserId"]);
					us.Username = Convert.ToString(reader["Username"]);
					us.MatchPlayedCount = Convert.ToInt32(reader["MatchPlayedCount"]);
					us.WonMatchCount = Convert.ToInt32(reader["WonMatchCount"]);
					us.LostMatchCount = Convert.ToInt32(reader["LostMatchCount"]);
					us.Score = Convert.ToInt32(reader["Score"]);
					us.AbandonCount = Convert.ToInt32(reader["AbandonCount"]);
					us.TechnicalAbandonCount = Convert.ToInt32(reader["TechnicalAbandonCount"]);
					us.FidelityIndex = (float)reader["FidelityIndex"];
					us.SuspentionMatchIndex = (float)Convert.ToDouble(reader["SuspentionMatchIndex"]);
					us.LastUpdateDate = Convert.ToDateTime(reader["LastUpdateDate"]);

					exists = true;
				}
			}
			catch (Exception ex) 
			{
				// Any exception is logged. A default UserStats with exists false is returned
				// unless every column was read.
				VelveMex.Debug.ExceptionLogger.Instance.Log(ex,
					"GetSecondaryUserScore ");
			}
			finally 
			{
				if(reader != null)
					reader.Close();

				mySqlConnection.Close();
			}
			
			return us;
		}

		/// <summary>
		/// Restituisce il punteggio secondario giornaliero di un giocatore
		/// </summary>
		public UserStats GetSecondaryDailyUserScore(string username, out bool exists)
		{
			exists = false;
			UserStats us = new UserStats();
			// The day key is built the same way as in InsertUserSecondaryDailyScore.
			string day = CalmeTec.DBFunctions.FormatData(DateTime.Now.ToShortDateString());

			// One raw row for today's secondary statistics, so the float columns are unboxed
			// directly.
			string sqlSelectCommand = String.Format("SELECT * FROM {0} WHERE GameID = ?GameID AND LCase(Username) = ?Username AND Day = ?Day", "userstats_secondary_daily");

			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);

			// Create Command
			MySqlCommand mySqlCommand = new MySqlCommand(sqlSelectCommand, mySqlConnection);
			mySqlCommand.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
			mySqlCommand.Parameters.Add("?Username", MySqlDbType.VarChar, 255).Value = username.ToLower();
			mySqlCommand.Parameters.Add("?Day", MySqlDbType.VarChar, 8).Value = day;

			MySqlDataReader reader = null;
			try 
			{
				// Open Connection
				mySqlConnection.Open();

				// Execute Command and retrieve results
				reader = mySqlCommand.ExecuteReader(CommandBehavior.SingleRow);
				if (reader.HasRows)
				{
					reader.Read();
					us.GameID = gameID;
					us.UserId = Convert.ToInt32(reader["UserId"]);
					us.Username = Convert.ToString(reader["Username"]);
					us.MatchPlayedCount = Convert.ToInt32(reader["MatchPlayedCount"]);
					us.WonMatchCount = Convert.ToInt32(reader["WonMatchCount"]);
					us.LostMatchCount = Convert.ToInt32(reader["LostMatchCount"]);
					us.Score = Convert.ToInt32(reader["Score"]);
					us.AbandonCount = Convert.ToInt32(reader["AbandonCount"]);
					us.TechnicalAbandonCount = Convert.ToInt32(reader["TechnicalAbandonCount"]);
					us.FidelityIndex = (float)reader["FidelityIndex"];
					us.SuspentionMatchIndex = (float)reader["SuspentionMatchIndex"];
					us.LastUpdateDate = Convert.ToDateTime(reader["LastUpdateDate"]);

					exists = true;
				}
			}
			catch (Exception ex) 
			{
				VelveMex.Debug.ExceptionLogger.Instance.Log(ex,
					"GetSecondaryDailyUserScore ");
			}
			finally 
			{
				if(reader != null)
					reader.Close();

				mySqlConnection.Close();
			}
			
			return us;
		}

		/// <summary>
		/// Ritorna la lista dei migliori giocatori della classifica secondaria a seconda del criterio passato.
		/// </summary>
		/// <param name="pageIndex">L'indice della pagina corrente.</param>
		/// <param name="pageSize">La dimensione della pagina.</param>
		/// <param name="sortBy">Il criterio di ordinamento</param>
		/// <param name="totalRecords">Numero totale di record</param>
		public ArrayList GetBestUsersSecondaryScore(int pageIndex, int pageSize, SortUserStatsBy sortBy, out int totalRecords)
		{
			// Same paging and numbering rules as GetBestUsersScore, applied to the secondary
			// statistics table.
			ArrayList bestUsersList = new ArrayList();
			totalRecords = 0;
			
			int startIndex = 0;
			// Example: pageIndex 2 with pageSize 25 gives startIndex 25, so LIMIT 25,25 returns
			// the second page of rows.
			if(pageIndex > 0) startIndex = (pageIndex - 1) * pageSize;
		
			string sqlSelectCommand = string.Empty;
			string sqlCountCommand = string.Empty;

			switch(sortBy)
			{
				case SortUserStatsBy.Score:
					sqlSelectCommand = String.Format("SELECT *  FROM {0} U INNER JOIN {3} P ON U.UserId = P.UserID WHERE U.GameID = ?GameID AND P.UserAccountStatus = 1  ORDER BY U.Score DESC, MatchPlayedCount DESC, WonMatchCount DESC, FidelityIndex DESC LIMIT {1},{2}",
						UserStatsSecondary_TableName, startIndex, pageSize, AspNetProfilesSearchable_TableName);
					break;
				case SortUserStatsBy.MatchPlayedCount:
					sqlSelectCommand = String.Format("SELECT *  FROM {0} U INNER JOIN {3} P ON U.UserId = P.UserID WHERE U.GameID = ?GameID AND P.UserAccountStatus = 1  ORDER BY MatchPlayedCount DESC, U.Score DESC, WonMatchCount DESC, FidelityIndex DESC LIMIT {1},{2}",
						UserStatsSecondary_TableName, startIndex, pageSize, AspNetProfilesSearchable_TableName);
					break;
				case SortUserStatsBy.FidelityIndex:
					sqlSelectCommand = String.Format("SELECT *  FROM {0} U INNER JOIN {3} P ON U.UserId = P.UserID WHERE U.GameID = ?GameID AND P.UserAccountStatus = 1  ORDER BY FidelityIndex DESC, MatchPlayedCount DESC, U.Score DESC, WonMatchCount DESC LIMIT {1},{2}",
						UserStatsSecondary_TableName, startIndex, pageSize, AspNetProfilesSearchable_TableName);
					break;
				default:
					sqlSelectCommand = String.Format("SELECT *  FROM {0} U INNER JOIN {3} P ON U.UserId = P.UserID WHERE U.GameID = ?GameID AND P.UserAccountStatus = 1  ORDER BY U.Score DESC, MatchPlayedCount DESC, WonMatchCount DESC, FidelityIndex DESC LIMIT {1},{2}",
						UserStatsSecondary_TableName, startIndex, pageSize, AspNetProfilesSearchable_TableName);
					break;
			}

			// The count shares the page query's join and filters, so totalRecords covers every
			// page of the secondary ranking.
			sqlCountCommand = String.Format("SELECT COUNT(*)  FROM {0} U INNER JOIN {1} P ON U.UserId = P.UserID  WHERE U.GameID = ?GameID AND P.UserAccountStatus = 1 ", UserStatsSecondary_TableName, AspNetProfilesSearchable_TableName);
			
			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);
			
			// Create Command
			MySqlCommand mySqlCommand = new MySqlCommand(sqlSelectCommand, mySqlConnection);
			mySqlCommand.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;

			MySqlDataReader reader = null;
			int j = 0;
			// Continues numbering from the page start. Page 2 of size 25 starts its positions at
			// 26.
			if(pageIndex == 1)
				j = pageIndex;
			else
				j = startIndex + 1;
			try 
			{
				// Open Connection
				mySqlConnection.Open();

				// Execute Command and retrieve results
				reader = mySqlCommand.ExecuteReader();
				while(reader.Read())
				{
					UserStats us = new UserStats();
					us.GameID = gameID;
					us.UserId = Convert.ToInt32(reader["UserId"]);
					us.Username = Convert.ToString(reader["Username"]);
					us.MatchPlayedCount = Convert.ToInt32(reader["MatchPlayedCount"]);
					us.WonMatchCount = Convert.ToInt32(reader["WonMatchCount"]);
					us.LostMatchCount = Convert.ToInt32(reader["LostMatchCount"]);
					// The fractional secondary score is rounded to an integer with halves to even.
					us.Score = Convert.ToInt32(reader["Score"]);
					us.AbandonCount = Convert.ToInt32(reader["AbandonCount"]);
					us.TechnicalAbandonCount = Convert.ToInt32(reader["TechnicalAbandonCount"]);
					us.FidelityIndex = (float)reader["FidelityIndex"];
					us.SuspentionMatchIndex = (float)reader["SuspentionMatchIndex"];
					us.LastUpdateDate = Convert.ToDateTime(reader["LastUpdateDate"]);
					us.Position = j;
					bestUsersList.Add(us);
					j++;
				}
				reader.Close();
				
				// Runs only after the page reader is closed, because the count reuses the same
				// connection.
				mySqlCommand = new MySqlCommand(sqlCountCommand, mySqlConnection);
				mySqlCommand.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
				reader = mySqlCommand.ExecuteReader();
				reader.Read();
				totalRecords = Convert.ToInt32(reader[0]);
			}
			catch (MySqlException ex) 
			{
				VelveMex.Debug.ExceptionLogger.Instance.Log(ex.ToString(), "PlayerDataGateway - GetBestUsersSecondaryScore");
			}
			finally 
			{
				if(reader != null) reader.Close();
				mySqlConnection.Close();
			}
			
			return bestUsersList;
		}

		/// <summary>
		/// Ritorna i primi dieci giocatori archiviati per il mese indicato.
		/// </summary>
		/// <param name="month">Il mese</param>
		/// <param name="year">L'anno</param>
		/// <param name="totalRecords">Numero totale di record</param>
		public ArrayList GetHallOfFame(int month, int year, out int totalRecords)
		{
			ArrayList hallOfFame = new ArrayList();
			totalRecords = 0;

			// PWon is the won/played ratio computed by MySQL: 6 won of 8 played gives 0.75. It
			// breaks ties on UserScore. MatchPlayedCount 0 yields NULL, which sorts last in
			// descending order. U.Score is aliased so the reader reads the statistics table's
			// score under an unambiguous name.
			string sqlSelectCommand = String.Format("SELECT *, U.Score AS UserScore, (WonMatchCount / MatchPlayedCount) AS PWon  FROM {0} U INNER JOIN {1} P ON U.UserId = P.UserID WHERE U.GameID = ?GameID AND P.UserAccountStatus = 1 AND U.ArchiveDate = ?ArchiveDate  ORDER BY UserScore DESC, PWon DESC, MatchPlayedCount DESC, WonMatchCount DESC LIMIT 10",
				UserStatsHallOfFame_TableName, AspNetProfilesSearchable_TableName);

			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);

			// Create Command
			MySqlCommand mySqlCommand = new MySqlCommand(sqlSelectCommand, mySqlConnection);
			mySqlCommand.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
			// Archive rows are matched on the first day of the month at midnight, so month 3
			// selects ArchiveDate yyyy-03-01 00:00. A month outside 1 to 12 throws
			// ArgumentOutOfRangeException here, before the try, so it reaches the caller.
			mySqlCommand.Parameters.Add("?ArchiveDate", MySqlDbType.DateTime).Value = new DateTime(year, month, 1);

			MySqlDataReader reader = null;
			// Positions are 1-based and follow the ORDER BY, so the best archived player gets 1.
			int position = 1;
			try 
			{
				// Open Connection
				mySqlConnection.Open();

				// Execute Command and retrieve results
				reader = mySqlCommand.ExecuteReader();
				while(reader.Read())
				{
					UserStats us = new UserStats();
					us.GameID = gameID;
					us.UserId = Convert.ToInt32(reader["UserId"]);
					us.Username = Convert.ToString(reader["Username"]);
					us.MatchPlayedCount = Convert.ToInt32(reader["MatchPlayedCount"]);
					us.WonMatchCount = Convert.ToInt32(reader["WonMatchCount"]);
					us.LostMatchCount = Convert.ToInt32(reader["LostMatchCount"]);
					// Reads the aliased UserScore and rounds it to an integer with halves to even.
					us.Score = Convert.ToInt32(reader["UserScore"]);
					us.AbandonCount = Convert.ToInt32(reader["AbandonCount"]);
					us.TechnicalAbandonCount = Convert.ToInt32(reader["TechnicalAbandonCount"]);
					us.FidelityIndex = (float)reader["FidelityIndex"];
					us.SuspentionMatchIndex = (float)reader["SuspentionMatchIndex"];
					us.LastUpdateDate = Convert.ToDateTime(reader["LastUpdateDate"]);
					us.Position = position;
					hallOfFame.Add(us);
					position++;
					// totalRecords counts the rows returned, so LIMIT 10 caps it at 10. It is not
					// the archive size.
					totalRecords++;
				}
			}
			catch (MySqlException ex) 
			{
				VelveMex.Debug.ExceptionLogger.Instance.Log(ex.ToString(), "PlayerDataGateway - GetHallOfFame");
			}
			finally 
			{
				if(reader != null) reader.Close();
				mySqlConnection.Close();
			}

			return hallOfFame;
		}

		/// <summary>
		/// Ritorna i primi dieci giocatori archiviati della classifica secondaria per il mese indicato.
		/// </summary>
		/// <param name="month">Il mese</param>
		/// <param name="year">L'anno</param>
		/// <param name="totalRecords">Numero totale di record</param>
		public ArrayList GetSecondaryHallOfFame(int month, int year, out int totalRecords)
		{
			ArrayList hallOfFame = new ArrayList();
			totalRecords = 0;

			// Same ranking as GetHallOfFame, applied to the secondary archive: score, then won
			// ratio, then matches played and won, top ten only.
			string sqlSelectCommand = String.Format("SELECT *, U.Score AS UserScore, (WonMatchCount / MatchPlayedCount) AS PWon  FROM {0} U INNER JOIN {1} P ON U.UserId = P.UserID WHERE U.GameID = ?GameID AND P.UserAccountStatus = 1 AND U.ArchiveDate = ?ArchiveDate  ORDER BY UserScore DESC, PWon DESC, MatchPlayedCount DESC, WonMatchCount DESC LIMIT 10",
				UserStatsSecondaryHallOfFame_TableName, AspNetProfilesSearchable_TableName);

			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);

			// Create Command
			MySqlCommand mySqlCommand = new MySqlCommand(sqlSelectCommand, mySqlConnection);
			mySqlCommand.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
			// Any day in the month must be normalized by the caller to a month and year. Only the
			// first of the month is matched.
			mySqlCommand.Parameters.Add("?ArchiveDate", MySqlDbType.DateTime).Value = new DateTime(year, month, 1);

			MySqlDataReader reader = null;
			int position = 1;
			try 
			{
				// Open Connection
				mySqlConnection.Open();

				// Execute Command and retrieve results
				reader = mySqlCommand.ExecuteReader();
				while(reader.Read())
				{
					UserStats us = new UserStats();
					us.GameID = gameID;
					us.UserId = Convert.ToInt32(reader["UserId"]);
					us.Username = Convert.ToString(reader["Username"]);
					us.MatchPlayedCount = Convert.ToInt32(reader["MatchPlayedCount"]);
					us.WonMatchCount = Convert.ToInt32(reader["WonMatchCount"]);
					us.LostMatchCount = Convert.ToInt32(reader["LostMatchCount"]);
					us.Score = Convert.ToInt32(reader["UserScore"]);
					us.AbandonCount = Convert.ToInt32(reader["AbandonCount"]);
					us.TechnicalAbandonCount = Convert.ToInt32(reader["TechnicalAbandonCount"]);
					us.FidelityIndex = (float)reader["FidelityIndex"];
					us.SuspentionMatchIndex = (float)reader["SuspentionMatchIndex"];
					us.LastUpdateDate = Convert.ToDateTime(reader["LastUpdateDate"]);
					us.Position = position;
					hallOfFame.Add(us);
					position++;
					totalRecords++;
				}
			}
			catch (MySqlException ex) 
			{
				VelveMex.Debug.ExceptionLogger.Instance.Log(ex.ToString(), "PlayerDataGateway - GetSecondaryHallOfFame");
			}
			finally 
			{
				if(reader != null) reader.Close();
				mySqlConnection.Close();
			}

			return hallOfFame;
		}

		/// <summary>
		/// Rimuove tutti i giocatori da una partita
		/// </summary>
		/// <param name="matchID">Id della partita</param>
		public void RemovePlayersFromMatch(int matchID)
		{
			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);

			// Create Command
			MySqlCommand mySqlCommand = new MySqlCommand("DELETE FROM `" + Players_TableName + "` WHERE `MatchID` = ?MatchID ", mySqlConnection);
			// Deletes every membership row of the match. A match with no rows is not an error.
			mySqlCommand.Parameters.Add("?MatchID", MySqlDbType.Int32).Value = matchID;

			try
			{
				// Open Connection
				mySqlConnection.Open();

				// No transaction is needed for a single DELETE statement. Errors are rethrown
				// wrapped, after the finally block closes the connection.
				mySqlCommand.ExecuteNonQuery();
			}
			catch (Exception ex)
			{
				// passo l'eccezione superiore
				throw new Exception(ex.Message, ex);
			}
			finally
			{
				// chiudo sempre la connection
				mySqlConnection.Close();
			}
		}

		/// <summary>
		/// Rimuove degli utenti da una partita
		/// </summary>
		/// <param name="usernames">Username degli utenti</param>
		/// <param name="matchID">Id della partita</param>
		public void RemovePlayersFromMatch(string[] usernames, int matchID)
		{
			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);

			// Create Command
			MySqlCommand mySqlCommand = new MySqlCommand("DELETE FROM " + Players_TableName + 
				" WHERE UserId = ?UserId AND MatchID = ?MatchID ", mySqlConnection);

			// One DELETE command is reused for each user. Only the parameter values change inside
			// the loop.
			MySqlParameter pUserId = mySqlCommand.Parameters.Add("?UserId", MySqlDbType.Int32);
			MySqlParameter pMatchID = mySqlCommand.Parameters.Add("?MatchID", MySqlDbType.Int32);

			MySqlTransaction mySqlTransaction = null;

			try
			{
				// Open Connection
				mySqlConnection.Open();

				// begin transaction
				mySqlTransaction = mySqlConnection.BeginTransaction();
				// associate transaction with command object
				mySqlCommand.Transaction = mySqlTransaction;

				// Usernames not in the match are skipped. The deletes of the rest share one
				// transaction and are rolled back together on any failure.
				foreach(string username in usernames)
				{
					// rimuovo solo i giocatori presenti nella partita
					if(IsPlayerInMatch(username, matchID))
					{
						// An unknown username already made IsPlayerInMatch throw, which rolls back
						// the whole batch. Here the key must be a boxed Int32 for the (int) unbox.
						int userID = (int)Membership.GetUser(username).ProviderUserKey;

						pUserId.Value = userID;
						pMatchID.Value = matchID;

						mySqlCommand.ExecuteNonQuery();
					}
				}

				// commit transaction
				mySqlTransaction.Commit();
			}
			catch (Exception ex)
			{
				// se c'è un problema eseguo il rollback
				try 
				{
					mySqlTransaction.Rollback();
				}
				catch{}

				// passo l'eccezione superiore
				throw new Exception(ex.Message, ex);
			}
			finally
			{
				// chiudo sempre la connection
				mySqlConnection.Close();
			}
		}

		/// <summary>
		/// Rimuove un utente da una partita
		/// </summary>
		/// <param name="username">Username dell'utente</param>
		/// <param name="matchID">Id della partita</param>
		public void RemovePlayerFromMatch(string username, int matchID)
		{
			// A user who is not in the match is ignored silently. The check runs on its own
			// connection before this one opens.
			if(IsPlayerInMatch(username, matchID))
			{
				// Create Instance of Connection
				MySqlConnection mySqlConnection = new MySqlConnection(connectionString);

				// Create Command
				MySqlCommand mySqlCommand = new MySqlCommand("DELETE FROM " + Players_TableName + 
					" WHERE UserId = ?UserId AND MatchID = ?MatchID ", mySqlConnection);

				MySqlParameter pUserId = mySqlCommand.Parameters.Add("?UserId", MySqlDbType.Int32);
				MySqlParameter pMatchID = mySqlCommand.Parameters.Add("?MatchID", MySqlDbType.Int32);

				MySqlTransaction mySqlTransaction = null;

				try
				{
					// Open Connection
					mySqlConnection.Open();

					// begin transaction
					mySqlTransaction = mySqlConnection.BeginTransaction();
					// associate transaction with command object
					mySqlCommand.Transaction = mySqlTransaction;

					// The key is unboxed as Int32. A different key type throws
					// InvalidCastException, which is rolled back and rethrown wrapped.
					int userID = (int)Membership.GetUser(username).ProviderUserKey;

					pUserId.Value = userID;
					pMatchID.Value = matchID;

					mySqlCommand.ExecuteNonQuery();
					mySqlTransaction.Commit();
				}
				catch (Exception ex)
				{
					// se c'è un problema eseguo il rollback
					try 
					{
						mySqlTransaction.Rollback();
					}
					catch{}

					// passo l'eccezione superiore
					throw new Exception(ex.Message, ex);
				}
				finally
				{
					// chiudo sempre la connection
					mySqlConnection.Close();
				}
			}
		}

		/// <summary>
		/// Ritorna gli username dei giocatori di una partita ordinati per posizione al tavolo
		/// </summary>
		/// <param name="matchID">Id della partita</param>
		public string[] GetPlayersInMatch(int matchID)
		{
			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);

			// Create Command
			string sqlSelectCommand = String.Format("SELECT `UserId`  FROM `{0}` P INNER JOIN `{1}` M ON P.`MatchID` = M.`MatchID` WHERE M.`MatchID` = ?MatchID ORDER BY P.`TablePosition` ",
				Players_TableName, Match_TableName);
			// The join with the match table drops membership rows whose match row is missing.
			// Ordering by TablePosition returns players in the seat order set by
			// AddPlayersToMatch.
			MySqlCommand mySqlCommand = new MySqlCommand(sqlSelectCommand, mySqlConnection);
			mySqlCommand.Parameters.Add("?MatchID", MySqlDbType.Int32).Value = matchID;

			StringCollection players = new StringCollection();

			MySqlDataReader reader = null;
			try 
			{
				// Open Connection
				mySqlConnection.Open();

				// Execute Command and retrieve results
				reader = mySqlCommand.ExecuteReader();
				while(reader.Read())
				{
					int userID = reader.GetInt32(0);
					// Each user id is resolved back to a name with Membership.GetUser(object), one
					// lookup per row. An id without a membership user raises
					// NullReferenceException, which is wrapped below.
					players.Add(Membership.GetUser((object)userID).UserName);
				}
			}
			catch (Exception ex) 
			{
				// Every failure becomes a ProviderException with the original as inner exception,
				// so callers never get a partial list.
				throw new ProviderException(ex.Message, ex);
			}
			finally 
			{
				if(reader != null)
					reader.Close();

				mySqlConnection.Close();
			}

			// The collection is converted to a plain array. A match with no players gives an empty
			// array.
			string[] playersArray = Utility.ConvertToStringArray(players);
			return playersArray;
		}

		/// <summary>
		/// Ritorna la lista degli amici di un utente
		/// </summary>
		/// <param name="userId">Id dell'utente</param>
		public ArrayList GetUserFriendsList(int userId)
		{
			// Filled with one friend user name per link row, in the order the database returns
			// them.
			ArrayList friends = new ArrayList();

			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);

			MySqlDataReader reader = null;
			try 
			{
				// Create Command
				MySqlCommand mySqlCommand = new MySqlCommand("SELECT UserName FROM " + AspNetUsers_TableName + 
					" U  INNER JOIN " + UserFriendsList_TableName + " UF ON U.UserId = UF.FriendID WHERE UF.UserID = ?UserId ", mySqlConnection);
				// The owner's id is the UserID column of the link table, and FriendID is joined to
				// the user table for the name.
				mySqlCommand.Parameters.Add("?UserId", MySqlDbType.Int32).Value = userId;

				// Open Connection
				mySqlConnection.Open();

				// Execute Command and retrieve results
				reader = mySqlCommand.ExecuteReader();
				while(reader.Read())
				{
					friends.Add(reader.GetString(0));
				}
			}
			catch (Exception ex) 
			{
				// Errors are logged and the names read so far are returned, so an empty list can
				// also mean a failed query.
				VelveMex.Debug.ExceptionLogger.Instance.Log(ex,
					" GetUserFriendsList ");
			}
			finally 
			{
				if(reader != null)
					reader.Close();

				mySqlConnection.Close();
			}
			return friends;
		}

		/// <summary>
		/// Ritorna la lista degli utenti bloccati da un utente
		/// </summary>
		/// <param name="userId">Id dell'utente</param>
		public ArrayList GetUserBlackList(int userId)
		{
			// Blocked user names are collected the same way as friends, from the block-list table.
			ArrayList blackList = new ArrayList();

			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);

			MySqlDataReader reader = null;
			try 
			{
				// Create Command
				MySqlCommand mySqlCommand = new MySqlCommand("SELECT UserName FROM " + AspNetUsers_TableName + 
					" U  INNER JOIN " + UserBlackList_TableName + " UF ON U.UserId = UF.BlackListedID WHERE UF.UserID = ?UserId ", mySqlConnection);
				// BlackListedID is joined to the user table, so each result is the blocked user's
				// name.
				mySqlCommand.Parameters.Add("?UserId", MySqlDbType.Int32).Value = userId;

				// Open Connection
				mySqlConnection.Open();

				// Execute Command and retrieve results
				reader = mySqlCommand.ExecuteReader();
				while(reader.Read())
				{
					blackList.Add(reader.GetString(0));
				}
			}
			catch (Exception ex) 
			{
				VelveMex.Debug.ExceptionLogger.Instance.Log(ex,
					" GetUserBlackList ");
			}
			finally 
			{
				if(reader != null)
					reader.Close();

				mySqlConnection.Close();
			}
			return blackList;
		}

		/// <summary>
		/// Restituisce true se il giocatore è amministratore
		/// </summary>
		public static bool GetUserIsAdmin(string username)
		{
			bool isAdmin = false;
			
			string sqlSelectCommand;

			// ifnull turns a NULL flag into 0. Only a stored value of exactly 1 makes the user an
			// admin.
			sqlSelectCommand = String.Format("SELECT ifnull(isadmin,0) IsAdmin FROM {0} WHERE loweredusername = ?Username", AspNetUsers_TableName);
			
			// Static, so it reads the mySqlConnectionString entry instead of the provider's
			// connection string.
			string connectionString = System.Configuration.ConfigurationManager.ConnectionStrings["mySqlConnectionString"].ConnectionString;

			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);
			
			// Create Command
			MySqlCommand cmd = new MySqlCommand(sqlSelectCommand, mySqlConnection);
			// The lowered name is compared with loweredusername, so the lookup ignores case. A
			// null username throws NullReferenceException here, outside the try.
			cmd.Parameters.Add("?Username", MySqlDbType.VarChar).Value = username.ToLower();

			MySqlDataReader reader = null;
			try 
			{
				// Open Connection
				mySqlConnection.Open();

				// Execute Command and retrieve results
				reader = cmd.ExecuteReader(CommandBehavior.SingleRow);
				if (reader.HasRows)
				{
					reader.Read();

					// ifnull already excludes DBNull, so the numeric comparison decides the
					// result. Values such as 2 count as not admin.
					if(reader["IsAdmin"]!= null && Convert.ToInt32(reader["IsAdmin"]) == 1 )
					{
						isAdmin = true;
					}
				}			
			}
			catch (Exception ex) 
			{
				// Errors are logged and the result stays false, so a failed lookup treats the user
				// as not an admin.
				VelveMex.Debug.ExceptionLogger.Instance.Log(ex,
					"GetUserIsAdmin ");
			}
			finally 
			{
				if(reader != null)
					reader.Close();

				mySqlConnection.Close();
			}
			return isAdmin;
		}

		/// <summary>
		/// Restituisce true if is hidden observer
		/// </summary>
		public static bool GetUserIsHiddenObserver(string username)
		{
			bool isHiddenObserver = false;
			
			string sqlSelectCommand;

			// ifnull maps a NULL flag to 0. The same lowered-name lookup as GetUserIsAdmin.
			sqlSelectCommand = String.Format("SELECT ifnull(ISHiddenObserver,0) ISHiddenObserver FROM {0} WHERE loweredusername = ?Username", AspNetUsers_TableName);
			
			string connectionString = System.Configuration.ConfigurationManager.ConnectionStrings["mySqlConnectionString"].ConnectionString;

			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);
			
			// Create Command
			MySqlCommand cmd = new MySqlCommand(sqlSelectCommand, mySqlConnection);
			cmd.Parameters.Add("?Username", MySqlDbType.VarChar).Value = username.ToLower();

			MySqlDataReader reader = null;
			try 
			{
				// Open Connection
				mySqlConnection.Open();

				// Execute Command and retrieve results
				reader = cmd.ExecuteReader(CommandBehavior.SingleRow);
				if (reader.HasRows)
				{
					reader.Read();

					// Only a value of 1 marks a hidden observer. A missing user row leaves the
					// result false.
					if(reader["IsHiddenObserver"]!= null && Convert.ToInt32(reader["IsHiddenObserver"]) == 1 )
					{
						isHiddenObserver = true;
					}
				}			
			}
			catch (Exception ex) 
			{
				VelveMex.Debug.ExceptionLogger.Instance.Log(ex,
					"GetUserHiddenObserver ");
			}
			finally 
			{
				if(reader != null)
					reader.Close();

				mySqlConnection.Close();
			}
			return isHiddenObserver;
		}

		/// <summary>
		/// is expired user
		/// </summary>
		public static bool IsExpiredUser(string username)
		{
			bool isExpiredUser = false;
			
			string sqlSelectCommand;

			// Joins the member table with the users table on userid and filters by lowered user
			// name.
			sqlSelectCommand = "select ScadenzaData ";
			sqlSelectCommand += "from TblSocio,aspnet_users ";
			sqlSelectCommand += "where TblSocio.userid = aspnet_users.UserId ";
			sqlSelectCommand += "and loweredusername = ?Username ";
			
			string connectionString = System.Configuration.ConfigurationManager.ConnectionStrings["mySqlConnectionString"].ConnectionString;

			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);
			
			// Create Command
			MySqlCommand cmd = new MySqlCommand(sqlSelectCommand, mySqlConnection);
			cmd.Parameters.Add("?Username", MySqlDbType.VarChar).Value = username.ToLower();

			MySqlDataReader reader = null;
			try 
			{
				// Open Connection
				mySqlConnection.Open();

				// Execute Command and retrieve results
				reader = cmd.ExecuteReader(CommandBehavior.SingleRow);
				// A user without a member row is reported as not expired.
				if (reader.HasRows)
				{
					reader.Read();					
					// The stored ScadenzaData text goes through the FormatData helper and
					// Convert.ToDateTime, which parses with the current culture. A date before now
					// marks the user expired. A parse failure is logged and leaves the result
					// false.
					if( Convert.ToDateTime(CalmeTec.DBFunctions.FormatData(Convert.ToString(reader["ScadenzaData"]))) < System.DateTime.Now )
					{
						isExpiredUser = true;
					}
				}			
			}
			catch (Exception ex) 
			{
				VelveMex.Debug.ExceptionLogger.Instance.Log(ex,
					"GetUserIsAdmin ");
			}
			finally 
			{
				if(reader != null)
					reader.Close();

				mySqlConnection.Close();
			}
			return isExpiredUser;
		}

		/// <summary>
		/// get the trial username
		/// </summary>
		public static string GetTrialUsername()
		{
			string trialUsername = "";
			
			string sqlSelectCommand;

			// ifnull makes an empty serials table yield 0 instead of NULL.
			sqlSelectCommand = "SELECT ifnull(Max(aspnet_serialsID),0) FROM aspnet_serials ";
			
			string connectionString = System.Configuration.ConfigurationManager.ConnectionStrings["mySqlConnectionString"].ConnectionString;

			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);
			
			// Create Command
			MySqlCommand cmd = new MySqlCommand(sqlSelectCommand, mySqlConnection);

			// Any failure is swallowed and an empty name is returned.
			try 
			{
				// Open Connection
				mySqlConnection.Open();

				// Execute Command and retrieve results
				int lastValue =  Convert.ToInt32(cmd.ExecuteScalar());        
				// The next guest name is the highest serial id plus one, zero-padded to five
				// digits. A maximum of 41 gives guest_00042 and an empty table gives guest_00001;
				// values above 99999 just get more digits.
				trialUsername = "guest_" +  string.Format("{0:00000}", Convert.ToInt32(lastValue) + 1 );

			}
			catch (Exception) 
			{
			}
			finally 
			{
				mySqlConnection.Close();
			}
			return trialUsername;
		}

		/// <summary>
		/// Update serial number Physical
		/// </summary>
		public static void UpdateSerialNumberPhysical(string username, string serialNumberPhysical)
		{
			string command;

			// Records the physical serial for an existing trial record.
			command = "update aspnet_serials ";
			command = command + "set SerialNumberPhysical = ?SerialNumberPhysical ";
			command = command + "where username = ?Username";
			
			string connectionString = System.Configuration.ConfigurationManager.ConnectionStrings["mySqlConnectionString"].ConnectionString;

			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);
			
			// Create Command
			MySqlCommand cmd = new MySqlCommand(command, mySqlConnection);
			cmd.Parameters.Add("?SerialNumberPhysical", MySqlDbType.VarChar).Value = serialNumberPhysical;
			// Matched on username exactly as passed, not lowered. ValidateTrial passes the
			// username read from the serial record.
			cmd.Parameters.Add("?Username", MySqlDbType.VarChar).Value = username;

			try 
			{
				// Open Connection
				mySqlConnection.Open();

				cmd.ExecuteNonQuery();
			}
			catch (Exception ex) 
			{
				// Failures are logged only. ValidateTrial goes on to ManageTrial whether or not
				// this write succeeded.
				VelveMex.Debug.ExceptionLogger.Instance.Log(ex,
					"UpdateSerialNumberPhysical ");
			}
			finally 
			{
				mySqlConnection.Close();
			}
		}

		/// <summary>
		/// Decides whether a trial serial may play now and updates its record. A serial with Status
		/// 1 stays blocked while the days since BanData are within BanDays. Once past, its ban is
		/// cleared by SerialNumber and one abandon is added. An allowed serial then gets a 15-day
		/// window from FirstAccessData, warning e-mails at 5 and 3 days left, and an abandon check
		/// against the configured limits before its access time and count are recorded. Any
		/// exception returns false.
		/// </summary>
		public static bool ManageTrial(UserSerial userSerial, string hdSerial, string Email, out string username)
		{
			string connectionString = System.Configuration.ConfigurationManager.ConnectionStrings["mySqlConnectionString"].ConnectionString;
			
			int MrktDays = 30;
			DateTime LastAccessData;
			long Days30;
			bool AccessInTrial = false;
			string emailTo = Email;
			username = "";

			try
			{
				// The e-mail stored with the serial record replaces the Email argument for every
				// notice sent from here.
				emailTo = Convert.ToString(userSerial.Email);

				// Status 1 is what BanGuest writes, so this branch handles banned serials.
				if( Convert.ToInt32(userSerial.Status) == 1)
				{
					MrktDays= userSerial.BanDays;
					LastAccessData = userSerial.BanData;

					// Whole days since the ban started. With BanDays 1, a difference of 1 still
					// blocks and the ban lifts once the difference reaches 2.
					Days30 = DateAndTime.DateDiff(DateInterval.Day,
						System.Convert.ToDateTime(LastAccessData), System.DateTime.Now);
					if(Days30 <= MrktDays)
					{
						AccessInTrial = false;
					}
					else
					{
						string command;

						// Clearing the ban resets BanDays and Status to 0, matched on the serial
						// passed in, so the next call skips this branch.
						command = "Update aspnet_serials set ";
						command += "BanDays=0,";
						command += "Status=0 ";
						command = command + " where SerialNumber = ?SerialNumber";
			
						// Create Instance of Connection
						MySqlConnection mySqlConnection = new MySqlConnection(connectionString);
			
						// Open Connection
						mySqlConnection.Open();

						// Create Command
						MySqlCommand cmd = new MySqlCommand(command, mySqlConnection);
						cmd.Parameters.Add("?SerialNumber", MySqlDbType.VarChar).Value = hdSerial;

						// update the Trial data
						cmd.ExecuteNonQuery();
						cmd.Dispose();
						// close
						mySqlConnection.Close();

						// Lifting a ban also adds one abandon for the record's username, which the
						// abandon limits below then see.
						AddGuestAbbandon(userSerial.Username);
						AccessInTrial = true;

					}
				}
				else
				{
					// A serial that is not banned goes straight to the trial-window check.
					AccessInTrial = true;
				}

				if(AccessInTrial)
				{
					// The trial length is fixed at 15 days from FirstAccessData.
					MrktDays = 15;

					LastAccessData= userSerial.FirstAccessData;

					Days30 = DateAndTime.DateDiff(DateInterval.Day, 
						System.Convert.ToDateTime(LastAccessData), System.DateTime.Now);
					int AccessTimes = userSerial.AccessTimes;

					// Days left in the trial: 12 days after first access gives 15 - 12 = 3 and
					// sends the 3-day notice, and 10 days gives 5. The notice goes out on every
					// access made on such a day.
					int SendMrktDays= (int)(MrktDays-(int)Days30);
					if(SendMrktDays==3 || SendMrktDays==5)
					{
						SendEmailNotify((int)SendMrktDays,  emailTo);
					}
					// 15 or more days means the trial has expired: notice code 0 is sent and
					// access is denied.
					if(Days30>=MrktDays)
					{
						SendEmailNotify(0,  emailTo);
						AccessInTrial = false;
					}
					else
					{

						username = userSerial.Username;
						// Abandons are counted per username, read from the serial record by
						// GetGuestAbbandon.
						int Abbandons = GetGuestAbbandon(username);

						// These initial values are overwritten by GetFirstSecondBan, whose own
						// fallback is also 8 and 12.
						int FirstBan = 8;
						int SecondBan = 12;
						GetFirstSecondBan(out FirstBan,out SecondBan); 

						// Only exactly FirstBan abandons triggers the 1-day ban. With the fallback
						// limits, 8 abandons bans for a day, 9 to 12 pass, and 13 or more bans for
						// 10000 days.
						if(Abbandons == FirstBan)
						{
							BanGuest(username, 1);
							SendEmailNotify(-5, emailTo);
							AccessInTrial = false;
						}
						else if(Abbandons > SecondBan)
						{
							BanGuest(username, 10000);
							SendEmailNotify(-8, emailTo);
							AccessInTrial = false;
						}
						else
						{
							//esegue l'update
							string command;

							command = "Update aspnet_serials set ";
							command += "LastAccessData=now(),";
							// AccessTimes comes from the record read earlier and is written back
							// plus one, formatted into the SQL as an integer. LastAccessData is
							// set to the database's now().
							command += "AccessTimes=" + (AccessTimes+1) + " ";
							command = command + " where SerialNumber = ?SerialNumber";
			
							// Create Instance of Connection
							MySqlConnection mySqlConnection = new MySqlConnection(connectionString);
			
							// Open Connection
							mySqlConnection.Open();

							// Create Command
							MySqlCommand cmd = new MySqlCommand(command, mySqlConnection);
							cmd.Parameters.Add("?SerialNumber", MySqlDbType.VarChar).Value = hdSerial;

							// update the Trial data
							cmd.ExecuteNonQuery();
							AccessInTrial = true;
							cmd.Dispose();
							// close
							mySqlConnection.Close();
						}
					}
				}
		
				// Reached on every path that did not throw. The result reflects the last decision
				// made above.
				return AccessInTrial;
			}
			catch
			{
				// Any exception, including a failed update or e-mail lookup, denies access without
				// logging.
				return false;
			}
		}

		/// <summary>
		/// get the trialer data
		/// </summary>
		public static UserSerial GetTrialerBySerial(string hdSerial)
		{
			// Returned unchanged when the lookup fails, so callers always get a UserSerial and
			// never null.
			UserSerial userSerial = new UserSerial();

			MySqlDataReader reader = null;
			
			string sqlSelectCommand = "Select * from aspnet_serials where SerialNumber = ?SerialNumber";
			
			string connectionString = System.Configuration.ConfigurationManager.ConnectionStrings["mySqlConnectionString"].ConnectionString;

			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);
			
			// Create Command
			MySqlCommand cmd = new MySqlCommand(sqlSelectCommand, mySqlConnection);
			cmd.Parameters.Add("?SerialNumber", MySqlDbType.VarChar).Value = hdSerial;

			try 
			{
				// Open Connection
				mySqlConnection.Open();

				// Execute Command and retrieve results
				reader = cmd.ExecuteReader(CommandBehavior.SingleRow);
				// The reader is passed to the UserSerial constructor unread. A constructor failure
				// is swallowed and the default object is kept.
				userSerial = new UserSerial(reader);
			}
			catch 
			{
			}
			finally 
			{
				if(reader != null) reader.Close();
				mySqlConnection.Close();
			}
			return userSerial;
		}

		/// <summary>
		/// Entry point for trial access. It splits the incoming serial text into a primary and an
		/// optional second serial, finds the matching serial record by either one, records a
		/// missing physical serial, and passes the rest of the decision to ManageTrial. When
		/// neither serial is known, a new guest record is inserted, a welcome notice is sent and
		/// access is granted. Errors after the split are logged and the access decision reached so
		/// far is returned.
		/// </summary>
		public static bool ValidateTrial(string hdSerial, string Email, out string username)
		{
			string connectionString = System.Configuration.ConfigurationManager.ConnectionStrings["mySqlConnectionString"].ConnectionString;
			
			bool AccessInTrial = false;
			username = "";

			string[] hdSerialSplit;

			// Removes the wrapping markers and splits on the separator, dropping empty pieces.
			// "<HDSerial>A**|**B<\HDSerial>" gives A and B, and input without a separator gives
			// only A.
			hdSerialSplit = hdSerial.Replace("<HDSerial>", "").Replace(@"<\HDSerial>","").Split(new string[]{"**|**"},StringSplitOptions.RemoveEmptyEntries);
			string tmpSerial = "";
			string tmpSerialOriginal = "";
			// Input that leaves no pieces is rejected at once.
			if(hdSerialSplit.Length>0)
			{
				tmpSerial += hdSerialSplit[0];
			}
			else
			{
				return false;
			}
			if(hdSerialSplit.Length>1)
			{
				tmpSerialOriginal += hdSerialSplit[1];
			}

			hdSerial = tmpSerial;

			// Looked up with the first piece, before hdSerial may be replaced below.
			UserSerial userSerial = GetTrialerBySerial(hdSerial);

			try
			{
				// When decrypting the first piece yields an empty string, the second piece is used
				// as the physical serial instead. Decryption errors leave hdSerial unchanged.
				if(CalmeTec.Crypto.Decrypt(hdSerial)=="")
				{
					hdSerial = tmpSerialOriginal;
				}
			}
			catch
			{
			}
			try
			{
				// An empty Username means no record matched the first piece.
				if(userSerial.Username != "")
				{
					// A record without a physical serial gets the current one stored once. Records
					// that already have one keep it.
					if(userSerial.SerialNumberPhysical.Trim()=="")
					{
						userSerial.SerialNumberPhysical = hdSerial;	
						UpdateSerialNumberPhysical(userSerial.Username,userSerial.SerialNumberPhysical);					
					}
					
					AccessInTrial = 
						ManageTrial(userSerial, hdSerial, Email, out username);
				}
				else
				{
					// Second attempt: the record is looked up by the second piece, and that piece
					// is passed to ManageTrial as the serial to update.
					userSerial = GetTrialerBySerial(tmpSerialOriginal);
					if(userSerial.Username != "")
					{
						if(userSerial.SerialNumberPhysical.Trim()=="")
						{
							userSerial.SerialNumberPhysical = hdSerial;	
							UpdateSerialNumberPhysical(userSerial.Username,userSerial.SerialNumberPhysical);					
						}
					
						AccessInTrial = 
							ManageTrial(userSerial, tmpSerialOriginal,Email, out username);
					}
					else
					{
						// new trial
						string strEmail = Email;
						
						// A fresh guest name is derived from the highest serial id. It is empty if
						// that lookup failed.
						username = GetTrialUsername();

						string savedSerial = "";
						// The stored SerialNumber is the physical serial when one is present,
						// otherwise the second piece.
						if(hdSerial.Trim() != "")
						{
							savedSerial = hdSerial;
						}
						else
						{
							savedSerial = tmpSerialOriginal;
						}
						string command = "";

						// The new record starts with AccessTimes 1, BanDays 0 and Status 0, with
						// all timestamps set to now(). SerialNumber gets savedSerial and
						// SerialNumberPhysical gets hdSerial.
						command = "Insert into aspnet_serials (SerialNumber,SerialNumberPhysical,FirstAccessData,";
						command += "LastAccessData,AccessTimes,BanData,BanDays,Status,Username,Email)";
						command += " values (";
						command += "?SerialNumber,";
						command += "?SerialNumberPhysical,";
						command += "now(),";
						command += "now(),";
						command += "1,";
						command += "now(),";
						command += "0,";
						command += "0,";
						command += "?Username,";
						command += "?Email)";

			
						// Create Instance of Connection
						MySqlConnection mySqlConnection = new MySqlConnection(connectionString);
			
						// Open Connection
						mySqlConnection.Open();

						// Create Command
						MySqlCommand cmd = new MySqlCommand(command, mySqlConnection);
						cmd.Parameters.Add("?SerialNumber", MySqlDbType.VarChar).Value = savedSerial;
						cmd.Parameters.Add("?SerialNumberPhysical", MySqlDbType.VarChar).Value = hdSerial;
						cmd.Parameters.Add("?Username", MySqlDbType.VarChar).Value = username.ToLower();
						cmd.Parameters.Add("?Email", MySqlDbType.VarChar).Value = strEmail.ToLower();

						// add the Trial row
						cmd.ExecuteNonQuery();

						AccessInTrial = true;
				
						// Notice code -1 selects the welcome template and subject in
						// SendEmailNotify. The Email argument is used because no record existed
						// before this insert.
						SendEmailNotify(-1,   Email);



						cmd.Dispose();
						// close
						mySqlConnection.Close();
					}
				}
			}
			catch( Exception ex)
			{
				// The error is logged and the current AccessInTrial value is returned. If the
				// insert succeeded before a later failure, access is still granted.
				VelveMex.Debug.ExceptionLogger.Instance.Log(ex,
					"ValidateTrial ");

			}
			return AccessInTrial;
		}


		/// <summary>
		/// return first and second bans
		/// </summary>
		protected static void GetFirstSecondBan(out int FirstBan,out int SecondBan)
		{
			try
			{
				ChannelEventArgs channelEventArgs = new ChannelEventArgs();
				// Version.config is read from the directory of the assembly that defines
				// ChannelEventArgs. The instance exists only to reach that assembly.
				FileStream fsReadXml = new FileStream(Path.GetDirectoryName(
					channelEventArgs.GetType().Assembly.Location)
					+ "\\Version.config", FileMode.Open, FileAccess.Read,FileShare.ReadWrite);
				ConfigXmlDocument xmlSettings = new ConfigXmlDocument();
				// A null XmlResolver stops the document from fetching external resources while it
				// loads.
				xmlSettings.XmlResolver = null;
				xmlSettings.Load(fsReadXml);

				// Only the first FirstBan and SecondBan elements are used, each through its value
				// attribute.
				XmlNode nodeFirstBan= xmlSettings.GetElementsByTagName("FirstBan")[0];
				XmlNode nodeSectodBan= xmlSettings.GetElementsByTagName("SecondBan")[0];

				FirstBan = Convert.ToInt32(nodeFirstBan.Attributes["value"].Value) ;
				SecondBan = Convert.ToInt32(nodeSectodBan.Attributes["value"].Value);

				xmlSettings = null;
				fsReadXml.Close();
				channelEventArgs = null;
			}
			catch (Exception ex)
			{
				// Any failure, from a missing file to a missing element or attribute, falls back
				// to 8 and 12 and is logged.
				FirstBan = 8;
				SecondBan = 12;
				VelveMex.Debug.ExceptionLogger.Instance.Log(ex,
					"GetFirstSecondBan");
			}
		}
		/// <summary>
		/// Add guest abbandon
		/// </summary>
		public static void AddGuestAbbandon(string username)
		{
			string command;

			command = "update aspnet_serials ";
			// The increment happens in SQL, so each call adds exactly one. Rows are matched on
			// username exactly as passed.
			command += "set Abandon = Abandon +1 ";
			command = command + "where username = ?Username";
			
			string connectionString = System.Configuration.ConfigurationManager.ConnectionStrings["mySqlConnectionString"].ConnectionString;

			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);
			
			// Create Command
			MySqlCommand cmd = new MySqlCommand(command, mySqlConnection);
			cmd.Parameters.Add("?Username", MySqlDbType.VarChar).Value = username;

			try 
			{
				// Open Connection
				mySqlConnection.Open();

				cmd.ExecuteNonQuery();
			}
			catch (Exception ex) 
			{
				// Failures are logged only. ManageTrial goes on and grants access even if this
				// increment was lost.
				VelveMex.Debug.ExceptionLogger.Instance.Log(ex,
					"AddGuestAbbandon ");
			}
			finally 
			{
				mySqlConnection.Close();
			}
		}
		/// <summary>
		/// Remove guest Abbandon
		/// </summary>
		public static void RemoveGuestAbbandon(string username)
		{
			string command;

			command = "update aspnet_serials ";
			command += "set Abandon = Abandon - 1 ";
			// The Abandon>0 condition keeps the counter from going below zero. A user at 0 is left
			// unchanged.
			command = command + "where username = ?Username and Abandon>0";
			
			string connectionString = System.Configuration.ConfigurationManager.ConnectionStrings["mySqlConnectionString"].ConnectionString;

			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);
			
			// Create Command
			MySqlCommand cmd = new MySqlCommand(command, mySqlConnection);
			cmd.Parameters.Add("?Username", MySqlDbType.VarChar).Value = username;

			try 
			{
				// Open Connection
				mySqlConnection.Open();

				cmd.ExecuteNonQuery();
			}
			catch (Exception ex) 
			{
				VelveMex.Debug.ExceptionLogger.Instance.Log(ex,
					"RemoveGuestAbbandon");
			}
			finally 
			{
				mySqlConnection.Close();
			}
		}

		/// <summary>
		/// Get guest Abbandon count
		/// </summary>
		public static int GetGuestAbbandon(string username)
		{
			int AbbandonCount = 0;
			
			string sqlSelectCommand;

			// ifnull maps a NULL counter to 0. A username with no row makes ExecuteScalar return
			// null, which Convert.ToInt32 also turns into 0.
			sqlSelectCommand = "select ifnull(Abandon,0) ";
			sqlSelectCommand += "from aspnet_serials ";
			sqlSelectCommand = sqlSelectCommand + "where username = ?Username";
			
			string connectionString = System.Configuration.ConfigurationManager.ConnectionStrings["mySqlConnectionString"].ConnectionString;

			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);
			
			// Create Command
			MySqlCommand cmd = new MySqlCommand(sqlSelectCommand, mySqlConnection);
			cmd.Parameters.Add("?Username", MySqlDbType.VarChar).Value = username;

			try 
			{
				// Open Connection
				mySqlConnection.Open();

				AbbandonCount = Convert.ToInt32(cmd.ExecuteScalar());
				
			}
			catch (Exception ex) 
			{
				// Errors are logged and 0 is returned, which ManageTrial treats as no abandons.
				VelveMex.Debug.ExceptionLogger.Instance.Log(ex,
					"AddGuestAbbandon ");
			}
			finally 
			{
				mySqlConnection.Close();
			}
			return AbbandonCount;
		}
		
		/// <summary>
		/// ban the guest
		/// </summary>
		public static void BanGuest(string username, int Days)
		{
			string command;

			command = "Update aspnet_serials set ";
			command += "BanData=now(),";
			// Days is formatted into the SQL as an integer; ManageTrial passes 1 or 10000. Status
			// 1 makes ManageTrial check BanData and BanDays on the next access.
			command += "BanDays=" + Days + ",";
			command += "Status=1 ";
			command = command + " where username = ?Username";
			
			string connectionString = System.Configuration.ConfigurationManager.ConnectionStrings["mySqlConnectionString"].ConnectionString;

			// Create Instance of Connection
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);
			
			// Create Command
			MySqlCommand cmd = new MySqlCommand(command, mySqlConnection);
			cmd.Parameters.Add("?Username", MySqlDbType.VarChar).Value = username;

			try 
			{
				// Open Connection
				mySqlConnection.Open();

				cmd.ExecuteNonQuery();
			}
			catch (Exception ex) 
			{
				// Failures are only logged. ManageTrial still denies access for this call even if
				// the ban was not stored.
				VelveMex.Debug.ExceptionLogger.Instance.Log(ex,
					"AddGuestAbbandon ");
			}
			finally 
			{
				mySqlConnection.Close();
			}
		}


		/// <summary>
		/// Send the email if the user want 
		/// </summary>
		private static void SendEmailNotify(int MrktDays, string EmailTo)
		{
			try
			{
				string pathToEmail="";

				// Templates are read from an Emails folder next to the assembly that defines
				// PlayerDataGateway.
				pathToEmail = Path.GetDirectoryName(typeof(PlayerDataGateway).Assembly.Location);
								
				// The code selects the template: -1 is the welcome, -5 and -8 the two ban notices,
				// 0 the expiry notice, 3 the three-day warning, and any other value, such as 5,
				// the five-day warning.
				if(MrktDays == -1)
				{
					pathToEmail += "\\Emails\\Welcome.htm";
				}
				else if(MrktDays == -5)
				{
					pathToEmail += "\\Emails\\Ban5.htm";
				}
				else if(MrktDays == -8)
				{
					pathToEmail += "\\Emails\\Ban8.htm";
				}
				else if(MrktDays == 0)
				{
					pathToEmail += "\\Emails\\TrialExpired.htm";
				}
				else if(  MrktDays == 3)
				{
					pathToEmail += "\\Emails\\TrialExpiring3.htm";
				}
				else 
				{
					pathToEmail += "\\Emails\\TrialExpiring5.htm";
				}

				StreamReader sr = new StreamReader(pathToEmail);
				string strBody;
				strBody= sr.ReadToEnd();
				sr.Close();

				// The |**DAYS**| marker in the template is replaced by the code with a space on
				// each side, so a 3-day warning shows " 3 ".
				strBody = strBody.Replace("|**DAYS**|", " " + MrktDays + " ");

				CalmeTec.Mail logMail = new CalmeTec.Mail();
			
				// The sender address and SMTP server come from the sendEmail and smtpServer
				// appSettings entries.
				logMail.EmailFrom = System.Configuration.ConfigurationManager.AppSettings["sendEmail"];
				logMail.EmailTo = EmailTo;



				// The subject follows the same codes, except that 3 and 5 share the branch that
				// puts the day count into the text.
				if(MrktDays == -1)
				{
					logMail.EmailSubjet = "LorraNor : Benvenuto nella nostra community";
				}
				else if(MrktDays == -5)
				{
					logMail.EmailSubjet = "LorraNor : Avviso ban per abbandono";
				}
				else if(MrktDays == -8)
				{
					logMail.EmailSubjet = "LorraNor : Espulsione per abbandono";
				}
				else if(MrktDays == 0)
				{
					logMail.EmailSubjet = "LorraNor : Il periodo di valutazione è scaduto";
				}
				else 
				{
					logMail.EmailSubjet = "LorraNor : Il periodo di valutazione scade tra " + MrktDays + " giorni ";
										
				}

				
				logMail.EmailBody = strBody;
				logMail.EmailServer = System.Configuration.ConfigurationManager.AppSettings["smtpServer"];
		 
				// Any failure, from a missing template to a send error, is swallowed, so a notice
				// never changes the trial decision.
				logMail.EmailSend(true);
			}
			catch(Exception)
			{
			}
		}

		/// <summary>
		/// return level starting date as DateTime
		/// </summary>
		///<param name="LevelStartDate">start date for level</param>
		public static void GetLevelStartDate(out DateTime LevelStartDate)
		{
			try
			{
				ChannelEventArgs channelEventArgs = new ChannelEventArgs();
				FileStream fsReadXml = new FileStream(Path.GetDirectoryName(
					   channelEventArgs.GetType().Assembly.Location)
					   + "\\Version.config", FileMode.Open, FileAccess.Read,FileShare.ReadWrite);
				ConfigXmlDocument xmlSettings = new ConfigXmlDocument();
				xmlSettings.XmlResolver = null;
				xmlSettings.Load(fsReadXml);

				// Same Version.config lookup as GetFirstSecondBan, reading the value attribute of
				// the first LevelStartDate element.
				XmlNode nodeLevelStartDate= xmlSettings.GetElementsByTagName("LevelStartDate")[0];

				// Parsed with Convert.ToDateTime, which uses the current culture.
				LevelStartDate = Convert.ToDateTime( nodeLevelStartDate.Attributes["value"].Value) ;
				xmlSettings = null;
				fsReadXml.Close();
				channelEventArgs = null;
			}
			catch (Exception ex)
			{
				// On any failure the start date falls back to the current local time, and the
				// error is logged.
				LevelStartDate = System.DateTime.Now;
				VelveMex.Debug.ExceptionLogger.Instance.Log(ex,
					"GetLevelStartDate");
			}
		}

		/// <summary>
		/// read the levels 
		/// </summary>
		public SortedList<Int32,Level> GetLevels()
		{                                                                                                                     
			// Uses the instance connection string, so Initialize must have found the provider.
			MySqlConnection mySqlConnection = new MySqlConnection(connectionString);
			
			// Create Command
			MySqlCommand mySqlCommand = new MySqlCommand(	String.Format("SELECT *  FROM `{0}` ORDER BY `MAxPoints` ", 
				"TblLevel"), mySqlConnection);

			// SortedList keys by MaxPoints, so levels come out in ascending MaxPoints order
			// whatever order the query returns.
			SortedList<Int32,Level> levels = new SortedList<Int32,Level>();

			MySqlDataReader reader = null;
			try 
			{
				// Open Connection
				mySqlConnection.Open();

				// Execute Command and retrieve results
				reader = mySqlCommand.ExecuteReader();
				while(reader.Read())
				{
					// Columns are read by position, the first four of TblLevel in table order, and
					// passed to the Level constructor in that order.
					Level lev = new Level(Convert.ToInt32(reader[0]),
						Convert.ToInt32(reader[1]),
						Convert.ToString(reader[2]),
						Convert.ToString(reader[3]));
					// A second level with the same MaxPoints makes SortedList.Add throw
					// ArgumentException, which is wrapped in a ProviderException below.
					levels.Add(lev.MaxPoints,lev);
				}				
			}
			catch (Exception ex) 
			{
				// Any failure becomes a ProviderException, so callers never receive a partial
				// level list.
				throw new ProviderException(ex.Message, ex);
			}
			finally 
			{
				if(reader != null)
					reader.Close();

				mySqlConnection.Close();
			}
			return levels;
		}
		#endregion

	}
}
