using System;
using System.Collections.Generic;
using System.Threading;
using Ixlarix.CommunicationLayer.Networking;
using log4net;

namespace Ixlarix.CommunicationLayer
{
  /// <summary>
  /// This class represents a singleton-style user directory
  /// </summary>
  internal sealed class UserDirectory
  {
    /// <summary>
    /// This is a reference to the singleton instance of the class
    /// </summary>
    private static volatile UserDirectory instance = null;

    /// <summary>
    /// This sync object is used to acheive thread safety
    /// </summary>
    private static object syncRoot = new Object();

    /// <summary>
    /// This list contains all of the users currently connected to the server
    /// </summary>
    private UserCollection users;

    /// <summary>
    /// This propertie gets a reference to the singleton instance of the class.
    /// If the instance currently does not exist, it is created upon
    /// </summary>
    private static UserDirectory Instance
    {
      // Double-checked creation: the unlocked test skips the lock once the instance exists, and
      // the second test under the lock stops two threads that both saw null from each building
      // one.
      get
      {
        if (instance == null)
        {
          lock (syncRoot)
          {
            // Without this inner check, a thread waiting on the lock would replace the instance
            // another thread just created and drop the users already added to it.
            if (instance == null)
              instance = new UserDirectory();
          }
        }

        return instance;
      }
    }

    /// <summary>
    /// This constructor is private for singleton purposes
    /// </summary>
    private UserDirectory()
    {
      users = new UserCollection();
    }

    /// <summary>
    /// This method adds a user to the directory
    /// </summary>
    /// <param name="user">User to be added to the directory</param>
    public static void AddUser(IUser user)
    {
      // Monitor locks are re-entrant, so the nested RemoveUser call below takes syncRoot again on
      // the same thread without blocking.
      lock (syncRoot)
      {
        if (!Instance.users.ContainsUser(user.UserId))
        {
          user.Initialize();
          Instance.users.AddUser(user);
        }
        else
        {
          // A user whose id is already present is never skipped: the stored entry is destroyed and
          // removed, and the new object is initialized and stored in its place, so the latest
          // object for an id always wins.
          UserDirectory.RemoveUser(user);
          user.Initialize();
          Instance.users.AddUser(user);
        }

      }
    }

    /// <summary>
    /// This method adds a collection of users to the user directory
    /// </summary>
    /// <param name="userCollection">A collection containing all of the users to be added</param>
    public static void AddUsers(UserCollection userCollection)
    {
      // Holding the lock for the whole loop makes the batch appear at once to other callers of the
      // locked methods; each inner AddUser re-enters the same lock.
      lock (syncRoot)
      {
        foreach (IUser user in userCollection)
        {
          UserDirectory.AddUser(user);
        }
      }
    }

    /// <summary>
    /// This method clears all users from the directory
    /// </summary>
    public static void ClearUsers()
    {
      // Every user is destroyed before the table is emptied; clearing first would lose the
      // references needed to call Destroy.
      lock (syncRoot)
      {
        // first destroy all existing users
        foreach (IUser user in Instance.users)
        {
          user.Destroy();
        }

        Instance.users.ClearUsers();
      }
    }

    /// <summary>
    /// This method removes a user from the directory
    /// </summary>
    /// <param name="userId">GUID of the user to be removed</param>
    public static void RemoveUser(Guid userId)
    {
      IUser user;
      // The check, lookup, Destroy and removal run under one lock, so another thread cannot remove
      // the same id in between and cause a second Destroy. An unknown id does nothing.
      lock (syncRoot)
      {
        if (Instance.users.ContainsUser(userId))
        {
          user = Instance.users.GetUserById(userId);
          user.Destroy();
          Instance.users.RemoveUser(userId);
        }
      }
    }

    /// <summary>
    /// This method removes a user from the directory
    /// </summary>
    /// <param name="user">User to be removed</param>
    public static void RemoveUser(IUser user)
    {
      UserDirectory.RemoveUser(user.UserId);
    }

    /// <summary>
    /// This method checks if the diretory contains a given user
    /// </summary>
    /// <param name="user">User to look for in the directory</param>
    /// <returns>Whether or not the user was found</returns>
    public static bool ContainsUser(IUser user)
    {
      return UserDirectory.ContainsUser(user.UserId);
    }

    /// <summary>
    /// This method checks if the diretory contains a given user
    /// </summary>
    /// <param name="userId">GUID (user ID) of the object to look for in the directory</param>
    /// <returns>Whether or not the user was found</returns>
    public static bool ContainsUser(Guid userId)
    {
      return Instance.users.ContainsUser(userId);
    }

    /// <summary>
    /// This method checks if the directory contains a user with the given username
    /// </summary>
    /// <param name="username">Username to look for in the directory</param>
    /// <returns>Whether or not the user was found</returns>
    public static bool ContainsUser(string username)
    {
      // Matches usernames ignoring case with the invariant culture, so "Alice" and "ALICE" count
      // as the same user.
      bool resp = false;
      resp = Instance.users.ContainsUser(username);

      return resp;
    }

    /// <summary>
    /// This method gets a user by using its ID as the search criteria
    /// </summary>
    /// <param name="userId">GUID (ID) of the user to get</param>
    /// <returns>IUser if user found; null otherwise</returns>
    public static IUser GetUserById(Guid userId)
    {
      IUser user = Instance.users.GetUserById(userId);

      return user;
    }

    /// <summary>
    /// This method gets a user id by using its username as the search criteria
    /// </summary>
    /// <param name="username">The name of the user to return</param>
    /// <returns>Returns the user id if found</returns>
    public static Guid GetUserId(string username)
    {
      // Returns Guid.Empty when no username matches, ignoring case.
      Guid userId = Instance.users.GetUserId(username);

      return userId;
    }

    /// <summary>
    /// This method gets all users contained in the global user directory
    /// </summary>
    /// <returns>List of users</returns>
    public static UserCollection GetUsers()
    {
      // Returns the live collection, not a copy; changes made through it affect the directory.
      return Instance.users;
    }

    /// <summary>
    /// This method gets all users contained in the global user directory that have the passed ids
    /// </summary>
    /// <param name="userIds">List of user ids to find</param>
    /// <returns>List of users</returns>
    public static UserCollection GetUsers(List<Guid> userIds)
    {
      // Ids with no user in the directory are skipped, so the result can hold fewer users than ids
      // given, and holds each user only once when an id repeats.
      UserCollection users = new UserCollection();

      IUser user;

      // Get a copy of the user list, so we don't lock other threads...
      Monitor.Enter(userIds);
      // The ids are copied while holding the list's own monitor, so the lookups below run without
      // holding it and other threads using the same monitor are not kept waiting.
      Guid[] ids = new Guid[userIds.Count];
      userIds.CopyTo(ids);
      Monitor.Exit(userIds);

      foreach (Guid id in ids)
      {
        user = UserDirectory.GetUserById(id);
        if (user != null)
        {
          users.AddUser(user);
        }
      }

      return users;
    }

  } // UserDirectory

}
