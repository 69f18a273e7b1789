/*
 * Abstract base for a match channel. It holds the channel's id, name, parent container and
 * tournament id, the match collections, the list of player ids and a protocol message factory, and
 * it leaves all channel behaviour to subclasses through abstract members. Subclasses create and
 * destroy matches, keep track of players joining and leaving, and handle incoming command, event
 * and document messages. They report changes through the On* methods, which raise the public
 * events to subscribers. The base class only exposes identity and counts, through read-only
 * properties and the settable TorneoID.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Security.Principal;
using System.Web.Security;

using Ixlarix.CommunicationLayer;
using Ixlarix.GameManagement.Types;
using Ixlarix.GameManagement.Tressette.Types;
using Ixlarix.GameManagement.Scopone.Types;

namespace Ixlarix.GameManagement
{
	public abstract class BaseMatchChannel : IMatchChannel
	{
		protected GameProtocolMessageFactory messageFactory;

		/// <summary>
		/// General match list. MatchChannelMatchCount counts only this collection, not the
		/// Tressette or Scopone collections.
		/// </summary>
		protected MatchCollection matches;
		protected TressetteMatchCollection tressetteMatches;
		protected ScoponeMatchCollection scoponeMatches;
		/// <summary>
		/// Ids of the players currently in the channel. MatchChannelPlayerCount returns its size.
		/// </summary>
		protected List<Guid> players;

		/// <summary>
		/// Container that owns this channel. It is null when the channel is built through any of
		/// the three shorter constructors.
		/// </summary>
		protected BaseMatchChannelContainer parentMatchChannelContainer;

		protected Guid matchChannelId;
		protected string matchChannelName;

		//ID torneo al quale è associata la partita
		protected int torneoID = 0;

		#region Public Properties

		public Guid MatchChannelId
		{
			get { return this.matchChannelId; }
		}

		public string MatchChannelName
		{
			get { return this.matchChannelName; }
		}

		public int MatchChannelMatchCount 
		{
			get { return this.matches.Count; }
		}

		public int MatchChannelPlayerCount 
		{
			get { return this.players.Count; }
		}

		/// <summary>
		/// Stays 0 unless it is set through this property or through the four-argument constructor.
		/// </summary>
		public int TorneoID
		{
			get { return torneoID; }
			set { torneoID = value; }
		}

		#endregion

		#region .ctor
		
		/// <summary>
		/// Each shorter constructor chains into the three-argument one, supplying Guid.Empty, an
		/// empty name and a null container for whatever it omits.
		/// </summary>
		protected BaseMatchChannel() : this(Guid.Empty, string.Empty)
		{}
		
		protected BaseMatchChannel(Guid matchChannelId) : this(matchChannelId, string.Empty)
		{}
		
		protected BaseMatchChannel(Guid matchChannelId, string channelName) : this(matchChannelId, channelName, null)
		{ }

		/// <summary>
		/// Creates the message factory and empty collections before storing identity and parent,
		/// and torneoID keeps its default of 0.
		/// </summary>
		protected BaseMatchChannel(Guid matchChannelId, string channelName, BaseMatchChannelContainer parentContainer)
		{
			this.messageFactory = new GameProtocolMessageFactory();

			this.players = new List<Guid>();
			this.matches = new MatchCollection();
			this.tressetteMatches = new TressetteMatchCollection();
			this.scoponeMatches = new ScoponeMatchCollection();

			this.matchChannelId = matchChannelId;
			this.matchChannelName = channelName;
			this.parentMatchChannelContainer = parentContainer;
		}

		/// <summary>
		/// Stores the tournament id together with identity and parent, and does not chain to the
		/// three-argument constructor.
		/// </summary>
		protected BaseMatchChannel(Guid matchChannelId, string channelName, BaseMatchChannelContainer parentContainer, int torneoID)
		{
			this.messageFactory = new GameProtocolMessageFactory();

			this.players = new List<Guid>();
			this.matches = new MatchCollection();

			this.torneoID = torneoID;
			this.matchChannelId = matchChannelId;
			this.matchChannelName = channelName;
			this.parentMatchChannelContainer = parentContainer;
		}
		#endregion

		#region Events

		public event MatchEventHandler MatchStarted;
		/// <summary>
		/// Each On* method checks its event for subscribers and invokes it with this channel as
		/// sender. The events are declared beside raisers of other events, so pair each method with
		/// the event it actually invokes: this one raises MatchCreated.
		/// </summary>
		protected virtual void OnMatchCreated(MatchEventArgs e)
		{
			if (this.MatchCreated != null)
			{
				this.MatchCreated(this, e);
			}
		}
		
		public event MatchEventHandler MatchCreated;
		protected virtual void OnMatchDestroyed(MatchEventArgs e)
		{
			if (this.MatchDestroyed != null)
			{
				this.MatchDestroyed(this, e);
			}
		}

		public event MatchEventHandler MatchDestroyed;
		protected virtual void OnMatchStarted(MatchEventArgs e)
		{
			if (this.MatchStarted != null)
			{
				this.MatchStarted(this, e);
			}
		}

		public event PlayerEventHandler PlayerJoinedChannel;
		protected virtual void OnPlayerJoinedChannel(PlayerEventArgs e)
		{
			if (this.PlayerJoinedChannel != null)
			{
				this.PlayerJoinedChannel(this, e);
			}
		}

		public event PlayerEventHandler PlayerLeavedChannel;
		protected virtual void OnPlayerLeavedChannel(PlayerEventArgs e)
		{
			if (this.PlayerLeavedChannel != null)
			{
				this.PlayerLeavedChannel(this, e);
			}
		}

		public event MatchEventHandler MatchStatusUpdated;
		/// <summary>
		/// Internal rather than protected, so other code in the assembly can raise
		/// MatchStatusUpdated, not only subclasses.
		/// </summary>
		internal virtual void OnMatchStatusUpdated(MatchEventArgs e)
		{
			if (this.MatchStatusUpdated != null)
			{
				this.MatchStatusUpdated(this, e);
			}
		}

		public event ChatMessageHandler ChatMessageReceived;
		protected virtual void OnChatMessageReceived(ChatMessageEventArgs e)
		{
			if (this.ChatMessageReceived != null)
			{
				this.ChatMessageReceived(this, e);
			}
		}
		#endregion

		#region Public methods
		
		/// <summary>
		/// Lifecycle hooks that each concrete channel implements. The base class never calls them
		/// itself.
		/// </summary>
		public abstract void Initialize();
		public abstract void Destroy();
		
		/// <summary>
		/// Two creation paths: one keyed by game id, the other carrying tournament, challenge and
		/// turn-timing settings. Both return the new match's Guid.
		/// </summary>
		public abstract Guid CreateMatch(string matchName, MatchType matchType, MatchSetType matchSetType, bool allowObservers, GameIdType gameId);
		public abstract Guid CreateMatch(string matchName, MatchType matchType, MatchSetType matchSetType, bool allowObservers, int torneoID, int sfidaID, int durataTurno, int timeLessFourCards, int timeLessTenCards, int timeMoreTenCards,int torneoTipologia);
		
		public abstract void DestroyMatch(Guid matchId);

		public abstract MatchCollection GetMatches();
		public abstract IMatch GetMatchById(Guid matchId);
		/// <summary>
		/// Typed lookups for the Tressette and Scopone variants, alongside the general
		/// GetMatchById.
		/// </summary>
		public abstract TressetteIMatch GetTressetteMatchById(Guid matchId);
		public abstract ScoponeIMatch GetScoponeMatchById(Guid matchId);

		public abstract Guid GetMatchId(string matchName);

		public abstract PlayersCollection GetPlayers();
		public abstract IPlayer GetPlayerById(Guid playerId);
		public abstract Guid GetPlayerId(string username);
		public abstract bool IsPlayerInMatchChannel(Guid playerId);
		
		/// <summary>
		/// Implementations are expected to keep the players list current and may report changes
		/// through OnPlayerJoinedChannel and OnPlayerLeavedChannel.
		/// </summary>
		public abstract void JoinMatchChannel(Guid playerId, string username);
		public abstract void LeaveMatchChannel(Guid playerId);

		/// <summary>
		/// Incoming messages are split by kind into command, event and document handlers, and
		/// subclasses implement each one.
		/// </summary>
		protected abstract void ProcessCommandMessage(IMessage commandMessage);
		protected abstract void ProcessEventMessage(IMessage eventMessage);
		protected abstract void ProcessDocumentMessage(IMessage documentMessage);

		public abstract void SendChatMessage(string message);
		#endregion
	}
}
