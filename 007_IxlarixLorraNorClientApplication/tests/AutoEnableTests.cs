using System.Windows.Forms;
using Ixlarix.LorraNor.ClientApplication.Extenders;
using Xunit;

namespace Ixlarix.LorraNor.ClientApplication.Controls.Tests
{
    public class AutoEnableTests
    {
        [Fact]
        public void MenusFollowTheClientState()
        {
            // Tagged as the main window tags "Accedi", "Disconnetti", "Crea una partita" and "Esci".
            AutoEnable autoEnable = new AutoEnable();
            ToolStripMenuItem connect = new ToolStripMenuItem(), disconnect = new ToolStripMenuItem();
            ToolStripButton createMatch = new ToolStripButton();
            ToolStripMenuItem exit = new ToolStripMenuItem();
            autoEnable.SetAutoEnable(connect, EnableType.LogOnly);
            autoEnable.SetAutoEnable(disconnect, EnableType.Connected);
            autoEnable.SetAutoEnable(createMatch, EnableType.GeneralChannelOnly);
            autoEnable.SetAutoEnable(exit, EnableType.NotRequired);

            autoEnable.Enable(EnableType.LogOnly);
            Assert.Equal(new[] { true, false, false, true }, new[] { connect.Enabled, disconnect.Enabled, createMatch.Enabled, exit.Enabled });
            autoEnable.Enable(EnableType.Connected);
            Assert.Equal(new[] { false, true, false, true }, new[] { connect.Enabled, disconnect.Enabled, createMatch.Enabled, exit.Enabled });
            autoEnable.Enable(EnableType.GeneralChannelOnly);
            Assert.Equal(new[] { false, true, true, true }, new[] { connect.Enabled, disconnect.Enabled, createMatch.Enabled, exit.Enabled });
        }
    }
}
