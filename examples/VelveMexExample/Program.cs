using System;
using System.Configuration;
using System.Configuration.Provider;
using System.Web.Security;
using MySql.Data.MySqlClient;

namespace VelveMexExample
{
    // VelveMex.Providers' MySqlRoleProvider as App.config sets it up, used through
    // System.Web.Security.Roles against the MariaDB of db/start.sh. The members (aspnet_Users) are
    // the site's own; the example adds two and removes them at the end.
    class Program
    {
        static readonly string Run = Guid.NewGuid().ToString("N").Substring(0, 6);

        static void Sql(string sql, string name)
        {
            using (MySqlConnection conn = new MySqlConnection(ConfigurationManager.ConnectionStrings["mySqlConnectionString"].ConnectionString))
            {
                MySqlCommand cmd = new MySqlCommand(sql, conn);
                cmd.Parameters.AddWithValue("?name", name);
                conn.Open();
                cmd.ExecuteNonQuery();
            }
        }

        static void Main()
        {
            string anna = "anna" + Run, bruno = "bruno" + Run, judges = "Arbitri" + Run, players = "Giocatori" + Run;
            foreach (string member in new[] { anna, bruno })
                Sql("INSERT INTO aspnet_Users (UserName, LoweredUserName) VALUES (?name, LOWER(?name))", member);

            Console.WriteLine("Roles.Provider: {0} ({1}), application {2}", Roles.Provider.Name, Roles.Provider.GetType(), Roles.ApplicationName);
            Roles.CreateRole(judges);
            Roles.CreateRole(players);
            Roles.AddUsersToRoles(new[] { anna, bruno }, new[] { players });
            Roles.AddUserToRole(anna, judges);
            Console.WriteLine("GetAllRoles has {0}: {1}", judges, Array.IndexOf(Roles.GetAllRoles(), judges) >= 0);
            Console.WriteLine("GetRolesForUser({0}): {1}", anna, string.Join(", ", Roles.GetRolesForUser(anna)));
            Console.WriteLine("IsUserInRole({0}, {1}): {2}", bruno, judges, Roles.IsUserInRole(bruno, judges));
            Console.WriteLine("GetUsersInRole({0}): {1}", players, string.Join(", ", Roles.GetUsersInRole(players)));
            Console.WriteLine("FindUsersInRole({0}, \"b%\"): {1}", players, string.Join(", ", Roles.FindUsersInRole(players, "b%")));

            Roles.RemoveUserFromRole(anna, judges);
            Console.WriteLine("RemoveUserFromRole: GetRolesForUser({0}): {1}", anna, string.Join(", ", Roles.GetRolesForUser(anna)));
            try
            {
                Roles.DeleteRole(players, true);
            }
            catch (ProviderException ex)
            {
                Console.WriteLine("DeleteRole({0}) with members: {1}", players, ex.Message);
            }
            Roles.RemoveUsersFromRole(new[] { anna, bruno }, players);
            Console.WriteLine("DeleteRole: {0} {1}, RoleExists({0}): {2}", players, Roles.DeleteRole(players, true), Roles.RoleExists(players));
            Console.WriteLine("DeleteRole: {0} {1}", judges, Roles.DeleteRole(judges));
            foreach (string member in new[] { anna, bruno })
                Sql("DELETE FROM aspnet_Users WHERE LoweredUserName = LOWER(?name)", member);

            // MySqlWebEventProvider derives from SqlWebEventProvider, which Mono's System.Web lacks.
            try
            {
                Console.WriteLine("MySqlWebEventProvider: " + Type.GetType("VelveMex.Providers.MySqlWebEventProvider, VelveMex.Providers", true));
            }
            catch (TypeLoadException ex)
            {
                Console.WriteLine("MySqlWebEventProvider cannot load here: " + ex.Message);
            }
        }
    }
}
