using System;
using System.Configuration;
using CalmeTec;
using MySql.Data.MySqlClient;
using Xunit;

namespace DataGateway.Tests
{
    // Against the MariaDB of db/start.sh; each test makes users with names of its own.
    public class UserTests
    {
        private static string NewName()
        {
            return "dg" + Guid.NewGuid().ToString("N").Substring(0, 12);
        }

        private static void Execute(string sql, string name, int id)
        {
            using (MySqlConnection conn = new MySqlConnection(ConfigurationManager.AppSettings["LorraNorConnectionString"]))
            {
                MySqlCommand cmd = new MySqlCommand(sql, conn);
                cmd.Parameters.AddWithValue("?name", name);
                cmd.Parameters.AddWithValue("?id", id);
                conn.Open();
                cmd.ExecuteNonQuery();
            }
        }

        private static int AddUser(string name, string password)
        {
            User user = new User();
            user.Username = name;
            user.Password = Crypto.Encrypt(password);
            user.Email = name + "@example.org";
            user.AccountStatus = User.UserStatusEnum.Approved;
            user.CreationDate = DateTime.Now;
            return user.AddNew();
        }

        [Fact]
        public void AddNewThenLoginChecksThePassword()
        {
            string name = NewName();
            ItemEventArgs raised = null;
            User.ItemEventHandler handler = (sender, e) => raised = e;
            User.OnUserChange += handler;
            int id = AddUser(name, "segreto");
            User.OnUserChange -= handler;

            Assert.True(id > 0);
            Assert.Equal(ItemEventArgs.ChangeTypeEnum.Insert, raised.ChangeType);
            Assert.Equal(id, raised.Id);
            User logged = User.Login(name, "segreto");
            Assert.Equal(id, logged.UserId);
            Assert.Equal(name + "@example.org", logged.Email);
            Assert.Equal(0, User.Login(name, "sbagliata").UserId);
        }

        [Fact]
        public void GetUserByUsernameIgnoresCase()
        {
            string name = NewName();
            int id = AddUser(name, "pw");
            Assert.Equal(id, User.GetUserByUsername(name.ToUpper()).UserId);
            Assert.Equal(0, User.GetUserByUsername(NewName()).UserId);
        }

        [Fact]
        public void ExistUsernameLooksInFreeAndMemberUsers()
        {
            string free = NewName();
            AddUser(free, "pw");
            string member = NewName();
            Execute("INSERT INTO aspnet_users (UserName, LoweredUserName) VALUES (?name, LOWER(?name))", member, 0);

            Assert.True(User.ExistUsername(free.ToUpper()));
            Assert.True(User.ExistUsername(member));
            Assert.False(User.ExistUsername(NewName()));
        }

        [Fact]
        public void GetProfileByUserIdReadsGenderOrNull()
        {
            int id = AddUser(NewName(), "pw");
            Execute("INSERT INTO tblUserProfile (UserID, UserAccountStatus, Gender) VALUES (?id, 1, 2)", "", id);

            Assert.Equal(2, UserProfile.GetProfileByUserId(id).Gender);
            Assert.Null(UserProfile.GetProfileByUserId(AddUser(NewName(), "pw")));
        }
    }
}
