/*
 * Reads and writes match rows and their player links in a MySQL database, scoping most match
 * queries to one game ID. The constructor runs Initialize. Initialize takes the connection string
 * from the default GameConfiguration provider and sets GameName, whose setter gets the game ID
 * from GameDataGateway. Every other method depends on those two values. Each method opens its own
 * connection, runs parameterized commands, rethrows MySqlException and closes the connection in a
 * finally block. Player membership goes through PlayerDataGateway, and a separate group of methods
 * keeps per-user "left match" records in TblUserLeavedMatch.
 */
using System;
using System.Collections;
using System.Configuration.Provider;
using System.Data;
using MySql.Data.MySqlClient;
using System.Web.Security;

using Ixlarix.GameManagement.Types;

namespace Ixlarix.GameManagement.Gateways
{
	/// <summary>
	/// Data access for matches and the players taking part in them.
	/// </summary>
	public class MatchDataGateway
	{
		/// <summary>
		/// Taken from the provider's "connectionString" attribute in Initialize; it stays unset
		/// when no provider is found.
		/// </summary>
		private string connectionString;

		/// <summary>
		/// Written into new match rows and used in the WHERE clause of update, delete, status and
		/// model lookups. It is set by the GameName setter, or forced to 1 when Initialize throws.
		/// </summary>
		private int gameID;

		/// <summary>
		/// Table names are concatenated into the SQL text rather than bound as parameters, because
		/// identifiers can't be parameterized.
		/// </summary>
		private static readonly string Match_TableName = "match";
		private static readonly string Players_TableName = "playersinmatch";

		private string pGameName;

		/// <summary>
		/// Handles every read and write of the player-to-match links for this class.
		/// </summary>
		private PlayerDataGateway playerDataGateway;
		private GameDataGateway gameDataGateway;

		/// <summary>
		/// Assigning a name has a side effect: the game ID is created or looked up, so
		/// gameDataGateway must already exist.
		/// </summary>
		public string GameName
		{
			set 
			{ 
				pGameName = value;
				// CreateGame receives the name and an empty second argument, and its returned ID
				// becomes the gameID used by all later queries.
				gameID = gameDataGateway.CreateGame(pGameName, string.Empty);
			}

			get
			{
				return pGameName;
			}
		}

		public MatchDataGateway()
		{
			Initialize();
		}

		public void Initialize()
		{
			try 
			{
				GameConfiguration config = GameConfiguration.GetConfig();
				// When the provider lookup yields null, the branch below is skipped and both
				// connectionString and gameDataGateway stay unset.
				Provider provider = (Provider)config.Providers[config.DefaultProvider];

				// Created before the provider check so player operations have a gateway even
				// without a provider.
				playerDataGateway = new PlayerDataGateway();
				
				if (provider != null) 
				{
					connectionString = provider.Attributes["connectionString"];
					
					gameDataGateway = new GameDataGateway(connectionString);
					
					// Must come after gameDataGateway is created, because the GameName setter
					// calls it.
					GameName = provider.Attributes["gameName"];
				}
			}
			catch
			{
				// Any exception from the block above, including one from CreateGame, falls back to
				// game 1. Fields assigned before the throw keep their values.
				gameID = 1;
			}
		}
		
		/// <summary>
		/// Returns the match of the first username, in array order, that has a row in the players
		/// table, or -1 if none does or the array is empty. For example, with ["a","b"], where a
		/// has no row and b is in match 7, the result is 7.
		/// </summary>
		public int GetMatchId(string[] usernames)
		{
			int matchId = -1;
			
			MySqlConnection connection =
				new MySqlConnection(connectionString);

			string command = string.Format("SELECT `MatchID` FROM `{0}` WHERE `UserId` = " + "?UserId ", Players_TableName);
			
			MySqlCommand mySqlCommand =
				new MySqlCommand(command, connection);

			MySqlDataReader reader = null;
			
			try
			{
				connection.Open();
				
				foreach(string username in usernames)
				{
					// The same command is reused for every user, so the previous user id parameter
					// is cleared before a new one is added.
					mySqlCommand.Parameters.Clear();
					// Usernames are resolved through Membership, and the provider key is bound as
					// an Int32 user id.
					mySqlCommand.Parameters.Add("?UserId", 
						MySqlDbType.Int32).Value = Membership.GetUser(username).ProviderUserKey;

					// SingleRow means a user linked to several matches yields only the first row
					// returned.
					reader = mySqlCommand.ExecuteReader(CommandBehavior.SingleRow);
					
					if (reader.HasRows)  
					{
						reader.Read();
						
						matchId = reader.GetInt32(0);
						
						// Breaking out leaves this reader open; the finally block closes it.
						break;
					}

					// The reader must be closed before the next ExecuteReader on the same
					// connection.
					reader.Close();
				}
			}
			catch (MySqlException mySqlEx) 
			{ 
				throw mySqlEx; 
			}
			finally
			{
				if (reader != null)
					reader.Close();
	
				connection.Close();
			}
				
			return matchId;
		}

		/// <summary>
		/// Inserts a match row for the current game, reads its generated ID and then links the
		/// given users to it. Returns the new match ID.
		/// </summary>
		public int CreateMatch(string[] usernames, string model, DateTime date,
			MatchStatus status, MatchType type, MatchSetType setType, string matchName)
		{
			int matchId = -1;

			MySqlConnection connection =
				new MySqlConnection(connectionString);

			MySqlCommand mySqlCommand =
				new MySqlCommand(
					"INSERT INTO `" + Match_TableName + "` (`GameID`, `Date`, `MatchStatus`, `Model`, `MatchType`, `MatchSetType`, `MatchName`) " + 
					" VALUES (?GameID, ?Date, ?MatchStatus, ?Model, ?MatchType, ?MatchSetType, ?MatchName)",
					connection);

			mySqlCommand.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
			mySqlCommand.Parameters.Add("?Date", MySqlDbType.DateTime).Value = date;
			mySqlCommand.Parameters.Add("?MatchStatus", MySqlDbType.Int32).Value = status;
			mySqlCommand.Parameters.Add("?Model", MySqlDbType.VarString).Value = model;
			mySqlCommand.Parameters.Add("?MatchType", MySqlDbType.Int32).Value = (int)type;
			mySqlCommand.Parameters.Add("?MatchSetType", MySqlDbType.Int32).Value = (int)setType;
			mySqlCommand.Parameters.Add("?MatchName", MySqlDbType.VarChar).Value = matchName;
			

			try
			{
				connection.Open();

				int rows = mySqlCommand.ExecuteNonQuery();

				// if the provider was unable to insert the match,
				// raise an exception
				if (rows < 0)
				{
					throw new ProviderException("Impossibile creare il match");
				}
				
				//Retrieve the MatchID of the new match
				mySqlCommand = new MySqlCommand("SELECT LAST_INSERT_ID()", connection);
				// LAST_INSERT_ID is tracked per connection, so it has to be read on the connection
				// that ran the insert, before that connection closes.
				matchId = Convert.ToInt32(mySqlCommand.ExecuteScalar());

				if (matchId < 0)
				{
					throw new ProviderException("Impossibile restituire il match ID");
				}
				else
				{
					// Players are linked only after the match ID is known. The match row is
					// already inserted at this point, and this method does not remove it if this
					// call throws.
					playerDataGateway.AddPlayersToMatch(usernames, matchId);			
				}
			}
			catch (MySqlException mySqlEx) 
			{ 
				throw mySqlEx;
			}
			finally
			{
				connection.Close();
			}

			return matchId;
		}
		
		/// <summary>
		/// Overwrites the date, status and model of one match in the current game, then replaces
		/// its whole player list by removing all links and adding the given usernames.
		/// </summary>
		public void UpdateMatch(int matchId, string[] usernames, string model, 
			DateTime date, MatchStatus status)
		{
			MySqlConnection connection =
				new MySqlConnection(connectionString);

			MySqlCommand mySqlCommand =
				new MySqlCommand("UPDATE `" + Match_TableName + "` SET " +
				"`Date` = ?Date, `MatchStatus` = ?MatchStatus, " + 
				"`Model` = ?Model " + 
				"WHERE `GameID` = ?GameID AND `MatchID` = ?MatchID",
				connection);

			mySqlCommand.Parameters.Add("?Date", MySqlDbType.DateTime).Value = date;
			mySqlCommand.Parameters.Add("?MatchStatus", MySqlDbType.Int32).Value = status;
			mySqlCommand.Parameters.Add("?Model", MySqlDbType.VarString).Value = model;
			mySqlCommand.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
			mySqlCommand.Parameters.Add("?MatchID", MySqlDbType.Int32).Value = matchId;

			try
			{
				connection.Open();

				// When no row matches, the count is 0 rather than negative, so no exception is
				// raised and the player list is still replaced.
				int rows = mySqlCommand.ExecuteNonQuery();

				// if the provider was unable to update the match,
				// raise an exception
				if (rows < 0)
				{
					throw new ProviderException(
						"Non è possibile aggiornare il match");
				}
				
				//Remove old players from match
				playerDataGateway.RemovePlayersFromMatch(matchId);
			
				//Insert new players
				playerDataGateway.AddPlayersToMatch(usernames, matchId);
			}
			catch (MySqlException mySqlEx) 
			{ 
				throw mySqlEx;
			}
			finally
			{
				connection.Close();
			}
		}

		/// <summary>
		/// Deletes a match in the current game after first removing its player links, so no links
		/// to the deleted row remain.
		/// </summary>
		public void DeleteMatch(int matchId)
		{
			MySqlConnection connection =
				new MySqlConnection(connectionString);

			MySqlCommand mySqlCommand =
				new MySqlCommand("DELETE FROM `" + Match_TableName +
				"` WHERE `GameID` = ?GameID AND `MatchID` = ?MatchID",
				connection);

			mySqlCommand.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
			mySqlCommand.Parameters.Add("?MatchID", MySqlDbType.Int32).Value = matchId;

			try
			{
				connection.Open();
				
				//Delete players in match
				playerDataGateway.RemovePlayersFromMatch(matchId);

				int rows = mySqlCommand.ExecuteNonQuery();

				// if the provider was unable to delete the match,
				// raise an exception
				if (rows < 0)
				{
					throw new ProviderException(
						"Non è possibile cancellare il match");
				}
			}
			catch (MySqlException mySqlEx) 
			{ 
				throw mySqlEx;
			}
			finally
			{
				connection.Close();
			}
		}

		/// <summary>
		/// Returns the stored status cast to MatchStatus, or Suspended when no row matches the game
		/// and match IDs.
		/// </summary>
		public MatchStatus GetMatchStatus(int matchId)
		{
			MatchStatus matchStatus = MatchStatus.Suspended;

			MySqlConnection connection =
				new MySqlConnection(connectionString);

			MySqlCommand mySqlCommand =
				new MySqlCommand("SELECT `MatchStatus` FROM `" + Match_TableName + 
				"` WHERE `GameID` = ?GameID AND `MatchID` = ?MatchID",
				connection);

			mySqlCommand.Parameters.Add("?MatchStatus", MySqlDbType.Int32).Value = matchStatus;
			mySqlCommand.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
			mySqlCommand.Parameters.Add("?MatchID", MySqlDbType.Int32).Value = matchId;
			
			MySqlDataReader reader = null;
			
			try
			{
				connection.Open();

				reader = mySqlCommand.ExecuteReader(CommandBehavior.SingleRow);

				if (reader.HasRows)  
				{
					reader.Read();
					
					matchStatus = (MatchStatus)reader.GetInt32(0);
				}
			}
			catch (MySqlException mySqlEx) 
			{ 
				throw mySqlEx; 
			}
			finally
			{
				if (reader != null)
					reader.Close();
	
				connection.Close();
			}

			return matchStatus;
		}

		/// <summary>
		/// Returns the stored model text, or an empty string when no row matches the game and match
		/// IDs.
		/// </summary>
		public string GetMatchModel(int matchId)
		{
			string model = string.Empty;

			MySqlConnection connection =
				new MySqlConnection(connectionString);

			MySqlCommand mySqlCommand =
				new MySqlCommand("SELECT `Model` FROM `" + Match_TableName + 
				"` WHERE `GameID` = ?GameID AND `MatchID` = ?MatchID",
				connection);

			mySqlCommand.Parameters.Add("?GameID", MySqlDbType.Int32).Value = gameID;
			mySqlCommand.Parameters.Add("?MatchID", MySqlDbType.Int32).Value = matchId;

			MySqlDataReader reader = null;
			
			try
			{
				connection.Open();

				reader = mySqlCommand.ExecuteReader(CommandBehavior.SingleRow);

				if (reader.HasRows)  
				{
					reader.Read();
					
					model = reader.GetString(0);
				}
			}
			catch (MySqlException mySqlEx) 
			{ 
				throw mySqlEx; 
			}
			finally
			{
				if (reader != null)
					reader.Close();
	
				connection.Close();
			}

			return model;
		}

		/// <summary>
		/// The query filters on Suspended status only, with no GameID condition, so it spans every
		/// game in the table.
		/// </summary>
		public ArrayList GetAllSuspendedMatches()
		{
			ArrayList model = new ArrayList();

			MySqlConnection connection =
				new MySqlConnection(connectionString);

			MySqlCommand mySqlCommand =
				new MySqlCommand("SELECT `Model` FROM `" + Match_TableName + 
				"` WHERE `MatchStatus` = ?MatchStatus",
				connection);

			mySqlCommand.Parameters.Add("?MatchStatus", MySqlDbType.Int32).Value = MatchStatus.Suspended;

			MySqlDataReader reader = null;
			
			try
			{
				connection.Open();

				reader = mySqlCommand.ExecuteReader();

				while(reader.Read())
				{
					
				}
			}
			catch (MySqlException mySqlEx) 
			{ 
				throw mySqlEx; 
			}
			finally
			{
				if (reader != null)
					reader.Close();
	
				connection.Close();
			}

			return model;
		}

		/// <summary>
		/// Same query shape as the suspended lookup but for Completed status, again across all
		/// games.
		/// </summary>
		public ArrayList GetAllCompletedMatches()
		{
			ArrayList model = new ArrayList();

			MySqlConnection connection =
				new MySqlConnection(connectionString);

			MySqlCommand mySqlCommand =
				new MySqlCommand("SELECT `Model` FROM `" + Match_TableName + 
				"` WHERE `MatchStatus` = ?MatchStatus",
				connection);

			mySqlCommand.Parameters.Add("?MatchStatus", MySqlDbType.Int32).Value = MatchStatus.Completed;

			MySqlDataReader reader = null;
			
			try
			{
				connection.Open();

				reader = mySqlCommand.ExecuteReader();

				while(reader.Read())
				{
					
				}
			}
			catch (MySqlException mySqlEx) 
			{ 
				throw mySqlEx; 
			}
			finally
			{
				if (reader != null)
					reader.Close();
	
				connection.Close();
			}

			return model;
		}

		/// <summary>
		/// Builds one MatchDetails per match the given user id is linked to, newest date first. The
		/// table position is taken from that user's link row. There is no GameID filter.
		/// </summary>
		public ArrayList GetAllStoredMatches(int playerID)
		{
			ArrayList matchDetails = new ArrayList();

			MySqlConnection connection =
				new MySqlConnection(connectionString);

			MySqlCommand mySqlCommand =
				new MySqlCommand("SELECT M.`MatchID`, M.`MatchName`, " +
				"M.`MatchType`, M.`MatchSetType`, M.`Date`, " +
				"P.`TablePosition` FROM `" + Match_TableName + "` M " +
				"INNER JOIN `" + Players_TableName + "` P ON M.MatchID = P.MatchID  " +
				"WHERE `UserId` = ?UserID ORDER BY M.`Date` DESC",
				connection);

			mySqlCommand.Parameters.Add("?UserId", MySqlDbType.Int32).Value = playerID;
			
			MySqlDataReader reader = null;
			
			try
			{
				connection.Open();

				reader = mySqlCommand.ExecuteReader();

				while(reader.Read())
				{
					Ixlarix.GameManagement.Types.MatchDetails details = new Ixlarix.GameManagement.Types.MatchDetails();
					
					// Column indexes 0 to 5 follow the order of the SELECT list above; changing
					// that list means renumbering these reads.
					details.ID = reader.GetInt32(0);
					details.Name = reader.GetString(1);
					details.Type = (MatchType)reader.GetInt32(2);
					details.SetType = (MatchSetType)reader.GetInt32(3);
					details.Date = reader.GetDateTime(4);
					details.PlayerPosition = (OnTablePosition)reader.GetInt32(5);
					// The player names are fetched with one extra call per returned row, made
					// while this reader is still open.
					details.PlayerNames = playerDataGateway.GetPlayersInMatch(details.ID);

					matchDetails.Add(details);
				}
			}
			catch (MySqlException mySqlEx) 
			{ 
				throw mySqlEx; 
			}
			finally
			{
				if (reader != null)
					reader.Close();
	
				connection.Close();
			}

			return matchDetails;	
		}



		
		/// <summary>
		/// Replaces the user's left-match record by deleting any existing row for PUserID and then
		/// inserting one with the match and room GUIDs stored as strings. The two statements run on
		/// separate connections without a transaction.
		/// </summary>
		public void LogLastMatch (Guid PMatchID, string PUserID , int LostPosition, System.Guid roomMatch)
		{
			string queryText="";
			
			MySqlConnection connection =new MySqlConnection(connectionString);
			MySqlCommand mySqlCommand = new MySqlCommand("delete from TblUserLeavedMatch where UserID=?UserID" , connection);
			mySqlCommand.Parameters.Add("?UserID", MySqlDbType.VarChar).Value = PUserID;

			try
			{
				connection.Open();
				mySqlCommand.ExecuteNonQuery();
				queryText="Insert into TblUserLeavedMatch(LastMatchID,UserId,LastPosition,Room) ";
				queryText +="values (?LastMatchID, ?UserID, ?LastPosition, ?Room)";
				// The first connection is closed here, because the variable is reassigned next and
				// the finally block only sees the second connection.
				connection.Close();
				connection =new MySqlConnection(connectionString);
				mySqlCommand = new MySqlCommand(queryText , connection);
				mySqlCommand.Parameters.Add("?LastMatchID", MySqlDbType.VarChar).Value = PMatchID.ToString();
				mySqlCommand.Parameters.Add("?UserID", MySqlDbType.VarChar).Value = PUserID;
				mySqlCommand.Parameters.Add("?LastPosition", MySqlDbType.Int32).Value = LostPosition;
				mySqlCommand.Parameters.Add("?Room", MySqlDbType.VarChar).Value = roomMatch.ToString();
				connection.Open();
				mySqlCommand.ExecuteNonQuery();

			}
			catch (MySqlException mySqlEx) 
			{ 
				throw mySqlEx; 
			}
			finally
			{
				connection.Close();
				connection.Dispose();
			}
		}

		/// <summary>
		/// Reads the user's left-match row by column position: 1 holds the match GUID, 2 the
		/// position and 3 the room. With no row, it returns Guid.Empty, position 0 and room
		/// Guid.Empty.
		/// </summary>
		public Guid GetLeavedMatch (string PUsername, out int LastPosition,out System.Guid matchRoom)
		{
			MySqlConnection connection =new MySqlConnection(connectionString);
			MySqlCommand mySqlCommand = new MySqlCommand("Select * from TblUserLeavedMatch where UserID=?UserID" , connection);
			// The username argument is compared against the UserID column, the same column
			// LogLastMatch fills from its user id argument.
			mySqlCommand.Parameters.Add("?UserID", MySqlDbType.VarChar).Value = PUsername;
			MySqlDataReader reader = null;
			Guid idMatch;
			string roomIDString="";
			try
			{
				connection.Open();
				reader = mySqlCommand.ExecuteReader(CommandBehavior.SingleRow);

				if (reader.HasRows)  
				{
					reader.Read();
					idMatch= new Guid(reader.GetString(1)	);
					LastPosition = reader.GetInt32(2);
					roomIDString= reader.GetString(3);
					// Prepending "" makes a null string compare as empty. An empty room value then
					// yields Guid.Empty instead of being passed to the Guid parser.
					if (("" + roomIDString) != string.Empty)
					{
						matchRoom = new Guid(roomIDString);
					}
					else
					{
						matchRoom = System.Guid.Empty;
					}
					// Both branches assign every out parameter before returning, as the compiler
					// requires.
					return idMatch;
				}
				else
				{
					matchRoom = System.Guid.Empty;
					LastPosition =0;
					return System.Guid.Empty;
				}
			}
			catch (MySqlException mySqlEx) 
			{ 
				throw mySqlEx; 
			}
			finally
			{
				if (reader != null)
					reader.Close();
	
				connection.Close();
				connection.Dispose();
			}
		}

		/// <summary>
		/// Removes every left-match row that refers to this match, whichever user logged it.
		/// </summary>
		public void DeleteLostMatch(Guid PMatchID)
		{
			MySqlConnection connection = new MySqlConnection(connectionString);
			MySqlCommand mySqlCommand = new MySqlCommand("delete from TblUserLeavedMatch where LastMatchID=?LastMatchID" , connection);
			mySqlCommand.Parameters.Add("?LastMatchID", MySqlDbType.VarChar).Value = PMatchID.ToString();
			try
			{
				connection.Open();
				mySqlCommand.ExecuteNonQuery();
			}
			catch (MySqlException mySqlEx) 
			{ 
				throw mySqlEx; 
			}
			finally
			{
				connection.Close();
				connection.Dispose();
			}

		}
		/// <summary>
		/// Clears the entire TblUserLeavedMatch table for all users; the match and player tables
		/// are untouched.
		/// </summary>
		public void DeleteAllMatch()
		{
			MySqlConnection connection = new MySqlConnection(connectionString);
			MySqlCommand mySqlCommand = new MySqlCommand("delete from TblUserLeavedMatch "  , connection);
			try
			{
				connection.Open();
				mySqlCommand.ExecuteNonQuery();
			}
			catch (MySqlException mySqlEx) 
			{ 
				throw mySqlEx; 
			}
			finally
			{
				connection.Close();
				connection.Dispose();
			}

		}


	}
}
