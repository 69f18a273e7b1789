/*
 * Base class for containers that track match channels and players. It holds a protocol message
 * factory and a match-channel cache for subclasses to use. It reads the online count from the
 * static players directory. It declares the events that report channels, players and chat, plus
 * the connect, lookup and chat operations every subclass must implement. Subclasses raise the
 * events through the protected On methods, and they can override those methods to update their
 * caches before calling the base version.
 */
using System;

namespace Ixlarix.GameManagement
{
    public abstract class BaseMatchChannelContainer : IMatchChannelContainer
    {
        #region Member Variables

        /// <summary>
        /// Created once in the constructor and shared with subclasses, which use it to build
        /// outgoing command messages.
        /// </summary>
        protected GameProtocolMessageFactory messageFactory;

        /// <summary>
        /// Cache of match-channel wrappers. Subclasses add to it, remove from it, clear it and look
        /// entries up by channel id.
        /// </summary>
        protected Types.MatchChannelCollection    matchChannels;

        #endregion Member Variables

        #region Public Properties

        /// <summary>
        /// Counts the static players directory, not anything held by this instance, so every
        /// container that uses the directory reports the same number.
        /// </summary>
        public int PlayersOnline { get { return Types.PlayersDirectory.Count; } }

        #endregion Public Properties

        #region Constructors + Initializer

        protected BaseMatchChannelContainer()
        {
            messageFactory = new GameProtocolMessageFactory();
            matchChannels = new Types.MatchChannelCollection();
        }

        public abstract void Initialize();
        
        public abstract void Destroy();

        #endregion Constructors + Initializer

        #region Event Handling

        public event MatchChannelEventHandler MatchChannelCreated;
        public event MatchChannelEventHandler MatchChannelDestroyed;
        public event PlayerEventHandler PlayerConnected;
        public event PlayerEventHandler PlayerDisconnected;
        public event ChatMessageHandler ChatMessageReceived;
        
        /// <summary>
        /// Each On method raises its event only when at least one handler is attached. The client
        /// subclass overrides these methods to do its own bookkeeping first and then calls them to
        /// notify subscribers.
        /// </summary>
        protected virtual void OnMatchChannelCreated(MatchChannelEventArgs e)
        {
            if (MatchChannelCreated != null)
            {
                MatchChannelCreated(this, e);
            }
        }

        protected virtual void OnMatchChannelDestroyed(MatchChannelEventArgs e)
        {
            if (MatchChannelDestroyed != null)
            {
                MatchChannelDestroyed(this, e);
            }
        }

        protected virtual void OnPlayerConnected(PlayerEventArgs e)
        {
            if (PlayerConnected != null)
            {
                PlayerConnected(this, e);
            }
        }

        protected virtual void OnPlayerDisconnected(PlayerEventArgs e)
        {
            if (PlayerDisconnected != null)
            {
                PlayerDisconnected(this, e);
            }
        }

        protected virtual void OnChatMessageReceived(ChatMessageEventArgs e)
        {
            if (ChatMessageReceived != null)
            {
                ChatMessageReceived(this, e);
            }
        }

        #endregion Event Handling

        #region Matching Methods

        public abstract void CreateDefaultChannels();

        public abstract void Connect(Guid playerId);

        public abstract void Connect(Guid playerId, String username);

        public abstract void Connect(Guid playerId, String username, String password, out bool isValidated);

        public abstract void Disconnect(Guid playerId);

        public abstract Guid CreateMatchChannel(String channelName);
        
        public abstract void DestroyMatchChannel(Guid channelId);

        public abstract Ixlarix.GameManagement.Types.MatchChannelCollection GetMatchChannels();

        public abstract IMatchChannel GetMatchChannelById(Guid channelId);

        public abstract Guid GetMatchChannelId(String matchChannelName);

        public abstract Ixlarix.GameManagement.Types.PlayersCollection GetPlayers();

        public abstract IPlayer GetPlayerById(Guid playerId);

        public abstract Guid GetPlayerId(String username);

        public abstract IPlayer GetPlayerByUsername(String username);

        public abstract bool IsPlayerConnected(Guid playerId);

        public abstract void SendChatMessage(String message);

        #endregion Matching Methods
    }
}
