using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using Ixlarix.GameManagement;
using Ixlarix.GameManagement.Scopone.Types;
using Xunit;
using MatchType = Ixlarix.GameManagement.Types.MatchType;
using MatchSetType = Ixlarix.GameManagement.Types.MatchSetType;

namespace Ixlarix.LorraNor.ClientApplication.Tests
{
	/// <summary>
	/// The create-match dialogs and the Scopone score box on 002's enum names and 008's images.
	/// </summary>
	public class CardAndDialogTests
	{
		private static T Field<T>(object owner, string name)
		{
			return (T)owner.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(owner);
		}

		[Fact]
		public void CreateMatchGivesPlayersSetsSeatAndInvite()
		{
			using (CreateMatch dialog = new CreateMatch())
			{
				dialog.Show();
				Field<RadioButton>(dialog, "rdoFourPlayers").Checked = true;
				Field<RadioButton>(dialog, "rdoFiveSets").Checked = true;
				Field<RadioButton>(dialog, "rdoSud").Checked = true;
				Field<CheckBox>(dialog, "chkInvito").Checked = true;
				Field<TextBox>(dialog, "txtPassword").Text = "abc12";
				Field<Button>(dialog, "btnOK").PerformClick();

				Assert.Equal(MatchType.FourPlayer, dialog.NumberOfPlayers);
				Assert.Equal(MatchSetType.CinqueSet, dialog.MatchSetType);
				Assert.Equal(OnTablePosition.Sud, dialog.Position);
				Assert.Equal("|**sociosud**|abc12", dialog.PasswordTavolo);
			}
		}

		[Fact]
		public void TressetteCreateMatchGivesPlayersSetsAndSeat()
		{
			using (TressetteCreateMatch dialog = new TressetteCreateMatch())
			{
				dialog.Show();
				Field<RadioButton>(dialog, "rdoTwoPlayers").Checked = true;
				Field<RadioButton>(dialog, "rdoOneSet").Checked = true;
				Field<RadioButton>(dialog, "rdoEst").Checked = true;
				Field<Button>(dialog, "btnOK").PerformClick();

				Assert.Equal(DialogResult.OK, dialog.DialogResult);
				Assert.Equal(MatchType.TwoPlayer, dialog.NumberOfPlayers);
				Assert.Equal(MatchSetType.UnSet, dialog.MatchSetType);
				Assert.Equal(OnTablePosition.Est, dialog.Position);
			}
		}

		[Fact]
		public void ScoponeScoreBoxGivesPrimieraAndDrawsTheTakenCards()
		{
			ScoponeCardSet nordSud = new ScoponeCardSet(new ScoponeCard[] {
				new ScoponeCard((int)Suit.Denari, (int)CardValue.Sette), new ScoponeCard((int)Suit.Coppe, (int)CardValue.Sei),
				new ScoponeCard((int)Suit.Spade, (int)CardValue.Asso), new ScoponeCard((int)Suit.Bastoni, (int)CardValue.Cinque) });
			ScoponeCardSet estOvest = new ScoponeCardSet(new ScoponeCard[] {
				new ScoponeCard((int)Suit.Denari, (int)CardValue.Due), new ScoponeCard((int)Suit.Coppe, (int)CardValue.Due),
				new ScoponeCard((int)Suit.Spade, (int)CardValue.Due), new ScoponeCard((int)Suit.Bastoni, (int)CardValue.Due) });

			// a new profile: the cards type read back is the default, Napoletane
			Ui.NewProfile();
			LorraNorConfiguration.ReadConfiguration();
			using (ScoponeScoreBoxControl box = new ScoponeScoreBoxControl(null, "Nord/Sud", 0, nordSud, null, "Est/Ovest", 0, estOvest))
			using (Bitmap bitmap = new Bitmap(box.Width, box.Height))
			{
				box.DrawToBitmap(bitmap, new Rectangle(0, 0, box.Width, box.Height));

				Assert.True(nordSud.PrimieraDone);
				Assert.False(estOvest.PrimieraDone);
				// settebello and primiera
				Assert.Equal(2, nordSud.Score);
				Assert.Equal(0, estOvest.Score);
			}
		}
	}
}
