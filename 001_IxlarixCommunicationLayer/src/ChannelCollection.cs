using System;
using System.Collections;
using System.Collections.Generic;

namespace Ixlarix.CommunicationLayer
{
  /// <summary>
  /// Collection of channels
  /// </summary>
  public class ChannelCollection : IEnumerable
  {
    private Hashtable      channels;

    /// <summary>
    /// Callers enumerating this collection or the result of GetChannels should hold this lock for
    /// the whole loop.
    /// </summary>
    public  object         SyncRoot { get { return channels.SyncRoot; } }

    /// <summary>
    /// Constructor
    /// </summary>
    public ChannelCollection ()
    {
      // The synchronized wrapper makes each single call thread-safe, but enumerating its keys or
      // values is not synchronized.
      channels = Hashtable.Synchronized (new Hashtable ());
    }

    /// <summary>
    /// Add a channel
    /// </summary>
    /// <param name="channel">Channel to add</param>
    public void AddChannel (IChannel channel)
    {
      // A channel whose id is already present is ignored, so the first one added under an id is
      // kept.
      if (!ContainsChannel (channel.ChannelId))
        channels.Add (channel.ChannelId, channel);
    }

    /// <summary>
    /// Add channels from a collection
    /// </summary>
    /// <param name="channelCollection">Collection of channels</param>
    public void AddChannels (ChannelCollection channelCollection)
    {
      foreach (IChannel c in channelCollection)
        AddChannel (c);
    }

    /// <summary>
    /// Clear channels
    /// </summary>
    public void ClearChannels ()
    {
      channels.Clear ();
    }

    /// <summary>
    /// Remove a channel
    /// </summary>
    /// <param name="channelId">Channel Id</param>
    public void RemoveChannel (Guid channelId)
    {
      // Removing an absent id does nothing.
      if (ContainsChannel (channelId))
        channels.Remove (channelId);
    }

    /// <summary>
    /// Remove a channel
    /// </summary>
    /// <param name="channel">Channel</param>
    public void RemoveChannel (IChannel channel)
    {
      RemoveChannel (channel.ChannelId);
    }

    /// <summary>
    /// Check if a collection contain a given channel
    /// </summary>
    /// <param name="channel">Channel</param>
    /// <returns></returns>
    public bool ContainsChannel (IChannel channel)
    {
      return ContainsChannel (channel.ChannelId);
    }

    /// <summary>
    /// Check if a collection contain a channel 
    /// </summary>
    /// <param name="channelId">Channel Id</param>
    /// <returns></returns>
    public bool ContainsChannel (Guid channelId)
    {
      return channels.ContainsKey (channelId);
    }

    /// <summary>
    /// Return a collection of channels
    /// </summary>
    /// <returns></returns>
    public ICollection GetChannels ()
    {
      // This is a live view of the table, not a copy, so later adds and removes show through it.
      return channels.Values;
    }

    /// <summary>
    /// Get Enumerator
    /// </summary>
    public IEnumerator GetEnumerator ()
    {
      return channels.Values.GetEnumerator ();
    }

    /// <summary>
    /// Return a channel
    /// </summary>
    /// <param name="channelId">ChannelId</param>
    /// <returns></returns>
    public IChannel GetChannelById (Guid channelId)
    {
      IChannel c = null;

      // Returns null when the id is absent.
      if (ContainsChannel (channelId))
        c = (IChannel) channels [channelId];

      return c;
    }

    /// <summary>
    /// Get Channel Id from channel name
    /// </summary>
    /// <param name="channelName">Channel Name</param>
    /// <returns></returns>
    public Guid GetChannelId (string channelName)
    {
      Guid channelId = Guid.Empty;

      // The lock keeps other threads from changing the table during the loop, which would make the
      // enumerator throw InvalidOperationException.
      lock (channels.SyncRoot) {
        foreach (IChannel channel in channels.Values) {
          // The first match wins, and Hashtable order is unspecified, so with duplicate names
          // either id may come back. Guid.Empty means no match.
          if (channel.ChannelName == channelName)
          {
            channelId = channel.ChannelId;
            break;
          }
        }
      }

      return channelId;
    }
  }
}
