namespace Ixlarix.LorraNor.ClientApplication.Extenders
{
	
	/// <summary>
	/// define when the control will be enabled
	/// </summary>
	public enum EnableType
	{
		///<summary>Is always Enabled</summary>
		Always = 0,
		///<summary>Is Enabled if user is online</summary>
		Online = 1,
		///<summary>Is Enabled if user is offline</summary>
		Offline = 2,
		///<summary>Is Enabled if User is in a channel</summary>
		InChannel = 3,
		///<summary>Is Enabled if User is playing a match</summary>
		InMatch = 4,
		///<summary>True if At least 1 match is Selected from the playing matches list</summary>
		MatchSelected = 5,
		///<summary>True if User has selected a completed match from the list in WinForm</summary>
		MatchCompleted = 6,
		///<summary>True if At least 1 Users is Selected from the list</summary>
		UserSelected = 7,

		// The main window tags its items with these names: each is the state above that it means.
		///<summary>Is always Enabled (as Always)</summary>
		NotRequired = Always,
		///<summary>Is Enabled if user is connected (as Online)</summary>
		Connected = Online,
		///<summary>Is Enabled if user is in a channel (as InChannel)</summary>
		GeneralChannelOnly = InChannel,
		///<summary>Is Enabled only while the user may log on, that is offline (as Offline)</summary>
		LogOnly = Offline
	}


}
