using System;
using System.Configuration;
using System.Configuration.Provider;
using System.Web.Security;
using MySql.Data.MySqlClient;
using Xunit;

// Mono's configuration system was once seen returning no connection strings when its first reads
// (here and in log4net's start) ran on two threads at once: the tests of this assembly run one by one.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace VelveMex.Providers.Tests
{
    // MySqlRoleProvider as App.config sets it up for System.Web.Security.Roles, against the MariaDB
    // of db/start.sh. The provider finds users by name in aspnet_Users, so the test adds its own.
    public class RoleProviderTests
    {
        private static string NewName(string prefix)
        {
            return prefix + Guid.NewGuid().ToString("N").Substring(0, 12);
        }

        private static string AddMember()
        {
            string name = NewName("u");
            string connectionString = ConfigurationManager.ConnectionStrings["mySqlConnectionString"].ConnectionString;
            using (MySqlConnection conn = new MySqlConnection(connectionString))
            {
                MySqlCommand cmd = new MySqlCommand("INSERT INTO aspnet_Users (UserName, LoweredUserName) VALUES (?name, LOWER(?name))", conn);
                cmd.Parameters.AddWithValue("?name", name);
                conn.Open();
                cmd.ExecuteNonQuery();
            }
            return name;
        }

        [Fact]
        public void RolesLifeCycle()
        {
            string role = NewName("Role");
            string anna = AddMember(), bruno = AddMember();

            Roles.CreateRole(role);
            Roles.AddUsersToRoles(new string[] { anna, bruno }, new string[] { role });
            Assert.True(Roles.IsUserInRole(anna, role));
            Assert.Equal(new string[] { role }, Roles.GetRolesForUser(anna));

            Roles.RemoveUserFromRole(anna, role);
            Assert.False(Roles.IsUserInRole(anna, role));
            Assert.Empty(Roles.GetRolesForUser(anna));
            Assert.True(Roles.IsUserInRole(bruno, role));

            Assert.True(Roles.DeleteRole(role, false));
            Assert.False(Roles.RoleExists(role));
            Assert.Empty(Roles.GetRolesForUser(bruno));
        }

        [Fact]
        public void RoleNamesIgnoreCaseAndPopulatedRolesStay()
        {
            string role = NewName("Role");
            string anna = AddMember();
            Roles.CreateRole(role);
            Assert.Throws<ProviderException>(() => Roles.CreateRole(role.ToUpper()));

            Roles.AddUserToRole(anna, role);
            Assert.Throws<ProviderException>(() => Roles.AddUserToRole(anna, role));
            Assert.Throws<ProviderException>(() => Roles.DeleteRole(role, true));
            Assert.True(Roles.RoleExists(role));
        }
    }
}
