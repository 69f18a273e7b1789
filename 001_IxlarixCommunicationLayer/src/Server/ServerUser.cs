using System;

namespace Ixlarix.CommunicationLayer.Server
{
    /// <summary>
    /// A connected user on the server side; it keeps the password it logged in with.
    /// </summary>
    public class ServerUser : BaseUser
    {
        private string password;

        public ServerUser(Guid userId, string username, bool isAdmin, bool isHiddenObserver, UserRole role)
            : this(userId, username, isAdmin, isHiddenObserver, role, string.Empty)
        {
        }

        public ServerUser(Guid userId, string username, bool isAdmin, bool isHiddenObserver, UserRole role, string password)
            : base(userId, username, isAdmin, isHiddenObserver, role)
        {
            this.password = password;
        }

        public string Password
        {
            get { return password; }
        }

        /// <summary>
        /// Messages sent through the user go to the user's client, to its user, also a reply to a
        /// command that came in on a session.
        /// </summary>
        public override void SendMessage(IMessage message)
        {
            message.DestinationId = this.UserId;
            message.ContainerId = this.UniqueId;
            base.SendMessage(message);
        }
    }
}
