/*
 * Holds one player's per-match statistics, turns them into a single-line XML-like element and
 * back, and moves that text through a MySQL table or a local file. Serialize builds the element.
 * SendToDB stores it as a new row keyed by username. RetrieveLocalStatsFromDB later returns every
 * stored element for that user, one per line, and deletes those rows. Deserialize loads one
 * element back into the fields. AppendStatsToFile appends any such text to a per-user monthly
 * file, independent of the database path.
 */
#region

using System;
using System.Configuration.Provider;
using System.Data;
using System.Globalization;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
using Ixlarix.GameManagement.Server;
using MySql.Data.MySqlClient;

#endregion

namespace Ixlarix.GameManagement.Gateways
{
    /// <summary>
    /// Every property is a plain read/write wrapper with no validation, so callers can set counts,
    /// points and indexes to any value, including negatives.
    /// </summary>
    public class LocalStats
    {
        /// <summary>
        /// Appended directly to the user's documents folder path, so the leading backslash is what
        /// separates the two and gives a Windows-style path.
        /// </summary>
        private const String DEFAULT_SAVED_MATCH_PATH = @"\PartiteSalvate";
        
        /// <summary>
        /// Declared here rather than beside its TableName property. Both constructors overwrite the
        /// empty initial value.
        /// </summary>
        private String tableName = "";
        /// <summary>
        /// Starts from neutral values: id 1, fidelity index 5, minimum date, and zero or empty for
        /// the rest. matchType is not assigned, so it keeps its default of 0.
        /// </summary>
        public LocalStats()
        {
            localStatsID = 1;
            username = string.Empty;
            matchPlayedCount = 0;
            wonMatchCount = 0;
            lostMatchCount = 0;
            abandonCount = 0;
            technicalAbandonCount = 0;
            // fidelityIndex, suspentionMatchIndex and technicalAbandonCount are never written by
            // Serialize or read by Deserialize. Their values are lost when stats pass through the
            // text form.
            fidelityIndex = 5f;
            suspentionMatchIndex = 0f;
            statsDate = DateTime.MinValue;
            position = 0;
            isPenalty = false;
            tableName = string.Empty;
            oldPoints = 0;
            matchPoints = 0;
            newPoints = 0;
            nsScore = 0f;
            eoScore = 0f;
        }

        /// <summary>
        /// Copies every argument into its field and derives newPoints from the two point arguments
        /// rather than taking it as an argument.
        /// </summary>
        public LocalStats(int localStatsID, string username, int matchPlayedCount, int wonMatchCount, int lostMatchCount, int abandonCount, int technicalAbandonCount, float fidelityIndex, float suspentionMatchIndex, DateTime statsDate, int position, bool isPenalty, String tableName, float oldPoints, float matchPoints,  float nsScore, float eoScore, int matchType)
        {
            this.localStatsID = localStatsID;
            this.username = username;
            this.matchPlayedCount = matchPlayedCount;
            this.wonMatchCount = wonMatchCount;
            this.lostMatchCount = lostMatchCount;
            this.abandonCount = abandonCount;
            this.technicalAbandonCount = technicalAbandonCount;
            this.fidelityIndex = fidelityIndex;
            this.suspentionMatchIndex = suspentionMatchIndex;
            this.statsDate = statsDate;
            this.position = position;
            this.isPenalty = isPenalty;
            this.tableName = tableName;
            this.oldPoints = oldPoints;
            this.matchPoints = matchPoints;
            // Computed once here, so 120 old points plus 15 match points gives 135. Later changes
            // through OldPoints or MatchPoints leave NewPoints unchanged.
            this.newPoints = oldPoints + matchPoints;
            this.nsScore = nsScore;
            this.eoScore = eoScore;
            this.matchType = matchType;
        }


        private int localStatsID;
        public int LocalStatsID
        {
            get { return localStatsID; }
            set { localStatsID = value; }
        }

        private String username;
        public String Username
        {
            get { return username; }
            set { username = value; }
        }

        private int matchPlayedCount;
        public int MatchPlayedCount
        {
            get { return matchPlayedCount; }
            set { matchPlayedCount = value; }
        }

        private int wonMatchCount;
        public int WonMatchCount
        {
            get { return wonMatchCount; }
            set { wonMatchCount = value; }
        }

        private int lostMatchCount;
        public int LostMatchCount
        {
            get { return lostMatchCount; }
            set { lostMatchCount = value; }
        }

        private int abandonCount;
        public int AbandonCount
        {
            get { return abandonCount; }
            set { abandonCount = value; }
        }

        private int technicalAbandonCount;
        public int TechnicalAbandonCount
        {
            get { return technicalAbandonCount; }
            set { technicalAbandonCount = value; }
        }

        private float fidelityIndex;
        public float FidelityIndex
        {
            get { return fidelityIndex; }
            set { fidelityIndex = value; }
        }

        private float suspentionMatchIndex;
        public float SuspentionMatchIndex
        {
            get { return suspentionMatchIndex; }
            set { suspentionMatchIndex = value; }
        }
        private DateTime statsDate;
        public DateTime StatsDate
        {
            get { return statsDate; }
            set { statsDate = value; }
        }

        private int position;
        public int Position
        {
            get { return position; }
            set { position = value; }
        }

        private bool isPenalty;
        public bool IsPenalty
        {
            get { return isPenalty; }
            set { isPenalty = value; }
        }

        public string TableName
        {
            get { return tableName; }
            set { tableName = value; }
        }

        private float oldPoints;
        public float OldPoints
        {
            get { return oldPoints; }
            set { oldPoints = value; }
        }

        private float matchPoints;
        public float MatchPoints
        {
            get { return matchPoints; }
            set { matchPoints = value; }
        }

        /// <summary>
        /// Stored independently of oldPoints and matchPoints. The setter and Deserialize can both
        /// give it a value that is not their sum.
        /// </summary>
        private float newPoints;
        public float NewPoints
        {
            get { return newPoints; }
            set { newPoints = value; }
        }

        private float nsScore;
        public float NSScore
        {
            get { return nsScore; }
            set { nsScore = value; }
        }

        private float eoScore;
        public float EOScore
        {
            get { return eoScore; }
            set { eoScore = value; }
        }

        private int matchType;
        public int MatchType
        {
            get { return matchType; }
            set { matchType = value; }
        }

        /// <summary>
        /// Values are inserted as-is, without escaping. Deserialize can read the result back only
        /// when no value contains a double quote, since its groups stop at the first one. isPenalty
        /// becomes "True" or "False".
        /// </summary>
        public String Serialize()
        {
            StringBuilder sb = new StringBuilder();

            // Values are formatted with the current culture, so the date layout and the float
            // decimal separator depend on the server's regional settings. Deserialize reads the
            // date under the current culture, falling back to fixed day-first layouts, and the
            // numbers with Convert under the current culture, so both ends need compatible settings.
            sb.AppendFormat(
                "<localstats localstatsid=\"{0}\" ispenalty=\"{1}\" statsdate=\"{2}\" username=\"{3}\" tablename=\"{4}\" position=\"{5}\" oldpoints=\"{6}\" matchpoints=\"{7}\" newpoints=\"{8}\" matchplayedcount=\"{9}\" wonmatchcount=\"{10}\" lostmatchcount=\"{11}\" abandoncount=\"{12}\" nsscore=\"{13}\" eoscore=\"{14}\" matchtype=\"{15}\" />",
                localStatsID, isPenalty.ToString(), statsDate, username, tableName, position, oldPoints, matchPoints, newPoints, matchPlayedCount, wonMatchCount,
                lostMatchCount, abandonCount, nsScore, eoScore, matchType);

            return sb.ToString();
        }

        /// <summary>
        /// The parameters named isPenalty, username and tableName shadow the fields of the same
        /// names. This overload therefore reads them without changing this instance.
        /// </summary>
        public String Serialize(bool isPenalty, Guid userId, string username, string tableName, ServerMatch srvMatch, int oldPoints, int matchPoints, UserStats userStats)
        {
            StringBuilder sb = new StringBuilder();

            // This overload ignores the userId, srvMatch, oldPoints, matchPoints and userStats
            // arguments. The output uses the isPenalty, username and tableName arguments, with
            // every other value taken from this instance's fields. Its layout matches the other
            // overload, so Deserialize reads its output.
            sb.AppendFormat(
                "<localstats localstatsid=\"{0}\" ispenalty=\"{1}\" statsdate=\"{2}\" username=\"{3}\" tablename=\"{4}\" position=\"{5}\" oldpoints=\"{6}\" matchpoints=\"{7}\" newpoints=\"{8}\" matchplayedcount=\"{9}\" wonmatchcount=\"{10}\" lostmatchcount=\"{11}\" abandoncount=\"{12}\" nsscore=\"{13}\" eoscore=\"{14}\" matchtype=\"{15}\" />",
                localStatsID, isPenalty.ToString(), statsDate, username, tableName, position, oldPoints, matchPoints, newPoints, matchPlayedCount, wonMatchCount,
                lostMatchCount, abandonCount, nsScore, eoScore, matchType);

            return sb.ToString();
        }

        /// <summary>
        /// Reads only the first matching element in modelData, so a multi-line result from
        /// RetrieveLocalStatsFromDB yields just its first entry. With no match, every field is left
        /// as it was and nothing signals failure.
        /// </summary>
        public void Deserialize(String modelData)
        {
            // The pattern spells the first attribute "localstatsID" while Serialize writes
            // "localstatsid"; IgnoreCase is what lets the two match. The username and tablename
            // groups accept empty text; every other group requires at least one character.
            Regex reg =
                new Regex(
                    "<localstats localstatsID=\"(?<localstatsid>[^\"]+)\" ispenalty=\"(?<ispenalty>[^\"]+)\" statsdate=\"(?<statsdate>[^\"]+)\" username=\"(?<username>[^\"]*)\" tablename=\"(?<tablename>[^\"]*)\" position=\"(?<position>[^\"]+)\" oldpoints=\"(?<oldpoints>[^\"]+)\" matchpoints=\"(?<matchpoints>[^\"]+)\" newpoints=\"(?<newpoints>[^\"]+)\" matchplayedcount=\"(?<matchplayedcount>[^\"]+)\" wonmatchcount=\"(?<wonmatchcount>[^\"]+)\" lostmatchcount=\"(?<lostmatchcount>[^\"]+)\" abandoncount=\"(?<abandoncount>[^\"]+)\" nsscore=\"(?<nsscore>[^\"]+)\" eoscore=\"(?<eoscore>[^\"]+)\" matchtype=\"(?<matchtype>[^\"]+)\" />",
                    RegexOptions.Compiled | RegexOptions.IgnoreCase);
            Match match = reg.Match(modelData);
            if (match.Success)
            {
                // Fields are assigned in sequence. A conversion that throws FormatException
                // part-way leaves the earlier fields already overwritten and the later ones
                // untouched.
                localStatsID = Convert.ToInt32(match.Groups["localstatsid"].Value);
                String sIsPenalty = match.Groups["ispenalty"].Value;
                // Case-insensitive test, so "True" from Serialize gives true. Any other text, such
                // as "1" or "yes", gives false.
                if (sIsPenalty.ToLower() == "true")
                    isPenalty = true;
                else
                    isPenalty = false;
                username = match.Groups["username"].Value;
                // The group is already a string, so this yields its text unchanged. An empty
                // tablename attribute gives an empty string.
                tableName = Convert.ToString(match.Groups["tablename"].Value);
                position = Convert.ToInt32(match.Groups["position"].Value);
                // The current culture, which Serialize uses, is tried first; otherwise only
                // day-first layouts are accepted, with either colons or dots between the time
                // parts. ParseExact throws FormatException when the statsdate text fits none of
                // them.
                string[] formatStrings ={ "dd/MM/yyyy HH:mm:ss tt", "dd/MM/yyyy HH:mm:ss", "dd/M/yyyy H:mm:ss tt", "dd/M/yyyy H:mm:ss", "dd/MM/yyyy HH.mm.ss tt", "dd/MM/yyyy HH.mm.ss", "dd/M/yyyy H.mm.ss tt", "dd/M/yyyy H.mm.ss" };
                DateTime parsedDate;
                // Both the first attempt and the fallback work on the same captured text. The
                // fallback uses the invariant culture, so its "tt" designators match only AM or
                // PM.
                if (DateTime.TryParse(match.Groups["statsdate"].Value, CultureInfo.CurrentCulture, DateTimeStyles.None, out parsedDate))
                    statsDate = parsedDate;
                else
                    statsDate = DateTime.ParseExact(match.Groups["statsdate"].Value, formatStrings,
                        CultureInfo.InvariantCulture, DateTimeStyles.None);
                // Parsed as double and narrowed to float, the same type the fields hold. Values
                // written from floats round-trip within float precision.
                oldPoints = (float)Convert.ToDouble(match.Groups["oldpoints"].Value);
                matchPoints = (float)Convert.ToDouble(match.Groups["matchpoints"].Value);
                newPoints = (float)Convert.ToDouble(match.Groups["newpoints"].Value);
                matchPlayedCount = Convert.ToInt32(match.Groups["matchplayedcount"].Value);
                wonMatchCount = Convert.ToInt32(match.Groups["wonmatchcount"].Value);
                lostMatchCount = Convert.ToInt32(match.Groups["lostmatchcount"].Value);
                abandonCount = Convert.ToInt32(match.Groups["abandoncount"].Value);
                nsScore = (float)Convert.ToDouble(match.Groups["nsscore"].Value);
                eoScore = (float)Convert.ToDouble(match.Groups["eoscore"].Value);
                matchType = Convert.ToInt32(match.Groups["matchtype"].Value);
            }
        }


        /// <summary>
        /// Looks up the connection string from the default provider in the game configuration. When
        /// that provider is missing, it returns without storing anything or reporting it.
        /// </summary>
        public void SendToDB()
        {
            GameConfiguration Config = GameConfiguration.GetConfig();
            // A direct cast, so an entry of another type throws InvalidCastException. A missing
            // entry comes back null and takes the early return.
            Provider sqlProvider = (Provider)Config.Providers[Config.DefaultProvider];
            string connectionString;

            if (sqlProvider != null)
                connectionString = sqlProvider.Attributes["connectionString"];
            else
                return;

            MySqlConnection myConnection =
                new MySqlConnection(connectionString);
            // Each call adds a new row instead of updating one. Rows accumulate per user until
            // RetrieveLocalStatsFromDB removes them.
            MySqlCommand myCommand =
            new MySqlCommand("INSERT INTO TblLocalStats (Username, LocalStats)  VALUES (?Username, ?LocalStats)", myConnection);

            myCommand.Parameters.Add("?Username", MySqlDbType.VarChar).Value = username;
            // The stored text is the first Serialize overload's output. Whatever reads the
            // LocalStats column back can therefore feed it to Deserialize.
            myCommand.Parameters.Add("?LocalStats", MySqlDbType.VarChar).Value = Serialize();
            
            try
            {
                myConnection.Open();
                
                int recordsAffected = myCommand.ExecuteNonQuery();

                // A one-row insert reports 1, so this exception is raised only when the provider
                // reports a negative count.
                if (recordsAffected < 0)
                {
                    throw new ProviderException("Impossibile creare il punteggio per l'utente");
                }
            }
            catch (MySqlException ) // Its a db issue
            {
                // Rethrows with the original stack. The finally block below still closes the
                // connection first.
                throw;
            }
            finally
            {
                myConnection.Close();
            }

        }

        /// <summary>
        /// Reads and then deletes every row for the user. Each stored element is joined into one
        /// string, one per line, each ending with a newline. Matching lowercases both sides, so
        /// rows stored as "Player1" are found for "player1". It returns an empty string when no
        /// provider is configured.
        /// </summary>
        public static String RetrieveLocalStatsFromDB(String username)
        {
            StringBuilder chunk = new StringBuilder();
            GameConfiguration Config = GameConfiguration.GetConfig();
            Provider sqlProvider = (Provider)Config.Providers[Config.DefaultProvider];
            string connectionString;

            if (sqlProvider != null)
                connectionString = sqlProvider.Attributes["connectionString"];
            else
                return "";

            MySqlConnection connection = new MySqlConnection(connectionString);
            MySqlDataReader myReader = null;
            try
            {
                // Any exception in this block is swallowed. The caller gets whatever was gathered
                // before the failure, which is possibly nothing. If the delete fails, the same
                // rows are returned again on the next call.
                MySqlCommand command = new MySqlCommand("SELECT * FROM TblLocalStats  WHERE LCase(Username) = ?Username", connection);
                command.Parameters.Add("?Username", MySqlDbType.VarChar).Value = username.ToLower();
                connection.Open();
                myReader = command.ExecuteReader();
                while (myReader.Read())
                {
                    // Takes the second column of SELECT *, so this depends on LocalStats being the
                    // table's second column.
                    chunk.AppendLine(myReader.GetString(1));
                }

                // A second connection is opened because the first still holds the open reader. A
                // MySqlConnection allows no other command while a reader is open on it.
                MySqlConnection connectionDelete = new MySqlConnection(connectionString);
                MySqlCommand commandDelete = new MySqlCommand("delete FROM TblLocalStats  WHERE LCase(Username) = ?Username", connectionDelete);
                commandDelete.Parameters.Add("?Username", MySqlDbType.VarChar).Value = username.ToLower();
                connectionDelete.Open();
                commandDelete.ExecuteNonQuery();
                connectionDelete.Close();
            }
            catch (Exception ) // Its a db issue
            {
            }
            finally
            {
                // The reader is closed before its connection. It may still be null if the failure
                // came before ExecuteReader.
                if (myReader != null)
                    myReader.Close();
                connection.Close();
            }

            return chunk.ToString();
        }

        
        
        /// <summary>
        /// Creates the target folder when absent and appends modelData as one line. The file name
        /// is built from username, month and year, so each user gets a new file every month.
        /// Username "player1" in March gives "History_player1_3_&lt;year&gt;.bwl", since the month
        /// is not zero-padded.
        /// </summary>
        public static void AppendStatsToFile(String modelData, String username)
        {
            String savePath = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + DEFAULT_SAVED_MATCH_PATH;
            if (!Directory.Exists(savePath))
                Directory.CreateDirectory(savePath);

            String fileName = "History_" + username + "_" + DateTime.Now.Month + "_" + DateTime.Now.Year + ".bwl";
            String filePath = savePath + "\\" + fileName;

            // FileMode.Append creates the file when it does not exist and always positions writes
            // at its end, so earlier lines are kept.
            FileStream saveFile = File.Open(filePath, FileMode.Append, FileAccess.Write);
            StreamWriter sw = new StreamWriter(saveFile);
            sw.WriteLine(modelData);
            sw.Flush();
            // Closing the writer also closes the underlying FileStream, which releases the file
            // for the next append.
            sw.Close();

        }
    }
}
