using System;
using System.Collections.Generic;
using Ixlarix.CommunicationLayer;
using Ixlarix.CommunicationLayer.Client;
using Ixlarix.GameManagement.Client;
using Ixlarix.GameManagement.Scopone.Types;
using Ixlarix.GameManagement.Tressette.Types;
using Ixlarix.GameManagement.Types;
using Xunit;

namespace Ixlarix.GameManagement.Tests
{
    /// <summary>
    /// Messages built by the factory as one side sends them, read as the other side reads them:
    /// the server's command names and the interpreter, or a client match on its own session.
    /// </summary>
    public class ProtocolTests
    {
        private readonly GameProtocolMessageFactory factory = new GameProtocolMessageFactory();

        private static TressetteClientMatch NewTressetteClient(out ClientSession session)
        {
            session = new ClientSession(Guid.NewGuid(), "tavolo");
            TressetteClientMatch match = new TressetteClientMatch(session);
            match.Initialize();
            return match;
        }

        [Fact]
        public void ACardDiscardedCrossesToTheServerAndToEachGamesClient()
        {
            Guid playerId = Guid.NewGuid();
            TressetteCard tre = new TressetteCard((int)Tressette.Types.Suit.Coppe, (int)Tressette.Types.CardValue.Tre);

            IMessage command = factory.CreateCommandMessageTressetteDiscardCard(playerId, tre, DeclarationType.Nessuna);
            Guid readId;
            TressetteCard readCard;
            DeclarationType declaration;
            Assert.Equal(CommandMessageCodes.TRESSETTE_DISCARD_CARD, command.Code);
            Assert.True(GameProtocolMessageInterpreter.ParseCommandMessageTressetteDiscardCard(command, out readId, out readCard, out declaration));
            Assert.Equal(playerId, readId);
            Assert.Equal(tre.ObjectKey, readCard.ObjectKey);

            // An empty player id puts the card on the table charged to nobody.
            ClientSession session;
            TressetteClientMatch tressette = NewTressetteClient(out session);
            CardEventArgs discarded = null;
            tressette.CardDiscarded += (s, e) => discarded = e;
            session.EnqueueMessage(factory.CreateEventMessageTressetteCardDiscarded(Guid.Empty, tre, DeclarationType.Nessuna));
            Assert.Equal(tre.ObjectKey, discarded.TressetteCard.ObjectKey);
            Assert.True(tressette.DiscardCardSet.ContainsCard(tre));

            ClientSession burracoSession = new ClientSession(Guid.NewGuid(), "burraco");
            ClientMatch burraco = new ClientMatch(burracoSession);
            burraco.Initialize();
            Card jack = new Card((int)Types.Suit.Fiori, (int)Types.CardValue.Jack, CardColor.Red);
            burraco.CardDiscarded += (s, e) => discarded = e;
            burracoSession.EnqueueMessage(factory.CreateEventMessageCardDiscarded(Guid.Empty, jack, 10));
            Assert.Equal(jack.ObjectKey, discarded.Card.ObjectKey);

            ClientSession scoponeSession = new ClientSession(Guid.NewGuid(), "scopone");
            ScoponeClientMatch scopone = new ScoponeClientMatch(scoponeSession);
            scopone.Initialize();
            ScoponeCard settebello = new ScoponeCard((int)Scopone.Types.Suit.Denari, (int)Scopone.Types.CardValue.Sette);
            scopone.CardDiscarded += (s, e) => discarded = e;
            scoponeSession.EnqueueMessage(factory.CreateEventMessageScoponeCardDiscarded(Guid.Empty, settebello));
            Assert.Equal(settebello.ObjectKey, discarded.ScoponeCard.ObjectKey);
        }

        [Fact]
        public void DistributedCardsAnswerTheRequestAndAreAnnounced()
        {
            Guid playerId = Guid.NewGuid();
            IMessage request = factory.CreateCommandMessageDistributeCards(playerId);
            Guid readId;
            Assert.Equal(CommandMessageCodes.TRESSETTE_DISTRIBUTE_CARDS, request.Code);
            Assert.True(GameProtocolMessageInterpreter.ParseCommandMessageDistributeCards(request, out readId));
            Assert.Equal(playerId, readId);

            TressetteCardSet hand = new TressetteCardSet(new TressetteCard[] {
                new TressetteCard((int)Tressette.Types.Suit.Denari, (int)Tressette.Types.CardValue.Asso),
                new TressetteCard((int)Tressette.Types.Suit.Bastoni, (int)Tressette.Types.CardValue.Quattro) });
            IMessage reply = factory.CreateResponseMessageTressetteDistributeCards(request, playerId, hand);
            TressetteCardSet readHand;
            Assert.Equal(request.MessageId, reply.CorrelationId);
            Assert.True(GameProtocolMessageInterpreter.ParseResponseMessageGetTressetteDistributedCards(reply, out readHand));
            Assert.Equal(new[] { hand.GetCard(0).ObjectKey, hand.GetCard(1).ObjectKey },
                         new[] { readHand.GetCard(0).ObjectKey, readHand.GetCard(1).ObjectKey });

            // The client's handler asks the server for the players, so the announcement is read
            // here as its switch and parser read it.
            IMessage announcement = factory.CreateEventMessageCardsDistributed(playerId, 10);
            int numberOfCards;
            Assert.Equal(GameProtocolMessageCodes.EVENT_Cards_Distributed, announcement.Code);
            Assert.Equal(ProtocolCodes.EVT_MSG_PLAYING_CARDS_DISTRIBUTED, announcement.Code);
            Assert.True(GameProtocolMessageInterpreter.ParseEventMessageCardsDistributed(announcement, out readId, out numberOfCards));
            Assert.Equal(10, numberOfCards);
        }

        [Fact]
        public void ASetCompletedCarriesBothScoreTables()
        {
            TressetteScoreTable nordSud = new TressetteScoreTable();
            nordSud.CardsOnTableScore = 7;
            nordSud.SetClosureBonus();
            nordSud.UpdateGrandTotal();
            TressetteScoreTable estOvest = new TressetteScoreTable(20);
            estOvest.CardsOnTableScore = 3;

            ClientSession session;
            TressetteClientMatch client = NewTressetteClient(out session);
            bool completed = false;
            client.SetCompleted += (s, e) => completed = true;
            session.EnqueueMessage(factory.CreateEventMessageTressetteSetCompleted(nordSud, estOvest));

            Assert.True(completed);
            Assert.Equal(8, client.NordSudScoreTable.GrandTotal);
            Assert.Equal(TressetteScoreTable.CLOSURE_BONUS, client.NordSudScoreTable.ClosureBonus);
            Assert.Equal(3, client.EstOvestScoreTable.CardsOnTableScore);
            Assert.Equal(20, client.EstOvestScoreTable.GrandTotal);
        }

        [Fact]
        public void APollGoesOutIsAnsweredAndItsOutcomeComesBack()
        {
            SortedList<int, string> answers = new SortedList<int, string>();
            answers.Add(PollManager.POLL_ALLOWABANDON, "Consenti abbandono");
            answers.Add(PollManager.POLL_REFUSEABANDON, "Rifiuta abbandono");

            ClientSession session;
            TressetteClientMatch client = NewTressetteClient(out session);
            PollEventArgs requested = null;
            PollEventArgs completed = null;
            client.PollRequested += (s, e) => requested = e;
            client.PollCompleted += (s, e) => completed = e;
            session.EnqueueMessage(factory.CreateCommandMessagePollRequest("Abbandono?", answers));
            Assert.Equal("Abbandono?", requested.Question);
            Assert.Equal(answers.Keys, requested.AllowedResponses.Keys);

            // Two players vote, one each way: the tie goes to the poll's default, the refusal.
            PollManager poll = new PollManager(answers, PollManager.POLL_REFUSEABANDON, 2);
            foreach (int vote in new[] { PollManager.POLL_ALLOWABANDON, PollManager.POLL_REFUSEABANDON })
            {
                IMessage answer = factory.CreateDocumentMessageResponseToPoll(vote);
                int readVote;
                Assert.Equal(MessageTypes.Document, answer.Type);
                Assert.Equal(DocumentMessageCodes.POLL_RESPONSE, answer.Code);
                Assert.True(GameProtocolMessageInterpreter.ParseDocumentMessageResponseToPoll(answer, out readVote));
                poll.AddResponse(readVote);
            }
            Assert.True(poll.IsCompleted());

            session.EnqueueMessage(factory.CreateEventMessagePollCompleted(poll.GetWinnerResponseCode()));
            Assert.Equal(PollManager.POLL_REFUSEABANDON, completed.WinnerResponseCode);
            Assert.Equal("Si è deciso di rifiutare l'abbandono anticipato.", completed.ResponseMessage);
        }

        /// <summary>
        /// Mend: a Scopone pile reaches the clients with its scope; without them a client scored
        /// the pile (ScoponeScoreBoxControl through GetScore) a point less for each scopa.
        /// </summary>
        [Fact]
        public void AScoponePileCrossesWithItsScope()
        {
            ScoponeCard settebello = new ScoponeCard((int)Scopone.Types.Suit.Denari, (int)Scopone.Types.CardValue.Sette);
            ScoponeCardSet pile = new ScoponeCardSet(new ScoponeCard[] { settebello, new ScoponeCard((int)Scopone.Types.Suit.Spade, (int)Scopone.Types.CardValue.Sette) });
            pile.Scope.Add(settebello);

            Guid readId;
            ScoponeCardSet read;
            Assert.True(GameProtocolMessageInterpreter.ParseResponseMessageScoponeCardSetPulledDown(factory.CreateEventMessageCardSetPulledDown(Guid.NewGuid(), pile), out readId, out read));
            Assert.Equal(2, read.NumberOfCards);
            Assert.Equal(pile.GetScore(), read.GetScore());
        }

        /// <summary>
        /// An observer, or a player taking a seat in a match under way, asks for the table: the
        /// cards each side took come back as they were, one-digit values and suits included.
        /// </summary>
        [Fact]
        public void AnObserverReadsTheCardsEachSideTookInBothGames()
        {
            TressetteCardSet nord = new TressetteCardSet(new TressetteCard[] {
                new TressetteCard((int)Tressette.Types.Suit.Coppe, (int)Tressette.Types.CardValue.Sette),
                new TressetteCard((int)Tressette.Types.Suit.Spade, (int)Tressette.Types.CardValue.Tre) });
            TressetteCardSet est = new TressetteCardSet(new TressetteCard[] { new TressetteCard((int)Tressette.Types.Suit.Denari, (int)Tressette.Types.CardValue.Asso) });
            IMessage tressette = factory.CreateResponseMessageTressetteGetMatchDetailsForObserver(factory.CreateCommandMessageUpdateMatchForObserver(),
                new TressetteCardSet(), 0, nord, 0, est, 20, MatchType.FourPlayer, 5, 5, 5, 5, false, false, OnTablePosition.Sud,
                false, true, false, false, false, false, false, false, true);
            TressetteCardSet discard, readNord, readEst;
            int score, stack, cards;
            bool flag;
            OnTablePosition inTurn;
            GameProtocolMessageInterpreter.ParseTressetteDiscardCardSetData(tressette.Body, out discard, out score, out readNord, out score, out readEst, out stack,
                MatchType.FourPlayer, out cards, out cards, out cards, out cards, out flag, out flag, out inTurn,
                out flag, out flag, out flag, out flag, out flag, out flag, out flag, out flag, out flag);
            Assert.Equal(new[] { nord.GetCard(0).ObjectKey, nord.GetCard(1).ObjectKey }, new[] { readNord.GetCard(0).ObjectKey, readNord.GetCard(1).ObjectKey });
            Assert.Equal(est.GetCard(0).ObjectKey, readEst.GetCard(0).ObjectKey);

            ScoponeCardSet scoponeNord = new ScoponeCardSet(new ScoponeCard[] {
                new ScoponeCard((int)Scopone.Types.Suit.Bastoni, (int)Scopone.Types.CardValue.Asso),
                new ScoponeCard((int)Scopone.Types.Suit.Denari, (int)Scopone.Types.CardValue.Dieci) });
            IMessage scopone = factory.CreateResponseMessageScoponeGetMatchDetailsForObserver(factory.CreateCommandMessageUpdateMatchForObserver(),
                new ScoponeCardSet(), 0, scoponeNord, 0, new ScoponeCardSet(), 0, MatchType.FourPlayer, 5, 5, 5, 5, false, false, OnTablePosition.Sud,
                false, true, false, false, false, false, false, false, true);
            ScoponeCardSet scoponeDiscard, scoponeReadNord, scoponeReadEst;
            GameProtocolMessageInterpreter.ParseScoponeDiscardCardSetData(scopone.Body, out scoponeDiscard, out score, out scoponeReadNord, out score, out scoponeReadEst, out stack,
                MatchType.FourPlayer, out cards, out cards, out cards, out cards, out flag, out flag, out inTurn,
                out flag, out flag, out flag, out flag, out flag, out flag, out flag, out flag, out flag);
            Assert.Equal(2, scoponeReadNord.NumberOfCards);
            Assert.Equal(scoponeNord.GetCard(0).ObjectKey, scoponeReadNord.GetCard(0).ObjectKey);
        }

        /// <summary>
        /// The sponsors read at the login: a text with quotes or tags, or an empty one, comes back
        /// as it was sent.
        /// </summary>
        [Fact]
        public void SponsorsWithQuotesOrEmptyTextsReachTheClient()
        {
            Sponsor quoted = new Sponsor();
            quoted.SponsorID = 1;
            quoted.Nome = "Carte \"Lob\"";
            quoted.Descrizione = "<b>l'asso</b> & co.";
            List<Sponsor> read;
            GameProtocolMessageInterpreter.ParseResponseMessageGetSponsorsList(
                factory.CreateResponseMessageGetSponsorsList(factory.CreateCommandMessageGetSponsorsList(Guid.NewGuid()), new List<Sponsor> { quoted, new Sponsor() }), out read);
            Assert.Equal(2, read.Count);
            Assert.Equal(quoted.Nome, read[0].Nome);
            Assert.Equal(quoted.Descrizione, read[0].Descrizione);
            Assert.Equal("", read[0].ImagePath);
        }
    }
}
