using System;
using System.Collections.Generic;
using System.Windows.Forms;
using XPTable.Models;
using Xunit;

namespace Ixlarix.LorraNor.ClientApplication.Controls.Tests
{
    public class ListViewsTests
    {
        [Fact]
        public void UsersAreListedSelectedUpdatedAndRemoved()
        {
            UsersListView users = new UsersListView();
            using (Form form = Ui.Show(users))
            {
                Guid zeta = Guid.NewGuid(), alfa = Guid.NewGuid();
                users.AddPlayer(zeta, "zeta", 7, 100, 10, 3f, UserSex.Male, "RM", UserStatus.Online, "Esperto", 20);
                users.AddPlayer(alfa, "alfa", 8, 50, 5, 2f, UserSex.Female, "MI", UserStatus.IsPlaying, "Novizio", 20);
                List<UsersListEventArgs> clicks = new List<UsersListEventArgs>();
                users.CellClick += (s, e) => clicks.Add(e);
                users.SendTrillClick += (s, e) => clicks.Add(e);

                // Sorted by nickname: alfa comes first.
                Ui.ClickCell(Ui.TableOf(users), 0, 1);
                Assert.Equal(alfa, users.SelectedUserId);
                users.UpdatePlayerInfo(alfa, 9, 60, 6, 2f, UserSex.Female, "MI", "Novizio", 20);
                users.ContextMenuStrip.Items["sendTrillMenuItem"].PerformClick();
                Assert.Equal(new[] { "alfa 8", "alfa 9" }, clicks.ConvertAll(e => e.Username + " " + e.UserKey).ToArray());
                Assert.Equal(alfa, clicks[1].UserId);

                users.RemovePlayer(alfa);
                Assert.Equal(Guid.Empty, users.SelectedUserId);
                Ui.ClickCell(Ui.TableOf(users), 0, 1);
                Assert.Equal(zeta, users.SelectedUserId);
            }
        }

        [Fact]
        public void UpdatedRoleIsTheRoleOfTheSelectedUser()
        {
            UsersListView users = new UsersListView();
            using (Form form = Ui.Show(users))
            {
                Guid mario = Guid.NewGuid();
                users.AddPlayer(mario, "mario", 1, 0, 0, 5f, UserSex.Male, "RM", UserStatus.Online, "", 20);
                users.UpdatePlayer(mario, 10, 2, 5f, UserStatus.IsPlaying, "", 50);
                Ui.ClickCell(Ui.TableOf(users), 0, 1);
                Assert.Equal(50, users.SelectedUserRole);
            }
        }

        [Fact]
        public void SeatsAreTakenFreedAndTheirButtonsRaiseTheirEvents()
        {
            TablesListView tables = new TablesListView();
            using (Form form = Ui.Show(tables))
            {
                Guid id = Guid.NewGuid();
                tables.AddTable(id, "T1", 4, 3, true, "", 90);
                tables.SetTablePosition(id, TablesListView.BUTTON_NORTH, "mario");
                Assert.False(tables.IsPositionAvailable(id, TablesListView.BUTTON_NORTH));
                Assert.True(tables.IsPositionAvailable(id, TablesListView.BUTTON_EAST));
                Assert.Equal(id, tables.FindUserInTables("Mario"));

                List<string> clicks = new List<string>();
                tables.NorthClicked += (s, e) => clicks.Add("Nord " + e.TableName);
                tables.EastClicked += (s, e) => clicks.Add("Est " + e.TableName + " " + e.TableKey + " " + (e.TableId == id));
                Ui.ClickCell(Ui.TableOf(tables), 0, TablesListView.BUTTON_NORTH);
                Ui.ClickCell(Ui.TableOf(tables), 0, TablesListView.BUTTON_EAST);
                Assert.Equal(new[] { "Est T1 \r\n3 set - 90 sec -1 True" }, clicks.ToArray());
                Assert.Equal(id, tables.SelectedTable);

                tables.UnsetTablePosition(id, TablesListView.BUTTON_NORTH, "mario");
                Assert.True(tables.IsPositionAvailable(id, TablesListView.BUTTON_NORTH));
                tables.RemoveTable(id);
                Assert.Equal(-1, tables.GetIndexOf(id));
            }
        }

        [Fact]
        public void JoiningAnotherRoomLeavesTheFirst()
        {
            ChannelsListView channels = new ChannelsListView();
            using (Form form = Ui.Show(channels))
            {
                Guid scopone = Guid.NewGuid(), burraco = Guid.NewGuid();
                channels.AddChannel(scopone, "Scopone", 3, 1);
                channels.AddChannel(burraco, "Burraco", 5, 2);
                channels.UpdateChannel(scopone, 4, 2);
                List<string> events = new List<string>();
                channels.UserJoiningChannel += (s, e) => events.Add("entra " + e.ChannelName + (e.ChannelKey == scopone ? " S" : " B"));
                channels.UserLeavingChannel += (s, e) => events.Add("esce " + e.ChannelName + (e.ChannelKey == scopone ? " S" : " B"));

                Table table = Ui.TableOf(channels);
                Assert.Equal(4, table.TableModel.Rows[1].Cells[2].Data);
                Ui.ClickCell(table, 0, 1);
                table.ContextMenuStrip.Items[0].PerformClick();
                Ui.ClickCell(table, 1, 1);
                Ui.DoubleClick(table);
                Assert.Equal(new[] { "entra Burraco B", "esce Burraco B", "entra Scopone S" }, events.ToArray());
                Assert.Equal(scopone, channels.SelectedChannelKey);

                channels.RemoveChannel(burraco);
                Assert.Equal(1, table.TableModel.Rows.Count);
            }
        }
    }
}
