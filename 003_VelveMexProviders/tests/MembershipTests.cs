using System;
using System.Configuration;
using System.Web.Profile;
using System.Web.Security;
using CalmeTec;
using Ixlarix.GameManagement.Server;
using Ixlarix.GameManagement.Types;
using MySql.Data.MySqlClient;
using Xunit;

namespace VelveMex.Providers.Tests
{
    // The server's member login: Membership.ValidateUser and GetUser through MySqlMembershipProvider,
    // and the profile through ProfileBase.Create and MySqlProfileProvider, set up in App.config as in
    // the server's. The member is added the way the web site would: aspnet_Users, aspnet_membership
    // (the password as CalmeTec.Crypto.Encrypt gives it) and aspnet_profile_searchable.
    public class MembershipTests
    {
        private static int AddMember(string name, string password)
        {
            string connectionString = ConfigurationManager.ConnectionStrings["mySqlConnectionString"].ConnectionString;
            using (MySqlConnection conn = new MySqlConnection(connectionString))
            {
                conn.Open();
                MySqlCommand cmd = new MySqlCommand("INSERT INTO aspnet_Users (UserName, LoweredUserName) VALUES (?name, LOWER(?name)); SELECT LAST_INSERT_ID()", conn);
                cmd.Parameters.AddWithValue("?name", name);
                int userId = Convert.ToInt32(cmd.ExecuteScalar());
                cmd = new MySqlCommand("INSERT INTO aspnet_membership (UserId, Password, Email, CreateDate) VALUES (?id, ?password, 'socio@example.org', NOW());" +
                                       "INSERT INTO aspnet_profile_searchable (UserID, UserAccountStatus, Gender, Province, IsPublicProvince, AvatarUrl) VALUES (?id, 1, 2, 'Bari', 1, 'avatar.png')", conn);
                cmd.Parameters.AddWithValue("?id", userId);
                cmd.Parameters.AddWithValue("?password", Crypto.Encrypt(password));
                cmd.ExecuteNonQuery();
                return userId;
            }
        }

        [Fact]
        public void MemberLogsInWithItsPasswordOnly()
        {
            string name = "socio" + Guid.NewGuid().ToString("N").Substring(0, 8);
            int userId = AddMember(name, "segreta");

            Assert.True(Membership.ValidateUser(name, "segreta"));
            Assert.False(Membership.ValidateUser(name, "sbagliata"));
            MembershipUser user = Membership.GetUser(name);
            Assert.Equal(userId, Convert.ToInt32(user.ProviderUserKey));
            Assert.True(user.IsApproved);
            Assert.Null(Membership.GetUser("nessuno" + name));
        }

        [Fact]
        public void ProfileReadsTheMembersColumns()
        {
            string name = "socia" + Guid.NewGuid().ToString("N").Substring(0, 8);
            AddMember(name, "segreta");

            // Outside a web site Mono's ProfileBase.Create gives its DefaultProfile unless a
            // ProfileCommon class is found (the server holds one), so the values are read by name.
            ProfileBase profile = ProfileBase.Create(name);
            Assert.Equal(UserAccountStatus.Approved, profile["UserAccountStatus"]);
            Assert.Equal(Gender.Female, profile["Gender"]);
            Assert.Equal(true, profile["IsPublicProvince"]);
            Assert.Equal("Bari", profile["Province"]);
            Assert.Equal("avatar.png", profile["AvatarUrl"]);

            // A name with no profile row (a free user's) reads the defaults.
            ProfileBase other = ProfileBase.Create("nessuno" + name);
            Assert.Equal(UserAccountStatus.ApprovalPending, other["UserAccountStatus"]);
            Assert.Equal("", other["AvatarUrl"]);
        }
    }
}
