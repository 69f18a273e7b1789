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
		UserSelected = 7
	}


}
