/*
 * A client-side user that passes its identity, flags and role straight to BaseUser.
 */
using System;

namespace Ixlarix.CommunicationLayer.Client
{
    public class ClientUser: BaseUser
    {
        /// <summary>
        /// Without a role argument, the role defaults to UserRole.NormalUser.
        /// </summary>
        public ClientUser(Guid userId, string username, bool isAdmin, bool isHiddenObserver)
            : this(userId, username, isAdmin, isHiddenObserver, UserRole.NormalUser)
        { 
        
        }

        public ClientUser(Guid userId, string username, bool isAdmin, bool isHiddenObserver, UserRole role)
            : base(userId, username, isAdmin, isHiddenObserver, role)
        { 
        
        }
    }
}
