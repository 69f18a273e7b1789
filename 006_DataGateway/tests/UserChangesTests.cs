using System;
using System.Collections.Generic;
using System.Data;
using CalmeTec;
using Xunit;

// User keeps one static connection for all its calls: the test classes of this assembly run one by one.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace DataGateway.Tests
{
    // The User jobs that the DataGateway example shows beyond UserTests: confirmation, changes,
    // lists and deletion, with the OnUserChange events they raise.
    public class UserChangesTests
    {
        private static User AddUser(string code)
        {
            User user = new User();
            user.Username = "dc" + Guid.NewGuid().ToString("N").Substring(0, 12);
            user.Password = Crypto.Encrypt("pw");
            user.AccountStatus = User.UserStatusEnum.NotApproved;
            user.ActivationCode = code;
            user.CreationDate = DateTime.Now;
            user.AddNew();
            return user;
        }

        [Fact]
        public void ConfirmationNeedsTheCodeAndLoginTheApproval()
        {
            User user = AddUser("ABCD1234");
            Assert.False(User.CheckConfirm(user.UserId, "ABCD9999"));
            Assert.True(User.CheckConfirm(user.UserId, "ABCD1234"));
            Assert.Equal(0, User.Login(user.Username, "pw").UserId);

            User.UpdateUserStatus(user.UserId, User.UserStatusEnum.Approved);
            Assert.Equal(user.UserId, User.Login(user.Username, "pw").UserId);
            Assert.False(User.CheckConfirm(user.UserId, "ABCD1234"));
        }

        [Fact]
        public void ChangesAreReadBack()
        {
            User user = AddUser("");
            User.UpdateUserStatus(user.UserId, User.UserStatusEnum.Approved);
            User.ChangePassword(user.UserId, "nuova");
            User.UpdateAvatar(user.UserId, "/avatars/a.png");
            User.UpdateDate(user.UserId, User.DataTypeEnum.LastActivityDate, new DateTime(2024, 3, 5, 21, 30, 0));

            Assert.Equal(0, User.Login(user.Username, "pw").UserId);
            User read = User.Login(user.Username, "nuova");
            Assert.Equal(user.UserId, read.UserId);
            Assert.Equal("/avatars/a.png", read.AvatarURL);
            Assert.Equal(new DateTime(2024, 3, 5, 21, 30, 0), read.LastActivityDate);
        }

        [Fact]
        public void ListsUpdateAndDeleteRaiseTheirChanges()
        {
            User first = AddUser(""), second = AddUser("");
            List<ItemEventArgs> raised = new List<ItemEventArgs>();
            User.ItemEventHandler handler = (sender, e) => raised.Add(e);
            User.OnUserChange += handler;
            first.Email = "nuova@example.org";
            first.Update();
            User.Delete(second.UserId);
            User.OnUserChange -= handler;

            Assert.Contains(raised, e => e.Id == first.UserId && e.ChangeType == ItemEventArgs.ChangeTypeEnum.Update);
            Assert.Contains(raised, e => e.Id == second.UserId && e.ChangeType == ItemEventArgs.ChangeTypeEnum.Delete);
            string filter = "UserID in (" + first.UserId + "," + second.UserId + ")";
            Dictionary<int, User> items = User.GetItems(filter, "UserID");
            Assert.Equal(new[] { first.UserId }, items.Keys);
            Assert.Equal("nuova@example.org", items[first.UserId].Email);
            DataTable dt = User.GetDT(filter, "");
            Assert.Equal(first.Username, dt.Rows[0]["Username"]);
            Assert.Equal(1, dt.Rows.Count);
        }
    }
}
