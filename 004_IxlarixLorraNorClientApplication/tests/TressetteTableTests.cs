using System;
using System.Drawing;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using Ixlarix.GameManagement;
using Ixlarix.GameManagement.Client;
using Ixlarix.LorraNor.ClientApplication.Controls;
using Ixlarix.LorraNor.Server.Tests;
using Xunit;
using GameIdType = Ixlarix.GameManagement.Types.GameIdType;
using TressetteCard = Ixlarix.GameManagement.Tressette.Types.TressetteCard;
using TressetteDiscardRule = Ixlarix.GameManagement.Tressette.RuleEngine.TressetteDiscardRule;
using ScoponeCard = Ixlarix.GameManagement.Scopone.Types.ScoponeCard;
using ScoponeDiscardRule = Ixlarix.GameManagement.Scopone.RuleEngine.ScoponeDiscardRule;

namespace Ixlarix.LorraNor.ClientApplication.Tests
{
	/// <summary>
	/// A hand of Tressette and of Scopone, one player in the table window of the main
	/// window, the other a ClientHost process, against the server program.
	/// </summary>
	public class TressetteTableTests : IClassFixture<GameServer>
	{
		readonly GameServer game;

		public TressetteTableTests(GameServer game)
		{
			this.game = game;
			Ui.NewProfile();
			GameServer.SetPort(game.Server.Port);
		}

		/// <summary>
		/// A host's next line, while the window handles what the network threads hand it.
		/// </summary>
		static string Next(Host host, params string[] starts)
		{
			Task<string> line = Task.Run(() => host.Expect(starts));
			while (!line.IsCompleted)
			{
				Application.DoEvents();
				Thread.Sleep(20);
			}
			return line.Result;
		}

		static T Open<T>(Func<T, bool> match) where T : Form
		{
			T found = null;
			OnlineTests.Until(() =>
			{
				foreach (Form form in Application.OpenForms)
					if (form is T && match((T)form))
						found = (T)form;
				return found != null;
			});
			return found;
		}

		/// <summary>
		/// The member in the window and the host join the game's room; the host creates a two-player
		/// table and sits Est, the window's player takes Nord and the table window opens; both are
		/// ready and play the hand to its end: on its turn the window's player clicks the card that
		/// card gives (a place in the hand), the host plays as play says. Gives the hand's score
		/// line ("handscore NS EO NSTOTAL EOTOTAL") and the table window.
		/// </summary>
		static void PlayHand(GameServer game, string prefix, GameIdType kind, string table,
			Func<TressetteTableWindow, int> card, Action<Host, string> play, Action<string, TressetteTableWindow, Host> check)
		{
			string room = kind.ToString(), member = prefix + "Anna", other = prefix + "Bruno";
			Db.AddMember(member, GameServer.Password, 1);
			Db.AddMember(other, GameServer.Password, 1);
			try
			{
				using (Host host = game.Server.Client(other, GameServer.Password))
				{
					host.Expect("ready");
					host.Send("join " + room);
					host.Expect("in " + room);
					OnlineTests.Online(member, (ui, window) =>
					{
						OnlineTests.JoinRoom(window, room);
						Assert.Equal(room, Ui.Field<ClientMatchChannel>(window, "currentChannel").MatchChannelName);
						// the status bar names the room joined (mend: it kept the first room's name)
						Assert.Equal("Connesso come " + member + " nella stanza " + room + ".", OnlineTests.Status(window));
						host.Send("create " + room + " " + table);
						host.Send("sit " + room + " T1 Est");
						Next(host, "seatresult Libero");
						// the table in the window's list, with the host at its seat
						Guid matchId = Guid.Empty;
						OnlineTests.Until(() => (matchId = Ui.Field<TablesListView>(window, "tablesListView").FindUserInTables(other)) != Guid.Empty);

						// Nord from the tables list: the main window takes the seat and opens the table window
						OnlineTests.Call(window, "OnTablesListNorthClicked", null, new TablesListEventArgs(matchId, "T1", 0));
						TressetteTableWindow tableWindow = Open<TressetteTableWindow>(form => true);
						ClientPlayer owner = Ui.Field<ClientPlayer>(tableWindow, "ownerPlayer");
						// the player at the bottom, Est at the left
						OnlineTests.Until(() => Ui.Field<Label[]>(tableWindow, "lblSeats")[1].Text == "Est: " + other);
						Assert.Equal("Nord: " + member, Ui.Field<Label[]>(tableWindow, "lblSeats")[0].Text);

						OnlineTests.Call(tableWindow, "OnReadyClick", null, EventArgs.Empty);
						host.Send("ready");
						// the cards dealt come as a reply, the turns as events: the host plays once it has them
						Next(host, "cards ");
						string line;
						int turns = 0, dealt = 0, played = 0;
						while ((line = Next(host, "turn ", "handscore ")).StartsWith("turn "))
						{
							turns++;
							if (line == "turn " + other)
							{
								play(host, other);
								continue;
							}
							// the window has shown the turn and the hand less the cards played
							OnlineTests.Until(() => Ui.Field<Guid>(tableWindow, "playerInTurn") == owner.PlayerId && Ui.Field<Label>(tableWindow, "lblTurn").Text.StartsWith("Turno di " + member)
								&& Hand(owner, kind) > 0 && (dealt == 0 || Hand(owner, kind) == dealt - played) && HandView(tableWindow, kind) == Hand(owner, kind));
							if (dealt == 0)
								dealt = Hand(owner, kind);
							played++;
							int index = card(tableWindow);
							Point at = kind == GameIdType.Tressette
								? new Point(Ui.Field<TressetteCardSetView>(tableWindow, "tressetteHand").GetCardAt(index).Left + 1, Ui.Field<TressetteCardSetView>(tableWindow, "tressetteHand").GetCardAt(index).Top + 1)
								: new Point(Ui.Field<ScoponeCardSetView>(tableWindow, "scoponeHand").GetCardAt(index).Left + 1, Ui.Field<ScoponeCardSetView>(tableWindow, "scoponeHand").GetCardAt(index).Top + 1);
							OnlineTests.Call(tableWindow, "OnTableMouseClick", null, new MouseEventArgs(MouseButtons.Left, 1, at.X, at.Y, 0));
							Next(host, "discarded " + member);
						}
						Assert.True(turns > 10, turns + " turns");
						check(line, tableWindow, host);
						host.Send("score");
						string[] score = line.Split(' ');
						Next(host, "serverscore " + score[3] + " " + score[4]);
					});
				}
			}
			finally
			{
				Db.RemoveMember(member);
				Db.RemoveMember(other);
			}
		}

		static int Hand(ClientPlayer owner, GameIdType kind)
		{
			return kind == GameIdType.Tressette ? owner.TressettePlayingCardSet.NumberOfCards : owner.ScoponePlayingCardSet.NumberOfCards;
		}

		static int HandView(TressetteTableWindow tableWindow, GameIdType kind)
		{
			return kind == GameIdType.Tressette ? Ui.Field<TressetteCardSetView>(tableWindow, "tressetteHand").Count : Ui.Field<ScoponeCardSetView>(tableWindow, "scoponeHand").Count;
		}

		[Fact]
		public void ATressetteHandIsPlayedInTheTableWindow()
		{
			bool declared = false;
			PlayHand(game, "Tre", GameIdType.Tressette, "T1 Tressette TwoPlayer To31 True", tableWindow =>
			{
				// the first card the suit followed allows; the first trick the player leads, with "Busso"
				TressetteClientMatch match = Ui.Field<TressetteClientMatch>(tableWindow, "tressetteMatch");
				ClientPlayer owner = Ui.Field<ClientPlayer>(tableWindow, "ownerPlayer");
				ComboBox declaration = Ui.Field<ComboBox>(tableWindow, "cboDeclaration");
				if (declaration.Enabled && !declared)
				{
					declaration.SelectedItem = "Busso";
					declared = true;
				}
				for (int i = 0; ; i++)
					if (TressetteDiscardRule.CheckDiscard((TressetteCard)owner.TressettePlayingCardSet.ListOfPlayingCards[i], match.DiscardCardSet, owner.TressettePlayingCardSet))
						return i;
			}, (host, name) =>
			{
				host.Send("legal");
				host.Send("play " + host.Expect("legal ").Split(' ')[1]);
			}, (line, tableWindow, host) =>
			{
				Assert.True(declared);
				string[] score = line.Split(' ');
				Form scoreForm = Open<Form>(form => form.Text == "Punteggio della mano");
				TressetteScoreBoxControl box = (TressetteScoreBoxControl)scoreForm.Controls[0];
				Assert.Equal(int.Parse(score[1]), Ui.Field<int>(box, "nsSetPointsLabel"));
				Assert.Equal(int.Parse(score[2]), Ui.Field<int>(box, "eoSetPointsLabel"));
				Assert.Equal("Totale: Nord - Sud " + score[3] + ", Est - Ovest " + score[4], scoreForm.Controls[1].Text);
			});
		}

		[Fact]
		public void AScoponeHandIsPlayedInTheTableWindow()
		{
			bool took = false;
			PlayHand(game, "Sco", GameIdType.Scopone, "T1 Scopone TwoPlayer To21 True", tableWindow =>
			{
				// a card that takes when one does, else the first
				ScoponeClientMatch match = Ui.Field<ScoponeClientMatch>(tableWindow, "scoponeMatch");
				ClientPlayer owner = Ui.Field<ClientPlayer>(tableWindow, "ownerPlayer");
				for (int i = 0; i < owner.ScoponePlayingCardSet.NumberOfCards; i++)
					if (ScoponeDiscardRule.CheckDiscard((ScoponeCard)owner.ScoponePlayingCardSet.ListOfPlayingCards[i], match.DiscardCardSet.Clone()).Count > 0)
					{
						took = true;
						return i;
					}
				return 0;
			}, (host, name) =>
			{
				host.Send("legal");
				host.Send("play " + host.Expect("legal ").Split(' ', '+')[1]);
			}, (line, tableWindow, host) =>
			{
				Assert.True(took);
				string[] score = line.Split(' ');
				ScoponeScoreDialogNew scoreDialog = Open<ScoponeScoreDialogNew>(form => true);
				Assert.Equal("Punteggio : Nord - Sud " + score[3] + " / " + score[4] + " Est - Ovest", Ui.Field<Label>(scoreDialog, "totalPoints").Text);
				ScoponeScoreBoxControl box = null;
				OnlineTests.Until(() =>
				{
					foreach (Control control in Ui.Field<Panel>(scoreDialog, "scores").Controls)
						box = control as ScoponeScoreBoxControl ?? box;
					return box != null;
				});
				Assert.Equal(int.Parse(score[1]), Ui.Field<int>(box, "nsSetPointsLabel"));
				Assert.Equal(int.Parse(score[2]), Ui.Field<int>(box, "eoSetPointsLabel"));
				// painted again, as when it is moved, the dialog keeps the boxes it has
				int boxes = Ui.Field<Panel>(scoreDialog, "scores").Controls.Count;
				scoreDialog.Refresh();
				Assert.Equal(boxes, Ui.Field<Panel>(scoreDialog, "scores").Controls.Count);
			});
		}
	}
}
