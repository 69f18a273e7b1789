/*
 * Read-write player profile: user id, provider key, username, score, gender, avatar URL and level,
 * so any holder can change them.
 */
using System;
using Ixlarix.GameManagement.Types;

namespace Ixlarix.GameManagement
{
	public interface IPlayerProfile
	{
		#region Properties

		Guid UserId { get; set; }
		int ProviderUserKey { get; set; }
		string Username { get; set; }
		int Score { get; set; }
		Gender Gender { get; set; }
		string AvatarUrl { get; set; }
		Level PlayerLevel { get; set; }

		#endregion
	}
}
