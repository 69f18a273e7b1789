/*
 * Declares the top-level registry of match channels. It covers lifecycle, creating default and
 * named channels, looking up channels and connected players by Guid or name, and container-wide
 * chat and connection events.
 */
using System;

using VelveMex.Debug;
using log4net;

using Ixlarix.GameManagement.Gateways;

using Ixlarix.GameManagement.Types;

namespace Ixlarix.GameManagement
{
    public interface IMatchChannelContainer
    {
        void Initialize();

        void Destroy();

        void CreateDefaultChannels();

        /// <summary>
        /// Returns the new channel's Guid, the key taken by DestroyMatchChannel and
        /// GetMatchChannelById.
        /// </summary>
        Guid CreateMatchChannel(string channelName);

        void DestroyMatchChannel(Guid channelId);

        MatchChannelCollection GetMatchChannels();

        IMatchChannel GetMatchChannelById(Guid channelId);

        Guid GetMatchChannelId(string matchChannelName);

        PlayersCollection GetPlayers();

        IPlayer GetPlayerById(Guid playerId);

        Guid GetPlayerId(string username);

        IPlayer GetPlayerByUsername(string username);

        void SendChatMessage(string message);

        event MatchChannelEventHandler MatchChannelCreated;

        event MatchChannelEventHandler MatchChannelDestroyed;

        event PlayerEventHandler PlayerConnected;

        event PlayerEventHandler PlayerDisconnected;

        event ChatMessageHandler ChatMessageReceived;      
    }
}
