using System;
using System.Configuration;
using System.Web.Security;
using MySql.Data.MySqlClient;
using Xunit;

namespace VelveMex.Providers.Tests
{
    // The role lists that the VelveMex example prints, through System.Web.Security.Roles.
    public class RoleListsTests
    {
        private static string AddMember(string name)
        {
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
        public void RoleListsNameTheirMembersInOrder()
        {
            string run = Guid.NewGuid().ToString("N").Substring(0, 8);
            string role = "Role" + run, other = "Other" + run;
            string bruno = AddMember("bruno" + run), anna = AddMember("anna" + run), carla = AddMember("carla" + run);
            Roles.CreateRole(role);
            Roles.CreateRole(other);
            Roles.AddUsersToRoles(new[] { bruno, anna }, new[] { role });
            Roles.AddUserToRole(carla, other);

            Assert.Contains(role, Roles.GetAllRoles());
            Assert.Equal(new[] { anna, bruno }, Roles.GetUsersInRole(role));
            Assert.Equal(new[] { bruno }, Roles.FindUsersInRole(role, "b%"));
            Assert.Empty(Roles.FindUsersInRole(role, "carla%"));
        }
    }
}
