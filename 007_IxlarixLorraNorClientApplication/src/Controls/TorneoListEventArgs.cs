using System;

namespace Ixlarix.LorraNor.ClientApplication.Controls
{
    /// <summary>
    /// Event data of TorneoListEventHandler; no caller reads a member of it.
    /// </summary>
    public class TorneoListEventArgs : EventArgs
    {
    }
}
