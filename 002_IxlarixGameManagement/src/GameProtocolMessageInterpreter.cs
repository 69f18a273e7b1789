/*
 * Turns protocol messages of a card-game service into typed values. Each public Parse method first
 * checks the message's Type (Command, Event or Response) and its integer Code, and only then reads
 * SenderId, DestinationId or the text Body. Bodies are small XML-like strings read with regular
 * expressions, so tag names, attribute order and spacing must match the patterns exactly, apart
 * from letter case. Plain cards carry a colour digit, while Tressette and Scopone cards carry only
 * suit and value, and all three share private helpers for cards, card sets, scores and table
 * snapshots. A false return usually means another kind of message, while malformed numbers, Guids
 * or booleans throw from the conversion calls.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using Ixlarix.GameManagement.Types;
using Ixlarix.CommunicationLayer;
using Ixlarix.GameManagement.Client;
using Ixlarix.GameManagement.Tressette.Types;
using Ixlarix.GameManagement.Scopone.Types;

namespace Ixlarix.GameManagement
{
	/// <summary>
	/// Holds no instance state: every member is static, and the only shared fields are the Regex
	/// objects at the end, created once when the type is first used.
	/// </summary>
	public class GameProtocolMessageInterpreter
	{
		#region Parsing Messages

		#region Command Messages

		/// <summary>
		/// Reads nothing from the body: once the Type is Command and the Code is
		/// PlayerObservingMatch, the observer is the envelope's SenderId, whatever text the body
		/// holds.
		/// </summary>
		public static bool ParseCommandMessagePlayerObservingMatch(IMessage message, out Guid userId)
		{
			// The out values get their defaults before the check, so every return path has them
			// assigned, as C# requires for out parameters; Guid.Empty then tells the caller no id
			// was read.
			bool result = false;
			userId = Guid.Empty;

			if( message.Type == MessageTypes.Command && message.Code == (int) CommandMessage.PlayerObservingMatch)
			{
				// SenderId is taken from the envelope as given; no check is made that it is a
				// non-empty Guid.
				userId = message.SenderId;
				result = true;
			}

			return result;
		}

		/// <summary>
		/// Event counterpart of the command above, compared with EventMessage.PlayerObserving; a
		/// Command-typed message fails the Type test whatever its code, and comes back false with
		/// Guid.Empty.
		/// </summary>
		public static bool ParseEventMessagePlayerObservingMatch(IMessage message, out Guid userId)
		{
			bool result = false;
			userId = Guid.Empty;

			if( message.Type == MessageTypes.Event && message.Code == (int) EventMessage.PlayerObserving)
			{
				userId = message.SenderId;
				result = true;
			}

			return result;
		}

		/// <summary>
		/// Reads a numeric status from the first &lt;st&gt;…&lt;/st&gt; element through
		/// ParseUserStatusData. If the body has no such element the status stays 0, yet the method
		/// still returns true, so true only means the type and code matched.
		/// </summary>
		public static bool ParseCommandMessagePlayerChangeStatus(IMessage message, out Guid userId, out int status)
		{
			bool result = false;
			userId = Guid.Empty;
			status = 0;
			if( message.Type == MessageTypes.Command && message.Code == 
				(int) CommandMessage.PlayerChangeStatus)
			{
				// Example: a body of "<st>3</st>" gives status 3; inner text that is not a number
				// makes Convert.ToInt32 throw rather than return false.
				ParseUserStatusData(message.Body, out status);
				userId = message.SenderId;
				result = true;
			}
			return result;
		}

		/// <summary>
		/// Same body format as the command version; only the expected Type and Code differ, so one
		/// helper serves both directions.
		/// </summary>
		public static bool ParseEventMessagePlayerChangedStatus(IMessage message, out Guid userId, out int status)
		{
			bool result = false;
			userId = Guid.Empty;
			status = 0;
			if( message.Type == MessageTypes.Event  && message.Code == (int) EventMessage.PlayerChangedStatus)
			{
				userId = message.SenderId;
                // The sender is read before the body here, unlike the command version, but the two
                // steps do not depend on each other.
                ParseUserStatusData(message.Body, out status);
				result = true;
			}
			return result;
		}

		/// <summary>
		/// Like the other id-only parsers, this one takes the envelope's SenderId as the user the
		/// event is about and ignores the body.
		/// </summary>
		public static bool ParseEventMessagePlayerReadyToPlay(IMessage message, out Guid userId)
		{
			bool result = false;
			userId = Guid.Empty;
			if( message.Type == MessageTypes.Event && message.Code == (int) EventMessage.PlayerReadyToPlay)
			{
				userId = message.SenderId;
				result = true;
			}
			return result;
		}

		/// <summary>
		/// Only the envelope is read; an Event with the PlayerTurnedFor code and any body yields
		/// true and the sender's id.
		/// </summary>
		public static bool ParseEventMessagePlayerTurnedFor(IMessage message, out Guid userId)
		{
			bool result = false;
			userId = Guid.Empty;
			if( message.Type == MessageTypes.Event && message.Code == (int) EventMessage.PlayerTurnedFor)
			{
				userId = message.SenderId;
				result = true;
			}
			return result;
		}

		/// <summary>
		/// The user named by this event is the message sender; nothing in the body is parsed.
		/// </summary>
		public static bool ParseEventMessagePlayerWhoStartTurn(IMessage message, out Guid userId)
		{
			bool result = false;
			userId = Guid.Empty;
			if( message.Type == MessageTypes.Event && message.Code == (int) EventMessage.PlayerWhoStartTurn)
			{
				userId = message.SenderId;
				result = true;
			}
			return result;
		}

		/// <summary>
		/// Expects the whole body to be a bare integer. Example: body "2" gives position 2. The
		/// code tested is CommandMessage.PlayerChangePosition, and a body that is not a number
		/// makes Convert.ToInt32 throw FormatException instead of returning false.
		/// </summary>
		public static bool ParseCommandMessageSetPlayerPosition(IMessage message, out Guid userId, out int position)
		{
			bool result = false;
			userId = Guid.Empty;
			position = 0;

			if( message.Type == MessageTypes.Command &&  message.Code == (int) CommandMessage.PlayerChangePosition)
			{
				userId = message.SenderId;
				// Convert.ToInt32 returns 0 for a null string, so a command with no body reads as
				// position 0 and still succeeds.
				position = Convert.ToInt32(message.Body);
				result = true;
			}

			return result;
		}

		/// <summary>
		/// Short overload for events whose body is only the position number; the longer overload
		/// below tests the same code but expects three fields separated by white space.
		/// </summary>
		public static bool ParseEventMessagePlayerPositionSet(IMessage message, out Guid userId, out int position)
		{
			bool result = false;
			userId = Guid.Empty;
			position = 0;

			if( message.Type == MessageTypes.Event &&  message.Code == (int) EventMessage.PlayerPositionChanged)
			{
				userId = message.SenderId;
				position = Convert.ToInt32(message.Body);
				result = true;
			}

			return result;
		}

		/// <summary>
		/// Same type and code test as the overload above, but the body is split into position,
		/// match id and leaving flag by ParseUserPositionData. The body format decides which
		/// overload fits: the short one throws on a three-field body, and the long one keeps its
		/// defaults when the three-field pattern does not match.
		/// </summary>
		public static bool ParseEventMessagePlayerPositionSet(IMessage message, out Guid userId, out int position, 
			out Guid matchId, out bool isLeaving)
		{
			bool result = false;
			userId = Guid.Empty;
			position = 0;
			matchId = Guid.Empty;
			isLeaving = false;
			if( message.Type == MessageTypes.Event &&  message.Code == (int) EventMessage.PlayerPositionChanged)
			{
				userId = message.SenderId;
				// Example: a body made of "1", a space, a Guid string, a space and "True" gives
				// position 1, that Guid and isLeaving true.
				ParseUserPositionData(message.Body, out position, out matchId, out isLeaving);
				result = true;
			}

			return result;
		}

		/// <summary>
		/// Reads both teams' score tables from &lt;nsscore …/&gt; and &lt;eoscore …/&gt; elements
		/// via ParseScoreData. Either table is null when its element is missing even though the
		/// method returns true, so callers must check each one before use.
		/// </summary>
		public static bool ParseEventMessageMatchFinished(IMessage message, out ScoreTable nordSud, out ScoreTable estOvest)
		{
			bool result = false;
			nordSud = null;
			estOvest = null;

			if( message.Type == MessageTypes.Event &&  message.Code == (int) EventMessage.MatchFinished)
			{
				// The helper reads the two elements independently; a malformed value inside one of
				// them throws from the conversion calls instead of producing a false result.
				ParseScoreData(message.Body, out nordSud, out estOvest);
				result = true;
			}
			return result;

		}

		/// <summary>
		/// Tressette variant: same event code and element layout, but the tables are built as
		/// TressetteScoreTable objects.
		/// </summary>
		public static bool ParseEventMessageTressetteMatchFinished(IMessage message, out TressetteScoreTable nordSud, out TressetteScoreTable estOvest)
		{
			bool result = false;
			nordSud = null;
			estOvest = null;

			if( message.Type == MessageTypes.Event &&  message.Code == (int) EventMessage.MatchFinished)
			{
				ParseTressetteScoreData(message.Body, out nordSud, out estOvest);
				result = true;
			}
			return result;

		}

		/// <summary>
		/// Scopone variant of the match-finished parser, with the same layout and the same
		/// null-for-missing rule as the other two.
		/// </summary>
		public static bool ParseEventMessageScoponeMatchFinished(IMessage message, out ScoponeScoreTable nordSud, out ScoponeScoreTable estOvest)
		{
			bool result = false;
			nordSud = null;
			estOvest = null;

			if( message.Type == MessageTypes.Event &&  message.Code == (int) EventMessage.MatchFinished)
			{
				ParseScoponeScoreData(message.Body, out nordSud, out estOvest);
				result = true;
			}
			return result;

		}

		/// <summary>
		/// Accepts an Event whose code is MatchFinished, the same test the three match-finished
		/// parsers use, and reads the body as a single &lt;mst&gt; status number. Because several
		/// parsers accept the same message, the body's format decides which reading gives
		/// meaningful data.
		/// </summary>
		public static bool ParseEventMessageMatchSuspended(IMessage message, out MatchStatus status)
		{
			bool result = false;
			// This default only survives when the type or code test fails; on success
			// ParseMatchStatusData always overwrites it, with (MatchStatus)0 when the body lacks
			// <mst>.
			status = MatchStatus.ArbitrationRequired;

			if( message.Type == MessageTypes.Event && message.Code == (int) EventMessage.MatchFinished)
			{
				ParseMatchStatusData(message.Body, out status);
				result = true;
			}
			return result;

		}

		/// <summary>
		/// The user asking for the shuffle is the sender; no body content is needed for this
		/// command.
		/// </summary>
		public static bool ParseCommandMessageShuffling(IMessage message, out Guid userId)
		{
			bool result = false;
			userId = Guid.Empty;

			if(message.Type == MessageTypes.Command && message.Code == (int) CommandMessage.Shuffling)
			{
				userId = message.SenderId;
				result = true;
			}

			return result;
		}

		/// <summary>
		/// Sender-only event; the shuffler is the SenderId and the body is ignored.
		/// </summary>
		public static bool ParseEventMessageCardStackShuffled(IMessage message, out Guid userId)
		{
			bool result = false;
			userId = Guid.Empty;

			if( message.Type == MessageTypes.Event  &&  message.Code == (int) EventMessage.CardStackShuffled)
			{
				userId = message.SenderId;
				result = true;
			}

			return result;
		}

		/// <summary>
		/// Sender-only event like the shuffle above, keyed on the CardStackCutted code.
		/// </summary>
		public static bool ParseEventMessageCardStackCutted(IMessage message, out Guid userId)
		{
			bool result = false;
			userId = Guid.Empty;

			if( message.Type == MessageTypes.Event  &&  message.Code == (int) EventMessage.CardStackCutted)
			{
				userId = message.SenderId;
				result = true;
			}

			return result;
		}

		/// <summary>
		/// The body is a bare integer card count. Example: "13" gives 13; a null body gives 0
		/// through Convert.ToInt32, and text that is not a number throws.
		/// </summary>
		public static bool ParseEventMessageCardsDistributed(IMessage message, out Guid userId, out int numOfCards )
		{
			bool result = false;
			userId = Guid.Empty;
            numOfCards = 0;

            if(message.Type == MessageTypes.Event && message.Code == (int) EventMessage.CardDistributed)
            {
                // The receiver of the cards is taken to be the sender of the event, as in the
                // other event parsers here.
                userId = message.SenderId;
                
                numOfCards = Convert.ToInt32(message.Body);
                 
                result = true;
            }


			return result;
		}

        /// <summary>
        /// Only the sender is read; the cards themselves are not part of what this event parser
        /// returns.
        /// </summary>
        public static bool ParseEventMessageDiscardSetTaken(IMessage message, out Guid userId)
        {
            bool result = false;
            userId = Guid.Empty;

            if (message.Type == MessageTypes.Event && message.Code == (int) EventMessage.DiscardSetTaken)
            {
                userId = message.SenderId;
                
                result = true;
            }

            return result;
        }

        /// <summary>
        /// As with the card distribution event, the body is a single integer count, so the same
        /// rules for null and non-numeric bodies apply.
        /// </summary>
        public static bool ParseEventMessagePozzettiMaked(IMessage message, out Guid userId, out int numOfCards)
        {
            bool result = false;
            userId = Guid.Empty;
            numOfCards = 0;

            if (message.Type == MessageTypes.Event && message.Code == (int) EventMessage.PozzettiMaked)
            {
                userId = message.SenderId;
                numOfCards = Convert.ToInt32(message.Body);

                result = true;
            }


            return result;
        }

        /// <summary>
        /// Sender-only event: the taker of the pozzetto is the SenderId.
        /// </summary>
        public static bool ParseEventMessagePozzettoTaken(IMessage message, out Guid userId)
        {
            bool result = false;
            userId = Guid.Empty;

            if (message.Type == MessageTypes.Event && message.Code == (int) EventMessage.PozzettoTaken)
            {
                userId = message.SenderId;
                result = true;
            }

            return result;
        }

		/// <summary>
		/// Only the taker's id is parsed; the card itself is read from a CardFromStack response by
		/// ParseResponseMessageTakeACardFromStack.
		/// </summary>
		public static bool ParseEventMessageCardTakenFromStack(IMessage message, out Guid userId)
		{
			bool result = false;
			userId = Guid.Empty;

            if ( message.Type == MessageTypes.Event && message.Code == (int) EventMessage.CardTakedFromStack)
			{
				userId = message.SenderId;
				
				result = true;
			}
			return result;
		}

        /// <summary>
        /// The body is a plain card tag followed by a remaining-card count, such as
        /// "&lt;3112&gt;&lt;nrc&gt;7&lt;/nrc&gt;": suit 3, colour digit 1 so Red, value 12, and a
        /// count of 7. If the body does not fit, card stays null and the count 0, but the method
        /// still returns true.
        /// </summary>
        public static bool ParseEventMessageCardDiscarded(IMessage message, out Guid userId, out Card card, out int numOfRemaingCard)
        {
            bool result = false;
            userId = Guid.Empty;
            card = null;
            numOfRemaingCard = 0;
            if (message.Type == MessageTypes.Event && message.Code == (int) EventMessage.CardDiscarded)
            {
                userId = message.SenderId;
                ParseCardWithNumRemaingCard(message.Body, out card, out numOfRemaingCard);
                result = true;
            }
            return result;
        }

        /// <summary>
        /// Tressette discards carry a declaration right after the card, as "&lt;312&gt;&lt;2&gt;":
        /// suit 3, value 12 and declaration number 2 cast to DeclarationType. Without a match the
        /// declaration stays Nessuna and the card null while the result is true.
        /// </summary>
        public static bool ParseEventMessageTressetteCardDiscarded(IMessage message, out Guid userId, out TressetteCard card, out DeclarationType declarationValue)
        {
            bool result = false;
            userId = Guid.Empty;
            card = null;
            declarationValue = DeclarationType.Nessuna;
            if (message.Type == MessageTypes.Event && message.Code == (int) EventMessage.CardDiscarded)
            {
                userId = message.SenderId;
                ParseTressetteCardWithDeclaration(message.Body, out card, out declarationValue);
                result = true;
            }
            return result;
        }

        /// <summary>
        /// Scopone discards carry only suit and value; there is no colour digit, so "&lt;3112&gt;"
        /// reads as suit 3, value 112.
        /// </summary>
        public static bool ParseEventMessageScoponeCardDiscarded(IMessage message, out Guid userId, out ScoponeCard card)
        {
            bool result = false;
            userId = Guid.Empty;
            card = null;
            if (message.Type == MessageTypes.Event && message.Code == (int) EventMessage.CardDiscarded)
            {
                userId = message.SenderId;
                ParseScoponeCard(message.Body, out card);
                result = true;
            }
            return result;
        }

		/// <summary>
		/// Sender-only command; the dealt cards are read by ParseResponseMessageGetDistributedCards
		/// from a DistributeCards response.
		/// </summary>
		public static bool ParseCommandMessageDistributeCards(IMessage message, out Guid userId)
		{
			bool result = false;
			userId = Guid.Empty;
			if(message.Type == MessageTypes.Command && message.Code == (int) CommandMessage.CardsDistribution)
			{
				userId = message.SenderId;
				result = true;
			}
			return result;
		}

		/// <summary>
		/// Builds the dealt hand from every digit-only tag in the body, in body order. Example:
		/// "&lt;3112&gt;&lt;2005&gt;" gives two cards, suit 3 Red value 12 and suit 2 Blue value 5.
		/// An empty or tag-free body gives an empty CardSet and still returns true.
		/// </summary>
		public static bool ParseResponseMessageGetDistributedCards(IMessage message, out CardSet cardSet)
		{
			bool result = false;
			cardSet = null;
			if(message.Type == MessageTypes.Response &&  message.Code == (int)DocumentMessage.DistributeCards )
			{
				Card[] distCards;
				int i = 0;
				int value = 0;
				int suit = 0;
				int color = 0; 
				// The array is sized by a first scan; the loop rescans the same body, gets the
				// same matches and fills each slot once, so i ends equal to the length and no slot
				// is left null.
				distCards = new Card[reCard.Matches(message.Body).Count];
				foreach (Match cardMatch in reCard.Matches(message.Body))
				{
					if(cardMatch.Success)
					{
						string strSuit = cardMatch.Groups["suit"].Value;
						// All three groups are required digits in reCard, so every card rewrites
						// suit, colour and value and nothing carries over from the previous card.
						if(strSuit != null)
						{
							suit = Convert.ToInt32(strSuit);
						}

						string strColor = cardMatch.Groups["color"].Value;
						if(strColor != null)
						{
							color = Convert.ToInt32(strColor);
						}

						string strCardValue = cardMatch.Groups["cardValue"].Value;
						if(strCardValue != null)
						{
							value = Convert.ToInt32(strCardValue);
						}
						
						CardColor scColor;
						// Only colour digit 1 gives Red; 0 and every other digit fall back to
						// Blue.
						if(color == 1)
						{
							scColor = CardColor.Red;
						}
						else
						{
							scColor = CardColor.Blue;
						}

                        Card nextCard;
                        nextCard = new Card(suit, value, scColor);
                        
                        distCards[i] = nextCard;
						i++;
					 }
				}

				// The set keeps the cards in the order their tags appear in the body.
				cardSet = new CardSet(distCards);
				result = true;
			}
			return result;
		}

        /// <summary>
        /// Same as the plain deal but with suit-and-value tags only. Example:
        /// "&lt;105&gt;&lt;207&gt;" gives two cards, suit 1 value 5 and suit 2 value 7.
        /// </summary>
        public static bool ParseResponseMessageGetTressetteDistributedCards(IMessage message, out TressetteCardSet cardSet)
        {
            bool result = false;
            cardSet = null;
            if (message.Type == MessageTypes.Response && message.Code == (int) DocumentMessage.TressetteDistributeCards)
            {
                TressetteCard[] distCards;
                int i = 0;
                int value = 0;
                int suit = 0;
                
                // Counting and filling use the same pattern over the same body, so the array is
                // filled exactly, as in the plain version.
                distCards = new TressetteCard[reTressetteCard.Matches(message.Body).Count];
                foreach (Match cardMatch in reTressetteCard.Matches(message.Body))
                {
                    if (cardMatch.Success)
                    {
                        string strSuit = cardMatch.Groups["suit"].Value;
                        if (strSuit != null)
                        {
                            suit = Convert.ToInt32(strSuit);
                        }

                        string strCardValue = cardMatch.Groups["cardValue"].Value;
                        if (strCardValue != null)
                        {
                            value = Convert.ToInt32(strCardValue);
                        }
                        TressetteCard nextCard;
                        
                        nextCard = new TressetteCard(suit, value);

                        distCards[i] = nextCard;
                        i++;
                    }
                }

                // The set is built from the array without an id, unlike the card-set parsers that
                // read a <cs> header.
                cardSet = new TressetteCardSet(distCards);
                result = true;
            }
            return result;
        }


        /// <summary>
        /// Scopone deal: same tag format and sizing rule as the Tressette deal, producing a
        /// ScoponeCardSet.
        /// </summary>
        public static bool ParseResponseMessageGetScoponeDistributedCards(IMessage message, out ScoponeCardSet cardSet)
        {
            bool result = false;
            cardSet = null;
            if (message.Type == MessageTypes.Response && message.Code == (int) DocumentMessage.ScoponeDistributeCards)
            {
                ScoponeCard[] distCards;
                int i = 0;
                int value = 0;
                int suit = 0;

                distCards = new ScoponeCard[reScoponeCard.Matches(message.Body).Count];
                foreach (Match cardMatch in reScoponeCard.Matches(message.Body))
                {
                    if (cardMatch.Success)
                    {
                        string strSuit = cardMatch.Groups["suit"].Value;
                        if (strSuit != null)
                        {
                            suit = Convert.ToInt32(strSuit);
                        }

                        string strCardValue = cardMatch.Groups["cardValue"].Value;
                        if (strCardValue != null)
                        {
                            value = Convert.ToInt32(strCardValue);
                        }
                        ScoponeCard nextCard;

                        nextCard = new ScoponeCard(suit, value);

                        distCards[i] = nextCard;
                        i++;
                    }
                }

                cardSet = new ScoponeCardSet(distCards);
                result = true;
            }
            return result;
        }


        /// <summary>
        /// Envelope check for MatchDetails responses; all body work is delegated to
        /// ParseMatchDetails and its result returned as is, so a matching message whose body fails
        /// the pattern returns false with the defaults below. The match id read from the body is
        /// discarded.
        /// </summary>
        public static bool ParseResponseMessageGetMatchDetails(IMessage message, out MatchType readMatchType, out MatchSetType readMatchSetType, out MatchStatus status, out bool allowObservers , out int numberOfSets, out int currentSet, out int numberOfPlayers, out int numberOfObservers, out SortedList<Guid, OnTablePosition> usersOnTable, out int torneoID, out int durataTurno, out int timeLessFourCards, out int timeLessTenCards, out int timeMoreTenCards)
        {
            bool result = false;
            // Created up front so callers get an empty list, never null, even when the type or
            // code does not match.
            usersOnTable = new SortedList<Guid, OnTablePosition>();

            readMatchType = MatchType.NotSpecified;
            readMatchSetType = MatchSetType.NotSpecified;
            status = MatchStatus.Created;
            numberOfSets = -1;
            currentSet = -1;
            numberOfPlayers = 0;
            numberOfObservers = 0;
            allowObservers = true;

            Guid matchId = Guid.Empty;
            torneoID = 0;
            durataTurno = 0;
            timeLessFourCards = 0;
            timeLessTenCards = 0;
            timeMoreTenCards = 0;


            if (message.Type == MessageTypes.Response && message.Code == (int)DocumentMessage.MatchDetails)
            {
                // The inner call reassigns every out value, including usersOnTable, so the
                // defaults above matter only when the type or code test fails.
                result = ParseMatchDetails(message.Body, out matchId, out readMatchType, out readMatchSetType, out status, out allowObservers, out numberOfSets, out currentSet, out numberOfPlayers, out numberOfObservers, out usersOnTable, out torneoID, out durataTurno, out timeLessFourCards, out timeLessTenCards, out timeMoreTenCards);

            }

            return result;
        }
        /// <summary>
        /// Public so a details string can be read without a message envelope. The string must hold
        /// one &lt;mn …&gt; element with attributes in the fixed order id, ty, st, ss, ns, cs, np,
        /// no, ao, ti, a, b, c, d, each non-empty, then zero or more &lt;us … /&gt; children and
        /// &lt;/mn&gt;. Another order, an extra attribute or an empty value means no match, a false
        /// result and the defaults.
        /// </summary>
        public static bool ParseMatchDetails(string matchDetailsString, out Guid matchId, out MatchType readMatchType, out MatchSetType readMatchSetType, out MatchStatus status, out bool allowObservers, out int numberOfSets, out int currentSet, out int numberOfPlayers, out int numberOfObservers, out SortedList<Guid, OnTablePosition> usersOnTable, out int torneoMatchID, out int durataTurno, out int timeLessFourCards, out int timeLessTenCards, out int timeMoreTenCards)
        {
            bool result = false;
            usersOnTable = new SortedList<Guid, OnTablePosition>();

            Guid userId = Guid.Empty;
            string username = String.Empty;
            OnTablePosition position = OnTablePosition.None;
            

            int intPos = 0;

            readMatchType = MatchType.NotSpecified;
            readMatchSetType = MatchSetType.NotSpecified;
            status = MatchStatus.Created;
            // When the element does not match, the set counters come back as -1 while the player
            // and observer counts come back as 0.
            numberOfSets = -1;
            currentSet = -1;
            numberOfPlayers = 0;
            numberOfObservers = 0;
            allowObservers = true;
            

            matchId = Guid.Empty;
            torneoMatchID = 0;
            durataTurno = 0;
            timeLessFourCards = 0;
            timeLessTenCards = 0;
            timeMoreTenCards = 0;



            // IgnoreCase affects only tag and attribute names here; the numbers are digits, and
            // the Guid constructor accepts hexadecimal letters in either case anyway.
            Regex reMatchDetails = new Regex("<mn id=\"(?<matchId>[^\"]+)\" ty=\"(?<type>[^\"]+)\" st=\"(?<setType>[^\"]+)\" ss=\"(?<status>[^\"]+)\" ns=\"(?<numberOfSets>[^\"]+)\" cs=\"(?<currentSet>[^\"]+)\" np=\"(?<numberOfPlayers>[^\"]+)\" no=\"(?<numberOfObservers>[^\"]+)\" ao=\"(?<allowObservers>[^\"]+)\" ti=\"(?<torneoID>[^\"]+)\" a=\"(?<durataTurno>[^\"]+)\" b=\"(?<timeLessFourCards>[^\"]+)\" c=\"(?<timeLessTenCards>[^\"]+)\" d=\"(?<timeMoreTenCards>[^\"]+)\">(?<users>(<us[^/]+ />)*)</mn>", RegexOptions.Compiled | RegexOptions.IgnoreCase );

            Match matchDetailsMatch = reMatchDetails.Match(matchDetailsString);
            if (matchDetailsMatch.Success)
            {
                // new Guid throws FormatException when the id is not a valid Guid string, so a
                // malformed id escapes as an exception rather than a false return; the same holds
                // for every Convert call below.
                matchId = new Guid(matchDetailsMatch.Groups["matchId"].Value);
                int intMatchType = Convert.ToInt32(matchDetailsMatch.Groups["type"].Value);
                // Enum casts do no range check: a ty value with no named MatchType member passes
                // through as that number.
                readMatchType = (MatchType)intMatchType;
                

                int intSetType = Convert.ToInt32(matchDetailsMatch.Groups["setType"].Value);
                readMatchSetType = (MatchSetType)intSetType;

                int intStatus = Convert.ToInt32(matchDetailsMatch.Groups["status"].Value);
                status = (MatchStatus)intStatus;

                // Convert.ToBoolean accepts only "True" or "False" in any letter case; "1" or
                // "yes" throws FormatException.
                allowObservers = Convert.ToBoolean(matchDetailsMatch.Groups["allowObservers"].Value);
                
                numberOfSets = Convert.ToInt32(matchDetailsMatch.Groups["numberOfSets"].Value);
                currentSet = Convert.ToInt32(matchDetailsMatch.Groups["currentSet"].Value);
                numberOfPlayers = Convert.ToInt32(matchDetailsMatch.Groups["numberOfPlayers"].Value);
                numberOfObservers = Convert.ToInt32(matchDetailsMatch.Groups["numberOfObservers"].Value);
                torneoMatchID = Convert.ToInt32(matchDetailsMatch.Groups["torneoID"].Value);
                durataTurno = Convert.ToInt32(matchDetailsMatch.Groups["durataTurno"].Value);
                timeLessFourCards = Convert.ToInt32(matchDetailsMatch.Groups["timeLessFourCards"].Value);
                timeLessTenCards = Convert.ToInt32(matchDetailsMatch.Groups["timeLessTenCards"].Value);
                timeMoreTenCards = Convert.ToInt32(matchDetailsMatch.Groups["timeMoreTenCards"].Value);
                
                // Only the run of <us … /> tags captured between the opening tag and </mn> is
                // scanned for users, so user-like tags elsewhere in the string are ignored.
                string usersString = matchDetailsMatch.Groups["users"].Value;

                // Each user tag must be exactly id then p, single-spaced and closed with " />"; a
                // tag that fits the outer run but carries other attributes finds no match here and
                // is skipped without error.
                Regex reUsers = new Regex("<us id=\"(?<userId>[^\"]+)\" p=\"(?<pos>[^\"]+)\" />", RegexOptions.Compiled|RegexOptions.IgnoreCase );

                System.Text.RegularExpressions.MatchCollection userMatches;

                userMatches = reUsers.Matches(usersString);

                foreach (Match userMatch in userMatches)
                {
                    if (userMatch.Success)
                    {
                        string strUserId = userMatch.Groups["userId"].Value;
                        if (strUserId != null)
                        {
                            userId = new Guid(strUserId);
                        }

                        string strIntPos = userMatch.Groups["pos"].Value;
                        if (strIntPos != null)
                        {
                            intPos = Convert.ToInt32(strIntPos);
                        }
                        
                        // Example: p="2" becomes (OnTablePosition)2; as with the other casts,
                        // unknown numbers are kept.
                        position = (OnTablePosition) intPos;
                        // SortedList.Add throws ArgumentException when the same user id appears
                        // twice; entries are kept ordered by Guid, not by seat.
                        usersOnTable.Add(userId, position);
                    }
                }
                // True is set only after the whole element and its users have been read, so an
                // exception part-way leaves no success flag.
                result = true;
            }
            return result;
            
        }
                
		/// <summary>
		/// The username does not come from the body; the caller supplies it and it is copied into
		/// the profile unchanged.
		/// </summary>
		public static bool ParseResponseMessageGetProfile(IMessage message, string username, out ClientPlayerProfile profile)
		{
			bool result = false;
			profile = null;
			if(message.Type == MessageTypes.Response && message.Code == (int) DocumentMessage.MyProfile)
			{
                // The result comes straight from ParseUserProfileData, so a MyProfile response
                // whose body does not match yields false and a null profile.
                result = ParseUserProfileData(message.Body, username, out profile);            
            }

			return result;
		}

        public static bool ParseUserProfileData(string userProfileString, string username,  out ClientPlayerProfile profile)
        {
            bool result = false;
            profile  = null;
            Guid userId = Guid.Empty;
            string avatartUrl = string.Empty;

            int providerUserKey = -1;
            
            string province = String.Empty;

            int score = 0;
            int playedMatches = 0;
            int abandonedMatches = 0;
            
            Gender plGender = Gender.NotSet;

            // The <pf … /> element needs its attributes in this order; province, avatar url and
            // level may be empty, while id, key, score, counts and gender must be non-empty. A
            // mismatch leaves the profile null and returns false.
            Regex reUserData = new Regex("<pf id=\"(?<userId>[^\"]+)\" pk=\"(?<providerUserKey>[^\"]+)\" sc=\"(?<score>[^\"]+)\" pm=\"(?<playedMatches>[^\"]+)\" am=\"(?<abandonedMatches>[^\"]+)\" ge=\"(?<gender>[^\"]+)\" pr=\"(?<province>[^\"]*)\" au=\"(?<avatarUrl>[^\"]*)\" level=\"(?<levelname>[^\"]*)\" />", RegexOptions.Compiled|RegexOptions.IgnoreCase  );

            Match userDataMatch = reUserData.Match(userProfileString);

            if(userDataMatch.Success)
            {
                string strUserId = userDataMatch.Groups["userId"].Value;
                if(strUserId != null)
                {
                    // A profile without a valid Guid id throws here, before any other value is
                    // read.
                    userId = new Guid(strUserId);
                }

                string strProviderUserKey = userDataMatch.Groups["providerUserKey"].Value;
                if(strProviderUserKey != null)
                {
                    providerUserKey = Convert.ToInt32(strProviderUserKey);
                }

                string strScore = userDataMatch.Groups["score"].Value;
                if(strScore != null)
                {
                    score = Convert.ToInt32(strScore);
                }

                // These two conversions assign directly; a non-numeric value throws
                // FormatException, as do the id, key and score conversions above.
                playedMatches = Convert.ToInt32(userDataMatch.Groups["playedMatches"].Value);
                abandonedMatches = Convert.ToInt32(userDataMatch.Groups["abandonedMatches"].Value);
                // The gender number is cast without a check, so numbers outside Gender's members
                // pass through.
                plGender = (Gender) Convert.ToInt32(userDataMatch.Groups["gender"].Value);
                avatartUrl = userDataMatch.Groups["avatarUrl"].Value;

                province = userDataMatch.Groups["province"].Value;
                
                // Only id, name, provider key, gender, score and avatar go through the
                // constructor; the match counts and province are set as properties afterwards.
                profile = new ClientPlayerProfile(userId, username, providerUserKey, plGender, score, avatartUrl);
                profile.MatchPlayedCount = playedMatches;
                profile.AbandonCount = abandonedMatches;
                profile.Province = province;
               

                // A fresh Level is attached and both its male and female names take the single
                // level attribute, since the element carries only one name.
                profile.PlayerLevel = new Level();
                profile.PlayerLevel.MaleName = userDataMatch.Groups["levelname"].Value;
                profile.PlayerLevel.FemaleName = userDataMatch.Groups["levelname"].Value;
                result = true;
            }

            return result;

        }

        /// <summary>
        /// The set's owner is the sender, and the set is built by ParseCardSet, which always
        /// returns a CardSet object, possibly empty and with Guid.Empty as id when the body lacks
        /// the pieces.
        /// </summary>
        public static bool ParseResponseMessageCardSetPulledDown(IMessage message, out Guid userId, out CardSet cardSet)
        {
            bool result = false;
            
            userId = Guid.Empty;
			cardSet = null;
			
            if(message.Type == MessageTypes.Response && message.Code == (int) DocumentMessage.CardSetPulledDown)
            
            {
                userId = message.SenderId;

                ParseCardSet(message.Body, out cardSet);

                result = true;
            }

            return result;
        }

        /// <summary>
        /// Tressette version: same code, but the body is read with the colourless card format into
        /// a TressetteCardSet.
        /// </summary>
        public static bool ParseResponseMessageTressetteCardSetPulledDown(IMessage message, out Guid userId, out TressetteCardSet cardSet)
        {
            bool result = false;

            userId = Guid.Empty;
            cardSet = null;

            if (message.Type == MessageTypes.Response && message.Code == (int) DocumentMessage.CardSetPulledDown)
            
            {
                userId = message.SenderId;

                ParseTressetteCardSet(message.Body, out cardSet);

                result = true;
            }

            return result;
        }

        /// <summary>
        /// Scopone version: like the Tressette one, plus any cards matched by
        /// ScoponeCard.RegularExpression are appended to the set's Scope list.
        /// </summary>
        public static bool ParseResponseMessageScoponeCardSetPulledDown(IMessage message, out Guid userId, out ScoponeCardSet cardSet)
        {
            bool result = false;

            userId = Guid.Empty;
            cardSet = null;

            if (message.Type == MessageTypes.Response && message.Code == (int) DocumentMessage.CardSetPulledDown)
            
            {
                userId = message.SenderId;

                ParseScoponeCardSet(message.Body, out cardSet);

                result = true;
            }

            return result;
        }

        /// <summary>
        /// Here the user is the message's DestinationId, the recipient, not the sender as in most
        /// other parsers.
        /// </summary>
        public static bool ParseResponseMessageGetDiscardSet(IMessage message, out Guid userId, out CardSet cardSet)
        {
            bool result = false;

            userId = Guid.Empty;
			cardSet = null;

            if(message.Type == MessageTypes.Response && message.Code == (int) DocumentMessage.DiscardSet)
            {
                userId = message.DestinationId;

                ParseCardSet(message.Body, out cardSet);           

                result = true;
            }

            return result;
        }

        /// <summary>
        /// Same shape as the discard set reader: the recipient is the user and the body is a card
        /// set with an optional &lt;cs&gt; header.
        /// </summary>
        public static bool ParseResponseMessageGetPozzetto(IMessage message, out Guid userId, out CardSet cardSet)
        {
            bool result = false;

            userId = Guid.Empty;
			cardSet = null;

            if (message.Type == MessageTypes.Response && message.Code == (int) DocumentMessage.Pozzetto)
            {
                userId = message.DestinationId;

                ParseCardSet(message.Body, out cardSet);
 
                result = true;
            }

            return result;
        }

        /// <summary>
        /// Reads the first plain card tag in the body. Unlike the discard parsers, true is returned
        /// only when a card was found, so a matching message without a card tag returns false with
        /// cardTaken null.
        /// </summary>
        public static bool ParseResponseMessageTakeACardFromStack(IMessage message, out Card cardTaken)
        {
            bool result = false;

            cardTaken = null;
			
            if(message.Type == MessageTypes.Response && message.Code == (int) DocumentMessage.CardFromStack)
            {

                int suit = 0;
                int cardValue = 0;
                int color = 0;

                Match card = reCard.Match(message.Body);
                if(card.Success)
                {
                    suit = Convert.ToInt32(card.Groups["suit"].Value);
                    cardValue = Convert.ToInt32(card.Groups["cardValue"].Value);
                    // The reads follow a different order from the tag layout (suit, colour,
                    // value), but each value comes from its own named group, so the order here has
                    // no effect.
                    color = Convert.ToInt32(card.Groups["color"].Value);

                    CardColor scColor;
                    if(color == 1)
                    {
                        scColor = CardColor.Red;
                    }
                    else
                    {
                        scColor = CardColor.Blue;
                    }

                    cardTaken = new Card(suit, cardValue, scColor);

                    result = true;
                }
            }

            return result;
        }

        /// <summary>
        /// The user asking to make the pozzetti is the sender; the body is ignored.
        /// </summary>
        public static bool ParseCommandMessageMakePozzetti(IMessage message, out Guid userId)
        {
            bool result = false;

            userId = Guid.Empty;

            if(message.Type == MessageTypes.Command && message.Code == (int) CommandMessage.MakePozzetto)
            {
                userId = message.SenderId;

                result = true;
            }

            return result;
        }


        /// <summary>
        /// Sender-only command; it checks CommandMessage.PlayerReadyToPlay, while the matching
        /// event has its own parser above.
        /// </summary>
        public static bool ParseCommandMessageReadyToPlay(IMessage message, out Guid userId)
        {
            bool result = false;

            userId = Guid.Empty;

            if (message.Type == MessageTypes.Command && message.Code == (int) CommandMessage.PlayerReadyToPlay)
            {
                userId = message.SenderId;

                result = true;
            }

            return result;
        }

        /// <summary>
        /// Sender-only command keyed on PlayerStartToPlay.
        /// </summary>
        public static bool ParseCommandMessageStartToPlay(IMessage message, out Guid userId)
        {
            bool result = false;

            userId = Guid.Empty;

            if (message.Type == MessageTypes.Command && message.Code == (int) CommandMessage.PlayerStartToPlay)
            {
                userId = message.SenderId;

                result = true;
            }

            return result;
        }


        /// <summary>
        /// Sender-only command; the cut position, if any, is not read from the body.
        /// </summary>
        public static bool ParseCommandMessageCutCardStack(IMessage message, out Guid userId)
        {
            bool result = false;

            userId = Guid.Empty;

            if (message.Type == MessageTypes.Command && message.Code == (int) CommandMessage.CutCardStack)
            {
                userId = message.SenderId;

                result = true;
            }

            return result;
        }

        /// <summary>
        /// Sender-only command for drawing from the stack; the drawn card comes in a CardFromStack
        /// response.
        /// </summary>
        public static bool ParseCommandMessageTakeCardFromStack(IMessage message, out Guid userId)
        {
            bool result = false;
            userId = Guid.Empty;
            if (message.Type == MessageTypes.Command && message.Code == (int) CommandMessage.CardTakeFromStack)
            {
                userId = message.SenderId;

                result = true;
            }
			return result;
		}

        /// <summary>
        /// The user id comes from an &lt;id&gt; element in the body, not from the sender; without
        /// &lt;id&gt; the result is Guid.Empty and still true.
        /// </summary>
        public static bool ParseCommandMessageReadProfile(IMessage message, out Guid userId)
        {
            bool result = false;

            userId = Guid.Empty;

            if (message.Type == MessageTypes.Command && message.Code == (int) CommandMessage.ReadProfile)
            {
                ParseUserData(message.Body, out userId);

                result = true;
            }

            return result;
        }

        /// <summary>
        /// Reads the first plain card tag; if the body has none, card is null but the command still
        /// parses as true.
        /// </summary>
        public static bool ParseCommandMessageDiscardCard(IMessage message, out Guid userId, out Card card)
        {
            bool result = false;

            card = null;
            userId = Guid.Empty;

            if (message.Type == MessageTypes.Command && message.Code == (int) CommandMessage.CardDiscard)
            {
                userId = message.SenderId;

                ParseCard(message.Body, out card);
                
                result = true;
            }

            return result;
        }

        /// <summary>
        /// Tressette discard command: the body has the card tag directly followed by a declaration
        /// tag, as in the matching event parser, with the same defaults when it does not match.
        /// </summary>
        public static bool ParseCommandMessageTressetteDiscardCard(IMessage message, out Guid userId, out TressetteCard card, out DeclarationType declarationValue)
        {
            bool result = false;

            card = null;
            userId = Guid.Empty;
            declarationValue = DeclarationType.Nessuna;
            if (message.Type == MessageTypes.Command && message.Code == (int) CommandMessage.CardDiscard)
            {
                userId = message.SenderId;

                ParseTressetteCardWithDeclaration(message.Body, out card, out declarationValue);

                result = true;
            }

            return result;
        }

        /// <summary>
        /// Scopone discard command; reads the first suit-and-value tag, leaving card null when
        /// there is none.
        /// </summary>
        public static bool ParseCommandMessageScoponeDiscardCard(IMessage message, out Guid userId, out ScoponeCard card)
        {
            bool result = false;

            card = null;
            userId = Guid.Empty;
            if (message.Type == MessageTypes.Command && message.Code == (int) CommandMessage.CardDiscard)
            {
                userId = message.SenderId;

                ParseScoponeCard(message.Body, out card);

                result = true;
            }

            return result;
        }

        /// <summary>
        /// The set to pull down is read from the body by ParseCardSet: the &lt;cs&gt; header first,
        /// then every card tag.
        /// </summary>
        public static bool ParseCommandMessagePullDownCardSet(IMessage message, out Guid userId, out CardSet cardSet)
        {
            bool result = false;

            userId = Guid.Empty;
			cardSet = null;

            if (message.Type == MessageTypes.Command && message.Code == (int) CommandMessage.PullDownCardSet)
            {
                userId = message.SenderId;

                ParseCardSet(message.Body, out cardSet);

                result = true;
            }

            return result;
        }

        /// <summary>
        /// Sender-only command for taking the discard set.
        /// </summary>
        public static bool ParseCommandMessageTakeDiscardSet(IMessage message, out Guid userId)
        {
            bool result = false;
            userId = Guid.Empty;
            if(message.Type == MessageTypes.Command && message.Code == (int) CommandMessage.CardSetTakeFromDiscardSet)
            {
                userId = message.SenderId;
                
                result = true;
            }
			
			return result;
		}

		public static bool ParseCommandMessageTakePozzetto(IMessage message, out CardSet pozzetto)
        {
			bool result = false;
			pozzetto = null;
			if(message.Type == MessageTypes.Command && message.Code == (int) CommandMessage.CardSetTakeFromPozzetto)
			{
				result = true;
			}

			return result;
		}

        /// <summary>
        /// Collects one Guid per &lt;cid&gt;…&lt;/cid&gt; element in body order. The list exists
        /// before the check, so a non-matching message gives an empty list, and a matching one with
        /// no elements gives an empty list and true. A cid whose text is not a Guid throws
        /// FormatException.
        /// </summary>
        public static bool ParseCommandMessageQueryMatchChannelInfo(IMessage message, out List<Guid> channelIds)
        {
            bool result = false;
            channelIds = new List<Guid>();
            if (message.Type == MessageTypes.Command && message.Code == (int) CommandMessage.QueryMatchChannelInfo)
            {

                System.Text.RegularExpressions.MatchCollection mc = reChannelId.Matches(message.Body);

                foreach (Match m in mc)
                {
                    Guid matchChannelId = new Guid(m.Groups["channelId"].Value);
                    channelIds.Add(matchChannelId);
                }

                result = true;
            }
            return result;
        }

        /// <summary>
        /// Same as the channel query but for &lt;mid&gt; elements; repeated ids are kept as
        /// separate entries.
        /// </summary>
        public static bool ParseCommandMessageQueryMatchInfo(IMessage message, out List<Guid> matchIds)
        {
            bool result = false;
            matchIds = new List<Guid>();
            if (message.Type == MessageTypes.Command && message.Code == (int) CommandMessage.QueryMatchInfo)
            {

                System.Text.RegularExpressions.MatchCollection mc = reMatchId.Matches(message.Body);

                foreach (Match m in mc)
                {
                    Guid matchId = new Guid(m.Groups["matchId"].Value);
                    matchIds.Add(matchId);
                }

                result = true;
            }
            return result;
        }

        /// <summary>
        /// The user whose stored matches are wanted is the sender; nothing in the body is read.
        /// </summary>
        public static bool ParseCommandMessageQueryPlayerStoredMatches(IMessage message, out Guid userId)
        {
            bool result = false;
            userId = Guid.Empty;
            if (message.Type == MessageTypes.Command && message.Code == (int) CommandMessage.QueryPlayerStoredMatches)
            {
                userId = message.SenderId;
                result = true;
            }
            return result;
        }

        

        /// <summary>
        /// Reads &lt;id&gt; elements with the shared reUserId pattern, the same one ParseUserData
        /// uses for a single id, keeping every match instead of the first.
        /// </summary>
        public static bool ParseCommandMessageQueryPlayerProfiles(IMessage message, out List<Guid> playerIds)
        {
            bool result = false;
            playerIds = new List<Guid>();
            if (message.Type == MessageTypes.Command && message.Code == (int) CommandMessage.QueryPlayerProfiles)
            {

                System.Text.RegularExpressions.MatchCollection mc = reUserId.Matches(message.Body);

                foreach (Match m in mc)
                {
                    Guid playerId = new Guid(m.Groups["userId"].Value);
                    playerIds.Add(playerId);
                }

                result = true;
            }
            return result;
        }


        /// <summary>
        /// Sender-only command asking for the sender's own friends list.
        /// </summary>
        public static bool ParseCommandMessageGetPlayerFriendsList(IMessage message, out Guid userId)
        {
            bool result = false;
            userId = Guid.Empty;

            if (message.Type == MessageTypes.Command && message.Code == (int) CommandMessage.GetFriendsList)
            {
                userId = message.SenderId;
                result = true;
            }
            return result;
        }

        /// <summary>
        /// Responses reuse the command's code, here CommandMessage.GetFriendsList, so the Type test
        /// is what separates request from reply. Names are kept as strings in body order; [^&lt;]+
        /// means a name cannot contain '&lt;'.
        /// </summary>
        public static bool ParseResponseMessageGetPlayerFriendsList(IMessage message, out ArrayList friendsList)
        {
            bool result = false;
            friendsList = new ArrayList();

            if (message.Type == MessageTypes.Response && message.Code == (int) CommandMessage.GetFriendsList)
            {
                System.Text.RegularExpressions.MatchCollection mc = reUsername.Matches(message.Body);
                foreach (Match m in mc)
                {
                    string friendName = m.Groups["username"].Value;
                    friendsList.Add( friendName);
                }
                result = true;
            }
            

            return result;
        }

        public static bool ParseResponseMessageGetSponsorsList(IMessage message, out List<Sponsor> sponsorsList)
        {
            bool result = false;
            sponsorsList = new List<Sponsor>();

            if (message.Type == MessageTypes.Response && message.Code == (int)CommandMessage.GetSponsorsList)
            {
                // A line break is added after each </s> because .+ is greedy but does not cross
                // line breaks. Example: "<s>A</s><s>B</s>" on one line would match once, capturing
                // "A</s><s>B"; with the breaks it matches twice, A then B.
                System.Text.RegularExpressions.MatchCollection mc = reSponsor.Matches(message.Body.Replace("</s>", "</s>" + (char)13 + (char)10) );

                Sponsor tsp;
                foreach (Match m in mc)
                {
                    tsp = new Sponsor();
                    // The inner text is passed to Sponsor.Deserialize, which handles its format;
                    // one new Sponsor is created per element.
                    tsp.Deserialize(m.Groups["sponsor"].Value);
                    sponsorsList.Add(tsp);
                }
                result = true;
            }

           
            return result;
        }

        /// <summary>
        /// Sender-only command for the sender's black list.
        /// </summary>
        public static bool ParseCommandMessageGetPlayerBlackList(IMessage message, out Guid userId)
        {
            bool result = false;
            userId = Guid.Empty;

            if (message.Type == MessageTypes.Command && message.Code == (int) CommandMessage.GetBlackList)
            {
                userId = message.SenderId;
                result = true;
            }
            return result;
        }

        /// <summary>
        /// Same rules as the friends-list response: the reply reuses the command's code and
        /// usernames come from &lt;un&gt; elements in body order.
        /// </summary>
        public static bool ParseResponseMessageGetPlayerBlackList(IMessage message, out ArrayList blackList)
        {
            bool result = false;
            blackList = new ArrayList();

            if (message.Type == MessageTypes.Response && message.Code == (int) CommandMessage.GetBlackList)
            {
                System.Text.RegularExpressions.MatchCollection mc = reUsername.Matches(message.Body);
                foreach (Match m in mc)
                {
                    string userName = m.Groups["username"].Value;
                    blackList.Add(userName);
                }
                result = true;
            }


            return result;
        }

        /// <summary>
        /// Reads the question from the first &lt;q&gt; element and each allowed answer from &lt;ar
        /// id="n"&gt;text&lt;/ar&gt;. Example: &lt;ar id="1"&gt;Yes&lt;/ar&gt;&lt;ar
        /// id="2"&gt;No&lt;/ar&gt; gives entries 1 to Yes and 2 to No, kept sorted by code. A
        /// repeated id makes SortedList.Add throw, and a missing question leaves it empty while the
        /// result is still true.
        /// </summary>
        public static bool ParseCommandMessagePollRequest(IMessage message, out string question, out SortedList<int, string> allowedResponses)
        {
            bool result = false;
            question = string.Empty;
            allowedResponses = new SortedList<int, string>();

            if (message.Type == MessageTypes.Command && message.Code == (int) CommandMessage.StartPoll)
            {
                Match qm = reQuestion.Match(message.Body);
                if (qm.Success)
                {
                    question = qm.Groups["question"].Value;
                }

                System.Text.RegularExpressions.MatchCollection mc = reAllowedResponse.Matches(message.Body);
                int responseCode;
                string responseMessage;
                foreach (Match m in mc)
                {
                    // A response id that is not numeric throws FormatException here, after earlier
                    // entries were already added.
                    responseCode = Convert.ToInt32(m.Groups["responseCode"].Value);
                    responseMessage = m.Groups["responseMessage"].Value;
                    allowedResponses.Add(responseCode, responseMessage);
                }
                result = true;
            }
            

            return result;
        }

        /// <summary>
        /// Uses TryParse, so a non-numeric body gives false instead of an exception. On that path
        /// TryParse sets responseCode to 0, replacing the -1 default; -1 is kept only when the type
        /// or code differ.
        /// </summary>
        public static bool ParseDocumentMessageResponseToPoll(IMessage message, out int responseCode)
        {
            bool result = false;
            responseCode = -1;

            if (message.Type == MessageTypes.Response && message.Code == (int) DocumentMessage.PollResponse)
            {
                result = Int32.TryParse(message.Body, out responseCode);
            }


            return result;
        }

        /// <summary>
        /// Same TryParse rule as the poll response: a matching event with a non-numeric body
        /// returns false with winnerResponseCode 0.
        /// </summary>
        public static bool ParseEventMessagePollCompleted(IMessage message, out int winnerResponseCode)
        {
            bool result = false;
            winnerResponseCode = -1;

            if (message.Type == MessageTypes.Event && message.Code == (int) EventMessage.PollCompleted)
            {
                result = Int32.TryParse(message.Body, out winnerResponseCode);
            }


            return result;
        }

		/// <summary>
		/// The body is the set number as a bare integer; a null body gives 0 and non-numeric text
		/// throws.
		/// </summary>
		public static bool ParseEventMessageSetStarted(IMessage message, out int currentSet)
		{
			bool result = false;
			currentSet = 0;

			if(message.Type == MessageTypes.Event && message.Code == (int) EventMessage.SetStarted)
			{
				currentSet = Convert.ToInt32(message.Body);
				result = true;

			}
			return result;
		}

		/// <summary>
		/// Reads the seat from &lt;p&gt;…&lt;/p&gt; via ParseMatchDataForSubstitution; without it
		/// the position stays None and the result is still true.
		/// </summary>
		public static bool ParseCommandMessageSubstitution(IMessage message, out OnTablePosition position)
		{
			bool result = false;
			position =  OnTablePosition.None;

			if(message.Type == MessageTypes.Command && message.Code == (int) CommandMessage.MatchSubstitution)
			{
				ParseMatchDataForSubstitution(message.Body, out position);
				result = true;
			}
			return result;
		}
		/// <summary>
		/// Set results use the same score-element layout as match results, so ParseScoreData fills
		/// both; either table may be null.
		/// </summary>
		public static bool ParseEventMessageSetCompleted(IMessage message, out ScoreTable nordSud, out ScoreTable estOvest)
		{
			bool result = false;
			nordSud = null;
			estOvest = null;

			if(message.Type == MessageTypes.Event &&  message.Code == (int) EventMessage.SetCompleted)
			{
				ParseScoreData(message.Body, out nordSud, out estOvest);
				result = true;
			}
			return result;

		}

		/// <summary>
		/// Tressette set results, read with the same layout into TressetteScoreTable objects.
		/// </summary>
		public static bool ParseEventMessageTressetteSetCompleted(IMessage message, out TressetteScoreTable nordSud, out TressetteScoreTable estOvest)
		{
			bool result = false;
			nordSud = null;
			estOvest = null;

			if(message.Type == MessageTypes.Event &&  message.Code == (int) EventMessage.SetCompleted)
			{
				ParseTressetteScoreData(message.Body, out nordSud, out estOvest);
				result = true;
			}
			return result;

		}

		/// <summary>
		/// Scopone set results, read with the same layout into ScoponeScoreTable objects.
		/// </summary>
		public static bool ParseEventMessageScoponeSetCompleted(IMessage message, out ScoponeScoreTable nordSud, out ScoponeScoreTable estOvest)
		{
			bool result = false;
			nordSud = null;
			estOvest = null;

			if(message.Type == MessageTypes.Event &&  message.Code == (int) EventMessage.SetCompleted)
			{
				ParseScoponeScoreData(message.Body, out nordSud, out estOvest);
				result = true;
			}
			return result;
		}

        /// <summary>
        /// Reads a reduced profile element with only id, sc, pm and am in that order; a full
        /// profile element, which has pk between id and sc, does not match. Unlike most event
        /// parsers, true requires the element to match, not only the type and code.
        /// </summary>
        public static bool ParseEventMessagePlayerDataUpdated(IMessage message, out Guid userId, out int score, out int playedMatches, out int abandonedMatches)
        {
            bool result = false;
            userId = Guid.Empty;
            score = 0;
            playedMatches = 0;
            abandonedMatches = 0;

            if (message.Type == MessageTypes.Event &&  message.Code == (int) EventMessage.PlayerProfileDataUpdated)
            {
                
                Regex reUserData = new Regex("<pf id=\"(?<userId>[^\"]+)\" sc=\"(?<score>[^\"]+)\" pm=\"(?<playedMatches>[^\"]+)\" am=\"(?<abandonedMatches>[^\"]+)\" />", RegexOptions.Compiled|RegexOptions.IgnoreCase  );
                Match userDataMatch = reUserData.Match(message.Body);
                if (userDataMatch.Success)
                {
                    string strUserId = userDataMatch.Groups["userId"].Value;
                    if (strUserId != null)
                    {
                        userId = new Guid(strUserId);
                    }

                    string strScore = userDataMatch.Groups["score"].Value;
                    if (strScore != null)
                    {
                        score = Convert.ToInt32(strScore);
                    }

                    playedMatches = Convert.ToInt32(userDataMatch.Groups["playedMatches"].Value);
                    // Played and abandoned counts are converted without a guard, so non-numeric
                    // values throw after userId and score are already assigned.
                    abandonedMatches = Convert.ToInt32(userDataMatch.Groups["abandonedMatches"].Value);

                    result = true;              
                }
                
                
            }
            
            return result;



        }

        /// <summary>
        /// Sender-only command; the sender is the user asking to abandon.
        /// </summary>
        public static bool ParseCommandMessageAbandonRequest(IMessage message, out Guid userId)
        {
            bool result = false;
            userId = Guid.Empty;

            if (message.Type == MessageTypes.Command && message.Code == (int) CommandMessage.AbandonRequest)
            {
                userId = message.SenderId;
                result = true;
            }
            return result;
        }

        /// <summary>
        /// Technical abandon request, read the same way as the plain one.
        /// </summary>
        public static bool ParseCommandMessageTechnicalAbandonRequest(IMessage message, out Guid userId)
        {
            bool result = false;
            userId = Guid.Empty;

            if (message.Type == MessageTypes.Command && message.Code == (int) CommandMessage.TechnicalAbandonRequest)
            {
                userId = message.SenderId;
                result = true;
            }
            return result;
        }

        /// <summary>
        /// Sender-only command for an abandon with no stated reason.
        /// </summary>
        public static bool ParseCommandMessageNoReasonAbandon(IMessage message, out Guid userId)
        {
            bool result = false;
            userId = Guid.Empty;

            if (message.Type == MessageTypes.Command && message.Code == (int) CommandMessage.NoReasonAbandon)
            {
                userId = message.SenderId;
                result = true;
            }
            return result;
        }

        /// <summary>
        /// Responses to an abandon request reuse the command's code; the body must be "True" or
        /// "False" in any case, and anything else throws FormatException from Convert.ToBoolean.
        /// </summary>
        public static bool ParseResponseMessageAbandonRequest(IMessage message, out bool abandonAllowed)
        {
            bool result = false;
            abandonAllowed = false;

            if (message.Type == MessageTypes.Response && message.Code == (int) CommandMessage.AbandonRequest)
            {
                abandonAllowed = Convert.ToBoolean(message.Body);
                result = true;
            }
            return result;
        }

        /// <summary>
        /// Same body rule as the abandon response, keyed on the TechnicalAbandonRequest code.
        /// </summary>
        public static bool ParseResponseMessageTechnicalAbandonRequest(IMessage message, out bool abandonAllowed)
        {
            bool result = false;
            abandonAllowed = false;

            if (message.Type == MessageTypes.Response && message.Code == (int) CommandMessage.TechnicalAbandonRequest)
            {
                abandonAllowed = Convert.ToBoolean(message.Body);
                result = true;
            }
            return result;
        }

        /// <summary>
        /// The sender is the user whose abandon request was allowed.
        /// </summary>
        public static bool ParseEventMessageAbandonRequestAllowed(IMessage message, out Guid userId)
        {
            bool result = false;
            userId = Guid.Empty;

            if (message.Type == MessageTypes.Event && message.Code == (int) EventMessage.AbandonRequestAllowed)
            {
                userId = message.SenderId;
                result = true;
            }
            return result;
        }

        /// <summary>
        /// The Type must be Event, while the code compared is
        /// CommandMessage.TechnicalAbandonRequestAllowed; the sender is the user concerned.
        /// </summary>
        public static bool ParseEventMessageTechnicalAbandonRequestAllowed(IMessage message, out Guid userId)
        {
            bool result = false;
            userId = Guid.Empty;

            if (message.Type == MessageTypes.Event && message.Code == (int) CommandMessage.TechnicalAbandonRequestAllowed)
            {
                userId = message.SenderId;
                result = true;
            }
            return result;
        }

        /// <summary>
        /// Sender-only command asking to suspend the match.
        /// </summary>
        public static bool ParseCommandMessageSuspensionRequest(IMessage message, out Guid userId)
        {
            bool result = false;
            userId = Guid.Empty;

            if (message.Type == MessageTypes.Command && message.Code == (int) CommandMessage.SuspensionRequest)
            {
                userId = message.SenderId;
                result = true;
            }
            return result;
        }

        /// <summary>
        /// The reply reuses the command's code and carries a True or False body, read with the same
        /// Convert.ToBoolean rules.
        /// </summary>
        public static bool ParseResponseMessageSuspensionRequest(IMessage message, out bool suspensionAllowed)
        {
            bool result = false;
            suspensionAllowed = false;

            if (message.Type == MessageTypes.Response && message.Code == (int) CommandMessage.SuspensionRequest)
            {
                suspensionAllowed = Convert.ToBoolean(message.Body);
                result = true;
            }
            return result;
        }

        /// <summary>
        /// Returns only whether the message is this event; there is no data to extract.
        /// </summary>
        public static bool ParseEventMessageSuspensionRequestAllowed(IMessage message)
        {
            bool result = false;

            if (message.Type == MessageTypes.Event && message.Code == (int) EventMessage.SuspensionRequestAllowed)
            {
                result = true;
            }
            return result;
        }

        #endregion

        /// <summary>
        /// Parses the user id
        /// </summary>
        /// <param name="body"></param>
        /// <param name="userId"></param>
        private static void ParseUserData(string body, out Guid userId)
        {
            // Only the first <id> element counts; later ones are ignored, and the Guid constructor
            // throws if its text is not a Guid.
            userId = Guid.Empty;

            Match userIdMatch = reUserId.Match(body);
            if (userIdMatch.Success)
            {
                userId = new Guid(userIdMatch.Groups["userId"].Value);
            }
        }

        /// <summary>
        /// Parses the match status
        /// </summary>
        /// <param name="body"></param>
        /// <param name="matchStatus"></param>
        private static void ParseMatchStatusData( string body, out MatchStatus matchStatus)
		{
			// Example: "<mst>2</mst>" gives (MatchStatus)2. Greedy .+ reaches the last </mst> on
			// the line, so the body should hold one such element.
			matchStatus = MatchStatus.ArbitrationRequired;
			int matchStatusInt = 0;
			
			Regex reMatchStatus = new Regex("<mst>(?<matchStatus>.+)</mst>",RegexOptions.IgnoreCase | RegexOptions.Compiled);
			Match matchStatusMatch = reMatchStatus.Match(body);

			if(matchStatusMatch.Success)
			{
				matchStatusInt = Convert.ToInt32(matchStatusMatch.Groups["matchStatus"].Value);
			}
			// The cast runs whether or not the element matched, so a body without <mst> yields
			// (MatchStatus)0, replacing the ArbitrationRequired value set first.
			matchStatus = (MatchStatus) matchStatusInt;
		}

        /// <summary>
        /// Parses the Card
        /// </summary>
        /// <param name="body"></param>
        /// <param name="card"></param>
		private static void ParseCard(string body, out Card card)
		{
            // Only the first digit tag is read. Example: "<3112>" gives suit 3, Red, value 12. A
            // body without one leaves card null, and the callers still report success.
            card = null;
            Match cardMatch = reCard.Match(body);

            if (cardMatch.Success)
            {
                int suit = Convert.ToInt32(cardMatch.Groups["suit"].Value);
                int cardValue = Convert.ToInt32(cardMatch.Groups["cardValue"].Value);
                int color = Convert.ToInt32(cardMatch.Groups["color"].Value);

                CardColor scColor;
                if (color == 1)
                {
                    scColor = CardColor.Red;
                }
                else
                {
                    scColor = CardColor.Blue;
                }

                card = new Card(suit, cardValue, scColor);
            }
		}

        /// <summary>
        /// Parses the Card with num of remaining cards
        /// </summary>
        /// <param name="body"></param>
        /// <param name="card"></param>
        /// <param name="numOfRemaingCard"></param>
        private static void ParseCardWithNumRemaingCard(string body, out Card card, out int numOfRemaingCard)
        {
            // The card tag and <nrc> must be adjacent, with nothing between them; otherwise
            // nothing matches and both outs keep their defaults.
            card = null;
            numOfRemaingCard = 0;
            Match cardMatch = reCardWithNumOfRemaingCard.Match(body);

            if (cardMatch.Success)
            {
                int suit = Convert.ToInt32(cardMatch.Groups["suit"].Value);
                int cardValue = Convert.ToInt32(cardMatch.Groups["cardValue"].Value);
                int color = Convert.ToInt32(cardMatch.Groups["color"].Value);

                CardColor scColor;
                if (color == 1)
                {
                    scColor = CardColor.Red;
                }
                else
                {
                    scColor = CardColor.Blue;
                }

                card = new Card(suit, cardValue, scColor);
                // Card and count come from the same match, so they are set together or not at all.
                numOfRemaingCard = Convert.ToInt32(cardMatch.Groups["numofremaingcard"].Value);
            }
        }

        /// <summary>
        /// First-match reader for colourless cards; null when the body holds no digit-only tag.
        /// </summary>
        private static void ParseTressetteCard(string body, out TressetteCard card)
        {
            card = null;
            Match cardMatch = reTressetteCard.Match(body);

            if (cardMatch.Success)
            {
                int suit = Convert.ToInt32(cardMatch.Groups["suit"].Value);
                int cardValue = Convert.ToInt32(cardMatch.Groups["cardValue"].Value);
               
                card = new TressetteCard(suit, cardValue);
            }
        }

        private static void ParseScoponeCard(string body, out ScoponeCard card)
        {
            card = null;
            // Matches with reTressetteCard, whose pattern text is identical to reScoponeCard, so
            // single Scopone and Tressette cards are read the same way.
            Match cardMatch = reTressetteCard.Match(body);

            if (cardMatch.Success)
            {
                int suit = Convert.ToInt32(cardMatch.Groups["suit"].Value);
                int cardValue = Convert.ToInt32(cardMatch.Groups["cardValue"].Value);

                card = new ScoponeCard(suit, cardValue);
            }
        }



        /// <summary>
        /// The card tag and the declaration tag must follow each other directly. Example:
        /// "&lt;105&gt;&lt;3&gt;" gives suit 1, value 5 and (DeclarationType)3; card and
        /// declaration are set together only on a match.
        /// </summary>
        private static void ParseTressetteCardWithDeclaration(string body, out TressetteCard card, out DeclarationType declarationValue)
        {
            card = null;
            declarationValue = DeclarationType.Nessuna;
            Match cardMatch = reTressetteCardWithDeclaration.Match(body);

            if (cardMatch.Success)
            {
                int suit = Convert.ToInt32(cardMatch.Groups["suit"].Value);
                int cardValue = Convert.ToInt32(cardMatch.Groups["cardValue"].Value);
                declarationValue = (DeclarationType)Convert.ToInt32(cardMatch.Groups["declarationValue"].Value);
                card = new TressetteCard(suit, cardValue);
            }
        }

		/// <summary>
		/// Reads an optional &lt;cs ot=… it=… sc=… bt=…&gt;id&lt;/cs&gt; header, then every
		/// digit-only card tag in the same body. The header contains letters, so reCard does not
		/// take it for a card. Without a header the set gets Guid.Empty, flags false, score 0 and
		/// burraco type none.
		/// </summary>
		private static void ParseCardSet(string body, out CardSet cardSet)
		{
			Card card = null;
            Card[] cards;

			Guid cardSetId = Guid.Empty;
			int i = 0;
			int value = 0;
			int suit = 0;
			int color = 0;

			bool isOnPlayingTable = false;
			bool isTris = false;
			int score = 0 ;
			int burracoType = 0;

            Match cardSetIdMatch = reCardSetId.Match(body);
            if (cardSetIdMatch.Success)
            {

				// The header values are read together: if the header matched but any value is
				// malformed, the Guid or Convert call throws and no set is returned.
				cardSetId = new Guid(cardSetIdMatch.Groups["cardSetId"].Value);
				isOnPlayingTable = Convert.ToBoolean(cardSetIdMatch.Groups["isOnPlayingTable"].Value);
				isTris = Convert.ToBoolean(cardSetIdMatch.Groups["isTris"].Value);
				score = Convert.ToInt32(cardSetIdMatch.Groups["score"].Value);
				burracoType = Convert.ToInt32(cardSetIdMatch.Groups["burracoType"].Value);
			}

			
			System.Text.RegularExpressions.MatchCollection mc = reCard.Matches(body);
				
			// Sized from the same collection the loop walks, so every slot gets exactly one card.
			cards = new Card[mc.Count];
			foreach (Match m in mc)
			{
				if(m.Success)
				{
					string strSuit = m.Groups["suit"].Value;
					if(strSuit != null)
					{
						suit = Convert.ToInt32(strSuit);
					}

					string strColor = m.Groups["color"].Value;
					if(strColor != null)
					{
						color = Convert.ToInt32(strColor);
					}

					string strCardValue = m.Groups["cardValue"].Value;
					if(strCardValue != null)
					{
						value = Convert.ToInt32(strCardValue);
					}

					CardColor scColor;
					if(color == 1)
					{
						scColor = CardColor.Red;
					}
					else
					{
						scColor = CardColor.Blue;
					}

					card = new Card(suit, value, scColor);
					cards[i] = card;
					i++;

				}

			}
			// The set is built first with cards and id, then its flags are assigned from the
			// header values.
			cardSet = new CardSet(cards, cardSetId);
			
			cardSet.IsOnPlayingTable = isOnPlayingTable;
			cardSet.IsTris = isTris;
			cardSet.Score = score;
			
			// 0, 1 and 2 map to none, sporco and puro; any other number leaves BurracoType as the
			// CardSet constructor left it.
			if(burracoType==0)
				cardSet.BurracoType = Types.BurracoTypeEnum.none;
			if(burracoType==1)
				cardSet.BurracoType = Types.BurracoTypeEnum.sporco;
			if(burracoType==2)
				cardSet.BurracoType = Types.BurracoTypeEnum.puro;
        }

        /// <summary>
        /// Same header and card scan as ParseCardSet, but cards have no colour digit, so a tag like
        /// "&lt;3112&gt;" reads as suit 3, value 112 here.
        /// </summary>
        private static void ParseTressetteCardSet(string body, out TressetteCardSet cardSet)
        {
            TressetteCard card = null;
            TressetteCard[] cards;

            Guid cardSetId = Guid.Empty;
            int i = 0;
            int value = 0;
            int suit = 0;
           
            bool isOnPlayingTable = false;
            bool isTris = false;
            int score = 0;
            int burracoType = 0;

            Match cardSetIdMatch = reCardSetId.Match(body);
            if (cardSetIdMatch.Success)
            {

                cardSetId = new Guid(cardSetIdMatch.Groups["cardSetId"].Value);
                isOnPlayingTable = Convert.ToBoolean(cardSetIdMatch.Groups["isOnPlayingTable"].Value);
                isTris = Convert.ToBoolean(cardSetIdMatch.Groups["isTris"].Value);
                score = Convert.ToInt32(cardSetIdMatch.Groups["score"].Value);
                // The burraco number is parsed with the other header values, so a non-numeric bt
                // still throws here.
                burracoType = Convert.ToInt32(cardSetIdMatch.Groups["burracoType"].Value);
            }


            System.Text.RegularExpressions.MatchCollection mc = reTressetteCard.Matches(body);

            cards = new TressetteCard[mc.Count];
            foreach (Match m in mc)
            {
                if (m.Success)
                {
                    string strSuit = m.Groups["suit"].Value;
                    if (strSuit != null)
                    {
                        suit = Convert.ToInt32(strSuit);
                    }

                    string strCardValue = m.Groups["cardValue"].Value;
                    if (strCardValue != null)
                    {
                        value = Convert.ToInt32(strCardValue);
                    }
 
                    card = new TressetteCard(suit, value);
                    cards[i] = card;
                    i++;

                }

            }
            cardSet = new TressetteCardSet(cards, cardSetId);

            cardSet.IsOnPlayingTable = isOnPlayingTable;
            cardSet.IsTris = isTris;
            cardSet.Score = score;
            cardSet.BurracoType = Tressette.Types.BurracoTypeEnum.none;
			
        }


        /// <summary>
        /// Scopone card-set reader: same header and colourless card scan as the Tressette reader,
        /// with an extra pass that fills the set's Scope list.
        /// </summary>
        private static void ParseScoponeCardSet(string body, out ScoponeCardSet cardSet)
        {
            ScoponeCard card = null;
            ScoponeCard[] cards;

            Guid cardSetId = Guid.Empty;
            int i = 0;
            int value = 0;
            int suit = 0;

            bool isOnPlayingTable = false;
            bool isTris = false;
            int score = 0;
            int burracoType = 0;

            Match cardSetIdMatch = reCardSetId.Match(body);
            if (cardSetIdMatch.Success)
            {

                cardSetId = new Guid(cardSetIdMatch.Groups["cardSetId"].Value);
                isOnPlayingTable = Convert.ToBoolean(cardSetIdMatch.Groups["isOnPlayingTable"].Value);
                isTris = Convert.ToBoolean(cardSetIdMatch.Groups["isTris"].Value);
                score = Convert.ToInt32(cardSetIdMatch.Groups["score"].Value);
                burracoType = Convert.ToInt32(cardSetIdMatch.Groups["burracoType"].Value);
            }

            
            System.Text.RegularExpressions.MatchCollection mc = reScoponeCard.Matches(body);

            cards = new ScoponeCard[mc.Count];
            foreach (Match m in mc)
            {
                if (m.Success)
                {
                    string strSuit = m.Groups["suit"].Value;
                    if (strSuit != null)
                    {
                        suit = Convert.ToInt32(strSuit);
                    }

                    string strCardValue = m.Groups["cardValue"].Value;
                    if (strCardValue != null)
                    {
                        value = Convert.ToInt32(strCardValue);
                    }
                    
                    card = new ScoponeCard(suit, value);
                    cards[i] = card;
                    i++;

                }

            }
            cardSet = new ScoponeCardSet(cards, cardSetId);

            cardSet.IsOnPlayingTable = isOnPlayingTable;
            cardSet.IsTris = isTris;
            cardSet.Score = score;
            // After the main cards, every match of ScoponeCard.RegularExpression in the same body
            // is deserialized into a new ScoponeCard and appended to Scope; this scan runs
            // independently of the card scan above.
            foreach (Match m in ScoponeCard.RegularExpression.Matches(body))
            {
                ScoponeCard scopa = new ScoponeCard();
                scopa.Deserialize(m.Value);
                cardSet.Scope.Add(scopa);
            }
            cardSet.BurracoType = Scopone.Types.BurracoTypeEnum.none;

        }
		/// <summary>
		/// Parses the player status
		/// </summary>
		/// <param name="body"></param>
		/// <param name="status"></param>
		private static void ParseUserStatusData(string body, out int status)
		{
			// Greedy .+ takes everything up to the last </st> on the line, so the body should hold
			// only one status element. Example: "<st>4</st>" gives 4.
			status = 0;
			
			Match statusMatch = reStatus.Match(body);

			if(statusMatch.Success)
			{
				status = Convert.ToInt32(statusMatch.Groups["status"].Value);
			}

		}

		/// <summary>
		/// Parses the player position
		/// </summary>
		/// <param name="body"></param>
		/// <param name="position"></param>
		private static void ParseUserPositionData(string body, out int position, out Guid matchId, out bool isLeaving)
		{
			// Expects three fields split by single white-space characters; \S+ fields cannot
			// contain spaces. new Guid and Convert.ToBoolean throw when the second field is not a
			// Guid or the third is not True or False.
			position = 0;
			matchId = Guid.Empty;
			isLeaving = false;

			Regex rePosition = new Regex("(?<position>\\S+)\\s{1}(?<matchId>\\S+)\\s{1}(?<isLeaving>\\S+)",RegexOptions.IgnoreCase | RegexOptions.Compiled);
			Match positionMatch = rePosition.Match(body);

			if(positionMatch.Success)
			{
				position = Convert.ToInt32(positionMatch.Groups["position"].Value);
				matchId = new Guid(positionMatch.Groups["matchId"].Value);
				isLeaving = Convert.ToBoolean(positionMatch.Groups["isLeaving"].Value);
			}
		}

        /// <summary>
        /// Public reader for match set-up data that returns no success flag: when the &lt;mn …
        /// /&gt; element does not match, the outs keep the defaults below, so callers cannot tell a
        /// missing element from one holding exactly those values. Attributes must appear in the
        /// order t, s, o, k, a, b, c, d, e, f, g, h, each non-empty.
        /// </summary>
        public static void ParseMatchMetadata(string body, out MatchType matchType, out MatchSetType matchSetType, out bool allowObservers, out int matchID, out int torneoID, out int sfidaID, out int durataTurno, out int timeLessFourCards, out int timeLessTenCards, out int timeMoreTenCards, out int torneoTipologia, out GameIdType gameId)
        {
            matchType = MatchType.NotSpecified;
            matchSetType = MatchSetType.NotSpecified;
            allowObservers = true;
            matchID = -1;
            torneoID = 0;
			sfidaID = 0;
            // The four timing outputs default to 120 and the game to Burraco; these are what a
            // caller gets for a body without the element.
            durataTurno = 120;
            timeLessFourCards = 120;
            timeLessTenCards = 120;
            timeMoreTenCards = 120;
            torneoTipologia = 0;
            gameId = GameIdType.Burraco;
            Regex reMatchData = new Regex("<mn t=\"(?<type>[^\"]+)\" s=\"(?<setType>[^\"]+)\" o=\"(?<allowObservers>[^\"]+)\" k=\"(?<matchID>[^\"]+)\" a=\"(?<torneoid>[^\"]+)\" b=\"(?<sfidaid>[^\"]+)\" c=\"(?<durataturno>[^\"]+)\" d=\"(?<timelessfourcards>[^\"]+)\" e=\"(?<timelesstencards>[^\"]+)\" f=\"(?<timemoretencards>[^\"]+)\" g=\"(?<torneotipologia>[^\"]+)\" h=\"(?<gameid>[^\"]+)\" />", RegexOptions.Compiled | RegexOptions.IgnoreCase);
            Match matchMatch = reMatchData.Match(body);
            if (matchMatch.Success)
            {
                // All twelve values are read in one block, so one malformed attribute throws and
                // none of the later values are set.
                matchType = (MatchType)Convert.ToInt32(matchMatch.Groups["type"].Value);
                matchSetType = (MatchSetType)Convert.ToInt32(matchMatch.Groups["setType"].Value);
                allowObservers = Convert.ToBoolean(matchMatch.Groups["allowObservers"].Value);
                matchID = Convert.ToInt32(matchMatch.Groups["matchID"].Value);
                torneoID = Convert.ToInt32(matchMatch.Groups["torneoid"].Value);
				sfidaID = Convert.ToInt32(matchMatch.Groups["sfidaid"].Value);
                durataTurno = Convert.ToInt32(matchMatch.Groups["durataturno"].Value);
                timeLessFourCards = Convert.ToInt32(matchMatch.Groups["timelessfourcards"].Value);
                timeLessTenCards = Convert.ToInt32(matchMatch.Groups["timelesstencards"].Value);
                timeMoreTenCards = Convert.ToInt32(matchMatch.Groups["timemoretencards"].Value);
                torneoTipologia = Convert.ToInt32(matchMatch.Groups["torneotipologia"].Value);
                // The game number is cast to GameIdType without a range check.
                gameId = (GameIdType) Convert.ToInt32(matchMatch.Groups["gameid"].Value);
            }
        }

		/// <summary>
		/// Parses the match for substitution
		/// </summary>
		/// <param name="body"></param>
		/// <param name="position"></param>
        private static void ParseMatchDataForSubstitution(string body, out OnTablePosition position)
		{
            // Reads <p>n</p>; Convert.ToInt16 throws for text that is not a number or lies outside
            // the short range, and the number is then cast to OnTablePosition.
            position = OnTablePosition.None;

			Regex reMatchData = new Regex("<p>(?<position>.+)</p>",RegexOptions.IgnoreCase | RegexOptions.Compiled );
			Match matchMatch = reMatchData.Match(body);
			if(matchMatch.Success)
			{
                position = (OnTablePosition)Convert.ToInt16(matchMatch.Groups["position"].Value);
			}
		}

        /// <summary>
        /// Reads the two teams' tables independently; each element must list cot, cih, pp, cb, gt,
        /// vp in that order. Example: &lt;nsscore cot="150" cih="-20" pp="False" cb="True" gt="1"
        /// vp="2" /&gt; gives a table built with 1, 150 on table, -20 in hand, closure bonus set,
        /// no pozzetto penalty and victor point 2.
        /// </summary>
        private static void ParseScoreData(string body, out ScoreTable nordSud, out ScoreTable estOvest)
        {
            nordSud = null;
            estOvest = null;
			Regex reNSScore = new Regex("<nsscore cot=\"(?<cot>[^\"]+)\" cih=\"(?<cih>[^\"]+)\" pp=\"(?<pp>[^\"]+)\" cb=\"(?<cb>[^\"]+)\" gt=\"(?<gt>[^\"]+)\" vp=\"(?<vp>[^\"]+)\" />",RegexOptions.IgnoreCase | RegexOptions.Compiled );
            Regex reEOScore = new Regex("<eoscore cot=\"(?<cot>[^\"]+)\" cih=\"(?<cih>[^\"]+)\" pp=\"(?<pp>[^\"]+)\" cb=\"(?<cb>[^\"]+)\" gt=\"(?<gt>[^\"]+)\" vp=\"(?<vp>[^\"]+)\" />", RegexOptions.IgnoreCase | RegexOptions.Compiled);

            Match nsMatch = reNSScore.Match(body);

            Match eoMatch = reEOScore.Match(body);

            if(nsMatch.Success)
            {
                // gt is read first because it is the constructor argument; the remaining values
                // are applied to the new table.
                int nsKeyTeamId = Convert.ToInt32(nsMatch.Groups["gt"].Value);
                nordSud = new ScoreTable(nsKeyTeamId);

                nordSud.CardsOnTableScore = Convert.ToInt32(nsMatch.Groups["cot"].Value);
                nordSud.CardsInHandScore = Convert.ToInt32(nsMatch.Groups["cih"].Value);
                // pp and cb are flags: True calls the setter method, False leaves the table as the
                // constructor made it.
                if(Convert.ToBoolean(nsMatch.Groups["pp"].Value))
                {
                    nordSud.SetPozzettoPenalty();
                }

                if(Convert.ToBoolean(nsMatch.Groups["cb"].Value))
                {
                    nordSud.SetClosureBonus();
                }

                nordSud.VictorPoint = Convert.ToInt32(nsMatch.Groups["vp"].Value);
                
            }

            // The est-ovest table is built the same way; a missing element for one team does not
            // stop the other from being read.
            if(eoMatch.Success)
            {
                int eoKeyTeamId = Convert.ToInt32(eoMatch.Groups["gt"].Value);
                estOvest = new ScoreTable(eoKeyTeamId);

                estOvest.CardsOnTableScore = Convert.ToInt32(eoMatch.Groups["cot"].Value);
                estOvest.CardsInHandScore = Convert.ToInt32(eoMatch.Groups["cih"].Value);
                if(Convert.ToBoolean(eoMatch.Groups["pp"].Value))
                {
                    estOvest.SetPozzettoPenalty();
                }

                if(Convert.ToBoolean(eoMatch.Groups["cb"].Value))
                {
                    estOvest.SetClosureBonus();
                }

                estOvest.VictorPoint = Convert.ToInt32(eoMatch.Groups["vp"].Value);
                
            }
		}

        /// <summary>
        /// Same layout and rules as ParseScoreData, building TressetteScoreTable objects.
        /// </summary>
        private static void ParseTressetteScoreData(string body, out TressetteScoreTable nordSud, out TressetteScoreTable estOvest)
        {
            nordSud = null;
            estOvest = null;
            Regex reNSScore = new Regex("<nsscore cot=\"(?<cot>[^\"]+)\" cih=\"(?<cih>[^\"]+)\" pp=\"(?<pp>[^\"]+)\" cb=\"(?<cb>[^\"]+)\" gt=\"(?<gt>[^\"]+)\" vp=\"(?<vp>[^\"]+)\" />", RegexOptions.IgnoreCase | RegexOptions.Compiled);
            Regex reEOScore = new Regex("<eoscore cot=\"(?<cot>[^\"]+)\" cih=\"(?<cih>[^\"]+)\" pp=\"(?<pp>[^\"]+)\" cb=\"(?<cb>[^\"]+)\" gt=\"(?<gt>[^\"]+)\" vp=\"(?<vp>[^\"]+)\" />", RegexOptions.IgnoreCase | RegexOptions.Compiled);

            Match nsMatch = reNSScore.Match(body);

            Match eoMatch = reEOScore.Match(body);

            if (nsMatch.Success)
            {
                int nsKeyTeamId = Convert.ToInt32(nsMatch.Groups["gt"].Value);
                nordSud = new TressetteScoreTable(nsKeyTeamId);

                nordSud.CardsOnTableScore = Convert.ToInt32(nsMatch.Groups["cot"].Value);
                nordSud.CardsInHandScore = Convert.ToInt32(nsMatch.Groups["cih"].Value);
                if (Convert.ToBoolean(nsMatch.Groups["pp"].Value))
                {
                    nordSud.SetPozzettoPenalty();
                }

                if (Convert.ToBoolean(nsMatch.Groups["cb"].Value))
                {
                    nordSud.SetClosureBonus();
                }

                nordSud.VictorPoint = Convert.ToInt32(nsMatch.Groups["vp"].Value);
                
            }

            if (eoMatch.Success)
            {
                int eoKeyTeamId = Convert.ToInt32(eoMatch.Groups["gt"].Value);
                estOvest = new TressetteScoreTable(eoKeyTeamId);

                estOvest.CardsOnTableScore = Convert.ToInt32(eoMatch.Groups["cot"].Value);
                estOvest.CardsInHandScore = Convert.ToInt32(eoMatch.Groups["cih"].Value);
                if (Convert.ToBoolean(eoMatch.Groups["pp"].Value))
                {
                    estOvest.SetPozzettoPenalty();
                }

                if (Convert.ToBoolean(eoMatch.Groups["cb"].Value))
                {
                    estOvest.SetClosureBonus();
                }

                estOvest.VictorPoint = Convert.ToInt32(eoMatch.Groups["vp"].Value);
                
            }
        }


        /// <summary>
        /// Same layout and rules as ParseScoreData, building ScoponeScoreTable objects.
        /// </summary>
        private static void ParseScoponeScoreData(string body, out ScoponeScoreTable nordSud, out ScoponeScoreTable estOvest)
        {
            nordSud = null;
            estOvest = null;
            Regex reNSScore = new Regex("<nsscore cot=\"(?<cot>[^\"]+)\" cih=\"(?<cih>[^\"]+)\" pp=\"(?<pp>[^\"]+)\" cb=\"(?<cb>[^\"]+)\" gt=\"(?<gt>[^\"]+)\" vp=\"(?<vp>[^\"]+)\" />", RegexOptions.IgnoreCase | RegexOptions.Compiled);
            Regex reEOScore = new Regex("<eoscore cot=\"(?<cot>[^\"]+)\" cih=\"(?<cih>[^\"]+)\" pp=\"(?<pp>[^\"]+)\" cb=\"(?<cb>[^\"]+)\" gt=\"(?<gt>[^\"]+)\" vp=\"(?<vp>[^\"]+)\" />", RegexOptions.IgnoreCase | RegexOptions.Compiled);

            Match nsMatch = reNSScore.Match(body);

            Match eoMatch = reEOScore.Match(body);

            if (nsMatch.Success)
            {
                int nsKeyTeamId = Convert.ToInt32(nsMatch.Groups["gt"].Value);
                nordSud = new ScoponeScoreTable(nsKeyTeamId);

                nordSud.CardsOnTableScore = Convert.ToInt32(nsMatch.Groups["cot"].Value);
                nordSud.CardsInHandScore = Convert.ToInt32(nsMatch.Groups["cih"].Value);
                if (Convert.ToBoolean(nsMatch.Groups["pp"].Value))
                {
                    nordSud.SetPozzettoPenalty();
                }

                if (Convert.ToBoolean(nsMatch.Groups["cb"].Value))
                {
                    nordSud.SetClosureBonus();
                }

                nordSud.VictorPoint = Convert.ToInt32(nsMatch.Groups["vp"].Value);

            }

            if (eoMatch.Success)
            {
                int eoKeyTeamId = Convert.ToInt32(eoMatch.Groups["gt"].Value);
                estOvest = new ScoponeScoreTable(eoKeyTeamId);

                estOvest.CardsOnTableScore = Convert.ToInt32(eoMatch.Groups["cot"].Value);
                estOvest.CardsInHandScore = Convert.ToInt32(eoMatch.Groups["cih"].Value);
                if (Convert.ToBoolean(eoMatch.Groups["pp"].Value))
                {
                    estOvest.SetPozzettoPenalty();
                }

                if (Convert.ToBoolean(eoMatch.Groups["cb"].Value))
                {
                    estOvest.SetClosureBonus();
                }

                estOvest.VictorPoint = Convert.ToInt32(eoMatch.Groups["vp"].Value);

            }
        }

		/// <summary>
		/// Builds a card set from every plain digit tag in the body, with id Guid.Empty and all
		/// flags cleared; any &lt;cs&gt; header in the body is not read.
		/// </summary>
		public static void ParseMessageForSubstitution(string body, out CardSet cardSet)
		{
			Card card = null;
            Card[] cards;

			int i = 0;
			int value = 0;
			int suit = 0;
			int color = 0;

			Guid cardSetId = Guid.Empty;

			// As in the other readers, the array size comes from a first scan and the loop fills
			// it from a second scan of the same body.
			cards = new Card[reCard.Matches(body).Count];
			foreach (Match m in reCard.Matches(body))
			{
				if(m.Success)
				{
					string strSuit = m.Groups["suit"].Value;
					if(strSuit != null)
					{
						suit = Convert.ToInt32(strSuit);
					}

					string strColor = m.Groups["color"].Value;
					if(strColor != null)
					{
						color = Convert.ToInt32(strColor);
					}

					string strCardValue = m.Groups["cardValue"].Value;
					if(strCardValue != null)
					{
						value = Convert.ToInt32(strCardValue);
					}

					CardColor scColor;
					if(color == 1)
					{
						scColor = CardColor.Red;
					}
					else
					{
						scColor = CardColor.Blue;
					}

					card = new Card(suit, value, scColor);
					cards[i] = card;
					i++;

				}
			}
			cardSet = new CardSet(cards, cardSetId);
			cardSet.IsOnPlayingTable = false;
			cardSet.IsTris = false;
			cardSet.Score = 0;
			cardSet.BurracoType = Types.BurracoTypeEnum.none;
		}
        /// <summary>
        /// Tressette version of the substitution reader, using colourless tags and the same fixed
        /// id and flags.
        /// </summary>
        public static void ParseMessageForTressetteSubstitution(string body, out TressetteCardSet cardSet)
        {
            TressetteCard card = null;
            TressetteCard[] cards;

            int i = 0;
            int value = 0;
            int suit = 0;
           
            Guid cardSetId = Guid.Empty;
            cards = new TressetteCard[reTressetteCard.Matches(body).Count];
            foreach (Match m in reTressetteCard.Matches(body))
            {
                if (m.Success)
                {
                    string strSuit = m.Groups["suit"].Value;
                    if (strSuit != null)
                    {
                        suit = Convert.ToInt32(strSuit);
                    }

                    string strCardValue = m.Groups["cardValue"].Value;
                    if (strCardValue != null)
                    {
                        value = Convert.ToInt32(strCardValue);
                    }

              
                    card = new TressetteCard(suit, value);
                    cards[i] = card;
                    i++;

                }
            }
            cardSet = new TressetteCardSet(cards, cardSetId);
            cardSet.IsOnPlayingTable = false;
            cardSet.IsTris = false;
            cardSet.Score = 0;
            cardSet.BurracoType = Tressette.Types.BurracoTypeEnum.none;
        }

        /// <summary>
        /// Scopone version of the substitution reader; unlike ParseScoponeCardSet it does not fill
        /// Scope.
        /// </summary>
        public static void ParseMessageForScoponeSubstitution(string body, out ScoponeCardSet cardSet)
        {
            ScoponeCard card = null;
            ScoponeCard[] cards;

            int i = 0;
            int value = 0;
            int suit = 0;

            Guid cardSetId = Guid.Empty;
            cards = new ScoponeCard[reScoponeCard.Matches(body).Count];
            foreach (Match m in reScoponeCard.Matches(body))
            {
                if (m.Success)
                {
                    string strSuit = m.Groups["suit"].Value;
                    if (strSuit != null)
                    {
                        suit = Convert.ToInt32(strSuit);
                    }

                    string strCardValue = m.Groups["cardValue"].Value;
                    if (strCardValue != null)
                    {
                        value = Convert.ToInt32(strCardValue);
                    }


                    card = new ScoponeCard(suit, value);
                    cards[i] = card;
                    i++;

                }
            }
            cardSet = new ScoponeCardSet(cards, cardSetId);
            cardSet.IsOnPlayingTable = false;
            cardSet.IsTris = false;
            cardSet.Score = 0;
            cardSet.BurracoType = Scopone.Types.BurracoTypeEnum.none;
        }



		/// <summary>
		/// Reads every plain digit tag into the cardsList of a new CardStack(true), in body order.
		/// </summary>
		public static void ParseMessageGetAllCardStack(string body, out CardStack cs)
		{
			Card card = null;
            Card[] cards;

			int i = 0;
			int value = 0;
			int suit = 0;
			int color = 0;

			Guid cardSetId = Guid.Empty;
            CardStack cardStack = new CardStack(true);
			cards = new Card[reCard.Matches(body).Count];
			foreach (Match m in reCard.Matches(body))
			{
				if(m.Success)
				{
					string strSuit = m.Groups["suit"].Value;
					if(strSuit != null)
					{
						suit = Convert.ToInt32(strSuit);
					}

					string strColor = m.Groups["color"].Value;
					if(strColor != null)
					{
						color = Convert.ToInt32(strColor);
					}

					string strCardValue = m.Groups["cardValue"].Value;
					if(strCardValue != null)
					{
						value = Convert.ToInt32(strCardValue);
					}

					CardColor scColor;
					if(color == 1)
					{
						scColor = CardColor.Red;
					}
					else
					{
						scColor = CardColor.Blue;
					}

					card = new Card(suit, value, scColor);
					// cardsList is created on the first card if the constructor left it null; with
					// no tags the list stays as the constructor set it.
					if(cardStack.cardsList == null)
					{
						cardStack.cardsList = new List<Card>();
					}
					cardStack.cardsList.Add(card);
					cards[i] = card;
					i++;

				}
			}
			cs = cardStack;
			
		}
        /// <summary>
        /// Splits &lt;step&gt;…&lt;/step&gt; elements into strings. The line break added after each
        /// &lt;/step&gt; keeps the greedy .+ inside one step:
        /// "&lt;step&gt;a&lt;/step&gt;&lt;step&gt;b&lt;/step&gt;" gives "a" and "b" instead of one
        /// entry "a&lt;/step&gt;&lt;step&gt;b". Step text must not itself contain line breaks.
        /// </summary>
        public static void ParseMessageGetMatchSteps(string body, out ArrayList MatchSteps)
        {
            ArrayList ms = new ArrayList();
            System.Text.RegularExpressions.MatchCollection mc = reStep.Matches(body .Replace("</step>", "</step>" + (char) 13 + (char) 10));

            foreach (Match m in mc)
            {
                if( m.Success)
                {
                    // Group.ToString returns the captured text, the same as its Value.
                    ms.Add(m.Groups["stepstring"].ToString());                    
                }
            }

            MatchSteps = ms;
        }

		/// <summary>
		/// Reads a full table snapshot: turn position, team pozzetto flags, set-started flag,
		/// per-seat records, discarded cards, stack count, and each team's score and table sets.
		/// matchType is an input: TwoPlayer reads only the nord and est seat records, FourPlayer
		/// reads all four, and any other type leaves every seat value at its default. Each piece is
		/// matched on its own, so a missing piece keeps its default without affecting the rest.
		/// </summary>
		public static void ParseDiscardCardSetData(string body, out CardSet cardSet, out int nordScore, out Hashtable nordCards, out int estScore, out Hashtable estCards, out int cardStackNumber, 
			MatchType matchType, out int nordNum, out int sudNum, out int estNum, out int ovestNum, out bool nordSudPozzettoTaken, out bool estOvestPozzettoTaken, out OnTablePosition positionInTurn,
			out bool nordCanDiscard, out bool sudCanDiscard, out bool estCanDiscard, out bool ovestCanDiscard, out bool nordPozzettoTaken, out bool sudPozzettoTaken, out bool estPozzettoTaken, out bool ovestPozzettoTaken, out bool currentSetStarted)
		{
			Card card = null;
            Card[] cards;

			Guid cardSetId = Guid.Empty;
			int i = 0;
			int value = 0;
			int suit = 0;
			int color = 0;

			nordScore = 0;
			estScore = 0;

			estCards = new Hashtable();
			cardStackNumber = 0;

			nordNum = 0;
			estNum = 0;
			ovestNum = 0;
			sudNum = 0;

			nordCanDiscard = false;
			estCanDiscard = false;
			ovestCanDiscard = false;
			sudCanDiscard = false;

			nordPozzettoTaken = false;
			estPozzettoTaken = false;
			ovestPozzettoTaken = false;
			sudPozzettoTaken = false;

			nordSudPozzettoTaken = false;
			estOvestPozzettoTaken = false;

			positionInTurn =  OnTablePosition.None;

			currentSetStarted = false;

			// <posturn> holds a seat number read with Convert.ToInt16 and cast; when absent, the
			// turn stays None.
			Regex rePositionInTurn = new Regex("<posturn>(?<positionInTurn>.+)</posturn>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
			Match positionInTurnMatch = rePositionInTurn.Match(body);
			if(positionInTurnMatch.Success)
			{
                positionInTurn = (OnTablePosition)Convert.ToInt16(positionInTurnMatch.Groups["positionInTurn"].Value);
			}


			// The team pozzetto flags use different tag names, <nspt> and <eopz>; each must hold
			// True or False.
			Regex reNordSudPozzettoTaken = new Regex("<nspt>(?<nordSudPozzettoTaken>.+)</nspt>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
			Match nordSudPozzettoTakenMatch = reNordSudPozzettoTaken.Match(body);
			if(nordSudPozzettoTakenMatch.Success)
			{
				nordSudPozzettoTaken = Convert.ToBoolean(nordSudPozzettoTakenMatch.Groups["nordSudPozzettoTaken"].Value);
			}

			Regex reEstOvestPozzettoTaken = new Regex("<eopz>(?<estOvestPozzettoTaken>.+)</eopz>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
			Match estOvestPozzettoTakenMatch = reEstOvestPozzettoTaken.Match(body);
			if(estOvestPozzettoTakenMatch.Success)
			{
				estOvestPozzettoTaken = Convert.ToBoolean(estOvestPozzettoTakenMatch.Groups["estOvestPozzettoTaken"].Value);
			}

			// <csst> holds a True or False word; without it currentSetStarted stays false.
			Regex reCurrentSetStarted = new Regex("<csst>(?<currentSetStarted>.+)</csst>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
			Match currentSetStartedMatch = reCurrentSetStarted.Match(body);
			if(currentSetStartedMatch.Success)
			{
				currentSetStarted = Convert.ToBoolean(currentSetStartedMatch.Groups["currentSetStarted"].Value);
			}

			if(matchType == MatchType.TwoPlayer)
			{
				// Seat records share one layout, cn then pt then cd; a seat element with
				// attributes in another order is ignored and its values stay at the defaults.
				Regex reNordRecords = new Regex("<nord cn=\"(?<cardNumber>[^\"]+)\" pt=\"(?<pozzettoTaken>[^\"]+)\" cd=\"(?<canDiscard>[^\"]+)\" />",RegexOptions.IgnoreCase | RegexOptions.Compiled );
				Match nordRecordsMatch = reNordRecords.Match(body);
				if(nordRecordsMatch.Success)
				{
					nordNum = Convert.ToInt32(nordRecordsMatch.Groups["cardNumber"].Value);
					nordPozzettoTaken = Convert.ToBoolean(nordRecordsMatch.Groups["pozzettoTaken"].Value);
					nordCanDiscard = Convert.ToBoolean(nordRecordsMatch.Groups["canDiscard"].Value);
				}

				Regex reEstRecords = new Regex("<est cn=\"(?<cardNumber>[^\"]+)\" pt=\"(?<pozzettoTaken>[^\"]+)\" cd=\"(?<canDiscard>[^\"]+)\" />",RegexOptions.IgnoreCase | RegexOptions.Compiled );
				Match estRecordsMatch = reEstRecords.Match(body);
				if(estRecordsMatch.Success)
				{
					estNum = Convert.ToInt32(estRecordsMatch.Groups["cardNumber"].Value);
					estPozzettoTaken = Convert.ToBoolean(estRecordsMatch.Groups["pozzettoTaken"].Value);
					estCanDiscard = Convert.ToBoolean(estRecordsMatch.Groups["canDiscard"].Value);
				}

			}
			else if(matchType == MatchType.FourPlayer)
			{
				// The four-player branch repeats the nord and est reads and adds sud and ovest
				// with the same layout.
				Regex reNordRecords = new Regex("<nord cn=\"(?<cardNumber>[^\"]+)\" pt=\"(?<pozzettoTaken>[^\"]+)\" cd=\"(?<canDiscard>[^\"]+)\" />",RegexOptions.IgnoreCase | RegexOptions.Compiled );
				Match nordRecordsMatch = reNordRecords.Match(body);
				if(nordRecordsMatch.Success)
				{
					nordNum = Convert.ToInt32(nordRecordsMatch.Groups["cardNumber"].Value);
					nordPozzettoTaken = Convert.ToBoolean(nordRecordsMatch.Groups["pozzettoTaken"].Value);
					nordCanDiscard = Convert.ToBoolean(nordRecordsMatch.Groups["canDiscard"].Value);

				}

				Regex reEstRecords = new Regex("<est cn=\"(?<cardNumber>[^\"]+)\" pt=\"(?<pozzettoTaken>[^\"]+)\" cd=\"(?<canDiscard>[^\"]+)\" />",RegexOptions.IgnoreCase | RegexOptions.Compiled );
				Match estRecordsMatch = reEstRecords.Match(body);
				if(estRecordsMatch.Success)
				{
					estNum = Convert.ToInt32(estRecordsMatch.Groups["cardNumber"].Value);
					estPozzettoTaken = Convert.ToBoolean(estRecordsMatch.Groups["pozzettoTaken"].Value);
					estCanDiscard = Convert.ToBoolean(estRecordsMatch.Groups["canDiscard"].Value);
				}

				Regex reSudRecords = new Regex("<sud cn=\"(?<cardNumber>[^\"]+)\" pt=\"(?<pozzettoTaken>[^\"]+)\" cd=\"(?<canDiscard>[^\"]+)\" />",RegexOptions.IgnoreCase | RegexOptions.Compiled );
				Match sudRecordsMatch = reSudRecords.Match(body);
				if(sudRecordsMatch.Success)
				{
					sudNum = Convert.ToInt32(sudRecordsMatch.Groups["cardNumber"].Value);
					sudPozzettoTaken = Convert.ToBoolean(sudRecordsMatch.Groups["pozzettoTaken"].Value);
					sudCanDiscard = Convert.ToBoolean(sudRecordsMatch.Groups["canDiscard"].Value);
				}

				Regex reOvestRecords = new Regex("<ovest cn=\"(?<cardNumber>[^\"]+)\" pt=\"(?<pozzettoTaken>[^\"]+)\" cd=\"(?<canDiscard>[^\"]+)\" />",RegexOptions.IgnoreCase | RegexOptions.Compiled );
				Match ovestRecordsMatch = reOvestRecords.Match(body);
				if(ovestRecordsMatch.Success)
				{
					ovestNum = Convert.ToInt32(ovestRecordsMatch.Groups["cardNumber"].Value);
					ovestPozzettoTaken = Convert.ToBoolean(ovestRecordsMatch.Groups["pozzettoTaken"].Value);
					ovestCanDiscard = Convert.ToBoolean(ovestRecordsMatch.Groups["canDiscard"].Value);
				}
			}

			// This local reCard hides the static field of the same name and requires "d " after
			// the '<'. That keeps discarded cards, written as <d 3112>, apart from the bare <3112>
			// tags inside the table sets, which the static pattern reads in ReadCardsOnTable.
			// Example: "<d 3112>" gives suit 3, Red, value 12.
			Regex reCard  = new Regex("<d (?<suit>\\d{1})(?<color>\\d{1})(?<cardValue>\\d+)>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
			cards = new Card[reCard.Matches(body).Count];
			foreach (Match m in reCard.Matches(body))
			{
				if(m.Success)
				{
					string strSuit = m.Groups["suit"].Value;
					if(strSuit != null)
					{
						suit = Convert.ToInt32(strSuit);
					}

					string strColor = m.Groups["color"].Value;
					if(strColor != null)
					{
						color = Convert.ToInt32(strColor);
					}

					string strCardValue = m.Groups["cardValue"].Value;
					if(strCardValue != null)
					{
						value = Convert.ToInt32(strCardValue);
					}

					CardColor scColor;
					if(color == 1)
					{
						scColor = CardColor.Red;
					}
					else
					{
						scColor = CardColor.Blue;
					}

					card = new Card(suit, value, scColor);
					cards[i] = card;
					i++;
				}
			}
			// The discard set gets Guid.Empty and cleared flags; no id is read for it from the
			// body.
			cardSet = new CardSet(cards, cardSetId);
			cardSet.IsOnPlayingTable = false;
			cardSet.IsTris = false;
			cardSet.Score = 0;
			cardSet.BurracoType = Types.BurracoTypeEnum.none;

			// <nstack> holds a bare integer for cardStackNumber, which stays 0 when the element is
			// missing.
			Regex reCardStack = new Regex("<nstack>(?<nstack>.+)</nstack>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
			Match cardStackMatch = reCardStack.Match(body);
			if(cardStackMatch.Success)
			{
				cardStackNumber = Convert.ToInt32(cardStackMatch.Groups["nstack"].Value);
			}

            Regex reNordScore = new Regex("<nscore>(?<nordScore>.+)</nscore>", RegexOptions.IgnoreCase | RegexOptions.Compiled);

            Match nordScoreMatch = reNordScore.Match(body);
            if (nordScoreMatch.Success)
            {
                nordScore = Convert.ToInt32(nordScoreMatch.Groups["nordScore"].Value);
            }

            // Each table set is an <ncsid> or <ecsid> element with id, ot, it, sc and bt
            // attributes and its card tags, closed by a literal z before the end tag. [^z]+ stops
            // at the first z, or Z because of IgnoreCase, so the card text itself cannot contain
            // that letter.
            Regex reNordCards = new Regex("<ncsid id=\"(?<id>[^\"]+)\" ot=\"(?<isOnPlayingTable>[^\"]+)\" it=\"(?<isTris>[^\"]+)\" sc=\"(?<score>[^\"]+)\" bt=\"(?<burracoType>[^\"]+)\">(?<cardsValue>[^z]+)z</ncsid>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
            Regex reEstCards = new Regex("<ecsid id=\"(?<id>[^\"]+)\" ot=\"(?<isOnPlayingTable>[^\"]+)\" it=\"(?<isTris>[^\"]+)\" sc=\"(?<score>[^\"]+)\" bt=\"(?<burracoType>[^\"]+)\">(?<cardsValue>[^z]+)z</ecsid>", RegexOptions.IgnoreCase | RegexOptions.Compiled);

			nordCards = new Hashtable();
			// Each nord set becomes a CardSet stored in nordCards under its Guid; est sets go into
			// estCards the same way below.
			ReadCardsOnTable(reNordCards, nordCards, body);

            // The est score is read the same way as the nord score, from <escore>, and stays 0
            // when missing.
            Regex reEstScore = new Regex("<escore>(?<estScore>.+)</escore>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
            Match estScoreMatch = reEstScore.Match(body);
            if (estScoreMatch.Success)
            {
                estScore = Convert.ToInt32(estScoreMatch.Groups["estScore"].Value);
            }

            estCards = new Hashtable();
			ReadCardsOnTable(reEstCards, estCards, body);
			
		}
        /// <summary>
        /// Tressette snapshot reader with the same pieces and seat rules as
        /// ParseDiscardCardSetData, but cards have no colour digit and each team's table cards go
        /// into a single TressetteCardSet instead of a Hashtable of sets.
        /// </summary>
        public static void ParseTressetteDiscardCardSetData(string body, out TressetteCardSet cardSet, out int nordScore, out TressetteCardSet nordCards, out int estScore, out TressetteCardSet estCards, out int cardStackNumber,
            MatchType matchType, out int nordNum, out int sudNum, out int estNum, out int ovestNum, out bool nordSudPozzettoTaken, out bool estOvestPozzettoTaken, out OnTablePosition positionInTurn,
            out bool nordCanDiscard, out bool sudCanDiscard, out bool estCanDiscard, out bool ovestCanDiscard, out bool nordPozzettoTaken, out bool sudPozzettoTaken, out bool estPozzettoTaken, out bool ovestPozzettoTaken, out bool currentSetStarted)
        {
            TressetteCard card = null;
            TressetteCard[] cards;

            Guid cardSetId = Guid.Empty;
            int i = 0;
            int value = 0;
            int suit = 0;

            nordScore = 0;
            estScore = 0;

            estCards = new TressetteCardSet();
            cardStackNumber = 0;

            nordNum = 0;
            estNum = 0;
            ovestNum = 0;
            sudNum = 0;

            nordCanDiscard = false;
            estCanDiscard = false;
            ovestCanDiscard = false;
            sudCanDiscard = false;

            nordPozzettoTaken = false;
            estPozzettoTaken = false;
            ovestPozzettoTaken = false;
            sudPozzettoTaken = false;

            nordSudPozzettoTaken = false;
            estOvestPozzettoTaken = false;

            positionInTurn = OnTablePosition.None;

            currentSetStarted = false;

            Regex rePositionInTurn = new Regex("<posturn>(?<positionInTurn>.+)</posturn>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
            Match positionInTurnMatch = rePositionInTurn.Match(body);
            if (positionInTurnMatch.Success)
            {
                positionInTurn = (OnTablePosition)Convert.ToInt16(positionInTurnMatch.Groups["positionInTurn"].Value);
            }


            Regex reNordSudPozzettoTaken = new Regex("<nspt>(?<nordSudPozzettoTaken>.+)</nspt>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
            Match nordSudPozzettoTakenMatch = reNordSudPozzettoTaken.Match(body);
            if (nordSudPozzettoTakenMatch.Success)
            {
                nordSudPozzettoTaken = Convert.ToBoolean(nordSudPozzettoTakenMatch.Groups["nordSudPozzettoTaken"].Value);
            }

            Regex reEstOvestPozzettoTaken = new Regex("<eopz>(?<estOvestPozzettoTaken>.+)</eopz>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
            Match estOvestPozzettoTakenMatch = reEstOvestPozzettoTaken.Match(body);
            if (estOvestPozzettoTakenMatch.Success)
            {
                estOvestPozzettoTaken = Convert.ToBoolean(estOvestPozzettoTakenMatch.Groups["estOvestPozzettoTaken"].Value);
            }

            Regex reCurrentSetStarted = new Regex("<csst>(?<currentSetStarted>.+)</csst>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
            Match currentSetStartedMatch = reCurrentSetStarted.Match(body);
            if (currentSetStartedMatch.Success)
            {
                currentSetStarted = Convert.ToBoolean(currentSetStartedMatch.Groups["currentSetStarted"].Value);
            }
            
            if (matchType == MatchType.TwoPlayer)
            {
                Regex reNordRecords = new Regex("<nord cn=\"(?<cardNumber>[^\"]+)\" pt=\"(?<pozzettoTaken>[^\"]+)\" cd=\"(?<canDiscard>[^\"]+)\" />", RegexOptions.IgnoreCase | RegexOptions.Compiled);
                Match nordRecordsMatch = reNordRecords.Match(body);
                if (nordRecordsMatch.Success)
                {
                    nordNum = Convert.ToInt32(nordRecordsMatch.Groups["cardNumber"].Value);
                    nordPozzettoTaken = Convert.ToBoolean(nordRecordsMatch.Groups["pozzettoTaken"].Value);
                    nordCanDiscard = Convert.ToBoolean(nordRecordsMatch.Groups["canDiscard"].Value);
                }

                Regex reEstRecords = new Regex("<est cn=\"(?<cardNumber>[^\"]+)\" pt=\"(?<pozzettoTaken>[^\"]+)\" cd=\"(?<canDiscard>[^\"]+)\" />", RegexOptions.IgnoreCase | RegexOptions.Compiled);
                Match estRecordsMatch = reEstRecords.Match(body);
                if (estRecordsMatch.Success)
                {
                    estNum = Convert.ToInt32(estRecordsMatch.Groups["cardNumber"].Value);
                    estPozzettoTaken = Convert.ToBoolean(estRecordsMatch.Groups["pozzettoTaken"].Value);
                    estCanDiscard = Convert.ToBoolean(estRecordsMatch.Groups["canDiscard"].Value);
                }

            }
            else if (matchType == MatchType.FourPlayer)
            {
                Regex reNordRecords = new Regex("<nord cn=\"(?<cardNumber>[^\"]+)\" pt=\"(?<pozzettoTaken>[^\"]+)\" cd=\"(?<canDiscard>[^\"]+)\" />", RegexOptions.IgnoreCase | RegexOptions.Compiled);
                Match nordRecordsMatch = reNordRecords.Match(body);
                if (nordRecordsMatch.Success)
                {
                    nordNum = Convert.ToInt32(nordRecordsMatch.Groups["cardNumber"].Value);
                    nordPozzettoTaken = Convert.ToBoolean(nordRecordsMatch.Groups["pozzettoTaken"].Value);
                    nordCanDiscard = Convert.ToBoolean(nordRecordsMatch.Groups["canDiscard"].Value);

                }

                Regex reEstRecords = new Regex("<est cn=\"(?<cardNumber>[^\"]+)\" pt=\"(?<pozzettoTaken>[^\"]+)\" cd=\"(?<canDiscard>[^\"]+)\" />", RegexOptions.IgnoreCase | RegexOptions.Compiled);
                Match estRecordsMatch = reEstRecords.Match(body);
                if (estRecordsMatch.Success)
                {
                    estNum = Convert.ToInt32(estRecordsMatch.Groups["cardNumber"].Value);
                    estPozzettoTaken = Convert.ToBoolean(estRecordsMatch.Groups["pozzettoTaken"].Value);
                    estCanDiscard = Convert.ToBoolean(estRecordsMatch.Groups["canDiscard"].Value);
                }

                Regex reSudRecords = new Regex("<sud cn=\"(?<cardNumber>[^\"]+)\" pt=\"(?<pozzettoTaken>[^\"]+)\" cd=\"(?<canDiscard>[^\"]+)\" />", RegexOptions.IgnoreCase | RegexOptions.Compiled);
                Match sudRecordsMatch = reSudRecords.Match(body);
                if (sudRecordsMatch.Success)
                {
                    sudNum = Convert.ToInt32(sudRecordsMatch.Groups["cardNumber"].Value);
                    sudPozzettoTaken = Convert.ToBoolean(sudRecordsMatch.Groups["pozzettoTaken"].Value);
                    sudCanDiscard = Convert.ToBoolean(sudRecordsMatch.Groups["canDiscard"].Value);
                }

                Regex reOvestRecords = new Regex("<ovest cn=\"(?<cardNumber>[^\"]+)\" pt=\"(?<pozzettoTaken>[^\"]+)\" cd=\"(?<canDiscard>[^\"]+)\" />", RegexOptions.IgnoreCase | RegexOptions.Compiled);
                Match ovestRecordsMatch = reOvestRecords.Match(body);
                if (ovestRecordsMatch.Success)
                {
                    ovestNum = Convert.ToInt32(ovestRecordsMatch.Groups["cardNumber"].Value);
                    ovestPozzettoTaken = Convert.ToBoolean(ovestRecordsMatch.Groups["pozzettoTaken"].Value);
                    ovestCanDiscard = Convert.ToBoolean(ovestRecordsMatch.Groups["canDiscard"].Value);
                }
            }

            // Local pattern for discarded cards without colour: "<d 105>" reads as suit 1, value
            // 5. Like the plain version, it hides the static field and needs the "d " prefix.
            Regex reCard = new Regex("<d (?<suit>\\d{1})(?<cardValue>\\d+)>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
            cards = new TressetteCard[reCard.Matches(body).Count];
            foreach (Match m in reCard.Matches(body))
            {
                if (m.Success)
                {
                    string strSuit = m.Groups["suit"].Value;
                    if (strSuit != null)
                    {
                        suit = Convert.ToInt32(strSuit);
                    }

                    string strCardValue = m.Groups["cardValue"].Value;
                    if (strCardValue != null)
                    {
                        value = Convert.ToInt32(strCardValue);
                    }

                   
                    card = new TressetteCard(suit, value);
                    cards[i] = card;
                    i++;
                }
            }
            // The discard set gets Guid.Empty, cleared flags and type none, as in the plain
            // reader.
            cardSet = new TressetteCardSet(cards, cardSetId);
            cardSet.IsOnPlayingTable = false;
            cardSet.IsTris = false;
            cardSet.Score = 0;
            cardSet.BurracoType = Tressette.Types.BurracoTypeEnum.none;

            Regex reCardStack = new Regex("<nstack>(?<nstack>.+)</nstack>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
            Match cardStackMatch = reCardStack.Match(body);
            if (cardStackMatch.Success)
            {
                cardStackNumber = Convert.ToInt32(cardStackMatch.Groups["nstack"].Value);
            }

            Regex reNordScore = new Regex("<nscore>(?<nordScore>.+)</nscore>", RegexOptions.IgnoreCase | RegexOptions.Compiled);

            Match nordScoreMatch = reNordScore.Match(body);
            if (nordScoreMatch.Success)
            {
                nordScore = Convert.ToInt32(nordScoreMatch.Groups["nordScore"].Value);
            }

            Regex reNordCards = new Regex("<ncsid id=\"(?<id>[^\"]+)\" ot=\"(?<isOnPlayingTable>[^\"]+)\" it=\"(?<isTris>[^\"]+)\" sc=\"(?<score>[^\"]+)\" bt=\"(?<burracoType>[^\"]+)\">(?<cardsValue>[^z]+)z</ncsid>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
            Regex reEstCards = new Regex("<ecsid id=\"(?<id>[^\"]+)\" ot=\"(?<isOnPlayingTable>[^\"]+)\" it=\"(?<isTris>[^\"]+)\" sc=\"(?<score>[^\"]+)\" bt=\"(?<burracoType>[^\"]+)\">(?<cardsValue>[^z]+)z</ecsid>", RegexOptions.IgnoreCase | RegexOptions.Compiled);

            nordCards = new TressetteCardSet();
            // The helper fills the set created above with the parsed table cards.
            ReadTressetteCardsOnTable(reNordCards, nordCards, body);

            Regex reEstScore = new Regex("<escore>(?<estScore>.+)</escore>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
            Match estScoreMatch = reEstScore.Match(body);
            if (estScoreMatch.Success)
            {
                estScore = Convert.ToInt32(estScoreMatch.Groups["estScore"].Value);
            }

            estCards = new TressetteCardSet();
            // As with nordCards, the helper fills estCards with the parsed table cards.
            ReadTressetteCardsOnTable(reEstCards, estCards, body);

        }
        /// <summary>
        /// Scopone snapshot reader with the same structure as the Tressette one, producing
        /// ScoponeCardSet values for the discard pile and each team's table cards.
        /// </summary>
        public static void ParseScoponeDiscardCardSetData(string body, out ScoponeCardSet cardSet, out int nordScore, out ScoponeCardSet nordCards, out int estScore, out ScoponeCardSet estCards, out int cardStackNumber,
            MatchType matchType, out int nordNum, out int sudNum, out int estNum, out int ovestNum, out bool nordSudPozzettoTaken, out bool estOvestPozzettoTaken, out OnTablePosition positionInTurn,
            out bool nordCanDiscard, out bool sudCanDiscard, out bool estCanDiscard, out bool ovestCanDiscard, out bool nordPozzettoTaken, out bool sudPozzettoTaken, out bool estPozzettoTaken, out bool ovestPozzettoTaken, out bool currentSetStarted)
        {
            ScoponeCard card = null;
            ScoponeCard[] cards;

            Guid cardSetId = Guid.Empty;
            int i = 0;
            int value = 0;
            int suit = 0;

            nordScore = 0;
            estScore = 0;

            estCards = new ScoponeCardSet();
            cardStackNumber = 0;

            nordNum = 0;
            estNum = 0;
            ovestNum = 0;
            sudNum = 0;

            nordCanDiscard = false;
            estCanDiscard = false;
            ovestCanDiscard = false;
            sudCanDiscard = false;

            nordPozzettoTaken = false;
            estPozzettoTaken = false;
            ovestPozzettoTaken = false;
            sudPozzettoTaken = false;

            nordSudPozzettoTaken = false;
            estOvestPozzettoTaken = false;

            positionInTurn = OnTablePosition.None;

            currentSetStarted = false;

            Regex rePositionInTurn = new Regex("<posturn>(?<positionInTurn>.+)</posturn>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
            Match positionInTurnMatch = rePositionInTurn.Match(body);
            if (positionInTurnMatch.Success)
            {
                positionInTurn = (OnTablePosition)Convert.ToInt16(positionInTurnMatch.Groups["positionInTurn"].Value);
            }


            Regex reNordSudPozzettoTaken = new Regex("<nspt>(?<nordSudPozzettoTaken>.+)</nspt>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
            Match nordSudPozzettoTakenMatch = reNordSudPozzettoTaken.Match(body);
            if (nordSudPozzettoTakenMatch.Success)
            {
                nordSudPozzettoTaken = Convert.ToBoolean(nordSudPozzettoTakenMatch.Groups["nordSudPozzettoTaken"].Value);
            }

            Regex reEstOvestPozzettoTaken = new Regex("<eopz>(?<estOvestPozzettoTaken>.+)</eopz>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
            Match estOvestPozzettoTakenMatch = reEstOvestPozzettoTaken.Match(body);
            if (estOvestPozzettoTakenMatch.Success)
            {
                estOvestPozzettoTaken = Convert.ToBoolean(estOvestPozzettoTakenMatch.Groups["estOvestPozzettoTaken"].Value);
            }

            Regex reCurrentSetStarted = new Regex("<csst>(?<currentSetStarted>.+)</csst>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
            Match currentSetStartedMatch = reCurrentSetStarted.Match(body);
            if (currentSetStartedMatch.Success)
            {
                currentSetStarted = Convert.ToBoolean(currentSetStartedMatch.Groups["currentSetStarted"].Value);
            }
            
            if (matchType == MatchType.TwoPlayer)
            {
                Regex reNordRecords = new Regex("<nord cn=\"(?<cardNumber>[^\"]+)\" pt=\"(?<pozzettoTaken>[^\"]+)\" cd=\"(?<canDiscard>[^\"]+)\" />", RegexOptions.IgnoreCase | RegexOptions.Compiled);
                Match nordRecordsMatch = reNordRecords.Match(body);
                if (nordRecordsMatch.Success)
                {
                    nordNum = Convert.ToInt32(nordRecordsMatch.Groups["cardNumber"].Value);
                    nordPozzettoTaken = Convert.ToBoolean(nordRecordsMatch.Groups["pozzettoTaken"].Value);
                    nordCanDiscard = Convert.ToBoolean(nordRecordsMatch.Groups["canDiscard"].Value);
                }

                Regex reEstRecords = new Regex("<est cn=\"(?<cardNumber>[^\"]+)\" pt=\"(?<pozzettoTaken>[^\"]+)\" cd=\"(?<canDiscard>[^\"]+)\" />", RegexOptions.IgnoreCase | RegexOptions.Compiled);
                Match estRecordsMatch = reEstRecords.Match(body);
                if (estRecordsMatch.Success)
                {
                    estNum = Convert.ToInt32(estRecordsMatch.Groups["cardNumber"].Value);
                    estPozzettoTaken = Convert.ToBoolean(estRecordsMatch.Groups["pozzettoTaken"].Value);
                    estCanDiscard = Convert.ToBoolean(estRecordsMatch.Groups["canDiscard"].Value);
                }

            }
            else if (matchType == MatchType.FourPlayer)
            {
                Regex reNordRecords = new Regex("<nord cn=\"(?<cardNumber>[^\"]+)\" pt=\"(?<pozzettoTaken>[^\"]+)\" cd=\"(?<canDiscard>[^\"]+)\" />", RegexOptions.IgnoreCase | RegexOptions.Compiled);
                Match nordRecordsMatch = reNordRecords.Match(body);
                if (nordRecordsMatch.Success)
                {
                    nordNum = Convert.ToInt32(nordRecordsMatch.Groups["cardNumber"].Value);
                    nordPozzettoTaken = Convert.ToBoolean(nordRecordsMatch.Groups["pozzettoTaken"].Value);
                    nordCanDiscard = Convert.ToBoolean(nordRecordsMatch.Groups["canDiscard"].Value);

                }

                Regex reEstRecords = new Regex("<est cn=\"(?<cardNumber>[^\"]+)\" pt=\"(?<pozzettoTaken>[^\"]+)\" cd=\"(?<canDiscard>[^\"]+)\" />", RegexOptions.IgnoreCase | RegexOptions.Compiled);
                Match estRecordsMatch = reEstRecords.Match(body);
                if (estRecordsMatch.Success)
                {
                    estNum = Convert.ToInt32(estRecordsMatch.Groups["cardNumber"].Value);
                    estPozzettoTaken = Convert.ToBoolean(estRecordsMatch.Groups["pozzettoTaken"].Value);
                    estCanDiscard = Convert.ToBoolean(estRecordsMatch.Groups["canDiscard"].Value);
                }

                Regex reSudRecords = new Regex("<sud cn=\"(?<cardNumber>[^\"]+)\" pt=\"(?<pozzettoTaken>[^\"]+)\" cd=\"(?<canDiscard>[^\"]+)\" />", RegexOptions.IgnoreCase | RegexOptions.Compiled);
                Match sudRecordsMatch = reSudRecords.Match(body);
                if (sudRecordsMatch.Success)
                {
                    sudNum = Convert.ToInt32(sudRecordsMatch.Groups["cardNumber"].Value);
                    sudPozzettoTaken = Convert.ToBoolean(sudRecordsMatch.Groups["pozzettoTaken"].Value);
                    sudCanDiscard = Convert.ToBoolean(sudRecordsMatch.Groups["canDiscard"].Value);
                }

                Regex reOvestRecords = new Regex("<ovest cn=\"(?<cardNumber>[^\"]+)\" pt=\"(?<pozzettoTaken>[^\"]+)\" cd=\"(?<canDiscard>[^\"]+)\" />", RegexOptions.IgnoreCase | RegexOptions.Compiled);
                Match ovestRecordsMatch = reOvestRecords.Match(body);
                if (ovestRecordsMatch.Success)
                {
                    ovestNum = Convert.ToInt32(ovestRecordsMatch.Groups["cardNumber"].Value);
                    ovestPozzettoTaken = Convert.ToBoolean(ovestRecordsMatch.Groups["pozzettoTaken"].Value);
                    ovestCanDiscard = Convert.ToBoolean(ovestRecordsMatch.Groups["canDiscard"].Value);
                }
            }

            // Same "d " prefixed colourless pattern as in the Tressette reader, here producing
            // ScoponeCard objects.
            Regex reCard = new Regex("<d (?<suit>\\d{1})(?<cardValue>\\d+)>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
            cards = new ScoponeCard[reCard.Matches(body).Count];
            foreach (Match m in reCard.Matches(body))
            {
                if (m.Success)
                {
                    string strSuit = m.Groups["suit"].Value;
                    if (strSuit != null)
                    {
                        suit = Convert.ToInt32(strSuit);
                    }

                    string strCardValue = m.Groups["cardValue"].Value;
                    if (strCardValue != null)
                    {
                        value = Convert.ToInt32(strCardValue);
                    }


                    card = new ScoponeCard(suit, value);
                    cards[i] = card;
                    i++;
                }
            }
            cardSet = new ScoponeCardSet(cards, cardSetId);
            cardSet.IsOnPlayingTable = false;
            cardSet.IsTris = false;
            cardSet.Score = 0;
            cardSet.BurracoType = Scopone.Types.BurracoTypeEnum.none;

            Regex reCardStack = new Regex("<nstack>(?<nstack>.+)</nstack>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
            Match cardStackMatch = reCardStack.Match(body);
            if (cardStackMatch.Success)
            {
                cardStackNumber = Convert.ToInt32(cardStackMatch.Groups["nstack"].Value);
            }

            Regex reNordScore = new Regex("<nscore>(?<nordScore>.+)</nscore>", RegexOptions.IgnoreCase | RegexOptions.Compiled);

            Match nordScoreMatch = reNordScore.Match(body);
            if (nordScoreMatch.Success)
            {
                nordScore = Convert.ToInt32(nordScoreMatch.Groups["nordScore"].Value);
            }

            Regex reNordCards = new Regex("<ncsid id=\"(?<id>[^\"]+)\" ot=\"(?<isOnPlayingTable>[^\"]+)\" it=\"(?<isTris>[^\"]+)\" sc=\"(?<score>[^\"]+)\" bt=\"(?<burracoType>[^\"]+)\">(?<cardsValue>[^z]+)z</ncsid>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
            Regex reEstCards = new Regex("<ecsid id=\"(?<id>[^\"]+)\" ot=\"(?<isOnPlayingTable>[^\"]+)\" it=\"(?<isTris>[^\"]+)\" sc=\"(?<score>[^\"]+)\" bt=\"(?<burracoType>[^\"]+)\">(?<cardsValue>[^z]+)z</ecsid>", RegexOptions.IgnoreCase | RegexOptions.Compiled);

            nordCards = new ScoponeCardSet();
            // The helper fills the set created above with the parsed table cards.
            ReadScoponeCardsOnTable(reNordCards, nordCards, body);

            Regex reEstScore = new Regex("<escore>(?<estScore>.+)</escore>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
            Match estScoreMatch = reEstScore.Match(body);
            if (estScoreMatch.Success)
            {
                estScore = Convert.ToInt32(estScoreMatch.Groups["estScore"].Value);
            }

            estCards = new ScoponeCardSet();
            // The helper likewise fills estCards with the parsed table cards.
            ReadScoponeCardsOnTable(reEstCards, estCards, body);

        }
        /// <summary>
        /// Turns every match of the given set pattern into a CardSet and adds it to the Hashtable
        /// under its Guid. The pattern must provide id, isOnPlayingTable, isTris, score,
        /// burracoType and cardsValue groups, as reNordCards and reEstCards do. Within each set,
        /// cards are read with the static reCard pattern from the cardsValue text only.
        /// </summary>
        private static void ReadCardsOnTable(Regex reCardsSet, Hashtable cardsOnTable, string body )
        {
            Card card = null;
            Card[] cards;

			int i = 0;
			int value = 0;
			int suit = 0;
			int color = 0;


			int count = reCardsSet.Matches(body).Count;

            foreach (Match cardsSetMatch in reCardsSet.Matches(body))
            {
                if(cardsSetMatch.Success)
                {
                    // A new CardSet per element, so each matched set is stored as its own object.
                    CardSet cs = new CardSet();

                    string csId = cardsSetMatch.Groups["id"].Value;
                    if(csId != null)
                    {
                        cs.CardSetId = new Guid(csId);
                    }

					string isOnPlayingTable = cardsSetMatch.Groups["isOnPlayingTable"].Value;
					if( isOnPlayingTable != null)
					{
						// The comparison with "True" is exact, so "true" sets the flag false,
						// while isTris below goes through Convert.ToBoolean and accepts any letter
						// case.
						if(isOnPlayingTable == "True")
						{
							cs.IsOnPlayingTable = true;
						}
						else
						{
							cs.IsOnPlayingTable = false;
						}
					}
					
					string isTris = cardsSetMatch.Groups["isTris"].Value;
					if(isTris != null)
					{
						cs.IsTris = Convert.ToBoolean(isTris);
					}

					string score = cardsSetMatch.Groups["score"].Value;
					if(score != null)
					{
						cs.Score = Convert.ToInt32(score);
					}
					
                    string burracoType = cardsSetMatch.Groups["burracoType"].Value;
					// The burraco type arrives as text; only "0", "1" and "2" are mapped, and
					// anything else leaves the type the new CardSet started with.
					if(burracoType=="0")
						cs.BurracoType = Types.BurracoTypeEnum.none;
					if(burracoType=="1")
						cs.BurracoType = Types.BurracoTypeEnum.sporco;
					if(burracoType=="2")
						cs.BurracoType = Types.BurracoTypeEnum.puro;
                    
					string cardsValue = cardsSetMatch.Groups["cardsValue"].Value;
                    
					// The card array and index are reset for every set, so cards never spill from
					// one set into the next.
					cards = new Card[reCard.Matches(cardsValue).Count];
					i = 0;
					foreach (Match cardMatch in reCard.Matches(cardsValue))
					{
						if(cardMatch.Success)
						{
							string strSuit = cardMatch.Groups["suit"].Value;
							if(strSuit != null)
							{
								suit = Convert.ToInt32(strSuit);
							}

							string strColor = cardMatch.Groups["color"].Value;
							if(strColor != null)
							{
								color = Convert.ToInt32(strColor);
							}

							string strCardValue = cardMatch.Groups["cardValue"].Value;
							if(strCardValue != null)
							{
								value = Convert.ToInt32(strCardValue);
							}

							CardColor scColor;
							if(color == 1)
							{
								scColor = CardColor.Red;
							}
							else
							{
								scColor = CardColor.Blue;
							}

							card = new Card(suit, value, scColor);
							cards[i] = card;
							i++;
						}
					}
                    
					
                    // The array is copied into a new ArrayList, so later changes to the list do
                    // not touch the array.
                    cs.ListOfPlayingCards = new ArrayList(cards);

			        // Hashtable.Add throws ArgumentException when two sets share an id; a set
			        // without a valid Guid id has already thrown at new Guid.
			        cardsOnTable.Add(cs.CardSetId, cs);
                }
            }
		}

        /// <summary>
        /// Tressette table reader with the same groups and flag rules as ReadCardsOnTable, but
        /// every result goes into the one set passed in.
        /// </summary>
        private static void ReadTressetteCardsOnTable(Regex reCardsSet, TressetteCardSet cardsOnTable, string body)
        {
            TressetteCard card = null;
            TressetteCard[] cards;

            int i = 0;
            int value = 0;
            int suit = 0;
           

            int count = reCardsSet.Matches(body).Count;

            foreach (Match cardsSetMatch in reCardsSet.Matches(body))
            {
                if (cardsSetMatch.Success)
                {
                    // The parsed values go straight into the caller's set.
                    TressetteCardSet cs = cardsOnTable;

                    string csId = cardsSetMatch.Groups["id"].Value;
                    if (csId != null)
                    {
                        cs.CardSetId = new Guid(csId);
                    }

                    string isOnPlayingTable = cardsSetMatch.Groups["isOnPlayingTable"].Value;
                    if (isOnPlayingTable != null)
                    {
                        if (isOnPlayingTable == "True")
                        {
                            cs.IsOnPlayingTable = true;
                        }
                        else
                        {
                            cs.IsOnPlayingTable = false;
                        }
                    }

                    string isTris = cardsSetMatch.Groups["isTris"].Value;
                    if (isTris != null)
                    {
                        cs.IsTris = Convert.ToBoolean(isTris);
                    }

                    string score = cardsSetMatch.Groups["score"].Value;
                    if (score != null)
                    {
                        cs.Score = Convert.ToInt32(score);
                    }

                    // Same text-to-type mapping as the plain reader, using the Tressette enum's
                    // none, sporco and puro members.
                    string burracoType = cardsSetMatch.Groups["burracoType"].Value;
                    if (burracoType == "0")
                        cs.BurracoType = Tressette.Types.BurracoTypeEnum.none;
                    if (burracoType == "1")
                        cs.BurracoType = Tressette.Types.BurracoTypeEnum.sporco;
                    if (burracoType == "2")
                        cs.BurracoType = Tressette.Types.BurracoTypeEnum.puro;

                    string cardsValue = cardsSetMatch.Groups["cardsValue"].Value;

                    // The colourless reTressetteCard pattern reads "<212>" as suit 2, value 12.
                    cards = new TressetteCard[reTressetteCard.Matches(cardsValue).Count];
                    i = 0;
                    foreach (Match cardMatch in reTressetteCard.Matches(cardsValue))
                    {
                        if (cardMatch.Success)
                        {
                            string strSuit = cardMatch.Groups["suit"].Value;
                            if (strSuit != null)
                            {
                                suit = Convert.ToInt32(strSuit);
                            }
                            
                            string strCardValue = cardMatch.Groups["cardValue"].Value;
                            if (strCardValue != null)
                            {
                                value = Convert.ToInt32(strCardValue);
                            }

                      
                            card = new TressetteCard(suit, value);
                            cards[i] = card;
                            i++;
                        }
                    }


                    // ListOfPlayingCards receives a new ArrayList built from this set's card
                    // array.
                    cs.ListOfPlayingCards = new ArrayList(cards);

                }
            }
        }

        /// <summary>
        /// Scopone table reader; mirrors the Tressette reader with ScoponeCard objects and the
        /// Scopone enum.
        /// </summary>
        private static void ReadScoponeCardsOnTable(Regex reCardsSet, ScoponeCardSet cardsOnTable, string body)
        {
            ScoponeCard card = null;
            ScoponeCard[] cards;

            int i = 0;
            int value = 0;
            int suit = 0;
            
            int count = reCardsSet.Matches(body).Count;

            foreach (Match cardsSetMatch in reCardsSet.Matches(body))
            {
                if (cardsSetMatch.Success)
                {
                    // The parsed values go straight into the caller's set.
                    ScoponeCardSet cs = cardsOnTable;

                    string csId = cardsSetMatch.Groups["id"].Value;
                    if (csId != null)
                    {
                        cs.CardSetId = new Guid(csId);
                    }

                    string isOnPlayingTable = cardsSetMatch.Groups["isOnPlayingTable"].Value;
                    if (isOnPlayingTable != null)
                    {
                        if (isOnPlayingTable == "True")
                        {
                            cs.IsOnPlayingTable = true;
                        }
                        else
                        {
                            cs.IsOnPlayingTable = false;
                        }
                    }

                    string isTris = cardsSetMatch.Groups["isTris"].Value;
                    if (isTris != null)
                    {
                        cs.IsTris = Convert.ToBoolean(isTris);
                    }

                    string score = cardsSetMatch.Groups["score"].Value;
                    if (score != null)
                    {
                        cs.Score = Convert.ToInt32(score);
                    }

                    // Only "0", "1" and "2" are mapped; other text leaves BurracoType unchanged.
                    string burracoType = cardsSetMatch.Groups["burracoType"].Value;
                    if (burracoType == "0")
                        cs.BurracoType = Scopone.Types.BurracoTypeEnum.none;
                    if (burracoType == "1")
                        cs.BurracoType = Scopone.Types.BurracoTypeEnum.sporco;
                    if (burracoType == "2")
                        cs.BurracoType = Scopone.Types.BurracoTypeEnum.puro;

                    string cardsValue = cardsSetMatch.Groups["cardsValue"].Value;

                    // As in the Tressette reader, the cards are matched with the colourless
                    // static reScoponeCard pattern.
                    cards = new ScoponeCard[reScoponeCard.Matches(cardsValue).Count];
                    i = 0;
                    foreach (Match cardMatch in reScoponeCard.Matches(cardsValue))
                    {
                        if (cardMatch.Success)
                        {
                            string strSuit = cardMatch.Groups["suit"].Value;
                            if (strSuit != null)
                            {
                                suit = Convert.ToInt32(strSuit);
                            }

                            string strCardValue = cardMatch.Groups["cardValue"].Value;
                            if (strCardValue != null)
                            {
                                value = Convert.ToInt32(strCardValue);
                            }


                            card = new ScoponeCard(suit, value);
                            cards[i] = card;
                            i++;
                        }
                    }


                    // ListOfPlayingCards receives a new ArrayList built from this set's card
                    // array.
                    cs.ListOfPlayingCards = new ArrayList(cards);

                }
            }
        }

		/// <summary>
		/// Shared patterns used by many parsers; all are case-insensitive and created once.
		/// Patterns using [^&lt;]+ stop at the next tag, so the captured text cannot contain
		/// '&lt;'.
		/// </summary>
		private static Regex reChannelId = new Regex("<cid>(?<channelId>[^<]+)</cid>", RegexOptions.Compiled |RegexOptions.IgnoreCase );
		private static Regex reUserId = new Regex("<id>(?<userId>[^<]+)</id>", RegexOptions.Compiled | RegexOptions.IgnoreCase );
		private static Regex reUsername = new Regex("<un>(?<username>[^<]+)</un>", RegexOptions.Compiled |RegexOptions.IgnoreCase);
		/// <summary>
		/// Header of a card set: ot, it, sc and bt attributes, then the set's Guid as element text,
		/// read by the three card-set parsers.
		/// </summary>
		private static Regex reCardSetId = new Regex("<cs ot=\"(?<isOnPlayingTable>.+)\" it=\"(?<isTris>.+)\" sc=\"(?<score>.+)\" bt=\"(?<burracoType>.+)\">(?<cardSetId>[^<]+)</cs>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
        /// <summary>
        /// Plain card tag: one suit digit, one colour digit, then the value digits. Example:
        /// "&lt;312&gt;" reads as suit 3, colour 1 (Red), value 2, while reTressetteCard reads the
        /// same tag as suit 3, value 12; the pattern chosen decides the meaning.
        /// </summary>
        private static Regex reCard = new Regex("<(?<suit>\\d{1})(?<color>\\d{1})(?<cardValue>\\d+)>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
        /// <summary>
        /// Plain card tag directly followed by &lt;nrc&gt;count&lt;/nrc&gt;, used for discard
        /// events.
        /// </summary>
        private static Regex reCardWithNumOfRemaingCard = new Regex("<(?<suit>\\d{1})(?<color>\\d{1})(?<cardValue>\\d+)><nrc>(?<numofremaingcard>\\d+)</nrc>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
        /// <summary>
        /// Tressette card tag: one suit digit, then every following digit as the value.
        /// </summary>
        private static Regex reTressetteCard = new Regex("<(?<suit>\\d{1})(?<cardValue>\\d+)>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
        private static Regex reScoponeCard = new Regex("<(?<suit>\\d{1})(?<cardValue>\\d+)>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
        /// <summary>
        /// Colourless card tag followed immediately by a numeric declaration tag.
        /// </summary>
        private static Regex reTressetteCardWithDeclaration = new Regex("<(?<suit>\\d{1})(?<cardValue>\\d+)><(?<declarationValue>\\d+)>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
		/// <summary>
		/// Status element; greedy .+ reaches the last &lt;/st&gt; on a line, so one element per
		/// body line.
		/// </summary>
		private static Regex reStatus = new Regex("<st>(?<status>.+)</st>",RegexOptions.IgnoreCase | RegexOptions.Compiled);
		
        private static Regex reMatchId = new Regex("<mid>(?<matchId>[^<]+)</mid>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
        private static Regex reQuestion = new Regex("<q>(?<question>[^<]+)</q>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
        /// <summary>
        /// Allowed poll answer: a non-empty id attribute, numeric for the caller's conversion, and
        /// answer text without '&lt;'.
        /// </summary>
        private static Regex reAllowedResponse = new Regex("<ar id=\"(?<responseCode>[^\"]+)\">(?<responseMessage>[^<]+)</ar>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
        /// <summary>
        /// Greedy step pattern, kept inside one element by the line break ParseMessageGetMatchSteps
        /// adds after each &lt;/step&gt;.
        /// </summary>
        private static Regex reStep = new Regex("<step>(?<stepstring>.+)</step>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
        /// <summary>
        /// Greedy sponsor pattern, kept inside one element by the line break the sponsor-list
        /// parser adds after each &lt;/s&gt;.
        /// </summary>
        private static Regex reSponsor = new Regex("<s>(?<sponsor>.+)</s>", RegexOptions.IgnoreCase | RegexOptions.Compiled);
		#endregion
	}
}
