using System;
using System.Collections;

namespace Ixlarix.CommunicationLayer
{
  /// <summary>
  /// Users are keyed by UserId, so one id maps to at most one user. Username lookups scan every
  /// entry.
  /// </summary>
  public class UserCollection : IEnumerable
  {
    #region Attributes

    /// <summary>
    /// HashTable of users
    /// </summary>
    private Hashtable users;

    #endregion Attributes

    public object SyncRoot
    {
      // Callers can lock this object to make a sequence of calls on the collection atomic, the
      // same way the methods here do.
      get { return users.SyncRoot; }
    } // SyncRoot

    #region Constructors

    /// <summary>
    /// Constructor
    /// </summary>
    public UserCollection()
    {
      // The synchronized wrapper makes single reads and writes thread-safe; enumeration and
      // check-then-act sequences still need a lock on SyncRoot.
      users
          = Hashtable.Synchronized(new Hashtable());

    } // UserCollection

    #endregion Constructors

    #region Adding Users

    /// <summary>
    /// This method adds a user to the user collection
    /// </summary>
    /// <param name="user">User to be added to the collection</param>
    public void AddUser(IUser user)
    {

      // The existence check and the Add must run as one step; Hashtable.Add throws on a duplicate
      // key if another thread adds the same id in between. A user with an existing id is ignored,
      // not replaced.
      lock (users.SyncRoot)
      {
        if (!this.ContainsUser(user.UserId))
        {
          users.Add(user.UserId, user);
        }
      }

    } // AddUser

    /// <summary>
    /// This method adds all users in an IUserCollection to the list
    /// </summary>
    /// <param name="userCollection">A collection containing all of the user to be added</param>
    public void AddUsers(UserCollection userCollection)
    {

      foreach (IUser user in userCollection)
      {

        this.AddUser(user);

      }

    } // AddUsers

    #endregion Adding Users

    #region Removing Users

    /// <summary>
    /// This method clear all users from the collection
    /// </summary>
    public void ClearUsers()
    {
      // Removes entries only; the users are not destroyed here.
      users.Clear();
    } // ClearUsers

    /// <summary>
    /// This method removes a specific user from the collection
    /// </summary>
    /// <param name="userId">GUID of the user to be removed</param>
    public void RemoveUser(Guid userId)
    {

      // An id that is not present is a no-op.
      lock (users.SyncRoot)
      {
        if (this.ContainsUser(userId))
        {
          users.Remove(userId);
        }
      }

    } // RemoveUser

    /// <summary>
    /// This method removes a specific user from the collection
    /// </summary>
    /// <param name="user">User to remove</param>
    public void RemoveUser(IUser user)
    {

      this.RemoveUser(user.UserId);

    } // RemoveUser

    #endregion Removing Users

    #region Check User

    /// <summary>
    /// This method checks if the user exists in the directory
    /// </summary>
    /// <param name="user">User on which to ask if exists on the directory</param>
    /// <returns>Whether or not the user was found</returns>
    public bool ContainsUser(IUser user)
    {

      return this.ContainsUser(user.UserId);

    } // ContainsUser

    /// <summary>
    /// This method checks if the user exists in the directory
    /// </summary>
    /// <param name="userId">GUID (user ID) on which to ask if exists on the directory</param>
    /// <returns>Whether or not the user was found</returns>
    public bool ContainsUser(Guid userId)
    {

      return users.ContainsKey(userId);

    } // ContainsUser

    /// <summary>
    /// this method checks if the user exists in the directory
    /// </summary>
    /// <param name="username">String wiht unique username on which to ask if exists on the directory</param>
    /// <returns>Whether or not the user was found</returns>
    public bool ContainsUser(string username)
    {
      bool ret = false;
      string user;
      lock (users.SyncRoot)
      {
        // The scan runs under SyncRoot because enumerating a Hashtable while another thread
        // changes it throws.
        foreach (IUser u in users.Values)
        {
          user = u.Username;
          // A null username throws here, because Equals is called on the argument.
          if (username.Equals(user, StringComparison.InvariantCultureIgnoreCase))
          {
            ret = true;
            break;
          }
        }
      }
      return ret;
    } // ContainsUser

    #endregion Check User

    /// <summary>
    /// This method gets the whole user collection
    /// </summary>
    /// <returns>User collection</returns>
    public ICollection GetUsers()
    {

      // The live values view is returned; enumerating it while other threads add or remove users
      // can throw.
      return users.Values;

    } // GetUsers


    /// <summary>
    /// Lets a UserCollection be used in foreach; the enumeration takes no lock.
    /// </summary>
    public IEnumerator GetEnumerator()
    {
      return users.Values.GetEnumerator();
    } // GetEnumerator

    /// <summary>
    /// This method gets a user by using its ID as the search criteria
    /// </summary>
    /// <param name="userId">GUID (ID) of the user to get</param>
    /// <returns>IUser if user found; null otherwise</returns>
    public IUser GetUserById(Guid userId)
    {

      IUser user = null;

      // Between this check and the read another thread may remove the user; the indexer then
      // returns null, the same result as for a missing id.
      if (this.ContainsUser(userId))
      {
        user = (IUser)users[userId];
      }

      return user;
    } // GetUserById

    /// <summary>
    /// This method gets a user id by using its username as the search criteria
    /// </summary>
    /// <param name="username">The name of the user to return</param>
    /// <returns>Returns the user id if found</returns>
    public Guid GetUserId(string username)
    {
      Guid userId = Guid.Empty;
      lock (users.SyncRoot)
      {
        foreach (IUser user in users.Values)
        {
          // A user with a null Username throws here. Returns Guid.Empty when nothing matches.
          if (user.Username.Equals(username, StringComparison.InvariantCultureIgnoreCase))
          {
            userId = user.UserId;
            break;
          }
        }
      }
      return userId;
    } // GetUserId


  }
}
