/*
 * Carries a match channel's id and name as event data, fixed at construction and read-only
 * afterwards; the parameterless form yields Guid.Empty and an empty name.
 */
using System;

namespace Ixlarix.GameManagement
{
    public class MatchChannelEventArgs : System.EventArgs
    {
        private Guid channelId;
        private string channelName;

        public Guid ChannelId { get { return this.channelId; } }
        public string ChannelName { get { return this.channelName; } }

        public MatchChannelEventArgs()
        {
            this.channelId = Guid.Empty;
            this.channelName = String.Empty;
        }

        /// <summary>
        /// The channel's id and name are copied here, so later changes to the channel do not alter
        /// these args; a null channel throws on member access.
        /// </summary>
        public MatchChannelEventArgs(IMatchChannel channel)
        {
            this.channelId = channel.MatchChannelId;
            this.channelName = channel.MatchChannelName;
        }

        public MatchChannelEventArgs(Guid channelId, string channelName)
        {
            this.channelId = channelId;
            this.channelName = channelName;
        }
    }
}
