/*
 * Event payload that carries a player's id and username, plus at most one card stack: a general
 * CardStack, a TressetteCardStack or a ScoponeCardStack. The constructor overload that is called
 * decides which stack field gets filled, and the other stack fields stay null. The class is marked
 * Serializable, so the whole payload, including the stack it holds, can be serialized.
 */
using System;

using Ixlarix.GameManagement.Types;
using Ixlarix.GameManagement.Tressette.Types;
using Ixlarix.GameManagement.Scopone.Types;

namespace Ixlarix.GameManagement
{
    [Serializable]
    public class CardStackEventArgs : EventArgs
    {
        private Guid playerId;
        private string username;
        private CardStack cardStack;
        private TressetteCardStack tressetteCardStack;
        private ScoponeCardStack scoponeCardStack;

        public Guid PlayerId
        {
            get { return playerId; }
        }
        public string Username
        {
            get { return username; }
        }
        public CardStack CardStack
        {
            get { return cardStack; }
        }
        public TressetteCardStack TressetteCardStack
        {
            get { return tressetteCardStack; }
        }

        /// <summary>
        /// Gives an empty Guid, an empty username and no stack of any kind.
        /// </summary>
        public CardStackEventArgs() 
        {
            this.playerId = Guid.Empty;
            this.username = String.Empty;
            this.cardStack = null;
        }

        public CardStackEventArgs(Guid playerId, string username) 
        {
            this.playerId = playerId;
            this.username = username;
            this.cardStack = null;
        }

        public CardStackEventArgs(Guid playerId, string username, CardStack cardStack)
        {
            this.playerId = playerId;
            this.username = username;
            this.cardStack = cardStack;
        }

        /// <summary>
        /// Only the Tressette field is set, so CardStack reads null for events built with this
        /// overload.
        /// </summary>
        public CardStackEventArgs(Guid playerId, string username, TressetteCardStack cardStack)
        {
            this.playerId = playerId;
            this.username = username;
            this.tressetteCardStack = cardStack;
        }
        /// <summary>
        /// Fills only scoponeCardStack, so both CardStack and TressetteCardStack read null for
        /// events built with this overload.
        /// </summary>
        public CardStackEventArgs(Guid playerId, string username, ScoponeCardStack cardStack)
        {
            this.playerId = playerId;
            this.username = username;
            this.scoponeCardStack = cardStack;
        }
    }
}
