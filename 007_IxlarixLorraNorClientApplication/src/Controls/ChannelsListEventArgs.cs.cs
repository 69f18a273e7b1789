/*
 * Immutable event data pairing a channel's Guid key with its name, exposed through read-only
 * properties over fields named for rooms.
 */
namespace Ixlarix.LorraNor.ClientApplication.Controls
{
    using System;

    public class ChannelsListEventArgs : EventArgs
    {
        private Guid roomKey;
        private string roomName;

        public Guid ChannelKey
        {
            get
            {
                return roomKey;
            }
        }

        public string ChannelName
        {
            get
            {
                return roomName;
            }
        }

        /// <summary>
        /// Without arguments the key is Guid.Empty and the name an empty string rather than null.
        /// </summary>
        public ChannelsListEventArgs()
        {
            roomKey = Guid.Empty;
            roomName = string.Empty;
        }
	
        public ChannelsListEventArgs(Guid roomKey, string roomName)
        {
            this.roomKey = roomKey;
            this.roomName = roomName;
        }
    }
}
