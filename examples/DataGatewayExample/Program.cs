using System;
using System.Collections.Generic;
using System.Data;
using CalmeTec;
using DataGateway;

namespace DataGatewayExample
{
    // A free user's life in tblUser through DataGateway.User, against the MariaDB of db/start.sh
    // (App.config's appSettings point at it). Every change that User reports comes by OnUserChange.
    class Program
    {
        static void Main()
        {
            User.OnUserChange += (sender, e) => Console.WriteLine("  OnUserChange: {0} of user {1}", e.ChangeType, e.Id);
            string name = "anna" + Guid.NewGuid().ToString("N").Substring(0, 6);

            // Registration: the password is stored as Login compares it, through CalmeTec.Crypto.
            User user = new User();
            user.Username = name;
            user.Password = Crypto.Encrypt("segreta");
            user.Email = name + "@lorranor.example";
            user.AccountStatus = User.UserStatusEnum.NotApproved;
            user.ActivationCode = OTP.GeneraOTPWithLenght(8);
            user.CreationDate = DateTime.Now;
            Console.WriteLine("AddNew {0}:", name);
            int id = user.AddNew();
            Console.WriteLine("  id {0}, activation code {1}", id, user.ActivationCode);

            Console.WriteLine("Login before confirming: user {0}", User.Login(name, "segreta").UserId);
            Console.WriteLine("CheckConfirm with a wrong code: {0}, with the mailed code: {1}", User.CheckConfirm(id, "XXXXXXXX"), User.CheckConfirm(id, user.ActivationCode));
            User.UpdateUserStatus(id, User.UserStatusEnum.Approved);
            Console.WriteLine("Login after UpdateUserStatus(Approved): user {0}", User.Login(name, "segreta").UserId);
            User.UpdateDate(id, User.DataTypeEnum.LastLoginDate);

            User.ChangePassword(id, "nuova");
            Console.WriteLine("ChangePassword: login with the old one gives user {0}, with the new one user {1}", User.Login(name, "segreta").UserId, User.Login(name, "nuova").UserId);
            User.UpdateAvatar(id, "/avatars/" + name + ".png");
            User.UpdateDate(id, User.DataTypeEnum.LastActivityDate, new DateTime(2024, 3, 5, 21, 30, 0));

            Console.WriteLine("Update (new e-mail):");
            user = User.GetItem(id);
            user.Email = "anna.nuova@lorranor.example";
            user.Update();

            foreach (KeyValuePair<int, User> item in User.GetItems("Username='" + name + "'", "UserID"))
                Console.WriteLine("GetItems: {0} {1} {2} status {3}, avatar {4}, last login {5:yyyy-MM-dd}, last activity {6:yyyy-MM-dd HH:mm}",
                    item.Key, item.Value.Username, item.Value.Email, item.Value.AccountStatus, item.Value.AvatarURL, item.Value.LastLoginDate, item.Value.LastActivityDate);
            DataTable dt = User.GetDT("AccountStatus=1", "UserID desc");
            Console.WriteLine("GetDT(AccountStatus=1): {0} approved users, newest {1}", dt.Rows.Count, dt.Rows[0]["Username"]);

            Console.WriteLine("Delete:");
            User.Delete(id);
            Console.WriteLine("  GetItem({0}) now gives user {1}", id, User.GetItem(id).UserId);
        }
    }
}
