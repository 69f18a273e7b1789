using System;
using System.Collections.Generic;
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using MySql.Data.MySqlClient;
using Xunit;

namespace Ixlarix.LorraNor.Server.Tests
{
    /// <summary>
    /// A process whose output lines are collected as they come; Expect waits a bounded time for a
    /// line that starts with one of the given texts.
    /// </summary>
    class Host : IDisposable
    {
        protected readonly Process process;
        readonly List<string> lines = new List<string>();

        public Host(string exe, string arguments, string folder)
        {
            ProcessStartInfo info = new ProcessStartInfo("mono", "\"" + exe + "\" " + arguments);
            info.WorkingDirectory = folder;
            info.UseShellExecute = false;
            info.RedirectStandardInput = true;
            info.RedirectStandardOutput = true;
            info.EnvironmentVariables["MONO_IOMAP"] = "all";
            info.EnvironmentVariables["LANG"] = "it_IT.UTF-8";
            process = new Process { StartInfo = info };
            process.OutputDataReceived += (s, e) => { lock (lines) { if (e.Data != null) lines.Add(e.Data); Monitor.PulseAll(lines); } };
            process.Start();
            process.BeginOutputReadLine();
        }

        public void Send(string command)
        {
            process.StandardInput.WriteLine(command);
            process.StandardInput.Flush();
        }

        public string Expect(params string[] starts)
        {
            return ExpectWithin(30, starts);
        }

        public string ExpectWithin(int seconds, params string[] starts)
        {
            DateTime end = DateTime.Now.AddSeconds(seconds);
            lock (lines)
            {
                while (true)
                {
                    string line = lines.Find(l => Array.Exists(starts, start => l.StartsWith(start, StringComparison.Ordinal)));
                    if (line != null)
                    {
                        lines.Remove(line);
                        return line;
                    }
                    TimeSpan left = end - DateTime.Now;
                    Assert.True(left > TimeSpan.Zero, "no \"" + string.Join("\" or \"", starts) + "\" in: " + string.Join(" | ", lines.ToArray()));
                    Monitor.Wait(lines, left);
                }
            }
        }

        public void Kill()
        {
            if (!process.HasExited)
                process.Kill();
            process.WaitForExit(10000);
        }

        public virtual void Dispose()
        {
            Kill();
        }

        public static string Folder
        {
            get { return Path.GetDirectoryName(new Uri(typeof(Host).Assembly.CodeBase).LocalPath); }
        }
    }

    /// <summary>
    /// bin/LorraNorServer/LorraNorServer.exe on 127.0.0.1 and a free port (its command-line
    /// argument), ready once the port takes connections; disposing it presses Enter on its console.
    /// </summary>
    class Server : Host
    {
        public readonly int Port;

        public Server() : this(FreePort())
        {
        }

        Server(int port) : base(Path.Combine(Path.GetDirectoryName(Folder), "LorraNorServer", "LorraNorServer.exe"), port.ToString(),
            Path.Combine(Path.GetDirectoryName(Folder), "LorraNorServer"))
        {
            Port = port;
            DateTime end = DateTime.Now.AddSeconds(30);
            while (true)
            {
                try
                {
                    using (TcpClient probe = new TcpClient())
                        probe.Connect(IPAddress.Loopback, port);
                    return;
                }
                catch (SocketException)
                {
                    Assert.True(DateTime.Now < end && !process.HasExited, "the server did not start");
                    Thread.Sleep(200);
                }
            }
        }

        static readonly HashSet<int> given = new HashSet<int>();

        /// <summary>
        /// A port the system has free and no other server of this process was given: the system
        /// can hand the same one to two test classes that run at once, and the second server's
        /// clients then reached the first.
        /// </summary>
        static int FreePort()
        {
            lock (given)
                while (true)
                {
                    TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
                    probe.Start();
                    int port = ((IPEndPoint)probe.LocalEndpoint).Port;
                    probe.Stop();
                    if (given.Add(port))
                        return port;
                }
        }

        /// <summary>
        /// A client of this server: ClientHost VERSION USERNAME PASSWORD.
        /// </summary>
        public Host Client(string username, string password, string version = "1.0.0")
        {
            return new Host(Path.Combine(Folder, "ClientHost.exe"), Port + " " + version + " " + username + " \"" + password + "\"", Folder);
        }

        public override void Dispose()
        {
            if (!process.HasExited)
            {
                Send("");
                process.WaitForExit(15000);
            }
            base.Dispose();
        }
    }

    /// <summary>
    /// An SMTP listener on 127.0.0.1:2527, the port of the server's system.net/mailSettings; it
    /// keeps the text of each mail it is sent.
    /// </summary>
    class SmtpListener : IDisposable
    {
        readonly TcpListener listener = new TcpListener(IPAddress.Loopback, 2527);
        readonly List<string> mails = new List<string>();

        public SmtpListener()
        {
            listener.Start();
            new Thread(Accept) { IsBackground = true }.Start();
        }

        void Accept()
        {
            try
            {
                while (true)
                {
                    using (TcpClient client = listener.AcceptTcpClient())
                    using (StreamReader reader = new StreamReader(client.GetStream()))
                    using (StreamWriter writer = new StreamWriter(client.GetStream()) { AutoFlush = true, NewLine = "\r\n" })
                    {
                        writer.WriteLine("220 localhost");
                        string line, mail = "";
                        while ((line = reader.ReadLine()) != null)
                        {
                            string verb = line.ToUpperInvariant();
                            if (verb.StartsWith("DATA"))
                            {
                                writer.WriteLine("354 go on");
                                while ((line = reader.ReadLine()) != null && line != ".")
                                    mail += line + "\n";
                                lock (mails) { mails.Add(mail); Monitor.PulseAll(mails); }
                                writer.WriteLine("250 OK");
                            }
                            else if (verb.StartsWith("QUIT"))
                            {
                                writer.WriteLine("221 bye");
                                break;
                            }
                            else
                            {
                                if (verb.StartsWith("RCPT"))
                                    mail += line + "\n";
                                writer.WriteLine("250 OK");
                            }
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Waits a bounded time for a mail that holds all the given texts.
        /// </summary>
        public string Expect(params string[] texts)
        {
            DateTime end = DateTime.Now.AddSeconds(30);
            lock (mails)
            {
                while (true)
                {
                    string mail = mails.Find(m => Array.TrueForAll(texts, t => m.Contains(t)));
                    if (mail != null)
                        return mail;
                    TimeSpan left = end - DateTime.Now;
                    Assert.True(left > TimeSpan.Zero, "no mail with " + string.Join(", ", texts) + " among: " + string.Join(" | ", mails.ToArray()));
                    Monitor.Wait(mails, left);
                }
            }
        }

        public void Dispose()
        {
            listener.Stop();
        }
    }

    /// <summary>
    /// The test database, with parameterized SQL: the members and free users a test needs.
    /// </summary>
    static class Db
    {
        public static object Sql(string sql, params object[] nameValues)
        {
            using (MySqlConnection connection = new MySqlConnection(ConfigurationManager.ConnectionStrings["mySqlConnectionString"].ConnectionString))
            using (MySqlCommand command = new MySqlCommand(sql, connection))
            {
                for (int i = 0; i < nameValues.Length; i += 2)
                    command.Parameters.AddWithValue((string)nameValues[i], nameValues[i + 1]);
                connection.Open();
                return command.ExecuteScalar();
            }
        }

        static readonly object games = new object();

        /// <summary>
        /// A member as the web site makes it: aspnet_users (ApplicationId: Burraco's GameID, which
        /// the friends and blacklist lists compare it with), aspnet_membership (the password as
        /// CalmeTec.Crypto.Encrypt gives it) and the profile's UserAccountStatus (1 approved).
        /// </summary>
        public static int AddMember(string name, string password, int accountStatus)
        {
            RemoveMember(name);
            // one game row, whatever test classes run at once
            lock (games)
                if (Sql("SELECT GameID FROM games WHERE GameName = 'Burraco'") == null)
                    Sql("INSERT INTO games (GameName, Description) VALUES ('Burraco', '')");
            int id = Convert.ToInt32(Sql("INSERT INTO aspnet_users (ApplicationId, UserName, LoweredUserName, isadmin, ISHiddenObserver) " +
                "VALUES ((SELECT GameID FROM games WHERE GameName = 'Burraco'), ?name, ?lowered, 0, 0); SELECT LAST_INSERT_ID()",
                "?name", name, "?lowered", name.ToLower()));
            Sql("INSERT INTO aspnet_membership (UserId, Password, Email, CreateDate) VALUES (?id, ?password, ?email, NOW())",
                "?id", id, "?password", CalmeTec.Crypto.Encrypt(password), "?email", name + "@lorranor.example");
            Sql("INSERT INTO aspnet_profile_searchable (UserID, UserAccountStatus, Gender) VALUES (?id, ?status, 1)", "?id", id, "?status", accountStatus);
            return id;
        }

        public static void RemoveMember(string name)
        {
            object id = Sql("SELECT UserId FROM aspnet_users WHERE LoweredUserName = ?lowered", "?lowered", name.ToLower());
            if (id == null)
                return;
            foreach (string table in new string[] { "aspnet_membership", "aspnet_profile_searchable", "community_user_friends", "community_user_blacklist" })
                Sql("DELETE FROM " + table + " WHERE UserId = ?id", "?id", id);
            Sql("DELETE FROM aspnet_users WHERE UserId = ?id", "?id", id);
        }

        /// <summary>
        /// A free user of 006 (tblUser, active, the password encrypted as User.Login compares it)
        /// with its profile (tbluserprofile, gender 2).
        /// </summary>
        public static int AddFreeUser(string name, string password)
        {
            RemoveFreeUser(name);
            int id = Convert.ToInt32(Sql("INSERT INTO tblUser (Username, Password, Email, AccountStatus, LastLoginDate, LastActivityDate, LastLockoutDate, CreationDate) " +
                "VALUES (?name, ?password, ?email, 1, NOW(), NOW(), NOW(), NOW()); SELECT LAST_INSERT_ID()",
                "?name", name, "?password", CalmeTec.Crypto.Encrypt(password), "?email", name.ToLower() + "@lorranor.example"));
            Sql("INSERT INTO tbluserprofile (UserID, UserAccountStatus, Gender) VALUES (?id, 1, 2)", "?id", id);
            return id;
        }

        public static void RemoveFreeUser(string name)
        {
            object id = Sql("SELECT UserID FROM tblUser WHERE Username = ?name", "?name", name);
            Sql("DELETE FROM aspnet_serials WHERE Username = ?name", "?name", name.ToLower());
            if (id == null)
                return;
            foreach (string table in new string[] { "tbluserprofile", "tbluserfriends", "tbluserblacklist" })
                Sql("DELETE FROM " + table + " WHERE UserID = ?id", "?id", id);
            Sql("DELETE FROM tblUser WHERE UserID = ?id", "?id", id);
        }
    }
}
