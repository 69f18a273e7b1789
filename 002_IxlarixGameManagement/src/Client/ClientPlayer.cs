/*
 * Mirrors the local player's hand and match state on the client from messages that arrive over a
 * ClientUser connection. Once the player is built from a ClientUser, Initialize subscribes the
 * handlers, and ProcessDocumentMessage then dispatches each incoming document message by numeric
 * code, updating the stored hands and raising the matching event. Game actions such as cutting or
 * dealing compute no cards locally; they only send a command message. Profile and ban queries send
 * a command and block on the reply that carries the request's correlation id.
 */
using System;
using System.Web;
using System.Web.Security;
using log4net;
using Ixlarix.CommunicationLayer;
using Ixlarix.CommunicationLayer.Client;
using Ixlarix.GameManagement;
using Ixlarix.GameManagement.Types;

namespace Ixlarix.GameManagement.Client
{
	/// <summary>
	/// Summary description for ClientPlayer.
	/// </summary>
	public class ClientPlayer : BasePlayer
	{
		#region custom events	

		/// <summary>
		/// Raised with the raw body of a code 3011 document message; the string is passed through
		/// unparsed.
		/// </summary>
		public delegate void LocalStatsEventHandler(object sender, string e);
		public event LocalStatsEventHandler LocalStatsReceived;

		/// <summary>
		/// Forwards the message unchanged over the connection, so it needs the ClientUser-based
		/// constructor.
		/// </summary>
		public override void SendMessage(IMessage message)
		{
			this.user.SendMessage(message);
		}

		protected virtual void OnLocalStatsReceived(string e) 
		{
			if (LocalStatsReceived != null) 
			{
				LocalStatsReceived(this, e);
			}
		} 

		/// <summary>
		/// Raised with the raw body of a code 3012 document message.
		/// </summary>
		public delegate void PenalitationNotifyEventHandler(object sender, string e);
		public event PenalitationNotifyEventHandler PenalitationNotifyReceived;

		protected virtual void OnPenalitationNotifyReceivedReceived(string e) 
		{
			if (PenalitationNotifyReceived != null) 
			{
				PenalitationNotifyReceived(this, e);
			}
		} 

		#endregion

		#region protected fields
		/// <summary>
		/// Connection used for all sending and receiving; in this class only the ClientUser
		/// constructor sets it, otherwise it stays null and members that use it, such as
		/// Initialize, SendMessage and ObjectId, dereference null.
		/// </summary>
		protected ClientUser user;
		private log4net.ILog logger;
		#endregion
		
		#region private fields
		/// <summary>
		/// Database key, separate from the Guid PlayerId; GetProfile overwrites it with the
		/// profile's ProviderUserKey.
		/// </summary>
		private int playerID; //database ID
		private CardSet playingCardSet;
		private Tressette.Types.TressetteCardSet tressettePlayingCardSet;
		private Scopone.Types.ScoponeCardSet scoponePlayingCardSet;
		private PlayerPersonalStatus status;
		private PlayerMatchStatus matchStatus;
		/// <summary>
		/// Within this class it is assigned only when a hand is dealt (codes 3001, 3014, 3015),
		/// from the received set's count.
		/// </summary>
		private int numberOfCards;
		/// <summary>
		/// Becomes true after a card is drawn from the stack (3002) or the discard set is taken
		/// (3005); both constructors start it false.
		/// </summary>
		private bool canDiscard;
		#endregion
		
		private System.Threading.ReaderWriterLock rwl = new System.Threading.ReaderWriterLock();

		#region public properties
		public int PlayerID
		{
			get{return this.playerID;}set{this.playerID = value;}
		}

		public CardSet PlayingCardSet{
			get{return this.playingCardSet;}set{this.playingCardSet = value;}
		}

		public Tressette.Types.TressetteCardSet TressettePlayingCardSet{
			get{return this.tressettePlayingCardSet;}set{this.tressettePlayingCardSet = value;}
		}

		public Scopone.Types.ScoponeCardSet ScoponePlayingCardSet{
			get{return this.scoponePlayingCardSet;}set{this.scoponePlayingCardSet = value;}
		}

		public PlayerPersonalStatus PlayerStatus{
			get{return this.status;}set{this.status = value;}
		}

		public PlayerMatchStatus PlayerMatchStatus{
			get{return this.matchStatus;}set{this.matchStatus = value;}
		}

		public int NumberOfCards{
			get{return this.numberOfCards;}set{this.numberOfCards = value;}
		}

		/// <summary>
		/// These flags derive from PlayerMatchStatus alone; IsPlaying covers both IsPlaying and
		/// IsPlayingInTurn, so a player in turn also counts as playing.
		/// </summary>
		public bool IsObserver
		{
			get { return PlayerMatchStatus == PlayerMatchStatus.IsObserving; }
		}

		public bool IsInTurn
		{
			get { return PlayerMatchStatus == PlayerMatchStatus.IsPlayingInTurn; }
		}
		

		public bool IsReadyToPlay
		{
			get { return PlayerMatchStatus == PlayerMatchStatus.ReadyToPlay; }
		}

		public bool IsPlaying
		{
			get { return PlayerMatchStatus == PlayerMatchStatus.IsPlaying || PlayerMatchStatus == PlayerMatchStatus.IsPlayingInTurn; }
		}

		public bool CanDiscard
		{
			get{return this.canDiscard;}set{this.canDiscard = value;}
		}

		/// <summary>
		/// Returns the connection's identity rather than a stored field.
		/// </summary>
		public override Guid ObjectId
		{
			get{return this.user.ObjectId;}
		}
		#endregion

		#region constructors
		/// <summary>
		/// Builds a player without a connection: empty hands, NotSet statuses, no table position,
		/// not admin and not a hidden observer.
		/// </summary>
		public ClientPlayer(System.Guid playerId, string username) : base(playerId, username) 
		{	
			this.Username = username;
			this.TablePosition = OnTablePosition.None;
			this.PlayerStatus = PlayerPersonalStatus.NotSet;
			this.PlayerMatchStatus = PlayerMatchStatus.NotSet;
			this.playingCardSet = new CardSet();
			this.tressettePlayingCardSet = new Tressette.Types.TressetteCardSet();
			this.scoponePlayingCardSet = new Scopone.Types.ScoponeCardSet();
			this.CanDiscard = false;
			this.logger = LogManager.GetLogger(this.GetType());
			this.IsAdmin = false;
			this.IsHiddenObserver = false;
		}

		/// <summary>
		/// Copies id, name, admin flag, hidden-observer flag and role from the connection, and sets
		/// a placeholder profile (-1, Gender.NotSet, 0, empty) that GetProfile later replaces.
		/// </summary>
		public ClientPlayer(ClientUser user)
		{
			this.TablePosition = OnTablePosition.None;
			this.PlayerStatus = PlayerPersonalStatus.NotSet;
			this.PlayerMatchStatus = PlayerMatchStatus.NotSet;
			this.playingCardSet = new CardSet();
			this.tressettePlayingCardSet = new Tressette.Types.TressetteCardSet();
			this.scoponePlayingCardSet = new Scopone.Types.ScoponeCardSet();
			this.CanDiscard = false;
			this.user = user;
			this.PlayerId = user.UserId;
			this.Username = user.Username;
			this.Profile = new ClientPlayerProfile(user.UserId, user.Username, -1, Gender.NotSet, 0, String.Empty);
			this.logger = LogManager.GetLogger(this.GetType());
			this.IsAdmin = user.IsAdmin;
			this.IsHiddenObserver = user.IsHiddenObserver;
			this.Role = user.Role;
		}
		#endregion
		
		#region message consuming methods
		/// <summary>
		/// Handlers attached by Initialize; each unwraps the message from its event args and passes
		/// it to the matching Process method.
		/// </summary>
		protected void user_CommandMessageReceived(object sender, MessageEventArgs e)
		{
			IMessage message = e.Message;
			ProcessCommandMessage(message);
		}
		 
		protected void user_DocumentMessageReceived(object sender, MessageEventArgs e)
		{
			IMessage message = e.Message;
			ProcessDocumentMessage(message);
		}
		
		protected void user_EventMessageReceived(object sender, MessageEventArgs e)
		{
			IMessage message = e.Message;
			ProcessEventMessage(message);
		}

		protected void user_ErrorMessageReceived(object sender, MessageEventArgs e)
		{
			IMessage message = e.Message;
		}

		#endregion

		#region message processing methods

		protected override void ProcessEventMessage(IMessage eventMessage)
		{
			int code = eventMessage.Code;
			
		}

		protected override void ProcessCommandMessage(IMessage commandMessage)
		{
			Guid senderId = Guid.Empty;
			
			int code = commandMessage.Code;
			
		}

		/// <summary>
		/// Dispatches an incoming document message by its Code; codes without a case are ignored.
		/// </summary>
		protected override void ProcessDocumentMessage(IMessage documentMessage)
		{
			IPlayer sender = null;
			Guid senderId = Guid.Empty;
			string senderUsername = string.Empty;
			CardSet cardSet;
			Card takenCard;
			bool result = false;
			CardSetEventArgs csea = null;
			
			int code = documentMessage.Code;
			switch(code)
			{
				//Chat Message
				case 3008:
					
					// Looks the sender up in the player directory; if none is found the raw
					// SenderId is kept and the username stays empty, so handlers still receive an
					// id.
					sender = GameManagement.Types.PlayersDirectory.GetPlayerById(documentMessage.SenderId);
					senderId = documentMessage.SenderId;
					senderUsername = string.Empty;
					if(sender != null)
					{
						senderId = sender.PlayerId;
						senderUsername = sender.Username;
					}
					
					ChatMessageEventArgs cmea = new ChatMessageEventArgs(senderId, senderUsername, documentMessage.Body);
					this.OnChatMessageReceived(cmea);
					
					break;
				//Trill Message
				case 3009:
					// Same sender resolution as code 3008, raised as a trill message.
					sender = GameManagement.Types.PlayersDirectory.GetPlayerById(documentMessage.SenderId);
					senderId = documentMessage.SenderId;
					senderUsername = string.Empty;
					if(sender != null)
					{
						senderId = sender.PlayerId;
						senderUsername = sender.Username;
					}
					
					cmea = new ChatMessageEventArgs(senderId, senderUsername, documentMessage.Body);
					this.OnTrillMessageReceived(cmea);
					
					break;
				//User Private Message
				case 3013:
					
					// Same sender resolution again, raised as a private message.
					sender = GameManagement.Types.PlayersDirectory.GetPlayerById(documentMessage.SenderId);
					senderId = documentMessage.SenderId;
					senderUsername = string.Empty;
					if(sender != null)
					{
						senderId = sender.PlayerId;
						senderUsername = sender.Username;
					}
					
					cmea = new ChatMessageEventArgs(senderId, senderUsername, documentMessage.Body);
					this.OnUserPrivateMessageReceived(cmea);
					
					break;
				//Get Distributed Cards
				case 3001:
					// The hand is replaced only when parsing succeeds and yields a set; otherwise
					// the previous hand and card count stay as they were.
					result = GameProtocolMessageInterpreter.ParseResponseMessageGetDistributedCards(documentMessage, out cardSet);
					if(result && cardSet != null)
					{
						if(this.playingCardSet != null)
						{
							// The old hand's list is emptied before the field is pointed at the
							// new set.
							this.playingCardSet.ListOfPlayingCards.Clear();
						}

						this.playingCardSet = cardSet;
						this.NumberOfCards = cardSet.NumberOfCards;
						
						// The event carries the card set but no player id or name.
						CardSetEventArgs cardSetEventArgs = new CardSetEventArgs(this.playingCardSet);

						this.OnCardsReceived(cardSetEventArgs);
					}
					break;
				//Get Tressette Distributed Cards
				case 3014:
					// Same steps as code 3001, but the new hand goes into TressettePlayingCardSet
					// and the event carries it as its TressetteCardSet.
					Tressette.Types.TressetteCardSet tressetteCardSet;
					result = GameProtocolMessageInterpreter.ParseResponseMessageGetTressetteDistributedCards(documentMessage, out tressetteCardSet);
					if(result && tressetteCardSet != null)
					{
						if(this.playingCardSet != null)
						{
							this.playingCardSet.ListOfPlayingCards.Clear();
						}

						this.TressettePlayingCardSet = tressetteCardSet;
						this.NumberOfCards = tressetteCardSet.NumberOfCards;
						
						CardSetEventArgs cardSetEventArgs = new CardSetEventArgs(this.TressettePlayingCardSet);

						this.OnCardsReceived(cardSetEventArgs);
					}
					break;
				//Get Scopone Distributed Cards
				case 3015:
					Scopone.Types.ScoponeCardSet scoponeCardSet;
					result = GameProtocolMessageInterpreter.ParseResponseMessageGetScoponeDistributedCards(documentMessage, out scoponeCardSet);

					if(result && scoponeCardSet != null)
					{
						if(this.playingCardSet != null)
						{
							this.playingCardSet.ListOfPlayingCards.Clear();
						}
					
						this.ScoponePlayingCardSet = scoponeCardSet;
						this.NumberOfCards = scoponeCardSet.NumberOfCards;
						
						// Logs the serialized Scopone hand at Warn level on every deal.
						this.logger.Warn("---------------------->"+this.scoponePlayingCardSet.Serialize());

						CardSetEventArgs cardSetEventArgs = new CardSetEventArgs(this.ScoponePlayingCardSet);

						this.OnCardsReceived(cardSetEventArgs);
					}
					break;
				//Get A Card From Stack
				case 3002:
					Card card;
					// The drawn card is added to the plain hand and discarding becomes allowed
					// before CardReceivedFromStack is raised.
					GameProtocolMessageInterpreter.ParseResponseMessageTakeACardFromStack(documentMessage, out card);
					this.playingCardSet.AddCard(card);
					this.CanDiscard = true;
					CardEventArgs cea = new CardEventArgs(card);
					this.OnCardReceivedFromStack(cea);
					break;
				//Get Discard Set
				case 3005:
					// senderId comes out of the message; the event pairs that id with this
					// player's own username, not the sender's.
					GameProtocolMessageInterpreter.ParseResponseMessageGetDiscardSet(documentMessage, out senderId, out cardSet);
					this.TakeDiscardCardSet(cardSet);
					this.CanDiscard = true;
					csea = new CardSetEventArgs(senderId, this.Username, cardSet);
					this.OnDiscardSetReceived(csea);
					break;
				//Get Pozzetto
				case 3006:
					// Replaces the whole plain hand through TakePozzetto, which also sets
					// HasPozzetto; CanDiscard is left unchanged.
					GameProtocolMessageInterpreter.ParseResponseMessageGetPozzetto(documentMessage, out senderId, out cardSet);
					this.TakePozzetto(cardSet);
					csea = new CardSetEventArgs(senderId, this.Username, cardSet);
					this.OnPozzettoReceived(csea);
					break;
				//LocalStats
				case 3011:
					string localStatsBody = documentMessage.Body;
					this.OnLocalStatsReceived(localStatsBody);
					break;
				//Penalitation Notify
				case 3012:
					string body = documentMessage.Body;
					this.OnPenalitationNotifyReceivedReceived(body);
					break;
				default:
					break;
			}
		}
		#endregion

		#region public methods
		/// <summary>
		/// Must be called once after construction for any message to reach this player; each call
		/// attaches another copy of every handler, so a second call would process each message
		/// twice.
		/// </summary>
		public override void Initialize()
		{
			this.user.CommandMessageReceived += new MessageEventHandler(user_CommandMessageReceived);
			this.user.DocumentMessageReceived += new MessageEventHandler(user_DocumentMessageReceived);
			this.user.EventMessageReceived += new MessageEventHandler(user_EventMessageReceived);
			this.user.ErrorMessageReceived += new MessageEventHandler(user_ErrorMessageReceived);
		}

		public override void Destroy()
		{
			
		}

		public override void ChangeStatus(PlayerPersonalStatus status)
		{
			this.status = status;
		}

		public override void ChangeMatchStatus(PlayerMatchStatus matchStatus)
		{
			this.matchStatus = matchStatus;
		}

		public override void SetPosition(OnTablePosition position)
		{
			this.tablePosition = position;
		}

		/// <summary>
		/// Both out arrays are always null; the cut is only requested by sending a command, so
		/// callers get no cards back from this call.
		/// </summary>
		public override void CutCardStack(CardStack cardStack, out Card[] firstCardSet, out Card[] secondCardSet, int numOfCards)
		{
			firstCardSet = null;
			secondCardSet = null;
			IMessage message = this.messageFactory.CreateCommandMessageCutCardStack(this.PlayerId);
			this.user.SendMessage(message);
			
		}

		/// <summary>
		/// Removes the card from the plain hand and returns the same instance; the two overloads
		/// below do the same on the Tressette and Scopone hands.
		/// </summary>
		public override Card DiscardCard(Card card)
		{
			this.playingCardSet.RemoveCard(card);	
			return card;
		}

		public override Tressette.Types.TressetteCard DiscardCard(Tressette.Types.TressetteCard card)
		{
			this.tressettePlayingCardSet.RemoveCard(card);	
			return card;
		}

		public override Scopone.Types.ScoponeCard DiscardCard(Scopone.Types.ScoponeCard card)
		{
			this.scoponePlayingCardSet.RemoveCard(card);	
			return card;
		}

		/// <summary>
		/// Both out arrays are always null and only a distribute command is sent; this class fills
		/// its hand only when a deal document message is processed.
		/// </summary>
		public override void DistributesCards(CardStack cardStack, out Card[] firstCardSet, out Card[] secondCardSet, int numOfCards)
		{
			firstCardSet = null;
			secondCardSet = null;
			IMessage message = this.messageFactory.CreateCommandMessageDistributeCards(this.PlayerId);
			this.user.SendMessage(message);
		}

		/// <summary>
		/// Four-hand variant of the same pattern: all four out arrays are null and only the
		/// distribute command is sent.
		/// </summary>
		public override void DistributesCards(CardStack cardStack, out Card[] firstCardSet, out Card[] secondCardSet, out Card[] thirdCardSet, out Card[] fourthCardSet, int numOfCards)
		{
			firstCardSet = null;
			secondCardSet = null;
			thirdCardSet = null;
			fourthCardSet = null;
			
			IMessage message = this.messageFactory.CreateCommandMessageDistributeCards(this.PlayerId);
			this.user.SendMessage(message);
		}

		/// <summary>
		/// The score is taken from the plain hand only.
		/// </summary>
		public override int GetUserScore()
		{
			return this.playingCardSet.GetScore();
		}

		/// <summary>
		/// Delegates entirely to the stack's GetPozzetti with the requested top and bottom counts.
		/// </summary>
		public override void MakePozzetti(CardStack cardStack, Card[] currentCards, out Card[] topPozzetto, int numTopPozzetto, out Card[] bottomPozzetto, int numBottomPozzetto)
		{
			cardStack.GetPozzetti(out topPozzetto, numTopPozzetto, out bottomPozzetto, numBottomPozzetto);
		}

		/// <summary>
		/// Removes each card of the given set from the plain hand, one at a time.
		/// </summary>
		public override void PullDownCardSet(CardSet cardSet)
		{
			foreach(Card card in cardSet.ListOfPlayingCards)
			{
				playingCardSet.RemoveCard(card);
			}
		}

		public override void Shuffle(CardStack cardStack)
		{
			cardStack.Shuffle();
		}

		/// <summary>
		/// Draws from the stack passed in; unlike the code 3002 message path, it neither adds the
		/// card to the hand nor sets CanDiscard.
		/// </summary>
		public override Card TakeACardFromStack(CardStack cardStack)
		{
			Card retVal = cardStack.GetCard();
			return retVal;
		}

		/// <summary>
		/// Adds every card of the discard set to the plain hand without emptying it first, unlike
		/// TakePozzetto.
		/// </summary>
		public override void TakeDiscardCardSet(CardSet discardSet)
		{
			foreach(Card card in discardSet.ListOfPlayingCards)
			{
				playingCardSet.AddCard(card);
			}
		}

		/// <summary>
		/// Empties the plain hand first, so the pozzetto replaces the current cards instead of
		/// adding to them.
		/// </summary>
		public override void TakePozzetto(CardSet pozzetto)
		{
			this.playingCardSet.Clear();
				
			foreach(Card card in pozzetto.ListOfPlayingCards)
			{
				playingCardSet.AddCard(card);
			}

			this.HasPozzetto = true;
		}

		/// <summary>
		/// Sets IsPlaying, not IsPlayingInTurn, so afterwards IsPlaying is true while IsInTurn is
		/// false.
		/// </summary>
		public override void TurnFor()
		{
			this.matchStatus = PlayerMatchStatus.IsPlaying;
		}

		/// <summary>
		/// Afterwards IsReadyToPlay is true and IsPlaying is false.
		/// </summary>
		public override void ReadyToPlay()
		{
			this.matchStatus = PlayerMatchStatus.ReadyToPlay;
		}

		/// <summary>
		/// Reads the card at index count minus one of the plain hand, for example index 4 when the
		/// hand holds 5 cards.
		/// </summary>
		public override Card GetLastCardTaken()
		{
			int numOfCards = this.playingCardSet.NumberOfCards;
			Card retVal = this.playingCardSet.GetCard(numOfCards - 1);
			return retVal;
		}

		/// <summary>
		/// Blocking round trip: sends a get-profile command, waits for the reply that matches the
		/// request's MessageId, then stores the parsed profile and copies its ProviderUserKey into
		/// playerID.
		/// </summary>
		public override IPlayerProfile GetProfile()
		{
			ClientPlayerProfile profile = null;
			IMessage message = this.messageFactory.CreateCommandMessageGetProfile(this.PlayerId);
			this.user.SendMessage(message);
			IMessage responseMessage = this.user.ReceiveMessageByCorrelationId(message.MessageId);
			GameProtocolMessageInterpreter.ParseResponseMessageGetProfile (responseMessage, Username, out profile);
			this.playerID = profile.ProviderUserKey;
			this.Profile = profile;
			return profile;
		}

		/// <summary>
		/// Same blocking round trip, keyed by username. The reply body is read as a date; if
		/// conversion throws, the expiry is set to one year before now, so the method returns
		/// false. Otherwise it returns true only when the expiry is strictly later than
		/// DateTime.Now, so an expiry one hour ago gives false.
		/// </summary>
		public bool IsPlayerBanned(out DateTime banExpire)
		{
			IMessage message = this.messageFactory.CreateCommandMessageIsPlayerBanned(this.Username);
			this.user.SendMessage(message);
			IMessage responseMessage = this.user.ReceiveMessageByCorrelationId(message.MessageId);
			bool retVal = false;
			try
			{
				banExpire = Convert.ToDateTime(responseMessage.Body);
			}
			catch(Exception exc)
			{
				banExpire = DateTime.Now.AddYears(-1);
				this.logger.Warn("IsPlayerBanned", exc);
			}
			if(banExpire > DateTime.Now)
			{
				retVal = true;
			}
			else
			{
				retVal = false;
			}
			return retVal;
		}

		/// <summary>
		/// Sends code 3008, the same code ProcessDocumentMessage handles as a chat message.
		/// </summary>
		public override void SendChatMessage(string message)
		{
			Message chatMessage = new Message(MessageTypes.Document, 3008);
			chatMessage.Body = message;
			this.user.SendMessage(chatMessage);
		}

		/// <summary>
		/// Sends code 3009, handled on receipt as a trill message.
		/// </summary>
		public override void SendTrillMessage(string message)
		{
			Message chatMessage = new Message(MessageTypes.Document, 3009);
			chatMessage.Body = message;
			this.user.SendMessage(chatMessage);
		}

	
		/// <summary>
		/// Sends code 3013, handled on receipt as a private message.
		/// </summary>
		public override void SendUserPrivateMessage(string message)
		{
			Message chatMessage = new Message(MessageTypes.Document, 3013);
			chatMessage.Body = message;
			this.user.SendMessage(chatMessage);
		}	
		#endregion
	}
}
