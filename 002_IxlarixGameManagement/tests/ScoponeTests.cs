using System;
using System.Collections.Generic;
using System.Linq;
using Xunit;
using Ixlarix.CommunicationLayer;
using Ixlarix.CommunicationLayer.Server;
using Ixlarix.GameManagement.Server;
using Ixlarix.GameManagement.Types;
using Ixlarix.GameManagement.Scopone.Types;

namespace Ixlarix.GameManagement.Tests
{
    /// <summary>
    /// Scopone's scoring (ScoponeCardSet) and its server engine (ScoponeServerMatch), the engine
    /// driven as the server joins it: the channel's new session makes ServerMatchChannel create
    /// the match, and the commands reach it through the session, with no network: the dispatcher
    /// sends into a recording endpoint.
    /// </summary>
    public class ScoponeTests
    {
        [Fact]
        public void GetScoreGivesCardsDenariSettebelloAndOneForEachScopa()
        {
            // 21 cards, 6 Denari with the settebello, one scopa: four points
            ScoponeCardSet pile = Cards("1D 2D 3D 4D 5D 7D 1S 2S 3S 4S 5S 6S 7S 1C 2C 3C 4C 5C 6C 7C 1B");
            pile.Scope.Add(Cards("7B").GetCard(0));
            Assert.Equal(4, pile.GetScore());
            Assert.True(pile.SetteBelloDone);
            // 20 cards, 5 Denari, no settebello, no scopa: nothing
            Assert.Equal(0, Cards("1D 2D 3D 4D 5D 1S 2S 3S 4S 5S 6S 7S 1C 2C 3C 4C 5C 6C 7C 1B").GetScore());
        }

        [Fact]
        public void PrimieraAddsTheBestCardOfEachSuitAndNeedsAllFour()
        {
            ScoponeCardSet pile = Cards("7D 1D 10S 6S 2C 1C 8B 5B");
            Assert.Equal(21 + 18 + 16 + 15, pile.PrimieraValue);
            Assert.Equal("1C 5B 6S 7D", Names(pile.PrimieraCards));
            Assert.Equal(0, Cards("7D 7S 7C 6D").PrimieraValue);
        }

        [Fact]
        public void APileKeepsItsScopeThroughSerializeAndClone()
        {
            ScoponeCardSet pile = Cards("3D 4C 7D");
            pile.Scope.Add(pile.GetCard(2));
            ScoponeCardSet read = new ScoponeCardSet();
            read.Deserialize(pile.Serialize());
            Assert.Equal("3D 4C 7D", Names(read.ListOfPlayingCards));
            Assert.Equal("7D", Names(read.Clone().Scope));
            Assert.Equal(2, read.Clone().GetScore());
        }

        [Fact]
        public void TheServerDealsTheDeckAndPutsAPlayedCardOnTheTable()
        {
            Table table = new Table();
            List<ScoponeCard> dealt = new List<ScoponeCard>();
            foreach (ServerPlayer player in table.Players.Skip(1))
            {
                ScoponeCardSet hand;
                Assert.True(GameProtocolMessageInterpreter.ParseResponseMessageGetScoponeDistributedCards(table.Last(player, GameProtocol.ResponseClientScoponeDistributeCards), out hand));
                Assert.Equal(10, hand.NumberOfCards);
                dealt.AddRange(hand.ListOfPlayingCards.Cast<ScoponeCard>());
            }
            Assert.Equal(40, dealt.Select(c => c.ObjectKey).Distinct().Count());

            Guid inTurn;
            GameProtocolMessageInterpreter.ParseEventMessagePlayerTurnedFor(table.Last(table.Players[1], GameProtocol.EventTurnFor), out inTurn);
            ServerPlayer first = table.Players.Single(p => p != null && p.PlayerId == inTurn);
            ScoponeCard card = first.ScoponePlayingCardSet.GetCard(0);
            table.Play(first, card);

            Guid playerId;
            ScoponeCard discarded;
            GameProtocolMessageInterpreter.ParseEventMessageScoponeCardDiscarded(table.Last(table.Players[1], GameProtocol.EventCardDiscarded), out playerId, out discarded);
            Assert.Equal(first.PlayerId, playerId);
            Assert.Equal(card.ObjectKey, discarded.ObjectKey);
            Assert.Equal(9, first.ScoponePlayingCardSet.NumberOfCards);
            Assert.Equal(Names(new[] { card }), Names(table.Match.DiscardCardSet.ListOfPlayingCards));
        }

        [Fact]
        public void TheChannelListsAScoponeTableAndDestroysItsMatchWithItsSession()
        {
            Table table = new Table();
            Message query = new Message(MessageTypes.Command, (int)CommandMessageCode.QueryMatchInfo);
            query.SenderId = table.Players[1].PlayerId;
            query.Body = "<mid>" + table.Match.MatchId.ToString("N") + "</mid>";
            table.Channel.EnqueueMessage(query);
            Assert.Contains("<mn id=\"" + table.Match.MatchId.ToString("N"), table.Last(table.Players[1], (int)CommandMessageCode.QueryMatchInfo).Body);

            table.Channel.DestroySession(table.Match.MatchId);
            Assert.Null(table.MatchChannel.GetScoponeMatchById(table.Match.MatchId));
        }

        [Fact]
        public void TheChannelCreatesTheGameAskedForAndDestroysItsMatch()
        {
            Table table = new Table();
            Guid created = table.MatchChannel.CreateMatch("Tavolo 2", MatchType.FourPlayer, MatchSetType.UnSet, false, GameIdType.Scopone);
            Assert.False(((ScoponeServerMatch)table.MatchChannel.GetScoponeMatchById(created)).AllowObservers);
            Assert.Null(table.MatchChannel.GetMatchById(created));

            table.MatchChannel.DestroyMatch(table.Match.MatchId);
            Assert.Null(table.MatchChannel.GetScoponeMatchById(table.Match.MatchId));
            Assert.Equal(0, table.Match.NumberOfUsers);
        }

        /// <summary>The order of the cards still to draw, in a Burraco match, goes to an admin only.</summary>
        [Fact]
        public void TheCardStackGoesToAnAdminOnly()
        {
            ServerChannel channel = new ServerChannel(Guid.NewGuid(), "Burraco");
            new ServerMatchChannel(channel, null);
            Guid matchId = channel.CreateSession("Tavolo", new GameProtocolMessageFactory().FormatMatchMetadata(MatchType.FourPlayer, MatchSetType.UnSet,
                true, -1, 0, 0, 120, 120, 120, 120, 0, GameIdType.Burraco));
            ServerPlayer player = new ServerPlayer(Guid.NewGuid(), "Nord" + Guid.NewGuid().ToString("N"));
            PlayersDirectory.AddPlayer(player);
            foreach (bool admin in new[] { false, true })
            {
                player.IsAdmin = admin;
                IMessage ask = new GameProtocolMessageFactory().CreateCommandMessageGetAllCardStack();
                ask.SenderId = player.PlayerId;
                ((ServerSession)channel.GetSessionById(matchId)).EnqueueMessage(ask);
                lock (sent.Messages) Assert.Equal(admin, sent.Messages.Any(m => m.CorrelationId == ask.MessageId));
            }
        }

        [Theory]
        [InlineData("5C 2S 3B", "5D", "5D 5C", "2S 3B", 0)]       // a card of equal value before a sum
        [InlineData("1S 2B 4C 9C", "7D", "1S 2B 4C 7D", "9C", 0)] // a sum of three
        [InlineData("2S", "5D", "", "2S 5D", 0)]                  // no take
        [InlineData("2S 3B", "5D", "2S 3B 5D", "", 1)]            // a scopa
        public void APlayedCardTakesFromTheTable(string onTable, string played, string taken, string left, int scope)
        {
            Table table = new Table();
            ServerPlayer nord = table.Players[(int)OnTablePosition.Nord];
            table.Match.DiscardCardSet = Cards(onTable);
            nord.ScoponePlayingCardSet = Cards(played);
            table.Play(nord, nord.ScoponePlayingCardSet.GetCard(0));

            Assert.Equal(taken, Names(table.Match.NSCardSetOnTable.ListOfPlayingCards));
            Assert.Equal(left, Names(table.Match.DiscardCardSet.ListOfPlayingCards));
            Assert.Equal(scope, table.Match.NSCardSetOnTable.Scope.Count);
        }

        [Theory]
        [InlineData("1C 6B", "1D 9S 2S 3B", "1D 1C 2S 3B 6B 9S", "", 1, 0)] // the table left goes to Nord-Sud, who took last
        [InlineData("", "1D 2S 4C 7B", "", "1D 2S 4C 7B", 0, 1)]             // the last card clears the table: no scopa
        public void AtTheEndOfAHandTheLastTakerGetsTheTable(string onTable, string played, string nordSud, string estOvest, int nordSudScore, int estOvestScore)
        {
            Table table = new Table();
            table.Match.DiscardCardSet = Cards(onTable);
            ScoponeCardSet cards = Cards(played);
            OnTablePosition[] order = { OnTablePosition.Nord, OnTablePosition.Est, OnTablePosition.Sud, OnTablePosition.Ovest };
            for (int i = 0; i < order.Length; i++)
            {
                ServerPlayer player = table.Players[(int)order[i]];
                player.ScoponePlayingCardSet = new ScoponeCardSet(new[] { cards.GetCard(i) });
                table.Play(player, cards.GetCard(i));
            }

            Assert.Equal(nordSud, Names(table.Match.NSCardSetOnTable.ListOfPlayingCards));
            Assert.Equal(estOvest, Names(table.Match.EOCardSetOnTable.ListOfPlayingCards));
            Assert.Equal(0, table.Match.DiscardCardSet.NumberOfCards + table.Match.NSCardSetOnTable.Scope.Count + table.Match.EOCardSetOnTable.Scope.Count);
            // The players read the last taker's whole pile from its 3004 (one of the two piles is empty)
            Guid taker;
            ScoponeCardSet pile;
            Assert.True(GameProtocolMessageInterpreter.ParseResponseMessageScoponeCardSetPulledDown(table.Last(table.Players[1], GameProtocol.ResponseClientCardSetPulledDown), out taker, out pile));
            Assert.Equal(nordSud + estOvest, Names(pile.ListOfPlayingCards));
            ScoponeScoreTable ns, eo;
            Assert.True(GameProtocolMessageInterpreter.ParseEventMessageScoponeMatchFinished(table.Last(table.Players[1], GameProtocol.EventMatchFinished), out ns, out eo));
            Assert.Equal(nordSudScore, ns.GrandTotal);
            Assert.Equal(estOvestScore, eo.GrandTotal);
        }

        /// <summary>Cards written as value and suit letter: D Denari, S Spade, C Coppe, B Bastoni.</summary>
        static ScoponeCardSet Cards(string cards)
        {
            ScoponeCardSet set = new ScoponeCardSet();
            foreach (string c in cards.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries))
                set.AddCard(new ScoponeCard("DSCB".IndexOf(c[c.Length - 1]), int.Parse(c.Substring(0, c.Length - 1))));
            return set;
        }

        static string Names(System.Collections.IEnumerable cards)
        {
            return string.Join(" ", cards.Cast<ScoponeCard>().OrderBy(c => (int)c.CardValue).ThenBy(c => c.Suit).Select(c => (int)c.CardValue + "DSCB".Substring((int)c.Suit, 1)));
        }

        static readonly Recorder sent = Recorder.Start();

        class Recorder : BaseEndPoint
        {
            public readonly List<IMessage> Messages = new List<IMessage>();

            public static Recorder Start()
            {
                Recorder recorder = new Recorder();
                MessageDispatcher.Initialize(recorder, 1);
                return recorder;
            }

            public override void SendMessage(IMessage message)
            {
                lock (Messages) Messages.Add(message);
            }
        }

        /// <summary>
        /// A four-player, one-set match of the Scopone channel, its players connected, joined,
        /// seated and ready: the first hand is dealt.
        /// </summary>
        class Table
        {
            public readonly ServerPlayer[] Players = new ServerPlayer[5];
            public readonly ServerSession Session;
            public readonly ScoponeServerMatch Match;
            public readonly ServerChannel Channel = new ServerChannel(Guid.NewGuid(), "Scopone");
            public readonly ServerMatchChannel MatchChannel;

            public Table()
            {
                ServerChannel channel = Channel;
                ServerMatchChannel matchChannel = MatchChannel = new ServerMatchChannel(channel, null);
                Guid matchId = channel.CreateSession("Tavolo", new GameProtocolMessageFactory().FormatMatchMetadata(MatchType.FourPlayer, MatchSetType.UnSet,
                    true, -1, 0, 0, 120, 120, 120, 120, 0, GameIdType.Scopone));
                Match = (ScoponeServerMatch)matchChannel.GetScoponeMatchById(matchId);
                Session = (ServerSession)channel.GetSessionById(matchId);

                ServerChannelContainer users = new ServerChannelContainer();
                GameProtocolMessageFactory factory = new GameProtocolMessageFactory();
                foreach (OnTablePosition position in new[] { OnTablePosition.Nord, OnTablePosition.Est, OnTablePosition.Sud, OnTablePosition.Ovest })
                {
                    ServerPlayer player = new ServerPlayer(Guid.NewGuid(), position + Guid.NewGuid().ToString("N"));
                    Players[(int)position] = player;
                    users.EnqueueMessage(new CommProtocolMessageFactory().CreateCommandMessageConnect(player.PlayerId, player.Username, "pw"));
                    PlayersDirectory.AddPlayer(player);
                    Session.JoinSession(player.PlayerId, player.Username);
                    Session.EnqueueMessage(factory.CreateCommandMessageSetMatchPosition(player.PlayerId, (int)position));
                }
                foreach (ServerPlayer player in Players.Skip(1))
                    Session.EnqueueMessage(factory.CreateCommandMessageReadyToPlay(player.PlayerId));
            }

            public void Play(ServerPlayer player, ScoponeCard card)
            {
                Session.EnqueueMessage(new GameProtocolMessageFactory().CreateCommandMessageScoponeDiscardCard(player.PlayerId, card));
            }

            /// <summary>The last message of the code sent to the player.</summary>
            public IMessage Last(ServerPlayer player, int code)
            {
                lock (sent.Messages) return sent.Messages.Last(m => m.DestinationId == player.PlayerId && m.Code == code);
            }
        }
    }
}
