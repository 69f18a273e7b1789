using System;
using System.Collections;

namespace Ixlarix.CommunicationLayer
{
  /// <summary>
  /// Collection of sessions
  /// </summary>
  public class SessionCollection : IEnumerable
  {
    private Hashtable      sessions;

    /// <summary>
    /// Constructor
    /// </summary>
    public SessionCollection ()
    {
      sessions = Hashtable.Synchronized (new Hashtable ());
    }

    /// <summary>
    /// Add a session; one whose id is already present is ignored
    /// </summary>
    /// <param name="session">Session to add</param>
    public void AddSession (ISession session)
    {
      lock (sessions.SyncRoot) {
        if (!ContainsSession (session.SessionId))
          sessions.Add (session.SessionId, session);
      }
    }

    /// <summary>
    /// Add sessions from a collection
    /// </summary>
    /// <param name="sessionCollection">Collection of sessions</param>
    public void AddSessions (SessionCollection sessionCollection)
    {
      foreach (ISession s in sessionCollection)
        AddSession (s);
    }

    /// <summary>
    /// Clear sessions
    /// </summary>
    public void ClearSessions ()
    {
      sessions.Clear ();
    }

    /// <summary>
    /// Remove a session
    /// </summary>
    /// <param name="sessionId">Session Id</param>
    public void RemoveSession (Guid sessionId)
    {
      sessions.Remove (sessionId);
    }

    /// <summary>
    /// Check if the collection contains a session
    /// </summary>
    /// <param name="sessionId">Session Id</param>
    public bool ContainsSession (Guid sessionId)
    {
      return sessions.ContainsKey (sessionId);
    }

    /// <summary>
    /// Get Enumerator
    /// </summary>
    public IEnumerator GetEnumerator ()
    {
      return sessions.Values.GetEnumerator ();
    }

    /// <summary>
    /// Return a session, or null when the id is absent
    /// </summary>
    /// <param name="sessionId">Session Id</param>
    public ISession GetSessionById (Guid sessionId)
    {
      return (ISession) sessions [sessionId];
    }
  }
}
