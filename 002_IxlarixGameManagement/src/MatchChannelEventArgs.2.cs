/*
 * Empty event payload, plus its handler delegate, for match channel notifications.
 */
using System;

namespace Ixlarix.GameManagement
{
	public class MatchChannelEventArgs : EventArgs
	{
	}

	public delegate void MatchChannelEventHandler(object sender,
	                                              MatchChannelEventArgs e);
}
