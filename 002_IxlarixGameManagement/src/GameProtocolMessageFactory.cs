/*
 * Builds the protocol messages exchanged during card matches. Each public Create method makes a
 * Message with a MessageTypes kind (Command, Event or Response) and a GameProtocol code, sets the
 * routing ids, and fills Body either inline or through one of the private Format helpers further
 * down. Commands and events name their origin in SenderId. Most responses copy the request's
 * MessageId into CorrelationId and its ContainerId, and address either the request's sender or a
 * given user. Bodies are compact tag-and-attribute text: booleans print as True/False, enums as
 * their integer values, and Guids mostly in the 32-digit "N" form. The base
 * Card/CardSet/ScoreTable types sit beside separate Tressette and Scopone variants, whose card
 * tags drop the colour number; the class holds no fields, so calls need no particular order.
 */
using System;
using System.Text;
using System.Collections;
using System.Collections.Generic;
using Ixlarix.CommunicationLayer;
using Ixlarix.GameManagement.Types;
using Ixlarix.GameManagement.Server;
using pelvibex;

namespace Ixlarix.GameManagement
{
    /// <summary>
    /// Gestisce i metodi con cui i vari Tipi di messaggi vengono creati
    /// </summary>
    public class GameProtocolMessageFactory
    {
        #region Observer messages

        /// <summary>
        /// Carries only the kind, the code and the user id in SenderId; the body is empty, so
        /// nothing else about the request travels with it.
        /// </summary>
        public IMessage CreateCommandMessagePlayerObserveMatch(Guid userId)
        {
            Message message = new Message(MessageTypes.Command, GameProtocol.CommandPlayerObserveMatch);
            message.SenderId = userId;
            message.Body = string.Empty;

            return message;
        }

        /// <summary>
        /// Event counterpart to the observe command above, with the same shape; only the kind and
        /// the code differ.
        /// </summary>
        public IMessage CreateEventMessagePlayerObservingMatch(Guid userId)
        {
            Message message = new Message(MessageTypes.Event, GameProtocol.EventPlayerObservingMatch);
            message.SenderId = userId;
            message.Body = string.Empty;
            return message;
        }

        #endregion

        #region CommandMessage Methods

        /// <summary>
        /// The requested seat travels as a plain decimal number in Body, so position 2 gives the
        /// body "2"; the requesting user is the sender.
        /// </summary>
        public IMessage CreateCommandMessageSetMatchPosition(Guid userId, int position)
        {
            Message message = new Message(MessageTypes.Command, GameProtocol.CommandSetMatchPosition);
            message.SenderId = userId;
            message.Body = position.ToString();

            return message;
        }

        /// <summary>
        /// Answers a set-position command under the same CommandSetMatchPosition code, not a
        /// separate response code. It is addressed to userId rather than to the request's sender.
        /// MessageId goes into CorrelationId, which ties it to that request, and ContainerId is
        /// copied unchanged.
        /// </summary>
        public IMessage CreateResponseMessageSetMatchPosition(IMessage sourceMessage, Guid userId, MatchSetPositionResult result)
        {
            Message message = new Message(MessageTypes.Response, GameProtocol.CommandSetMatchPosition);
            message.DestinationId = userId;
            message.CorrelationId = sourceMessage.MessageId;
            message.ContainerId = sourceMessage.ContainerId;
            // Convert.ToInt32 yields the enum's underlying number, so the body is a digit string
            // such as "1" rather than the member name that result.ToString() would produce.
            message.Body = Convert.ToInt32(result).ToString();

            return message;
        }

        /// <summary>
        /// The status is wrapped by FormatUserStatusData, so status 3 becomes
        /// "&lt;st&gt;3&lt;/st&gt;"; CreateEventMessagePlayerChangedStatus builds the same body for
        /// the matching event.
        /// </summary>
        public IMessage CreateCommandMessagePlayerChangeStatus(Guid userId, int status)
        {
            Message message = new Message(MessageTypes.Command, GameProtocol.CommandPlayerChangeStatus);
            message.SenderId = userId;
            message.Body = FormatUserStatusData(status);

            return message;
        }

        /// <summary>
        /// Event form of a seat change whose body is the bare position number, the same layout as
        /// the body of CreateCommandMessageSetMatchPosition.
        /// </summary>
        public IMessage CreateEventMessagePlayerPositionSet(Guid userId, int position)
        {
            Message message = new Message(MessageTypes.Event, GameProtocol.EventPlayerPositionSet);
            message.SenderId = userId;
            message.Body = position.ToString();

            return message;
        }

        /// <summary>
        /// Overload with the same EventPlayerPositionSet code but a space-separated body from
        /// FormatUserPositionData. Its status argument is passed as that helper's position
        /// parameter and so becomes the first field. Receivers of this code therefore get either
        /// one number or three fields, depending on which overload built the message.
        /// </summary>
        public IMessage CreateEventMessagePlayerPositionSet(Guid userId, int status, Guid matchId, bool isLeaving)
        {
            Message message = new Message(MessageTypes.Event, GameProtocol.EventPlayerPositionSet);
            message.SenderId = userId;
            message.Body = FormatUserPositionData(status, matchId, isLeaving);

            return message;
        }

        /// <summary>
        /// Announces a status change; the body is "&lt;st&gt;n&lt;/st&gt;", identical to the body
        /// of the matching command.
        /// </summary>
        public IMessage CreateEventMessagePlayerChangedStatus(Guid userId, int status)
        {
            Message message = new Message(MessageTypes.Event, GameProtocol.EventPlayerChangedStatus);
            message.SenderId = userId;
            message.Body = FormatUserStatusData(status);

            return message;
        }

        /// <summary>
        /// Builds one self-closing pf element holding the user id in N form, the score, and the
        /// played and abandoned counts. No SenderId is set, so the user is identified only by the
        /// id attribute. For example, score 120, 10 played and 1 abandoned give &lt;pf id="…"
        /// sc="120" pm="10" am="1" /&gt;.
        /// </summary>
        public IMessage CreateEventMessagePlayerDataUpdated(Guid userId, int score,
                                        int playedMatches, int abandonedMatches, PlayerMatchStatus matchStatus)
        {
            Message message = new Message(MessageTypes.Event, GameProtocol.EventPlayerDataUpdated);
            message.Body = String.Format("<pf id=\"{0}\" sc=\"{1}\" pm=\"{2}\" am=\"{3}\" />",
                userId.ToString("N"), score, playedMatches,
                abandonedMatches);

            return message;
        }

        /// <summary>
        /// Carries only its kind and code: no sender, no destination and an empty body. The four
        /// parameterless requests that follow have the same shape.
        /// </summary>
        public IMessage CreateCommandMessageUpdateMatch()
        {
            Message message = new Message(MessageTypes.Command, GameProtocol.CommandUpdateMatch);
            message.Body = string.Empty;
            return message;
        }

        /// <summary>
        /// Asks who starts the hand; CreateResponseMessageGetPlayerWhoStardHandID replies under
        /// this same CommandGetPlayerStartHand code with kind Response.
        /// </summary>
        public IMessage CreateCommandMessageGetPlayerStartHandID()
        {
            Message message = new Message(MessageTypes.Command, GameProtocol.CommandGetPlayerStartHand);
            message.Body = string.Empty;
            return message;
        }

        /// <summary>
        /// Same empty shape as the update command, with the observer variant of the update code.
        /// </summary>
        public IMessage CreateCommandMessageUpdateMatchForObserver()
        {
            Message message = new Message(MessageTypes.Command, GameProtocol.CommandUpdateMatchForObserver);
            message.Body = string.Empty;
            return message;
        }

        /// <summary>
        /// Requests the whole card stack; CreateResponseMessageGetAllCardStack answers under the
        /// same code with the cards as concatenated tags.
        /// </summary>
        public IMessage CreateCommandMessageGetAllCardStack()
        {
            Message message = new Message(MessageTypes.Command, GameProtocol.CommandGetAllCardStack);
            message.Body = string.Empty;
            return message;
        }

        /// <summary>
        /// Requests the recorded match steps; CreateResponseMessageGetMatchSteps answers under the
        /// same code with a compressed body.
        /// </summary>
        public IMessage CreateCommandMessageGetMatchSteps()
        {
            Message message = new Message(MessageTypes.Command, GameProtocol.CommandGetMatchSteps);
            message.Body = string.Empty;
            return message;
        }

        /// <summary>
        /// Uses the CommandGetMatchDetail code and carries the seat from
        /// FormatMatchDataForSubstitution, so a position that converts to 2 gives
        /// "&lt;p&gt;2&lt;/p&gt;". The three CreateResponseMessageFor…Substitution methods reply
        /// under the same code.
        /// </summary>
        public IMessage CreateCommandMessageForSubstitution(OnTablePosition position)
        {
            Message message = new Message(MessageTypes.Command, GameProtocol.CommandGetMatchDetail);
            message.Body = FormatMatchDataForSubstitution(position);
            return message;
        }

        /// <summary>
        /// Match-start event with no sender and an empty body; only the code carries meaning.
        /// </summary>
        public IMessage CreateEventMessageMatchStarted()
        {
            Message message = new Message(MessageTypes.Event, GameProtocol.EventMatchStarted);
            message.Body = string.Empty;
            return message;
        }

        /// <summary>
        /// The body is the set number as plain text, for example "2" for currentSet 2.
        /// </summary>
        public IMessage CreateEventMessageSetStarted(int currentSet)
        {
            Message message = new Message(MessageTypes.Event, GameProtocol.EventSetStarted);
            message.Body = currentSet.ToString();
            return message;
        }

        /// <summary>
        /// Set completion and match end both use FormatScoreData, so EventSetCompleted and
        /// EventMatchFinished bodies share one layout and differ only by code. The first table is
        /// written as nsscore and the second as eoscore.
        /// </summary>
        public IMessage CreateEventMessageSetCompleted(ScoreTable nordSud, ScoreTable estOvest)
        {
            Message message = new Message(MessageTypes.Event, GameProtocol.EventSetCompleted);
            message.Body = FormatScoreData(nordSud, estOvest);
            return message;
        }

        /// <summary>
        /// Same EventSetCompleted code as the base version, but the body comes from Tressette score
        /// tables through a helper with identical element and attribute names.
        /// </summary>
        public IMessage CreateEventMessageTressetteSetCompleted(Ixlarix.GameManagement.Tressette.Types.TressetteScoreTable nordSud, Ixlarix.GameManagement.Tressette.Types.TressetteScoreTable estOvest)
        {
            Message message = new Message(MessageTypes.Event, GameProtocol.EventSetCompleted);
            message.Body = FormatTressetteScoreData(nordSud, estOvest);
            return message;
        }

        /// <summary>
        /// Scopone counterpart of the set-completed event; the body layout again matches the other
        /// two score formats.
        /// </summary>
        public IMessage CreateEventMessageScoponeSetCompleted(Ixlarix.GameManagement.Scopone.Types.ScoponeScoreTable nordSud, Ixlarix.GameManagement.Scopone.Types.ScoponeScoreTable estOvest)
        {
            Message message = new Message(MessageTypes.Event, GameProtocol.EventSetCompleted);
            message.Body = FormatScoponeScoreData(nordSud, estOvest);
            return message;
        }

        /// <summary>
        /// Match-end event whose body is the same two-element score text used for set completion.
        /// </summary>
        public IMessage CreateEventMessageMatchFinished(ScoreTable nordSud, ScoreTable estOvest)
        {
            Message message = new Message(MessageTypes.Event, GameProtocol.EventMatchFinished);
            message.Body = FormatScoreData(nordSud, estOvest);
            return message;
        }

        /// <summary>
        /// Tressette match-end event, formatted exactly like the Tressette set-completed body.
        /// </summary>
        public IMessage CreateEventMessageTressetteMatchFinished(Ixlarix.GameManagement.Tressette.Types.TressetteScoreTable nordSud, Ixlarix.GameManagement.Tressette.Types.TressetteScoreTable estOvest)
        {
            Message message = new Message(MessageTypes.Event, GameProtocol.EventMatchFinished);
            message.Body = FormatTressetteScoreData(nordSud, estOvest);
            return message;
        }

        /// <summary>
        /// Scopone match-end event, formatted exactly like the Scopone set-completed body.
        /// </summary>
        public IMessage CreateEventMessageScoponeMatchFinished(Ixlarix.GameManagement.Scopone.Types.ScoponeScoreTable nordSud, Ixlarix.GameManagement.Scopone.Types.ScoponeScoreTable estOvest)
        {
            Message message = new Message(MessageTypes.Event, GameProtocol.EventMatchFinished);
            message.Body = FormatScoponeScoreData(nordSud, estOvest);
            return message;
        }

        /// <summary>
        /// Shuffling command from a user with an empty body; CreateEventMessageShuffling below has
        /// the same shape under the event code.
        /// </summary>
        public IMessage CreateCommandMessageShuffling(Guid userId)
        {
            Message message = new Message(MessageTypes.Command, GameProtocol.CommandShuffling);
            message.SenderId = userId;
            message.Body = string.Empty;

            return message;
        }

        /// <summary>
        /// Unlike most commands here, the user id goes into the body as
        /// "&lt;id&gt;32-hex-digits&lt;/id&gt;" and no SenderId is set, so the profile asked for is
        /// named only in the body.
        /// </summary>
        public IMessage CreateCommandMessageGetProfile(Guid userId)
        {
            Message message = new Message(MessageTypes.Command, GameProtocol.CommandGetPlayerProfile);
            message.Body = FormatUserData(userId);

            return message;
        }

        /// <summary>
        /// The username is placed in the body as given, with no wrapping tag.
        /// </summary>
        public IMessage CreateCommandMessageIsPlayerBanned(string username)
        {
            Message message = new Message(MessageTypes.Command, GameProtocol.CommandGetPlayerIsBanned);
            message.Body = username;

            return message;
        }

        /// <summary>
        /// Shuffling event with the shuffling user as sender and an empty body.
        /// </summary>
        public IMessage CreateEventMessageShuffling(Guid userId)
        {
            Message message = new Message(MessageTypes.Event, GameProtocol.EventShuffling);
            message.SenderId = userId;
            message.Body = string.Empty;

            return message;
        }

        /// <summary>
        /// Card-distribution command from a user; the cards come back in one of the three
        /// distribute-cards responses.
        /// </summary>
        public IMessage CreateCommandMessageDistributeCards(Guid userId)
        {
            Message message = new Message(MessageTypes.Command, GameProtocol.CommandDistributeCards);
            message.SenderId = userId;
            message.Body = string.Empty;

            return message;
        }

        /// <summary>
        /// Returns the dealt cards to userId, correlated to the request and kept in its container.
        /// The body comes from FormatCardSet, which reads the set's properties, so cardSet must not
        /// be null.
        /// </summary>
        public IMessage CreateResponseMessageDistributeCards(IMessage sourceMessage, Guid userId, CardSet cardSet)
        {
            Message message = new Message(MessageTypes.Response, GameProtocol.ResponseClientDistributeCards);
            message.DestinationId = userId;
            message.CorrelationId = sourceMessage.MessageId;
            message.ContainerId = sourceMessage.ContainerId;
            message.Body = FormatCardSet(cardSet);

            return message;
        }

        /// <summary>
        /// Tressette variant with its own response code; FormatTressetteCardSet writes two-number
        /// card tags instead of three.
        /// </summary>
        public IMessage CreateResponseMessageTressetteDistributeCards(IMessage sourceMessage, Guid userId, Ixlarix.GameManagement.Tressette.Types.TressetteCardSet cardSet)
        {
            Message message = new Message(MessageTypes.Response, GameProtocol.ResponseClientTressetteDistributeCards);
            message.DestinationId = userId;
            message.CorrelationId = sourceMessage.MessageId;
            message.ContainerId = sourceMessage.ContainerId;
            message.Body = FormatTressetteCardSet(cardSet);

            return message;
        }

        /// <summary>
        /// Scopone variant with its own response code; the body also lists the set's Scope cards
        /// after the playing cards.
        /// </summary>
        public IMessage CreateResponseMessageScoponeDistributeCards(IMessage sourceMessage, Guid userId, Ixlarix.GameManagement.Scopone.Types.ScoponeCardSet cardSet)
        {
            Message message = new Message(MessageTypes.Response, GameProtocol.ResponseClientScoponeDistributeCards);
            message.DestinationId = userId;
            message.CorrelationId = sourceMessage.MessageId;
            message.ContainerId = sourceMessage.ContainerId;
            message.Body = FormatScoponeCardSet(cardSet);

            return message;
        }

        /// <summary>
        /// The reply goes back to the requester in sourceMessage.SenderId, while userId only names
        /// the profile inside the body, so the reader and the described player can differ.
        /// </summary>
        public IMessage CreateResponseMessageReadProfile(IMessage sourceMessage,
                                                          Guid userId, ServerPlayerProfile profile,
                                                          PlayerMatchStatus matchStatus)
        {
            Message message = new Message(MessageTypes.Response, GameProtocol.ResponseClientPlayerProfile);
            message.DestinationId = sourceMessage.SenderId;
            message.CorrelationId = sourceMessage.MessageId;
            message.ContainerId = sourceMessage.ContainerId;
            message.Body = FormatUserProfile(userId, profile, matchStatus);

            return message;
        }

        /// <summary>
        /// Convert.ToString on a DateTime uses the current culture's date and time pattern, so the
        /// body text depends on the culture the server runs under. This reply is sent under the
        /// ResponseClientPlayerProfile code.
        /// </summary>
        public IMessage CreateResponseMessageIsPlayerBanned(IMessage sourceMessage, DateTime expireBanData)
        {
            Message message = new Message(MessageTypes.Response, GameProtocol.ResponseClientPlayerProfile);
            message.DestinationId = sourceMessage.SenderId;
            message.CorrelationId = sourceMessage.MessageId;
            message.ContainerId = sourceMessage.ContainerId;
            message.Body = Convert.ToString(expireBanData);

            return message;
        }

        /// <summary>
        /// Returns a full match description to the requesting sender. Every match argument passes
        /// straight to FormatMatchDetails, and a null seat player is simply left out of the body.
        /// </summary>
        public IMessage CreateResponseMessageGetMatchDetails(IMessage sourceMessage,
                                                           Guid matchId, MatchType matchType, MatchSetType matchSetType,
                                                           MatchStatus matchStatus, bool allowObservers, int numberOfSets,
                                                           int currentSet, int numberOfPlayers, int numberOfObservers,
                                                           IPlayer nordPlayer, IPlayer ovestPlayer, IPlayer sudPlayer, IPlayer estPlayer,
                                                           int torneoID, int durataTurno,
                                                           int timeLessFourCards, int timeLessTenCards, int timeMoreTenCards)
        {
            Message message = new Message(MessageTypes.Response, GameProtocol.ResponseClientGetMatchDetails);
            message.DestinationId = sourceMessage.SenderId;
            message.CorrelationId = sourceMessage.MessageId;
            message.ContainerId = sourceMessage.ContainerId;
            message.Body = FormatMatchDetails(matchId, matchType, matchSetType, matchStatus, allowObservers, numberOfSets,
                currentSet, numberOfPlayers, numberOfObservers, nordPlayer, ovestPlayer, sudPlayer, estPlayer, torneoID, durataTurno,
                timeLessFourCards, timeLessTenCards, timeMoreTenCards);
            return message;
        }

        /// <summary>
        /// The Guid uses the default ToString format, the hyphenated 36-character form, unlike the
        /// 32-digit N form used in the other bodies here.
        /// </summary>
        public IMessage CreateResponseMessageGetPlayerWhoStardHandID(IMessage sourceMessage, Guid playerWhoStartHandID)
        {
            Message message = new Message(MessageTypes.Response, GameProtocol.CommandGetPlayerStartHand);
            message.DestinationId = sourceMessage.SenderId;
            message.CorrelationId = sourceMessage.MessageId;
            message.ContainerId = sourceMessage.ContainerId;
            message.Body = playerWhoStartHandID.ToString();
            return message;
        }

        /// <summary>
        /// Replies under the request's own code with every non-null card of the stack; a null stack
        /// or a null card list gives an empty body.
        /// </summary>
        public IMessage CreateResponseMessageGetAllCardStack(IMessage sourceMessage, CardStack cs)
        {
            Message message = new Message(MessageTypes.Response, GameProtocol.CommandGetAllCardStack);
            message.DestinationId = sourceMessage.SenderId;
            message.CorrelationId = sourceMessage.MessageId;
            message.ContainerId = sourceMessage.ContainerId;
            message.Body = FormatCardForCardStack(cs);
            return message;
        }

        /// <summary>
        /// Concatenates FormatCard output for each non-null card of cs.cardsList in list order,
        /// with no separator since each tag is self-delimiting. For example, two cards give
        /// "&lt;217&gt;&lt;305&gt;"; a null stack, a null list or null entries add nothing.
        /// </summary>
        private string FormatCardForCardStack(CardStack cs)
        {
            StringBuilder sb = new StringBuilder();
            if (cs != null && cs.cardsList != null)
            {
                foreach (Card c in cs.cardsList)
                {
                    if (c != null)
                    {
                        // The finished card text is passed as the format string; it holds only
                        // angle brackets, digits and possibly minus signs, with no braces, so
                        // nothing is read as a placeholder.
                        sb.AppendFormat(FormatCard(c));
                    }
                }
            }
            return sb.ToString();
        }


        /// <summary>
        /// Each stored step is decompressed with ZipLib, wrapped in &lt;step&gt;…&lt;/step&gt;, and
        /// the joined text is compressed again as a whole, so the body is one compressed string.
        /// Reading Count means matchSteps must not be null; an empty list compresses the empty
        /// string.
        /// </summary>
        public IMessage CreateResponseMessageGetMatchSteps(IMessage sourceMessage, ArrayList matchSteps)
        {
            Message message = new Message(MessageTypes.Response, GameProtocol.CommandGetMatchSteps);
            message.DestinationId = sourceMessage.SenderId;
            message.CorrelationId = sourceMessage.MessageId;
            message.ContainerId = sourceMessage.ContainerId;
            StringBuilder bodyStr = new StringBuilder();
            for (int i = 0; i < matchSteps.Count; i++)
            {
                // Entries are read through ToString, so each must stringify to compressed text
                // that ZipLib.GetDecompressedString accepts.
                bodyStr.AppendFormat("<step>{0}</step>", ZipLib.GetDecompressedString(matchSteps[i].ToString()));
            }
            message.Body = ZipLib.GetCompressedString(bodyStr.ToString());
            return message;
        }

        /// <summary>
        /// Observer snapshot of a base match, sent to the requesting sender under the same
        /// ResponseClientGetMatchDetails code as CreateResponseMessageGetMatchDetails. All
        /// game-state arguments go unchanged to FormatDiscardCardSet.
        /// </summary>
        public IMessage CreateResponseMessageGetMatchDetailsForObserver(IMessage sourceMessage,
                                    CardSet DiscardCardSet, int nordScore, Hashtable nordCards, int estScore,
                                    Hashtable estCards, int cardStackNum, MatchType matchType, int nordNum, int sudNum,
                                    int estNum, int ovestNum,
                                    bool nordSudPozzettoTaken, bool estOvestPozzettoTaken, OnTablePosition positionInTurn,
                                    bool nordCanDiscard, bool sudCanDiscard, bool estCanDiscard, bool ovestCanDiscard,
                                    bool nordPozzettoTaken, bool sudPozzettoTaken, bool estPozzettoTaken, bool ovestPozzettoTaken,
                                    bool currentSetStarted)
        {
            Message message = new Message(MessageTypes.Response, GameProtocol.ResponseClientGetMatchDetails);
            message.DestinationId = sourceMessage.SenderId;
            message.CorrelationId = sourceMessage.MessageId;
            message.ContainerId = sourceMessage.ContainerId;
            message.Body = FormatDiscardCardSet(DiscardCardSet, nordScore, nordCards, estScore, estCards, cardStackNum,
                matchType, nordNum, sudNum, estNum, ovestNum, nordSudPozzettoTaken, estOvestPozzettoTaken, positionInTurn,
                nordCanDiscard, sudCanDiscard, estCanDiscard, ovestCanDiscard,
                nordPozzettoTaken, sudPozzettoTaken, estPozzettoTaken, ovestPozzettoTaken, currentSetStarted);

            return message;
        }

        /// <summary>
        /// Tressette form of the observer snapshot. Here nordCards and estCards are single card
        /// sets instead of hashtables, so the body holds exactly one ncsid and one ecsid element.
        /// </summary>
        public IMessage CreateResponseMessageTressetteGetMatchDetailsForObserver(IMessage sourceMessage,
                                    Ixlarix.GameManagement.Tressette.Types.TressetteCardSet DiscardCardSet, int nordScore, Ixlarix.GameManagement.Tressette.Types.TressetteCardSet nordCards, int estScore,
                                    Ixlarix.GameManagement.Tressette.Types.TressetteCardSet estCards, int cardStackNum, MatchType matchType, int nordNum, int sudNum,
                                    int estNum, int ovestNum,
                                    bool nordSudPozzettoTaken, bool estOvestPozzettoTaken, OnTablePosition positionInTurn,
                                    bool nordCanDiscard, bool sudCanDiscard, bool estCanDiscard, bool ovestCanDiscard,
                                    bool nordPozzettoTaken, bool sudPozzettoTaken, bool estPozzettoTaken, bool ovestPozzettoTaken,
                                    bool currentSetStarted)
        {
            Message message = new Message(MessageTypes.Response, GameProtocol.ResponseClientGetMatchDetails);
            message.DestinationId = sourceMessage.SenderId;
            message.CorrelationId = sourceMessage.MessageId;
            message.ContainerId = sourceMessage.ContainerId;
            message.Body = FormatTressetteDiscardCardSet(DiscardCardSet, nordScore, nordCards, estScore, estCards, cardStackNum,
                matchType, nordNum, sudNum, estNum, ovestNum, nordSudPozzettoTaken, estOvestPozzettoTaken, positionInTurn,
                nordCanDiscard, sudCanDiscard, estCanDiscard, ovestCanDiscard,
                nordPozzettoTaken, sudPozzettoTaken, estPozzettoTaken, ovestPozzettoTaken, currentSetStarted);

            return message;
        }

        /// <summary>
        /// Scopone form of the observer snapshot, with the same single-set structure as the
        /// Tressette form.
        /// </summary>
        public IMessage CreateResponseMessageScoponeGetMatchDetailsForObserver(IMessage sourceMessage,
                                    Ixlarix.GameManagement.Scopone.Types.ScoponeCardSet DiscardCardSet, int nordScore, Ixlarix.GameManagement.Scopone.Types.ScoponeCardSet nordCards, int estScore,
                                    Ixlarix.GameManagement.Scopone.Types.ScoponeCardSet estCards, int cardStackNum, MatchType matchType, int nordNum, int sudNum,
                                    int estNum, int ovestNum,
                                    bool nordSudPozzettoTaken, bool estOvestPozzettoTaken, OnTablePosition positionInTurn,
                                    bool nordCanDiscard, bool sudCanDiscard, bool estCanDiscard, bool ovestCanDiscard,
                                    bool nordPozzettoTaken, bool sudPozzettoTaken, bool estPozzettoTaken, bool ovestPozzettoTaken,
                                    bool currentSetStarted)
        {
            Message message = new Message(MessageTypes.Response, GameProtocol.ResponseClientGetMatchDetails);
            message.DestinationId = sourceMessage.SenderId;
            message.CorrelationId = sourceMessage.MessageId;
            message.ContainerId = sourceMessage.ContainerId;
            message.Body = FormatScoponeDiscardCardSet(DiscardCardSet, nordScore, nordCards, estScore, estCards, cardStackNum,
                matchType, nordNum, sudNum, estNum, ovestNum, nordSudPozzettoTaken, estOvestPozzettoTaken, positionInTurn,
                nordCanDiscard, sudCanDiscard, estCanDiscard, ovestCanDiscard,
                nordPozzettoTaken, sudPozzettoTaken, estPozzettoTaken, ovestPozzettoTaken, currentSetStarted);

            return message;
        }

        /// <summary>
        /// Replies to a substitution request with the cards of the given set as concatenated tags;
        /// a null set or list yields an empty body.
        /// </summary>
        public IMessage CreateResponseMessageForSubstitution(IMessage sourceMessage, CardSet oldCardSet)
        {
            Message message = new Message(MessageTypes.Response, GameProtocol.CommandGetMatchDetail);
            message.DestinationId = sourceMessage.SenderId;
            message.CorrelationId = sourceMessage.MessageId;
            message.ContainerId = sourceMessage.ContainerId;
            message.Body = FormatCardForSubstitution(oldCardSet);

            return message;
        }

        /// <summary>
        /// Tressette substitution reply; cards are written as two-number tags, and null entries are
        /// skipped.
        /// </summary>
        public IMessage CreateResponseMessageForTressetteSubstitution(IMessage sourceMessage, Ixlarix.GameManagement.Tressette.Types.TressetteCardSet oldCardSet)
        {
            Message message = new Message(MessageTypes.Response, GameProtocol.CommandGetMatchDetail);
            message.DestinationId = sourceMessage.SenderId;
            message.CorrelationId = sourceMessage.MessageId;
            message.ContainerId = sourceMessage.ContainerId;
            message.Body = FormatTressetteCardForSubstitution(oldCardSet);

            return message;
        }

        /// <summary>
        /// Scopone substitution reply; same null handling, with two-number card tags.
        /// </summary>
        public IMessage CreateResponseMessageForScoponeSubstitution(IMessage sourceMessage, Ixlarix.GameManagement.Scopone.Types.ScoponeCardSet oldCardSet)
        {
            Message message = new Message(MessageTypes.Response, GameProtocol.CommandGetMatchDetail);
            message.DestinationId = sourceMessage.SenderId;
            message.CorrelationId = sourceMessage.MessageId;
            message.ContainerId = sourceMessage.ContainerId;
            message.Body = FormatScoponeCardForSubstitution(oldCardSet);

            return message;
        }

        /// <summary>
        /// Replies to a pozzetto request with the taken cards in FormatCardSet layout, addressed to
        /// userId and correlated to the request.
        /// </summary>
        public IMessage CreateResponseMessageTakePozzetto(IMessage sourceMessage, Guid userId, CardSet cardSet)
        {
            Message message = new Message(MessageTypes.Response, GameProtocol.ResponseClientAskTakePozzetto);
            message.DestinationId = userId;
            message.CorrelationId = sourceMessage.MessageId;
            message.ContainerId = sourceMessage.ContainerId;
            message.Body = FormatCardSet(cardSet);

            return message;
        }

        /// <summary>
        /// Replies to taking the discard pile; the body uses the same FormatCardSet layout, so
        /// cardSet must not be null.
        /// </summary>
        public IMessage CreateResponseMessageTakeDiscardCardSet(IMessage sourceMessage, Guid userId, CardSet cardSet)
        {
            Message message = new Message(MessageTypes.Response, GameProtocol.ResponseClientAskTakeDiscardCardSet);
            message.DestinationId = userId;
            message.CorrelationId = sourceMessage.MessageId;
            message.ContainerId = sourceMessage.ContainerId;
            message.Body = FormatCardSet(cardSet);

            return message;
        }

        /// <summary>
        /// Sets only SenderId, to the player who laid the set down, and Body; no destination,
        /// correlation or container id is set here.
        /// </summary>
        public IMessage CreateResponseMessageCardSetPulledDown(IMessage sourceMessage, Guid userId, CardSet cardSet)
        {
            Message message = new Message(MessageTypes.Response, GameProtocol.ResponseClientCardSetPulledDown);
            message.SenderId = userId;
            message.Body = FormatCardSet(cardSet);

            return message;
        }

        /// <summary>
        /// Built with MessageTypes.Response and the same ResponseClientCardSetPulledDown code as
        /// the base reply above, with a Tressette-formatted body and only the sender set.
        /// </summary>
        public IMessage CreateEventMessageCardSetPulledDown(Guid userId, Ixlarix.GameManagement.Tressette.Types.TressetteCardSet cardSet)
        {
            Message message = new Message(MessageTypes.Response, GameProtocol.ResponseClientCardSetPulledDown);
            message.SenderId = userId;
            message.Body = FormatTressetteCardSet(cardSet);

            return message;
        }

        /// <summary>
        /// Scopone overload with the same kind and code; its body also appends the set's Scope
        /// cards.
        /// </summary>
        public IMessage CreateEventMessageCardSetPulledDown(Guid userId, Ixlarix.GameManagement.Scopone.Types.ScoponeCardSet cardSet)
        {
            Message message = new Message(MessageTypes.Response, GameProtocol.ResponseClientCardSetPulledDown);
            message.SenderId = userId;
            message.Body = FormatScoponeCardSet(cardSet);

            return message;
        }

        /// <summary>
        /// Returns the drawn card as a single tag, for example "&lt;217&gt;"; the card is read
        /// directly, so it must not be null.
        /// </summary>
        public IMessage CreateResponseMessageTakeACardFromStack(IMessage sourceMessage, Guid userId, Card card)
        {
            Message message = new Message(MessageTypes.Response, GameProtocol.ResponseClientAskTakeCardFromStack);
            message.DestinationId = userId;
            message.CorrelationId = sourceMessage.MessageId;
            message.ContainerId = sourceMessage.ContainerId;
            message.Body = FormatCard(card);

            return message;
        }

        /// <summary>
        /// The body is the count as text, so 11 distributed cards give "11".
        /// </summary>
        public IMessage CreateEventMessageCardsDistributed(Guid userId, int numOfDistributedCards)
        {
            Message message = new Message(MessageTypes.Event, GameProtocol.EventCardsDistributed);
            message.SenderId = userId;
            message.Body = numOfDistributedCards.ToString();

            return message;
        }

        /// <summary>
        /// Command from a user to build the pozzetti; the body is empty.
        /// </summary>
        public IMessage CreateCommandMessageMakePozzetti(Guid userId)
        {
            Message message = new Message(MessageTypes.Command, GameProtocol.CommandMakePozzetti);
            message.SenderId = userId;
            message.Body = string.Empty;

            return message;
        }

        /// <summary>
        /// The body is the number of cards as text.
        /// </summary>
        public IMessage CreateEventMessagePozzettiMaked(Guid userId, int numOfCards)
        {
            Message message = new Message(MessageTypes.Event, GameProtocol.EventPozzettiMaked);
            message.SenderId = userId;
            message.Body = numOfCards.ToString();

            return message;
        }

        /// <summary>
        /// Stack-cut command with an empty body; the event below reports the cut with the same
        /// shape.
        /// </summary>
        public IMessage CreateCommandMessageCutCardStack(Guid userId)
        {
            Message message = new Message(MessageTypes.Command, GameProtocol.CommandCutCardStack);
            message.SenderId = userId;
            message.Body = string.Empty;

            return message;
        }

        /// <summary>
        /// Event reporting that the stack was cut, naming the user in SenderId.
        /// </summary>
        public IMessage CreateEventMessageCardStackCutted(Guid userId)
        {
            Message message = new Message(MessageTypes.Event, GameProtocol.EventCardStackCutted);
            message.SenderId = userId;
            message.Body = string.Empty;

            return message;
        }

        /// <summary>
        /// Asks to draw from the stack; the drawn card returns in
        /// CreateResponseMessageTakeACardFromStack.
        /// </summary>
        public IMessage CreateCommandMessageTakeCardFromStack(Guid userId)
        {
            Message message = new Message(MessageTypes.Command, GameProtocol.CommandAskTakeCardFromStack);
            message.SenderId = userId;
            message.Body = string.Empty;

            return message;
        }

        /// <summary>
        /// Event announcing only that the user drew; the card itself is not included.
        /// </summary>
        public IMessage CreateEventMessageCardTakenFromStack(Guid userId)
        {
            Message message = new Message(MessageTypes.Event, GameProtocol.EventCardTakenFromStack);
            message.SenderId = userId;
            message.Body = string.Empty;

            return message;
        }

        /// <summary>
        /// The body is the card tag followed by the remaining count; a card whose enums convert to
        /// 2, 1 and 7, with 10 cards left, gives "&lt;217&gt;&lt;nrc&gt;10&lt;/nrc&gt;".
        /// </summary>
        public IMessage CreateEventMessageCardDiscarded(Guid userId, Card discardedCard, int NumOfRemainingCards)
        {
            Message message = new Message(MessageTypes.Event, GameProtocol.EventCardDiscarded);
            message.SenderId = userId;
            message.Body = FormatCardWithNumerOfCards(discardedCard, NumOfRemainingCards);

            return message;
        }

        /// <summary>
        /// Tressette discard event with a body of a card tag plus a separate declaration tag; suit
        /// 1, value 3 and declaration 0 give "&lt;13&gt;&lt;0&gt;".
        /// </summary>
        public IMessage CreateEventMessageTressetteCardDiscarded(Guid userId, Ixlarix.GameManagement.Tressette.Types.TressetteCard discardedCard, Ixlarix.GameManagement.Tressette.Types.DeclarationType declarationValue)
        {
            Message message = new Message(MessageTypes.Event, GameProtocol.EventCardDiscarded);
            message.SenderId = userId;
            message.Body = FormatTressetteCardWithDeclaration(discardedCard, declarationValue);

            return message;
        }

        /// <summary>
        /// Scopone discard event whose body is only the two-number card tag.
        /// </summary>
        public IMessage CreateEventMessageScoponeCardDiscarded(Guid userId, Ixlarix.GameManagement.Scopone.Types.ScoponeCard discardedCard)
        {
            Message message = new Message(MessageTypes.Event, GameProtocol.EventCardDiscarded);
            message.SenderId = userId;
            message.Body = FormatScoponeCard(discardedCard);

            return message;
        }

        /// <summary>
        /// Event with an empty body announcing that the user took the discard set.
        /// </summary>
        public IMessage CreateEventMessageDiscardSetTaken(Guid userId)
        {
            Message message = new Message(MessageTypes.Event, GameProtocol.EventDiscardSetTaken);
            message.SenderId = userId;
            message.Body = string.Empty;

            return message;
        }

        /// <summary>
        /// Discard command using FormatCard's three-number tag, the same card layout as the event
        /// but without the remaining-count element.
        /// </summary>
        public IMessage CreateCommandMessageDiscardCard(Guid userId, Card card)
        {
            Message message = new Message(MessageTypes.Command, GameProtocol.CommandDiscardCard);
            message.SenderId = userId;
            message.Body = FormatCard(card);

            return message;
        }

        /// <summary>
        /// Tressette discard command whose body layout matches the Tressette discard event, card
        /// tag then declaration tag.
        /// </summary>
        public IMessage CreateCommandMessageTressetteDiscardCard(Guid userId, Ixlarix.GameManagement.Tressette.Types.TressetteCard card, Ixlarix.GameManagement.Tressette.Types.DeclarationType declarationValue)
        {
            Message message = new Message(MessageTypes.Command, GameProtocol.CommandDiscardCard);
            message.SenderId = userId;
            message.Body = FormatTressetteCardWithDeclaration(card, declarationValue);

            return message;
        }

        /// <summary>
        /// Scopone discard command with a two-number card tag.
        /// </summary>
        public IMessage CreateCommandMessageScoponeDiscardCard(Guid userId, Ixlarix.GameManagement.Scopone.Types.ScoponeCard card)
        {
            Message message = new Message(MessageTypes.Command, GameProtocol.CommandDiscardCard);
            message.SenderId = userId;
            message.Body = FormatScoponeCard(card);

            return message;
        }

        /// <summary>
        /// Sends the whole set in FormatCardSet layout, id and attributes first and the card tags
        /// after.
        /// </summary>
        public IMessage CreateCommandMessagePullDownCardSet(Guid userId, CardSet cardSet)
        {
            Message message = new Message(MessageTypes.Command, GameProtocol.CommandPullDownCardSet);
            message.SenderId = userId;
            message.Body = FormatCardSet(cardSet);

            return message;
        }


        /// <summary>
        /// Request to take the discard set, with an empty body.
        /// </summary>
        public IMessage CreateCommandMessageTakeDiscardSet(Guid userId)
        {
            Message message = new Message(MessageTypes.Command, GameProtocol.CommandTakeDiscardSet);
            message.SenderId = userId;
            message.Body = string.Empty;

            return message;
        }

        /// <summary>
        /// Request to take the pozzetto, with an empty body.
        /// </summary>
        public IMessage CreateCommandMessageTakePozzetto(Guid userId)
        {
            Message message = new Message(MessageTypes.Command, GameProtocol.CommandTakePozzetto);
            message.SenderId = userId;
            message.Body = string.Empty;

            return message;
        }

        /// <summary>
        /// Sets DestinationId rather than SenderId, so the given user is the addressee of the
        /// command, not its origin.
        /// </summary>
        public IMessage CreateCommandMessageShowPozzetto(Guid userId)
        {
            Message message = new Message(MessageTypes.Command, GameProtocol.CommandShowPozzetto);
            message.DestinationId = userId;
            message.Body = string.Empty;

            return message;
        }

        /// <summary>
        /// Mirror of the show command with the same addressing through DestinationId.
        /// </summary>
        public IMessage CreateCommandMessageHidePozzetto(Guid userId)
        {
            Message message = new Message(MessageTypes.Command, GameProtocol.CommandHidePozzetto);
            message.DestinationId = userId;
            message.Body = string.Empty;

            return message;
        }

        /// <summary>
        /// Event naming in SenderId the user who took the pozzetto.
        /// </summary>
        public IMessage CreateEventMessagePozzettoTaken(Guid userId)
        {
            Message message = new Message(MessageTypes.Event, GameProtocol.EventPozzettoTaken);
            message.SenderId = userId;
            message.Body = string.Empty;

            return message;
        }

        /// <summary>
        /// Both the turn command and the turn event carry the player whose turn it is in SenderId,
        /// with an empty body.
        /// </summary>
        public IMessage CreateCommandMessageTurnFor(Guid userId)
        {
            Message message = new Message(MessageTypes.Command, GameProtocol.CommandTurnFor);
            message.SenderId = userId;
            message.Body = string.Empty;

            return message;
        }

        /// <summary>
        /// Event form of the turn notice, with the same shape as the command above.
        /// </summary>
        public IMessage CreateEventMessageTurnFor(Guid userId)
        {
            Message message = new Message(MessageTypes.Event, GameProtocol.EventTurnFor);
            message.SenderId = userId;
            message.Body = string.Empty;

            return message;
        }

        /// <summary>
        /// Event naming in SenderId the player who opens the turn.
        /// </summary>
        public IMessage CreateEventMessagePlayerWhoStartTurn(Guid userId)
        {
            Message message = new Message(MessageTypes.Event, GameProtocol.EventPlayerWhooStartTurn);
            message.SenderId = userId;
            message.Body = string.Empty;

            return message;
        }


        /// <summary>
        /// Ready command from a user, with an empty body.
        /// </summary>
        public IMessage CreateCommandMessageReadyToPlay(Guid userId)
        {
            Message message = new Message(MessageTypes.Command, GameProtocol.CommandReadyToPlay);
            message.SenderId = userId;
            message.Body = string.Empty;

            return message;
        }

        /// <summary>
        /// Start command from a user, with an empty body.
        /// </summary>
        public IMessage CreateCommandMessageStartToPlay(Guid userId)
        {
            Message message = new Message(MessageTypes.Command, GameProtocol.CommandStartToPlay);
            message.SenderId = userId;
            message.Body = string.Empty;

            return message;
        }



        /// <summary>
        /// Ready event naming the user in SenderId.
        /// </summary>
        public IMessage CreateEventMessageReadyToPlay(Guid userId)
        {
            Message message = new Message(MessageTypes.Event, GameProtocol.EventReadyToPlay);
            message.SenderId = userId;
            message.Body = string.Empty;

            return message;
        }

        /// <summary>
        /// Request for the sender's friends list, answered by
        /// CreateResponseMessageGetPlayerFriendsList under the same code.
        /// </summary>
        public IMessage CreateCommandMessageGetPlayerFriendsList(Guid userId)
        {
            Message message = new Message(MessageTypes.Command, GameProtocol.CommandGetPlayerFriendsList);
            message.SenderId = userId;
            message.Body = string.Empty;

            return message;
        }

        /// <summary>
        /// Request for the sponsors list, answered by CreateResponseMessageGetSponsorsList under
        /// the same code.
        /// </summary>
        public IMessage CreateCommandMessageGetSponsorsList(Guid userId)
        {
            Message message = new Message(MessageTypes.Command, GameProtocol.CommandGetSponsorsList);
            message.SenderId = userId;
            message.Body = string.Empty;

            return message;
        }

        /// <summary>
        /// foreach casts each ArrayList entry to string, so a non-string entry throws
        /// InvalidCastException. Each name is inserted as given inside its own un element, and an
        /// empty list gives an empty body.
        /// </summary>
        public IMessage CreateResponseMessageGetPlayerFriendsList(IMessage sourceMessage, ArrayList friendsList)
        {
            Message message = new Message(MessageTypes.Response, GameProtocol.CommandGetPlayerFriendsList);
            message.DestinationId = sourceMessage.SenderId;
            message.CorrelationId = sourceMessage.MessageId;
            message.ContainerId = sourceMessage.ContainerId;
            StringBuilder s = new StringBuilder();

            foreach (string friend in friendsList)
            {
                s.AppendFormat("<un>{0}</un>",friend);
            }

            message.Body = s.ToString();

            return message;
        }

        /// <summary>
        /// Each sponsor's own Serialize output is wrapped in an s element, in list order.
        /// </summary>
        public IMessage CreateResponseMessageGetSponsorsList(IMessage sourceMessage, List<Sponsor> sponsorsList)
        {
            Message message = new Message(MessageTypes.Response, GameProtocol.CommandGetSponsorsList);
            message.DestinationId = sourceMessage.SenderId;
            message.CorrelationId = sourceMessage.MessageId;
            message.ContainerId = sourceMessage.ContainerId;
            StringBuilder s = new StringBuilder();

            foreach (Sponsor sponsor in sponsorsList)
            {
                s.AppendFormat("<s>{0}</s>", sponsor.Serialize());
            }

            message.Body = s.ToString();

            return message;
        }



        /// <summary>
        /// Request for the sender's blacklist, answered under the same code.
        /// </summary>
        public IMessage CreateCommandMessageGetPlayerBlackList(Guid userId)
        {
            Message message = new Message(MessageTypes.Command, GameProtocol.CommandGetPlayerBlackList);
            message.SenderId = userId;
            message.Body = string.Empty;

            return message;
        }

        /// <summary>
        /// Same layout as the friends list: one un element per name, and every entry must be a
        /// string.
        /// </summary>
        public IMessage CreateResponseMessageGetPlayerBlackList(IMessage sourceMessage, ArrayList blackList)
        {
            Message message = new Message(MessageTypes.Response, GameProtocol.CommandGetPlayerBlackList);
            message.DestinationId = sourceMessage.SenderId;
            message.CorrelationId = sourceMessage.MessageId;
            message.ContainerId = sourceMessage.ContainerId;
            StringBuilder s = new StringBuilder();

            foreach (string blackPlayer in blackList)
            {
                s.AppendFormat("<un>{0}</un>",blackPlayer);
            }

            message.Body = s.ToString();

            return message;
        }


        /// <summary>
        /// Poll command with no sender: the question in q, then one ar element per allowed
        /// response. SortedList enumerates in ascending key order, so {2:"No", 1:"Yes"} gives
        /// &lt;q&gt;…&lt;/q&gt;&lt;ar id="1"&gt;Yes&lt;/ar&gt;&lt;ar id="2"&gt;No&lt;/ar&gt;.
        /// </summary>
        public IMessage CreateCommandMessagePollRequest(string question, SortedList<int, string> allowedResponses)
        {
            Message message = new Message(MessageTypes.Command, GameProtocol.CommandPollRequest);
            StringBuilder s = new StringBuilder();
            s.AppendFormat("<q>{0}</q>",question);

            foreach (KeyValuePair<int,string> response in allowedResponses)
            {
                s.AppendFormat("<ar id=\"{0}\">{1}</ar>", response.Key, response.Value);
            }
            message.Body = s.ToString();

            return message;
        }

        /// <summary>
        /// A poll answer is a Response under DocumentResponseToPoll that carries only the numeric
        /// code, with no sender or correlation id.
        /// </summary>
        public IMessage CreateDocumentMessageResponseToPoll(Int32 responseCode)
        {
            Message message = new Message(MessageTypes.Response, GameProtocol.DocumentResponseToPoll);

            message.Body = Convert.ToString(responseCode);

            return message;
        }

        /// <summary>
        /// Event carrying the winning response code as text.
        /// </summary>
        public IMessage CreateEventMessagePollCompleted(Int32 winnerResponseCode)
        {
            Message message = new Message(MessageTypes.Event, GameProtocol.EventPollCompleted);

            message.Body = Convert.ToString(winnerResponseCode);
            return message;
        }


        /// <summary>
        /// Abandon request from a user, with an empty body.
        /// </summary>
        public IMessage CreateCommandMessageAbandonRequest(Guid userId)
        {
            Message message = new Message(MessageTypes.Command, GameProtocol.CommandAbandonRequest);
            message.SenderId = userId;
            message.Body = string.Empty;

            return message;
        }

        /// <summary>
        /// Technical-abandon request, with the same shape as the plain abandon request.
        /// </summary>
        public IMessage CreateCommandMessageTechnicalAbandonRequest(Guid userId)
        {
            Message message = new Message(MessageTypes.Command, GameProtocol.CommandTechnicalAbandonRequest);
            message.SenderId = userId;
            message.Body = string.Empty;

            return message;
        }

        /// <summary>
        /// Abandon without a reason, same shape again.
        /// </summary>
        public IMessage CreateCommandMessageNoReasonAbandon(Guid userId)
        {
            Message message = new Message(MessageTypes.Command, GameProtocol.CommandNoReasonAbandon);
            message.SenderId = userId;
            message.Body = string.Empty;

            return message;
        }

        /// <summary>
        /// Answers with Convert.ToString of the flag, "True" or "False", addressed to userId; no
        /// correlation or container id is set.
        /// </summary>
        public IMessage CreateResponseMessageAbandonRequest(Guid userId, Boolean abandonAllowed)
        {
            Message message = new Message(MessageTypes.Response, GameProtocol.CommandAbandonRequest);
            message.DestinationId = userId;
            message.Body = Convert.ToString(abandonAllowed);

            return message;
        }

        /// <summary>
        /// Technical-abandon answer with the same True/False body and addressing.
        /// </summary>
        public IMessage CreateResponseMessageTechnicalAbandonRequest(Guid userId, Boolean abandonAllowed)
        {
            Message message = new Message(MessageTypes.Response, GameProtocol.CommandTechnicalAbandonRequest);
            message.DestinationId = userId;
            message.Body = Convert.ToString(abandonAllowed);

            return message;
        }

        /// <summary>
        /// Event naming in SenderId the user whose abandon was allowed.
        /// </summary>
        public IMessage CreateEventMessageAbandonRequestAllowed(Guid userId)
        {
            Message message = new Message(MessageTypes.Event, GameProtocol.EventAbandonRequestAllowed);
            message.SenderId = userId;
            message.Body = string.Empty;

            return message;
        }

        /// <summary>
        /// Technical counterpart of the abandon-allowed event.
        /// </summary>
        public IMessage CreateEventMessageTechnicalAbandonRequestAllowed(Guid userId)
        {
            Message message = new Message(MessageTypes.Event, GameProtocol.EventTechnicalAbandonRequestAllowed);
            message.SenderId = userId;
            message.Body = string.Empty;

            return message;
        }

        /// <summary>
        /// Suspension request from a user, with an empty body.
        /// </summary>
        public IMessage CreateCommandMessageSuspensionRequest(Guid userId)
        {
            Message message = new Message(MessageTypes.Command, GameProtocol.CommandSuspensionRequest);
            message.SenderId = userId;
            message.Body = string.Empty;

            return message;
        }

        /// <summary>
        /// True/False answer to a suspension request, addressed to userId.
        /// </summary>
        public IMessage CreateResponseMessageSuspensionRequest(Guid userId, Boolean suspensionAllowed)
        {
            Message message = new Message(MessageTypes.Response, GameProtocol.CommandSuspensionRequest);
            message.DestinationId = userId;
            message.Body = Convert.ToString(suspensionAllowed);

            return message;
        }

        /// <summary>
        /// Suspension-allowed event with no sender and an empty body.
        /// </summary>
        public IMessage CreateEventMessageSuspensionRequestAllowed()
        {
            Message message = new Message(MessageTypes.Event, GameProtocol.EventSuspensionRequestAllowed);
            message.Body = string.Empty;

            return message;
        }

        /// <summary>
        /// Request for the sender's stored matches, with an empty body.
        /// </summary>
        public IMessage CreateCommandMessageQueryPlayerStoredMatches(Guid userId)
        {
            Message message = new Message(MessageTypes.Command, GameProtocol.CommandQueryPlayerStoredMatches);
            message.SenderId = userId;
            message.Body = string.Empty;

            return message;
        }


        #endregion

        #region Format Methods

        /// <summary>
        /// Writes the integer values of Suit, CardColor and CardValue side by side inside one pair
        /// of angle brackets, so values 2, 1 and 7 give "&lt;217&gt;". The other base-card formats
        /// repeat this layout inline.
        /// </summary>
        private string FormatCard(Card cardTaken)
        {
            StringBuilder sb = new StringBuilder();

            sb.AppendFormat("<{0}{1}{2}>",
                Convert.ToInt32(cardTaken.Suit),
                Convert.ToInt32(cardTaken.CardColor),
                Convert.ToInt32(cardTaken.CardValue));

            return sb.ToString();
        }

        /// <summary>
        /// Same card tag as FormatCard followed by an nrc element holding the remaining count.
        /// </summary>
        private string FormatCardWithNumerOfCards(Card cardTaken, int NumOfRemainingCards)
        {
            StringBuilder sb = new StringBuilder();

            sb.AppendFormat("<{0}{1}{2}><nrc>{3}</nrc>",
                Convert.ToInt32(cardTaken.Suit),
                Convert.ToInt32(cardTaken.CardColor),
                Convert.ToInt32(cardTaken.CardValue),
                NumOfRemainingCards);

            return sb.ToString();
        }

        /// <summary>
        /// Two-number tag from Suit and CardValue only; suit 1 and value 3 give "&lt;13&gt;".
        /// </summary>
        private string FormatTressetteCard(Ixlarix.GameManagement.Tressette.Types.TressetteCard cardTaken)
        {
            StringBuilder sb = new StringBuilder();

            sb.AppendFormat("<{0}{1}>",
                Convert.ToInt32(cardTaken.Suit),
                Convert.ToInt32(cardTaken.CardValue));

            return sb.ToString();
        }

        /// <summary>
        /// Two-number card tag followed by a separate tag with the declaration's integer value.
        /// </summary>
        private string FormatTressetteCardWithDeclaration(Ixlarix.GameManagement.Tressette.Types.TressetteCard cardTaken, Ixlarix.GameManagement.Tressette.Types.DeclarationType declarationValue)
        {
            StringBuilder sb = new StringBuilder();

            sb.AppendFormat("<{0}{1}><{2}>",
                Convert.ToInt32(cardTaken.Suit),
                Convert.ToInt32(cardTaken.CardValue),
                Convert.ToInt32(declarationValue));

            return sb.ToString();
        }

        /// <summary>
        /// Scopone card tag from Suit and CardValue, laid out like the Tressette tag.
        /// </summary>
        private string FormatScoponeCard(Ixlarix.GameManagement.Scopone.Types.ScoponeCard cardTaken)
        {
            StringBuilder sb = new StringBuilder();

            sb.AppendFormat("<{0}{1}>",
                Convert.ToInt32(cardTaken.Suit),
                Convert.ToInt32(cardTaken.CardValue));

            return sb.ToString();
        }
        /// <summary>
        /// Writes a cs element whose text is the set id in N form, with attributes ot, it, sc and
        /// bt taken from IsOnPlayingTable, IsTris, Score and BurracoType. The card tags follow
        /// after the closing &lt;/cs&gt;, so a two-card set gives &lt;cs ot="True" it="False"
        /// sc="40" bt="0"&gt;id&lt;/cs&gt;&lt;217&gt;&lt;218&gt;.
        /// </summary>
        private string FormatCardSet(CardSet cardSet)
        {
            StringBuilder sb = new StringBuilder();

            // The template lists attribute placeholders 1–4 before placeholder 0, which is the
            // element text; booleans print as True/False.
            sb.AppendFormat("<cs ot=\"{1}\" it=\"{2}\" sc=\"{3}\" bt=\"{4}\">{0}</cs>", cardSet.CardSetId.ToString("N"),
                cardSet.IsOnPlayingTable,
                    cardSet.IsTris, cardSet.Score,
                Convert.ToInt32(cardSet.BurracoType));

            // Cards follow in ListOfPlayingCards order, each in the three-number layout of
            // FormatCard.
            foreach (Card card in cardSet.ListOfPlayingCards)
            {
                sb.AppendFormat("<{0}{1}{2}>", Convert.ToInt32(card.Suit), Convert.ToInt32(card.CardColor), Convert.ToInt32(card.CardValue));
            }

            return sb.ToString();
        }

        /// <summary>
        /// Same cs header as FormatCardSet, including BurracoType, but the cards use two-number
        /// tags.
        /// </summary>
        private string FormatTressetteCardSet(Ixlarix.GameManagement.Tressette.Types.TressetteCardSet cardSet)
        {
            StringBuilder sb = new StringBuilder();

            sb.AppendFormat("<cs ot=\"{1}\" it=\"{2}\" sc=\"{3}\" bt=\"{4}\">{0}</cs>", cardSet.CardSetId.ToString("N"),
                cardSet.IsOnPlayingTable,
                    cardSet.IsTris, cardSet.Score,
                Convert.ToInt32(cardSet.BurracoType));

            foreach (Ixlarix.GameManagement.Tressette.Types.TressetteCard card in cardSet.ListOfPlayingCards)
            {
                sb.AppendFormat("<{0}{1}>", Convert.ToInt32(card.Suit), Convert.ToInt32(card.CardValue));
            }

            return sb.ToString();
        }

        /// <summary>
        /// Same cs header and two-number playing-card tags as the Tressette version, after which
        /// the Scope cards are appended.
        /// </summary>
        private string FormatScoponeCardSet(Ixlarix.GameManagement.Scopone.Types.ScoponeCardSet cardSet)
        {
            StringBuilder sb = new StringBuilder();

            sb.AppendFormat("<cs ot=\"{1}\" it=\"{2}\" sc=\"{3}\" bt=\"{4}\">{0}</cs>", cardSet.CardSetId.ToString("N"),
                cardSet.IsOnPlayingTable,
                    cardSet.IsTris, cardSet.Score,
                Convert.ToInt32(cardSet.BurracoType));

            foreach (Ixlarix.GameManagement.Scopone.Types.ScoponeCard card in cardSet.ListOfPlayingCards)
            {
                sb.AppendFormat("<{0}{1}>", Convert.ToInt32(card.Suit), Convert.ToInt32(card.CardValue));
            }
            // the scope the pile holds, which its score counts
            foreach (Ixlarix.GameManagement.Scopone.Types.ScoponeCard card in cardSet.Scope)
            {
                sb.Append(card.Serialize());
            }

            return sb.ToString();
        }

        /// <summary>
        /// Public so callers can format a profile directly. The profile must not be null, and since
        /// AvatarUrl.Length is read, AvatarUrl must not be null either.
        /// </summary>
        public string FormatUserProfile(Guid userId, ServerPlayerProfile profile,
                                        PlayerMatchStatus matchStatus)
        {
            StringBuilder sb = new StringBuilder();
            Gender gender = profile.Gender;

            // The province is sent only when IsPublicProvince is set; otherwise the pr attribute
            // is empty.
            String province = profile.IsPublicProvince ? profile.Province : String.Empty;
            String avatarUrl = String.Empty;

            // Female picks FemaleName; any other Gender value, including ones added later, picks
            // MaleName.
            String playerLevel = (gender == Gender.Female) ?
                                        profile.PlayerLevel.FemaleName :
                                        profile.PlayerLevel.MaleName;

            // A non-empty AvatarUrl takes priority; otherwise ProfileThumbnailUrl is used, even if
            // it is empty too.
            if (profile.AvatarUrl.Length > 0)
            {
                avatarUrl = profile.AvatarUrl;
            }
            else
            {
                avatarUrl = profile.ProfileThumbnailUrl;
            }

            // Nine attributes in one self-closing pf element; gender is cast to its integer value,
            // while the other values print with their default text.
            sb.AppendFormat("<pf id=\"{0}\" pk=\"{1}\" sc=\"{2}\" " +
                "pm=\"{3}\" am=\"{4}\" ge=\"{5}\" pr=\"{6}\" au=\"{7}\" level=\"{8}\" />",
                userId.ToString("N"), profile.ProviderUserKey, profile.Score,
                profile.MatchPlayedCount, profile.AbandonCount,
                (int)gender, province, avatarUrl, playerLevel);

            return sb.ToString();
        }

        /// <summary>
        /// Wraps the player id, in 32-digit N form, in an id element.
        /// </summary>
        private string FormatUserData(Guid playerId)
        {
            StringBuilder sb = new StringBuilder();

            sb.AppendFormat("<id>{0}</id>", playerId.ToString("N"));

            return sb.ToString();
        }

        /// <summary>
        /// Wraps the status number in an st element, so 3 gives "&lt;st&gt;3&lt;/st&gt;".
        /// </summary>
        private string FormatUserStatusData(int status)
        {
            StringBuilder sb = new StringBuilder();

            sb.AppendFormat("<st>{0}</st>", status);

            return sb.ToString();
        }

        /// <summary>
        /// Three space-separated fields; position 3, a match id and false give "3 &lt;32 hex
        /// digits&gt; False".
        /// </summary>
        private string FormatUserPositionData(int position, Guid matchId, bool isLeaving)
        {
            StringBuilder sb = new StringBuilder();

            sb.AppendFormat("{0} {1} {2}", position, matchId.ToString("N"), isLeaving);

            return sb.ToString();
        }

        /// <summary>
        /// One us element per non-null player, in the fixed order nord, ovest, sud, est, with the
        /// id and the table position as an integer. Unlike FormatMatchDetails, it adds no enclosing
        /// mn element.
        /// </summary>
        private string FormatUserTablePositions(IPlayer nordPlayer, IPlayer ovestPlayer,
                                  IPlayer sudPlayer, IPlayer estPlayer)
        {
            StringBuilder sb = new StringBuilder();

            if (nordPlayer != null)
            {
                sb.AppendFormat("<us id=\"{0}\" p=\"{1}\" />", nordPlayer.PlayerId.ToString("N"),
                            Convert.ToInt32(nordPlayer.TablePosition));
            }
            if (ovestPlayer != null)
            {
                sb.AppendFormat("<us id=\"{0}\" p=\"{1}\" />", ovestPlayer.PlayerId.ToString("N"),
                            Convert.ToInt32(ovestPlayer.TablePosition));
            }
            if (sudPlayer != null)
            {
                sb.AppendFormat("<us id=\"{0}\" p=\"{1}\" />", sudPlayer.PlayerId.ToString("N"),
                            Convert.ToInt32(sudPlayer.TablePosition));
            }
            if (estPlayer != null)
            {
                sb.AppendFormat("<us id=\"{0}\" p=\"{1}\" />", estPlayer.PlayerId.ToString("N"),
                            Convert.ToInt32(estPlayer.TablePosition));
            }

            return sb.ToString();
        }


        /// <summary>
        /// Writes an opening mn element with fourteen attributes, then one us child per seated
        /// player, then the closing &lt;/mn&gt;. With no players, the result is just &lt;mn
        /// …&gt;&lt;/mn&gt;.
        /// </summary>
        public string FormatMatchDetails(Guid matchId, MatchType matchType, MatchSetType matchSetType,
                                         MatchStatus matchStatus, bool allowObservers, int numberOfSets,
                                         int currentSet, int numberOfPlayers, int numberOfObservers,
                                         IPlayer nordPlayer, IPlayer ovestPlayer, IPlayer sudPlayer,
                                         IPlayer estPlayer, int torneoID, int durataTurno,
                                         int timeLessFourCards, int timeLessTenCards, int timeMoreTenCards)
        {
            StringBuilder sb = new StringBuilder();

            // Placeholder order differs from the parameter order: ao (allowObservers) is
            // placeholder 8, after np and no. When adding an attribute, the index and the argument
            // list must stay aligned.
            sb.AppendFormat("<mn id=\"{0}\" ty=\"{1}\" st=\"{2}\" ss=\"{3}\" ns=\"{4}\" cs=\"{5}\" " +
                            "np=\"{6}\" no=\"{7}\" ao=\"{8}\" ti=\"{9}\" a=\"{10}\" b=\"{11}\" c=\"{12}\" d=\"{13}\">",
                                matchId.ToString("N"), (int)matchType, (int)matchSetType, (int)matchStatus,
                                numberOfSets, currentSet, numberOfPlayers, numberOfObservers, allowObservers,
                                torneoID, durataTurno,
                                 timeLessFourCards, timeLessTenCards, timeMoreTenCards);

            // Seats are appended as nord, ovest, sud, est whatever their TablePosition values, and
            // a null player leaves its seat out.
            if (nordPlayer != null)
            {
                sb.AppendFormat("<us id=\"{0}\" p=\"{1}\" />", nordPlayer.PlayerId.ToString("N"),
                            Convert.ToInt32(nordPlayer.TablePosition));
            }
            if (ovestPlayer != null)
            {
                sb.AppendFormat("<us id=\"{0}\" p=\"{1}\" />", ovestPlayer.PlayerId.ToString("N"),
                            Convert.ToInt32(ovestPlayer.TablePosition));
            }
            if (sudPlayer != null)
            {
                sb.AppendFormat("<us id=\"{0}\" p=\"{1}\" />", sudPlayer.PlayerId.ToString("N"),
                            Convert.ToInt32(sudPlayer.TablePosition));
            }
            if (estPlayer != null)
            {
                sb.AppendFormat("<us id=\"{0}\" p=\"{1}\" />", estPlayer.PlayerId.ToString("N"),
                            Convert.ToInt32(estPlayer.TablePosition));
            }

            sb.Append("</mn>");

            return sb.ToString();
        }

        /// <summary>
        /// Concatenates the non-null cards of the old set with FormatCard; a null set or a null
        /// list gives the empty string.
        /// </summary>
        private string FormatCardForSubstitution(CardSet oldCardSet)
        {
            StringBuilder sb = new StringBuilder();

            if (oldCardSet != null && oldCardSet.ListOfPlayingCards != null)
            {
                foreach (Card c in oldCardSet.ListOfPlayingCards)
                {
                    if (c != null)
                    {
                        sb.AppendFormat(FormatCard(c));
                    }
                }
            }
            return sb.ToString();
        }

        /// <summary>
        /// Tressette substitution text built with the same null checks, using two-number card tags.
        /// </summary>
        private string FormatTressetteCardForSubstitution(Ixlarix.GameManagement.Tressette.Types.TressetteCardSet oldCardSet)
        {
            StringBuilder sb = new StringBuilder();

            if (oldCardSet != null && oldCardSet.ListOfPlayingCards != null)
            {
                foreach (Ixlarix.GameManagement.Tressette.Types.TressetteCard c in oldCardSet.ListOfPlayingCards)
                {
                    if (c != null)
                    {
                        sb.AppendFormat(FormatTressetteCard(c));
                    }
                }
            }
            return sb.ToString();
        }

        /// <summary>
        /// Scopone substitution text built with the same null checks, using two-number card tags.
        /// </summary>
        private string FormatScoponeCardForSubstitution(Ixlarix.GameManagement.Scopone.Types.ScoponeCardSet oldCardSet)
        {
            StringBuilder sb = new StringBuilder();

            if (oldCardSet != null && oldCardSet.ListOfPlayingCards != null)
            {
                foreach (Ixlarix.GameManagement.Scopone.Types.ScoponeCard c in oldCardSet.ListOfPlayingCards)
                {
                    if (c != null)
                    {
                        sb.AppendFormat(FormatScoponeCard(c));
                    }
                }
            }
            return sb.ToString();
        }

        /// <summary>
        /// Builds the observer snapshot in a fixed order: three flags, seat elements, stack count,
        /// the player in turn, the discard pile, then the nord score and sets, then the est score
        /// and sets. DiscardCardSet, nordCards and estCards are all read directly and must not be
        /// null.
        /// </summary>
        private string FormatDiscardCardSet(CardSet DiscardCardSet, int nordScore, Hashtable nordCards, int estScore,
                                            Hashtable estCards, int cardStackNum, MatchType matchType, int nordNum, int sudNum,
                                            int estNum, int ovestNum,
                                            bool nordSudPozzettoTaken, bool estOvestPozzettoTaken, OnTablePosition positionInTurn,
                                            bool nordCanDiscard, bool sudCanDiscard, bool estCanDiscard, bool ovestCanDiscard,
                                            bool nordPozzettoTaken, bool sudPozzettoTaken, bool estPozzettoTaken, bool ovestPozzettoTaken,
                                            bool currentSetStarted)
        {
            StringBuilder sb = new StringBuilder();

            // The two pozzetto flags and the set-started flag come first, each printed as True or
            // False.
            sb.AppendFormat("<nspt>{0}</nspt>", nordSudPozzettoTaken);
            sb.AppendFormat("<eopz>{0}</eopz>", estOvestPozzettoTaken);
            sb.AppendFormat("<csst>{0}</csst>", currentSetStarted);

            // TwoPlayer writes only the nord and est seats, and FourPlayer writes all four. Any
            // other MatchType value writes no seat element, and the seat arguments are then
            // ignored.
            if (matchType == MatchType.TwoPlayer)
            {
                sb.AppendFormat("<nord cn=\"{0}\" pt=\"{1}\" cd=\"{2}\" />", nordNum, nordPozzettoTaken, nordCanDiscard);
                sb.AppendFormat("<est cn=\"{0}\" pt=\"{1}\" cd=\"{2}\" />", estNum, estPozzettoTaken, estCanDiscard);
            }
            else if (matchType == MatchType.FourPlayer)
            {
                sb.AppendFormat("<nord cn=\"{0}\" pt=\"{1}\" cd=\"{2}\" />", nordNum, nordPozzettoTaken, nordCanDiscard);
                sb.AppendFormat("<sud cn=\"{0}\" pt=\"{1}\" cd=\"{2}\" />", sudNum, sudPozzettoTaken, sudCanDiscard);
                sb.AppendFormat("<est cn=\"{0}\" pt=\"{1}\" cd=\"{2}\" />", estNum, estPozzettoTaken, estCanDiscard);
                sb.AppendFormat("<ovest cn=\"{0}\" pt=\"{1}\" cd=\"{2}\" />", ovestNum, ovestPozzettoTaken, ovestCanDiscard);
            }
            
            // The stack size is written as a number, and the position in turn as its integer
            // value.
            sb.AppendFormat("<nstack>{0}</nstack>", cardStackNum);
            sb.AppendFormat("<posturn>{0}</posturn>", (int)positionInTurn);

            // Discard-pile cards use a d tag with a space before the digits, for example "<d
            // 217>", unlike the plain tags used for sets.
            foreach (Card c in DiscardCardSet.ListOfPlayingCards)
            {
                sb.AppendFormat("<d {0}{1}{2}>", Convert.ToInt32(c.Suit), Convert.ToInt32(c.CardColor), Convert.ToInt32(c.CardValue));
            }

            sb.AppendFormat("<nscore>{0}</nscore>", nordScore);

            // foreach casts each Hashtable value to CardSet, so every value must be a CardSet.
            // Hashtable enumeration order does not follow insertion order, so the sets may appear
            // in any order.
            foreach (CardSet cs in nordCards.Values)
            {
                // The set id is an attribute here, unlike FormatCardSet where it is the element
                // text, and the card tags go inside the element.
                sb.AppendFormat("<ncsid id=\"{0}\" ot=\"{1}\" it=\"{2}\" sc=\"{3}\" bt=\"{4}\">", cs.CardSetId.ToString("N"), cs.IsOnPlayingTable, cs.IsTris, cs.Score, Convert.ToInt32(cs.BurracoType));

                foreach (Card card in cs.ListOfPlayingCards)
                {
                    sb.AppendFormat("<{0}{1}{2}>", Convert.ToInt32(card.Suit), Convert.ToInt32(card.CardColor), Convert.ToInt32(card.CardValue));
                }

                // A literal z follows the last card and comes before the closing tag, so a set
                // with no cards still produces <ncsid …>z</ncsid>.
                sb.Append("z</ncsid>");
            }

            // The est side repeats the nord layout, using escore and ecsid elements.
            sb.AppendFormat("<escore>{0}</escore>", estScore);

            // Same cast and ordering rules as the nord loop; every value must be a CardSet.
            foreach (CardSet cs in estCards.Values)
            {
                sb.AppendFormat("<ecsid id=\"{0}\" ot=\"{1}\" it=\"{2}\" sc=\"{3}\" bt=\"{4}\">", cs.CardSetId.ToString("N"), cs.IsOnPlayingTable, cs.IsTris, cs.Score, Convert.ToInt32(cs.BurracoType));

                foreach (Card card in cs.ListOfPlayingCards)
                {
                    sb.AppendFormat("<{0}{1}{2}>", Convert.ToInt32(card.Suit), Convert.ToInt32(card.CardColor), Convert.ToInt32(card.CardValue));
                }

                sb.Append("z</ecsid>");
            }

            return sb.ToString();
        }

        /// <summary>
        /// Same section order as FormatDiscardCardSet, but nordCards and estCards are single sets
        /// and card tags have two numbers, so each side yields exactly one set element.
        /// </summary>
        private string FormatTressetteDiscardCardSet(Ixlarix.GameManagement.Tressette.Types.TressetteCardSet DiscardCardSet, int nordScore, Ixlarix.GameManagement.Tressette.Types.TressetteCardSet nordCards, int estScore,
                                            Ixlarix.GameManagement.Tressette.Types.TressetteCardSet estCards, int cardStackNum, MatchType matchType, int nordNum, int sudNum,
                                            int estNum, int ovestNum,
                                            bool nordSudPozzettoTaken, bool estOvestPozzettoTaken, OnTablePosition positionInTurn,
                                            bool nordCanDiscard, bool sudCanDiscard, bool estCanDiscard, bool ovestCanDiscard,
                                            bool nordPozzettoTaken, bool sudPozzettoTaken, bool estPozzettoTaken, bool ovestPozzettoTaken,
                                            bool currentSetStarted)
        {
            StringBuilder sb = new StringBuilder();

            sb.AppendFormat("<nspt>{0}</nspt>", nordSudPozzettoTaken);
            sb.AppendFormat("<eopz>{0}</eopz>", estOvestPozzettoTaken);
            sb.AppendFormat("<csst>{0}</csst>", currentSetStarted);

            if (matchType == MatchType.TwoPlayer)
            {
                sb.AppendFormat("<nord cn=\"{0}\" pt=\"{1}\" cd=\"{2}\" />", nordNum, nordPozzettoTaken, nordCanDiscard);
                sb.AppendFormat("<est cn=\"{0}\" pt=\"{1}\" cd=\"{2}\" />", estNum, estPozzettoTaken, estCanDiscard);
            }
            else if (matchType == MatchType.FourPlayer)
            {
                sb.AppendFormat("<nord cn=\"{0}\" pt=\"{1}\" cd=\"{2}\" />", nordNum, nordPozzettoTaken, nordCanDiscard);
                sb.AppendFormat("<sud cn=\"{0}\" pt=\"{1}\" cd=\"{2}\" />", sudNum, sudPozzettoTaken, sudCanDiscard);
                sb.AppendFormat("<est cn=\"{0}\" pt=\"{1}\" cd=\"{2}\" />", estNum, estPozzettoTaken, estCanDiscard);
                sb.AppendFormat("<ovest cn=\"{0}\" pt=\"{1}\" cd=\"{2}\" />", ovestNum, ovestPozzettoTaken, ovestCanDiscard);
            }

            sb.AppendFormat("<nstack>{0}</nstack>", cardStackNum);
            sb.AppendFormat("<posturn>{0}</posturn>", (int)positionInTurn);

            // Discard-pile tags keep the d prefix with two numbers, for example "<d 13>".
            foreach (Ixlarix.GameManagement.Tressette.Types.TressetteCard c in DiscardCardSet.ListOfPlayingCards)
            {
                sb.AppendFormat("<d {0}{1}>", Convert.ToInt32(c.Suit), Convert.ToInt32(c.CardValue));
            }

            sb.AppendFormat("<nscore>{0}</nscore>", nordScore);

            {
                // The bare block scopes cs so the est block below can declare the same name.
                Ixlarix.GameManagement.Tressette.Types.TressetteCardSet cs = nordCards;
                sb.AppendFormat("<ncsid id=\"{0}\" ot=\"{1}\" it=\"{2}\" sc=\"{3}\" bt=\"{4}\">", cs.CardSetId.ToString("N"), cs.IsOnPlayingTable, cs.IsTris, cs.Score, Convert.ToInt32(cs.BurracoType));

                foreach (Ixlarix.GameManagement.Tressette.Types.TressetteCard card in cs.ListOfPlayingCards)
                {
                    sb.AppendFormat("<{0}{1}>", Convert.ToInt32(card.Suit), Convert.ToInt32(card.CardValue));
                }

                // Ends with the same z marker as the base format.
                sb.Append("z</ncsid>");
            }

            sb.AppendFormat("<escore>{0}</escore>", estScore);

            {
                Ixlarix.GameManagement.Tressette.Types.TressetteCardSet cs = estCards;
                // Single est set in the same layout as the nord one.
                sb.AppendFormat("<ecsid id=\"{0}\" ot=\"{1}\" it=\"{2}\" sc=\"{3}\" bt=\"{4}\">", cs.CardSetId.ToString("N"), cs.IsOnPlayingTable, cs.IsTris, cs.Score, Convert.ToInt32(cs.BurracoType));

                foreach (Ixlarix.GameManagement.Tressette.Types.TressetteCard card in cs.ListOfPlayingCards)
                {
                    sb.AppendFormat("<{0}{1}>", Convert.ToInt32(card.Suit), Convert.ToInt32(card.CardValue));
                }

                sb.Append("z</ecsid>");
            }

            return sb.ToString();
        }

        /// <summary>
        /// Scopone copy of the Tressette snapshot layout. Unlike FormatScoponeCardSet, it writes no
        /// Scope cards for the nord and est sets.
        /// </summary>
        private string FormatScoponeDiscardCardSet(Ixlarix.GameManagement.Scopone.Types.ScoponeCardSet DiscardCardSet, int nordScore, Ixlarix.GameManagement.Scopone.Types.ScoponeCardSet nordCards, int estScore,
                                            Ixlarix.GameManagement.Scopone.Types.ScoponeCardSet estCards, int cardStackNum, MatchType matchType, int nordNum, int sudNum,
                                            int estNum, int ovestNum,
                                            bool nordSudPozzettoTaken, bool estOvestPozzettoTaken, OnTablePosition positionInTurn,
                                            bool nordCanDiscard, bool sudCanDiscard, bool estCanDiscard, bool ovestCanDiscard,
                                            bool nordPozzettoTaken, bool sudPozzettoTaken, bool estPozzettoTaken, bool ovestPozzettoTaken,
                                            bool currentSetStarted)
        {
            StringBuilder sb = new StringBuilder();

            sb.AppendFormat("<nspt>{0}</nspt>", nordSudPozzettoTaken);
            sb.AppendFormat("<eopz>{0}</eopz>", estOvestPozzettoTaken);
            sb.AppendFormat("<csst>{0}</csst>", currentSetStarted);

            if (matchType == MatchType.TwoPlayer)
            {
                sb.AppendFormat("<nord cn=\"{0}\" pt=\"{1}\" cd=\"{2}\" />", nordNum, nordPozzettoTaken, nordCanDiscard);
                sb.AppendFormat("<est cn=\"{0}\" pt=\"{1}\" cd=\"{2}\" />", estNum, estPozzettoTaken, estCanDiscard);
            }
            else if (matchType == MatchType.FourPlayer)
            {
                sb.AppendFormat("<nord cn=\"{0}\" pt=\"{1}\" cd=\"{2}\" />", nordNum, nordPozzettoTaken, nordCanDiscard);
                sb.AppendFormat("<sud cn=\"{0}\" pt=\"{1}\" cd=\"{2}\" />", sudNum, sudPozzettoTaken, sudCanDiscard);
                sb.AppendFormat("<est cn=\"{0}\" pt=\"{1}\" cd=\"{2}\" />", estNum, estPozzettoTaken, estCanDiscard);
                sb.AppendFormat("<ovest cn=\"{0}\" pt=\"{1}\" cd=\"{2}\" />", ovestNum, ovestPozzettoTaken, ovestCanDiscard);
            }

            sb.AppendFormat("<nstack>{0}</nstack>", cardStackNum);
            sb.AppendFormat("<posturn>{0}</posturn>", (int)positionInTurn);

            // Discard-pile cards as "<d SV>" tags built from Suit and CardValue.
            foreach (Ixlarix.GameManagement.Scopone.Types.ScoponeCard c in DiscardCardSet.ListOfPlayingCards)
            {
                sb.AppendFormat("<d {0}{1}>", Convert.ToInt32(c.Suit), Convert.ToInt32(c.CardValue));
            }

            sb.AppendFormat("<nscore>{0}</nscore>", nordScore);

            {
                // The block limits cs to the nord section so the est section can reuse the name.
                Ixlarix.GameManagement.Scopone.Types.ScoponeCardSet cs = nordCards;
                sb.AppendFormat("<ncsid id=\"{0}\" ot=\"{1}\" it=\"{2}\" sc=\"{3}\" bt=\"{4}\">", cs.CardSetId.ToString("N"), cs.IsOnPlayingTable, cs.IsTris, cs.Score, Convert.ToInt32(cs.BurracoType));

                foreach (Ixlarix.GameManagement.Scopone.Types.ScoponeCard card in cs.ListOfPlayingCards)
                {
                    sb.AppendFormat("<{0}{1}>", Convert.ToInt32(card.Suit), Convert.ToInt32(card.CardValue));
                }

                // z marker before the closing tag, as in the other two snapshot formats.
                sb.Append("z</ncsid>");
            }

            sb.AppendFormat("<escore>{0}</escore>", estScore);

            {
                Ixlarix.GameManagement.Scopone.Types.ScoponeCardSet cs = estCards;
                // Single est set with the same header attributes as nord.
                sb.AppendFormat("<ecsid id=\"{0}\" ot=\"{1}\" it=\"{2}\" sc=\"{3}\" bt=\"{4}\">", cs.CardSetId.ToString("N"), cs.IsOnPlayingTable, cs.IsTris, cs.Score, Convert.ToInt32(cs.BurracoType));

                foreach (Ixlarix.GameManagement.Scopone.Types.ScoponeCard card in cs.ListOfPlayingCards)
                {
                    sb.AppendFormat("<{0}{1}>", Convert.ToInt32(card.Suit), Convert.ToInt32(card.CardValue));
                }

                sb.Append("z</ecsid>");
            }

            return sb.ToString();
        }

        /// <summary>
        /// Public helper that returns one self-closing mn element with twelve single-letter
        /// attributes; the empty-string initial value is always replaced by String.Format.
        /// </summary>
        public string FormatMatchMetadata(MatchType matchType, MatchSetType matchSetType, bool allowObservers,
                                                  int matchID, int torneoID, int sfidaID, int durataTurno, int timeLessFourCards, int timeLessTenCards, int timeMoreTenCards,
                                                  int torneoTipologia,GameIdType gameId)
        {
            string eventBody = string.Empty;
            // Placeholders follow the argument order: t and s are the two enum values, o is the
            // allowObservers flag, k is matchID, and a through h are torneoID, sfidaID,
            // durataTurno, the three time values, torneoTipologia and gameId. The letters a to d
            // therefore mean different fields than in FormatMatchDetails, where a is durataTurno.
            string format = "<mn t=\"{0}\" s=\"{1}\" o=\"{2}\" k=\"{3}\" a=\"{4}\" b=\"{5}\" c=\"{6}\" d=\"{7}\" e=\"{8}\" f=\"{9}\" g=\"{10}\" h=\"{11}\" />";
            eventBody = String.Format(format,(int)matchType, (int)matchSetType, allowObservers,
                                                  matchID, torneoID, sfidaID, durataTurno, 
                                                  timeLessFourCards, timeLessTenCards, timeMoreTenCards, torneoTipologia,(int)gameId);

            return eventBody;
        }

        /// <summary>
        /// Wraps the seat's integer value in a p element.
        /// </summary>
        private string FormatMatchDataForSubstitution(OnTablePosition position)
        {
            StringBuilder sb = new StringBuilder();

            sb.AppendFormat("<p>{0}</p>", (int)position);

            return sb.ToString();
        }

        /// <summary>
        /// Writes two self-closing elements, nsscore then eoscore. The pp and cb attributes only
        /// report whether the penalty and the bonus are above zero, so a penalty of 100 gives
        /// pp="True", while zero or a negative value gives False; the other four values are sent as
        /// they are.
        /// </summary>
        private string FormatScoreData(ScoreTable nordSud, ScoreTable estOvest)
        {
            StringBuilder sb = new StringBuilder();

            // GrandTotal and VictorPoint print with their default text, and the comparisons print
            // as True/False.
            sb.AppendFormat("<nsscore cot=\"{0}\" cih=\"{1}\" pp=\"{2}\" cb=\"{3}\" gt=\"{4}\" vp=\"{5}\" />",
                nordSud.CardsOnTableScore, nordSud.CardsInHandScore, nordSud.PozzettoNotTakenPenalty > 0,
                nordSud.ClosureBonus > 0, nordSud.GrandTotal, nordSud.VictorPoint);
            sb.AppendFormat("<eoscore cot=\"{0}\" cih=\"{1}\" pp=\"{2}\" cb=\"{3}\" gt=\"{4}\" vp=\"{5}\" />",
                estOvest.CardsOnTableScore, estOvest.CardsInHandScore, estOvest.PozzettoNotTakenPenalty > 0,
                estOvest.ClosureBonus > 0, estOvest.GrandTotal, estOvest.VictorPoint);

            return sb.ToString();
        }

        /// <summary>
        /// Same two elements and attribute names as FormatScoreData, filled from Tressette score
        /// tables.
        /// </summary>
        private string FormatTressetteScoreData(Ixlarix.GameManagement.Tressette.Types.TressetteScoreTable nordSud, Ixlarix.GameManagement.Tressette.Types.TressetteScoreTable estOvest)
        {
            StringBuilder sb = new StringBuilder();

            sb.AppendFormat("<nsscore cot=\"{0}\" cih=\"{1}\" pp=\"{2}\" cb=\"{3}\" gt=\"{4}\" vp=\"{5}\" />",
                nordSud.CardsOnTableScore, nordSud.CardsInHandScore, nordSud.PozzettoNotTakenPenalty > 0,
                nordSud.ClosureBonus > 0, nordSud.GrandTotal, nordSud.VictorPoint);
            sb.AppendFormat("<eoscore cot=\"{0}\" cih=\"{1}\" pp=\"{2}\" cb=\"{3}\" gt=\"{4}\" vp=\"{5}\" />",
                estOvest.CardsOnTableScore, estOvest.CardsInHandScore, estOvest.PozzettoNotTakenPenalty > 0,
                estOvest.ClosureBonus > 0, estOvest.GrandTotal, estOvest.VictorPoint);

            return sb.ToString();
        }

        /// <summary>
        /// Same two elements and attribute names again, filled from Scopone score tables.
        /// </summary>
        private string FormatScoponeScoreData(Ixlarix.GameManagement.Scopone.Types.ScoponeScoreTable nordSud, Ixlarix.GameManagement.Scopone.Types.ScoponeScoreTable estOvest)
        {
            StringBuilder sb = new StringBuilder();

            sb.AppendFormat("<nsscore cot=\"{0}\" cih=\"{1}\" pp=\"{2}\" cb=\"{3}\" gt=\"{4}\" vp=\"{5}\" />",
                nordSud.CardsOnTableScore, nordSud.CardsInHandScore, nordSud.PozzettoNotTakenPenalty > 0,
                nordSud.ClosureBonus > 0, nordSud.GrandTotal, nordSud.VictorPoint);
            sb.AppendFormat("<eoscore cot=\"{0}\" cih=\"{1}\" pp=\"{2}\" cb=\"{3}\" gt=\"{4}\" vp=\"{5}\" />",
                estOvest.CardsOnTableScore, estOvest.CardsInHandScore, estOvest.PozzettoNotTakenPenalty > 0,
                estOvest.ClosureBonus > 0, estOvest.GrandTotal, estOvest.VictorPoint);

            return sb.ToString();
        }



        #endregion
    }

}
