using System;
using Xunit;

namespace Ixlarix.LorraNor.Server.Tests
{
    /// <summary>
    /// The lobby jobs of the game server: LorraNorServer.exe in its own process, and clients that
    /// each run 002's client classes in a ClientHost process, against the test database.
    /// </summary>
    public class ServerTests
    {
        const string Serial = "<HDSerial>H1BDISK**|**H1BCPU<\\HDSerial>";

        [Fact]
        public void HandshakeJudgesTheClientVersion()
        {
            using (Server server = new Server())
            {
                using (Host current = server.Client("-", "-", "1.0.0"))
                    current.Expect("handshake OK");
                using (Host older = server.Client("-", "-", "0.9.5"))
                    older.Expect("handshake UpdateRecommended");
                using (Host tooOld = server.Client("-", "-", "0.8"))
                    tooOld.Expect("handshake UpdateMandatory");
                using (Host unreadable = server.Client("-", "-", "abc"))
                    unreadable.Expect("error Connection deny");   // Connected-3
            }
        }

        [Fact]
        public void MembersLogIn()
        {
            try
            {
                int id = Db.AddMember("H1bAnna", "secret", 1);
                Db.AddMember("H1bPending", "secret", 0);
                using (Server server = new Server())
                {
                    using (Host wrong = server.Client("H1bAnna", "wrong"))
                        wrong.Expect("login 400 0");                // InvalidCredentials
                    using (Host pending = server.Client("H1bPending", "secret"))
                        pending.Expect("login 400 0");              // not approved
                    using (Host anna = server.Client("H1bAnna", "secret"))
                    {
                        anna.Expect("login 200 70");                // OK, BurracoPlayer
                        anna.Send("users");
                        anna.Expect("users H1bAnna:" + id + ":");   // the profile, keyed by the member's id
                        using (Host twin = server.Client("H1bAnna", "wrong"))
                            twin.Expect("login 401 0");             // UserAlreadyConnected
                    }
                }
            }
            finally
            {
                Db.RemoveMember("H1bAnna");
                Db.RemoveMember("H1bPending");
            }
        }

        [Fact]
        public void FreeUsersBeginATrialByTheirSerial()
        {
            try
            {
                Db.AddFreeUser("H1bFree", "secret");
                using (SmtpListener smtp = new SmtpListener())
                using (Server server = new Server())
                {
                    // the first access makes the serial's row and sends the Welcome mail; inside
                    // the trial window a valid trial is answered FreeRoomAccess, role TresettePlayer
                    using (Host free = server.Client("H1bFree", "secret" + Serial))
                    {
                        free.Expect("login 408 60");
                        smtp.Expect("h1bfree@lorranor.example", "Benvenuto");
                        free.Send("quit");
                        free.Expect("bye");
                    }
                    Assert.Equal(1, Convert.ToInt32(Db.Sql("SELECT AccessTimes FROM aspnet_serials WHERE SerialNumber = 'H1BDISK-H1BCPU'")));

                    // fifteen days after the first access the trial is over: refused (407), no access is counted
                    Db.Sql("UPDATE aspnet_serials SET FirstAccessData = NOW() - INTERVAL 20 DAY WHERE SerialNumber = 'H1BDISK-H1BCPU'");
                    using (Host expired = server.Client("H1bFree", "secret" + Serial))
                    {
                        expired.Expect("login 407");
                        smtp.Expect("h1bfree@lorranor.example", "Iscriviti");
                    }
                    Assert.Equal(1, Convert.ToInt32(Db.Sql("SELECT AccessTimes FROM aspnet_serials WHERE SerialNumber = 'H1BDISK-H1BCPU'")));

                    // the first ban comes with FirstBan abandons: refused (404)
                    Db.Sql("UPDATE aspnet_serials SET FirstAccessData = NOW(), Abandon = 8 WHERE SerialNumber = 'H1BDISK-H1BCPU'");
                    using (Host banned = server.Client("H1bFree", "secret" + Serial))
                    {
                        banned.Expect("login 404");
                        smtp.Expect("h1bfree@lorranor.example", "Avviso");
                    }
                    Assert.Equal(1, Convert.ToInt32(Db.Sql("SELECT Status FROM aspnet_serials WHERE SerialNumber = 'H1BDISK-H1BCPU'")));
                }
            }
            finally
            {
                Db.RemoveFreeUser("H1bFree");
            }
        }

        [Fact]
        public void UsersAndRoomsAreListedAndRoomsJoined()
        {
            try
            {
                int annaId = Db.AddMember("H1bAnna", "secret", 1);
                int freeId = Db.AddFreeUser("H1bFree", "secret");
                using (Server server = new Server())
                using (Host anna = server.Client("H1bAnna", "secret"))
                using (Host free = server.Client("H1bFree", "secret" + Serial))
                {
                    free.Expect("ready");
                    anna.Expect("connected H1bFree");
                    anna.Send("users");
                    anna.Expect("users H1bAnna:" + annaId + ":0,H1bFree:" + freeId + ":0");
                    anna.Send("rooms");
                    anna.Expect("rooms Azzurra:0,Gialla:0,Rosa:0,Rossa:0,Scopone:0,Torneo:0,Tressette:0,Verde:0");

                    anna.Send("join Azzurra");
                    anna.Expect("in Azzurra H1bAnna");
                    free.Send("join Azzurra");
                    anna.Expect("joined Azzurra H1bFree");
                    anna.Send("rooms");
                    anna.Expect("rooms Azzurra:2,Gialla:0");
                    free.Send("leave Azzurra");
                    anna.Expect("left Azzurra H1bFree");
                }
            }
            finally
            {
                Db.RemoveMember("H1bAnna");
                Db.RemoveFreeUser("H1bFree");
            }
        }

        [Fact]
        public void ChatsMessagesTrillsAndStatusReachTheOthers()
        {
            try
            {
                Db.AddMember("H1bAnna", "secret", 1);
                Db.AddMember("H1bBruno", "secret", 1);
                using (Server server = new Server())
                using (Host anna = server.Client("H1bAnna", "secret"))
                using (Host bruno = server.Client("H1bBruno", "secret"))
                {
                    bruno.Expect("ready");
                    anna.Expect("connected H1bBruno");
                    anna.Send("chat ciao a tutti");
                    bruno.Expect("chat H1bAnna ciao a tutti");

                    anna.Send("join Rossa");
                    anna.Expect("in Rossa H1bAnna");
                    bruno.Send("join Rossa");
                    bruno.Expect("in Rossa H1bAnna,H1bBruno");
                    anna.Send("roomchat Rossa ciao stanza");
                    bruno.Expect("roomchat Rossa H1bAnna ciao stanza");

                    anna.Send("private H1bBruno solo per te");
                    bruno.Expect("private H1bAnna solo per te");
                    anna.Send("trill H1bBruno driin");
                    bruno.Expect("trill H1bAnna driin");

                    anna.Send("table Rossa T1");
                    bruno.Expect("table Rossa T1");
                    anna.Expect("table Rossa T1");
                    anna.Send("sit Rossa T1");
                    bruno.Send("sit Rossa T1");
                    // bruno's commands run in turn: once his next answer is back, he is at the table
                    bruno.Send("tableinfo Rossa T1");
                    bruno.Expect("tableinfo T1");
                    anna.Send("status Rossa T1 Busy");
                    bruno.Expect("status H1bAnna Busy");
                }
            }
            finally
            {
                Db.RemoveMember("H1bAnna");
                Db.RemoveMember("H1bBruno");
            }
        }

        [Fact]
        public void ProfilesFriendsSponsorsAndMatchInfoAreRead()
        {
            try
            {
                int annaId = Db.AddMember("H1bAnna", "secret", 1);
                int carloId = Db.AddMember("H1bCarlo", "secret", 1);
                int dinoId = Db.AddMember("H1bDino", "secret", 1);
                int freeId = Db.AddFreeUser("H1bFree", "secret");
                int pinoId = Db.AddFreeUser("H1bPino", "secret");
                Db.Sql("INSERT INTO community_user_friends (UserID, FriendID) VALUES (?a, ?b)", "?a", annaId, "?b", carloId);
                Db.Sql("INSERT INTO community_user_blacklist (UserID, BlackListedID) VALUES (?a, ?b)", "?a", annaId, "?b", dinoId);
                Db.Sql("INSERT INTO tbluserfriends (UserID, FriendID) VALUES (?a, ?b)", "?a", freeId, "?b", pinoId);
                Db.Sql("INSERT INTO tblsponsor (Nome, Descrizione, ImagePath, WebsiteLink, Ordine, Attivo) VALUES ('H1bSponsor', 'Carte', 'h1b.png', 'https://h1b.example', 1, 1)");
                using (Server server = new Server())
                using (Host anna = server.Client("H1bAnna", "secret"))
                using (Host free = server.Client("H1bFree", "secret" + Serial))
                {
                    free.Expect("ready");
                    anna.Expect("connected H1bFree");
                    anna.Send("profile H1bFree");
                    anna.Expect("profile H1bAnna " + annaId + " Male");      // 2024 to the player
                    anna.Expect("read H1bFree " + freeId + " Female");       // ReadPlayerProfile
                    anna.Send("friends");
                    anna.Expect("friends H1bCarlo");
                    anna.Expect("blacklist H1bDino");
                    free.Send("friends");
                    free.Expect("friends H1bPino");
                    anna.Send("sponsors");
                    Assert.Contains("H1bSponsor", anna.Expect("sponsors "));

                    anna.Send("table Verde T2");
                    anna.Expect("table Verde T2");
                    anna.Send("tableinfo Verde T2");
                    anna.Expect("tableinfo T2 FourPlayer DueSet True");
                }
            }
            finally
            {
                Db.Sql("DELETE FROM tblsponsor WHERE Nome = 'H1bSponsor'");
                foreach (string name in new string[] { "H1bAnna", "H1bCarlo", "H1bDino" })
                    Db.RemoveMember(name);
                Db.RemoveFreeUser("H1bFree");
                Db.RemoveFreeUser("H1bPino");
            }
        }

        [Fact]
        public void LoggedOutAndDroppedUsersAreToldAndLogInAgain()
        {
            try
            {
                Db.AddMember("H1bAnna", "secret", 1);
                Db.AddMember("H1bBruno", "secret", 1);
                using (Server server = new Server())
                using (Host anna = server.Client("H1bAnna", "secret"))
                {
                    anna.Expect("ready");
                    using (Host bruno = server.Client("H1bBruno", "secret"))
                    {
                        anna.Expect("connected H1bBruno");
                        bruno.Send("quit");
                        anna.Expect("disconnected H1bBruno");
                    }
                    using (Host bruno = server.Client("H1bBruno", "secret"))
                    {
                        bruno.Expect("login 200 70");
                        anna.Expect("connected H1bBruno");
                        bruno.Kill();
                        anna.Expect("disconnected H1bBruno");
                    }
                    using (Host bruno = server.Client("H1bBruno", "secret"))
                        bruno.Expect("login 200 70");
                }
            }
            finally
            {
                Db.RemoveMember("H1bAnna");
                Db.RemoveMember("H1bBruno");
            }
        }

        /// <summary>
        /// Mend: ServerPlayer takes the DataGateway path for the role the container gives a free
        /// user (TresettePlayer); through Membership its profile failed and the player was never
        /// in the players directory, so no profile of it was sent.
        /// </summary>
        [Fact]
        public void AFreeUsersProfileIsSent()
        {
            try
            {
                Db.AddMember("H1bAnna", "secret", 1);
                int freeId = Db.AddFreeUser("H1bFree", "secret");
                using (Server server = new Server())
                using (Host anna = server.Client("H1bAnna", "secret"))
                using (Host free = server.Client("H1bFree", "secret" + Serial))
                {
                    anna.Expect("connected H1bFree");
                    anna.Send("users");
                    Assert.Contains(",H1bFree:" + freeId + ":", anna.Expect("users "));
                }
            }
            finally
            {
                Db.RemoveMember("H1bAnna");
                Db.RemoveFreeUser("H1bFree");
            }
        }

        /// <summary>
        /// Mend: a gateway provider keeps its connectionString and gameName when Mono's System.Web
        /// configuration (in use once Membership is) copies the section's elements; without them a
        /// member's month score was never read.
        /// </summary>
        [Fact]
        public void AMembersScoreIsRead()
        {
            try
            {
                int id = Db.AddMember("H1bAnna", "secret", 1);
                Db.Sql("INSERT INTO userstats_daily (GameID, UserId, Day, Username, Score) VALUES ((SELECT GameID FROM games WHERE GameName = 'Burraco'), ?id, ?day, 'h1banna', 123)",
                    "?id", id, "?day", DateTime.Now.ToString("yyyyMMdd"));
                using (Server server = new Server())
                using (Host anna = server.Client("H1bAnna", "secret"))
                {
                    anna.Expect("ready");
                    anna.Send("users");
                    anna.Expect("users H1bAnna:" + id + ":123");
                }
            }
            finally
            {
                Db.Sql("DELETE FROM userstats_daily WHERE Username = 'h1banna'");
                Db.RemoveMember("H1bAnna");
            }
        }
    }
}
