/*
 * A message consumer that also exposes a user's id, name, flags and role.
 */
using System;

namespace Ixlarix.CommunicationLayer
{
	public interface IUser : IMessageConsumer
	{

		#region PROPERTIES
		Guid UserId { get; }

		string Username { get; }

		bool IsAdmin { get; }

        bool IsHiddenObserver { get; }

        UserRole Role { get; }
        #endregion
	}
}
