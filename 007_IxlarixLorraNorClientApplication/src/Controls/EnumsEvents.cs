namespace Ixlarix.LorraNor.ClientApplication.Controls
{
	using System;

	/// <remarks>
	/// Delegate of event UsersListEventHandler.
	/// </remarks>
	public delegate void UsersListEventHandler(object sender, UsersListEventArgs e);

	/// <remarks>
	/// Delegate of event TablesListEventHandler.
	/// </remarks>
	public delegate void TablesListEventHandler(object sender, TablesListEventArgs e);

	/// <remarks>
	/// Delegate of event TorneoListEventHandler.
	/// </remarks>
	public delegate void TorneoListEventHandler(object sender, TorneoListEventArgs e);

	/// <remarks>
	/// Delegate of event ChannelsListEventHandler.
	/// </remarks>
	public delegate void ChannelsListEventHandler(object sender, ChannelsListEventArgs e);

	/// <remarks>
	/// Delegate of event ChatPanelEventHandler.
	/// </remarks>
	public delegate void ChatPanelEventHandler(object sender, ChatPanelEventArgs e);

	/// <remarks>
	/// Delegate of event EmoticonSelectedEventHandler.
	/// </remarks>
	public delegate void EmoticonSelectedEventHandler(object sender, EmoticonSelectedEventArgs e);

	///<summary>
	/// Enum UserSex
	///</summary>
	public enum UserSex
	{
		///<summary>User sex not assigned</summary>
		Undefined = 0,

		///<summary>User is male</summary>
		Male = 1,
				
		///<summary>User is female</summary>
		Female = 2
	}

	/// <summary>
	/// User status enumeration
	/// </summary>
	public enum UserStatus
	{
		/// <summary>User is online and in channel</summary>
		Online = 0,

		/// <summary>User is offline</summary>
		Offline = 1,

		/// <summary>User is playing a game</summary>
		IsPlaying = 2,
				
		/// <summary>User is just observing a game</summary>
		IsObserving = 3
	}
}
