/*
 * Declares the event-handler delegate types used by the match, channel and container interfaces.
 * Each one takes the object that raised the event and an event-argument type of its own kind.
 * DateInterval, below, lists units of time.
 */
namespace Ixlarix.GameManagement
{
    #region Match Delegates

    public delegate void ChatMessageHandler(object sender, ChatMessageEventArgs e);

    public delegate void GameMessageEventHandler(object sender, GameMessageEventArgs e);

    public delegate void CardStackEventHandler(object sender, CardStackEventArgs e);

    public delegate void CardEventHandler(object sender, CardEventArgs e);

    public delegate void CardSetEventHandler(object sender, CardSetEventArgs e);

    public delegate void MatchEventHandler(object sender, MatchEventArgs e);

    public delegate void PlayerEventHandler(object sender, PlayerEventArgs e);

    public delegate void PollEventHandler(object sender, PollEventArgs e);

    public delegate void ProfileEventHandler(object sender, ProfileEventArgs e);

    public delegate void MatchChannelEventHandler(object sender, MatchChannelEventArgs e);

    #endregion
}

/// <summary>
/// Declared at global scope, outside the Ixlarix.GameManagement namespace, so any file can name it
/// without a using directive.
/// </summary>
public enum DateInterval
{
    Day,
    DayOfYear,
    Hour,
    Minute,
    Month,
    Quarter,
    Second,
    Weekday,
    WeekOfYear,
    Year
}
