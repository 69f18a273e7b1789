/*
 * Contract for a player seated at a card match: identity, seat, pozzetto state and profile, card
 * actions against a CardStack the caller supplies, status changes and messaging. Dealing and
 * cutting return their cards through out arrays rather than through return values. The events tell
 * subscribers when cards, a discard set, a pozzetto or chat reach this player.
 */
using System;
using Ixlarix.GameManagement.Types;
using Ixlarix.GameManagement.RuleEngine;
using Ixlarix.GameManagement.Scopone.Types;
using Ixlarix.GameManagement.Scopone.RuleEngine;
using Ixlarix.GameManagement.Tressette.Types;
using Ixlarix.GameManagement.Tressette.RuleEngine;
using Ixlarix.CommunicationLayer;

namespace Ixlarix.GameManagement
{
	public interface IPlayer
	{
		Guid PlayerId { get; }
		string Username { get; }
		OnTablePosition TablePosition { get; }
		bool HasPozzetto { get; }
		IPlayerProfile Profile { get; }
		Guid ObjectId { get; }
		bool IsAdmin { get; }
		bool IsHiddenObserver { get; }

		event ChatMessageHandler ChatMessageReceived;
		event CardSetEventHandler CardsReceived;
		event CardEventHandler CardReceivedFromStack;
		event CardSetEventHandler DiscardSetReceived;
		event CardSetEventHandler PozzettoReceived;

		void Initialize();
		void Destroy();

		void Shuffle(CardStack cardStack);
		/// <summary>
		/// Splits the stack into two out arrays, with numOfCards passed in to size the cut.
		/// </summary>
		void CutCardStack(CardStack cardStack, out Card[] firstCardSet, out Card[] secondCardSet, int numOfCards);
		void DistributesCards(CardStack cardStack, out Card[] firstCardSet, out Card[] secondCardSet, int numOfCards);
		/// <summary>
		/// This overload fills four out arrays where the one above fills two.
		/// </summary>
		void DistributesCards(CardStack cardStack, out Card[] firstCardSet, out Card[] secondCardSet, out Card[] thirdCardSet,
		             	out Card[] fourthCardSet, int numOfCards);
		/// <summary>
		/// Returns a top and a bottom pozzetto from the stack and currentCards, each sized by its
		/// own count.
		/// </summary>
		void MakePozzetti(CardStack cardStack, Card[] currentCards, out Card[] topPozzetto, int numTopPozzetto,
		              	out Card[] bottomPozzetto, int numBottomPozzetto);
		Card TakeACardFromStack(CardStack cardStack);
		Card DiscardCard(Card card);
		/// <summary>
		/// Which DiscardCard overload runs is chosen at compile time from the argument's declared
		/// type.
		/// </summary>
		TressetteCard DiscardCard(TressetteCard card);
		ScoponeCard DiscardCard(ScoponeCard card);
		void TakeDiscardCardSet(CardSet discardSet);
		void PullDownCardSet(CardSet cardSet);
		void TakePozzetto(CardSet pozzetto);
		void TurnFor();
		int GetUserScore();
		void ChangeStatus(PlayerPersonalStatus status);
		void ChangeMatchStatus(PlayerMatchStatus matchStatus);
		void ReadyToPlay();
		void SetPosition(OnTablePosition position);

		void SendMessage(IMessage message);
		void SendChatMessage(string message);

		Card GetLastCardTaken();
		IPlayerProfile GetProfile();
	}
}
