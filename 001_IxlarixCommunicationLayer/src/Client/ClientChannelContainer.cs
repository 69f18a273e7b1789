using System;
using System.Text.RegularExpressions;
using log4net;
using CommProtocolCodes = Ixlarix.CommunicationLayer.CommProtocolMessageCodes;

namespace Ixlarix.CommunicationLayer.Client
{
  public class ClientChannelContainer : BaseChannelContainer
  {
    public event EventHandler ReconnectDenied;

    public ClientChannelContainer() : base()
    {
    }

    #region Public Methods

    /// <summary>
    /// This method connects to the server. Once this method returns, we may assume that, if no error
    /// was encountered during the procedure, we are registered with the server and ready to join channels and
    /// what not.
    /// </summary>
    public override void Connect(Guid userId)
    {
      // Connects with an empty username and password.
      this.Connect(userId,
                   String.Empty,
                   String.Empty);
    }

    public override void Connect(Guid userId, String username)
    {
      this.Connect(userId,
                   username,
                   String.Empty);
    }

    /// <summary>
    /// This method connects to the server. Once this method returns, we may assume that, if no error
    /// was encountered during the procedure, we are registered with the server and ready to join channels and
    /// what not.
    /// </summary>
    public override void Connect(Guid userId, String username, String password)
    {
      // Throws on any status other than OK, including None when the reply had no status element.
      CommProtocolStatusCodes status = CommProtocolStatusCodes.OK;
      UserRole role = UserRole.NotSet;

      this.Connect(userId,
                   username,
                   password,
                   out status,
                   out role);

      if (status != CommProtocolStatusCodes.OK)
      {
        throw new Exception("Error: " + status);
      }

      return;
    } // Connect
    public void Connect(Guid userId, String username, String password, out CommProtocolStatusCodes status, out UserRole role)
    {
      role = UserRole.NotSet;
      // Both outputs keep these defaults when the reply body lacks the matching element.
      status = CommProtocolStatusCodes.None;

      // Send the message we created
      IMessage request = this.messageFactory.CreateCommandMessageConnect(userId,
                                                                          username,
                                                                          password);

      this.SendSystemMessage(request);

      // Await for a reply
      IMessage response = this.ReceiveSystemMessageByCorrelationId(request.MessageId);

      // Check the response message to see if everything went OK
      Regex regexpStatusCode = new Regex("<s>(?<statuscode>.+)</s>", RegexOptions.Compiled | RegexOptions.IgnoreCase);
      // The groups use greedy ".+", so the first opening tag and the last closing tag are matched;
      // the value must parse as an integer or Convert throws.
      Regex regexpRole = new Regex("<r>(?<role>.+)</r>", RegexOptions.Compiled | RegexOptions.IgnoreCase);


      Match matchStatusCode = regexpStatusCode.Match(response.Body);
      Match matchRole = regexpRole.Match(response.Body);

      if (matchStatusCode.Success)
      {
        // The parsed integer is cast straight to the enum; values it does not define pass through
        // unchecked.
        status = (CommProtocolStatusCodes)Convert.ToInt32(matchStatusCode.Groups["statuscode"].Value);
      }

      if (matchRole.Success)
      {
        role = (UserRole)Convert.ToInt32(matchRole.Groups["role"].Value);
      }


      return;
    } // Connect

    /// <summary>
    /// This method disconnects from the sever.
    /// </summary>
    public override void Disconnect(Guid userId)
    {
      // Create the message to send
      IMessage request = this.messageFactory.CreateCommandMessageDisconnect(userId,
                                                                            String.Empty);

      // Send the message we created
      this.SendSystemMessage(request);

      // Await for a reply
      IMessage response = this.ReceiveSystemMessageByCorrelationId(request.MessageId);

      // Check the response message to see if everything went OK
      if (response.Type != MessageTypes.Document)
      {
        throw new Exception("Error: " + response.Body);
      }

      return;
    } // Disconnect

    /// <summary>
    /// This method creates a new channel tin the server.
    /// </summary>
    /// <param name="channelName"></param>
    public override Guid CreateChannel(string channelName)
    {
      Guid id = Guid.Empty;

      // Create the message to send
      IMessage request = this.messageFactory.CreateCommandMessageCreateChannel(channelName);

      // Send the message we created
      this.SendSystemMessage(request);

      // Await for a reply
      IMessage response = this.ReceiveSystemMessageByCorrelationId(request.MessageId);

      // Check the response message to see if everything went OK
      if (response.Type == MessageTypes.Document)
      {
        // The local channel is added through OnChannelCreated, which raises the event only when
        // the id is not already known.
        CommProtocolMessageInterpreter.ParseResponseMessageCreateChannel(response, out id);

        ChannelEventArgs e = new ChannelEventArgs(id, channelName);
        this.OnChannelCreated(e);
      }

      return id;
    } // CreateChannel

    /// <summary>
    /// This method destroys a channel in the server.
    /// </summary>
    /// <param name="channelId"></param>
    public override void DestroyChannel(Guid channelId)
    {
      // Create the message to send
      IMessage request = this.messageFactory.CreateCommandMessageDestroyChannel(channelId);

      // Send the message we created
      this.SendSystemMessage(request);

      // Await for a reply
      IMessage response = this.ReceiveSystemMessageByCorrelationId(request.MessageId);

      if (response.Type != MessageTypes.Document)
      {
        throw new Exception("Error: " + response.Body);
      }

      return;
    } // DestroyChannel

    /// <summary>
    /// This method returns a list of all available channels in the server.
    /// </summary>
    public override Ixlarix.CommunicationLayer.ChannelCollection GetChannels()
    {
      ChannelCollection channels = null;

      // Create the message to send
      IMessage request = this.messageFactory.CreateCommandMessageGetChannels();

      // Send the message we created
      this.SendSystemMessage(request);

      // Await for a reply
      IMessage response = this.ReceiveSystemMessageByCorrelationId(request.MessageId);

      // The local channel list is replaced with the server's list; the container's own collection
      // is returned, not the parsed one.
      CommProtocolMessageInterpreter.ParseResponseMessageGetChannels(response, out channels);

      this.channels.ClearChannels();
      this.channels.AddChannels(channels);

      return this.channels;
    } // GetChannels

    /// <summary>
    /// This method returns information about a given channel
    /// </summary>
    /// <param name="channelId"></param>
    /// <returns></returns>
    public override IChannel GetChannelById(Guid channelId)
    {
      IChannel channel = null;

      // A channel already in the local list is returned without asking the server.
      if (!this.channels.ContainsChannel(channelId))
      {
        // Create the message to send
        IMessage request = this.messageFactory.CreateCommandMessageGetChannelById(channelId);

        // Send the message we created
        this.SendSystemMessage(request);

        // Await for a reply
        IMessage response = this.ReceiveSystemMessageByCorrelationId(request.MessageId);

        CommProtocolMessageInterpreter.ParseResponseMessageGetChannelById(response, out channel);

        this.channels.AddChannel(channel);
      }
      else
      {
        channel = this.channels.GetChannelById(channelId);
      }

      return channel;
    } // GetChannelById

    /// <summary>
    /// This method returns a user collection with all of the users connected in the server
    /// </summary>
    public override Ixlarix.CommunicationLayer.UserCollection GetUsers()
    {
      UserCollection users = null;

      // Create the message to send
      IMessage request = this.messageFactory.CreateCommandMessageGetUsers();

      // Send the message we created
      this.SendSystemMessage(request);

      // Await for a reply
      IMessage response = this.ReceiveSystemMessageByCorrelationId(request.MessageId);

      CommProtocolMessageInterpreter.ParseResponseMessageGetUsers(response, out users);

      // Clear and refill run as one step for callers that also lock this container;
      // UserDirectory's own lock is taken again for each call, so its other callers can run
      // between the two calls.
      lock (this)
      {
        UserDirectory.ClearUsers();
        UserDirectory.AddUsers(users);
      }

      return this.Users;
    } // GetUsers

    /// <summary>
    /// This method returns information about a given user
    /// </summary>
    /// <param name="userId"></param>
    /// <returns></returns>
    public override IUser GetUserById(Guid userId)
    {
      ClientUser user = null;

      // A user already in the directory is returned without asking the server.
      if (!UserDirectory.ContainsUser(userId))
      {
        // Create the message to send
        IMessage request = this.messageFactory.CreateCommandMessageGetUserById(userId);

        // Send the message we created
        this.SendSystemMessage(request);

        // Await for a reply
        IMessage response = this.ReceiveSystemMessageByCorrelationId(request.MessageId);

        CommProtocolMessageInterpreter.ParseResponseMessageGetUserById(response, out user);

        UserDirectory.AddUser(user);
      }
      else
      {
        user = (ClientUser)UserDirectory.GetUserById(userId);
      }

      return user;
    } // GetUserById

    /// <summary>
    /// This method asks the server whether or not a user is connected
    /// </summary>
    /// <param name="userId">Id of user to confirm if online</param>
    /// <returns>Whether the user is online or not</returns>
    public override bool IsUserConnected(Guid userId)
    {
      bool answer = false;

      // Create the message to send
      IMessage request = this.messageFactory.CreateCommandMessageIsUserOnline(userId);

      // Send the message we created
      this.SendSystemMessage(request);

      // Await for a reply
      IMessage response = this.ReceiveSystemMessageByCorrelationId(request.MessageId);

      CommProtocolMessageInterpreter.ParseResponseMessageIsUserOnline(response, out answer);

      // When the server says the user is offline, the user is removed from the local directory.
      if (!answer && UserDirectory.ContainsUser(userId))
      {
        UserDirectory.RemoveUser(userId);
      }

      return answer;
    } // IsUserConnected
    public Guid GetLeavedMatch(string Username, out int Position)
    {
      Guid matchId = Guid.Empty;
      Position = 0;
      // Create the message to send
      IMessage request = this.messageFactory.CreateCommandMessageLeavedMatch(Username);

      // Send the message we created
      this.SendSystemMessage(request);

      // Await for a reply
      IMessage response = this.ReceiveSystemMessageByCorrelationId(request.MessageId);
      CommProtocolMessageInterpreter.ParseResponseMessageLeavedMatch(response, out matchId, out Position);
      // The format string has no placeholder, so the response type is not written to the log.
      logger.WarnFormat("Message Type", response.Type.ToString());

      return matchId;
    } // GetLeavedMatch

    public int GetStatusTorneoAndStart(string username, bool start, int torneoID, out int turnoID, out string metadata)
    {
      int resp = 0;
      turnoID = 0;
      // Create the message to send
      IMessage request = this.messageFactory.CreateCommandGetStatusTorneoAndStart(username, start, torneoID);

      // Send the message we created
      this.SendSystemMessage(request);

      // Await for a reply
      IMessage response = this.ReceiveSystemMessageByCorrelationId(request.MessageId);

      // The torneoID argument is overwritten by the value parsed from the reply, but being a
      // by-value parameter the caller never sees it.
      CommProtocolMessageInterpreter.ParseResponseMessageGetStatusTorneoAndStart(response, out resp, out torneoID, out turnoID, out metadata);

      logger.WarnFormat("Message Type", response.Type.ToString());

      return resp;
    }

    public int TorneoEliminaAssenti(string username, int torneoID, bool TrillOnly, out string metadata)
    {
      int resp = 0;
      // Create the message to send
      IMessage request = this.messageFactory.CreateCommandTorneoEliminaAssenti(username, torneoID, TrillOnly);

      // Send the message we created
      this.SendSystemMessage(request);

      // Await for a reply
      IMessage response = this.ReceiveSystemMessageByCorrelationId(request.MessageId);

      CommProtocolMessageInterpreter.ParseResponseMessageTorneoEliminaAssenti(response, out resp, out torneoID, out metadata);

      logger.WarnFormat("Message Type", response.Type.ToString());

      return resp;
    }

    /// <summary>
    /// This method processes a given event message
    /// </summary>
    /// <param name="eventMessage">Event message</param>
    protected override void ProcessEventMessage(IMessage eventMessage)
    {
      UserEventArgs connectionArgs = null;
      ChannelEventArgs channelArgs = null;

      Guid userId = Guid.Empty;
      Guid channelId = Guid.Empty;

      String username = String.Empty;
      String channelName = String.Empty;
      String metadata = String.Empty;

      Int32 code = eventMessage.Code;

      Boolean isAdmin = false;

      Boolean hiddenObserver = false;

      UserRole role = UserRole.NormalUser;

      Message message;
      switch (code)
      {
        case (Int32)CommProtocolCodes.UserConnected:

          CommProtocolMessageInterpreter.ParseEventMessageUserConnected(eventMessage,
                                                                        out userId,
                                                                        out username,
                                                                        out metadata,
                                                                        out isAdmin,
                                                                        out hiddenObserver,
                                                                        out role);

          connectionArgs = new UserEventArgs(userId, username, isAdmin, hiddenObserver, role);
          connectionArgs.UserMetadata = metadata;

          this.OnUserConnected(connectionArgs);

          break;

        case (Int32)CommProtocolCodes.UserDisconnected:

          CommProtocolMessageInterpreter.ParseEventMessageUserDisconnected(eventMessage,
                                                                           out userId,
                                                                           out username,
                                                                           out isAdmin,
                                                                           out hiddenObserver);

          connectionArgs = new UserEventArgs(userId, username, isAdmin, hiddenObserver);

          this.OnUserDisconnected(connectionArgs);

          break;

        case (Int32)CommProtocolCodes.ChannelCreated:

          CommProtocolMessageInterpreter.ParseEventMessageChannelCreated(eventMessage,
                                                                         out channelId,
                                                                         out channelName);

          channelArgs = new ChannelEventArgs(channelId, channelName);

          this.OnChannelCreated(channelArgs);

          break;

        case (Int32)CommProtocolCodes.ChannelDestroyed:

          CommProtocolMessageInterpreter.ParseEventMessageChannelDestroyed(eventMessage,
                                                                           out channelId,
                                                                           out channelName);

          channelArgs = new ChannelEventArgs(channelId, channelName);

          this.OnChannelDestroyed(channelArgs);

          break;
        // Subscribers are raised first, then an event message with the same code is sent back to
        // the sender, correlated to the incoming message id.
        case (int)CommProtocolCodes.ReconnectDenied:
          logger.Warn("---------------------------------> RECONNECT DENIED CLIENT CMCC");
          // Copying the delegate keeps the null check and the call on the same list if a handler
          // unsubscribes in between.
          EventHandler reconnectDenied = ReconnectDenied;
          if (reconnectDenied != null)
          {
            reconnectDenied(this, new EventArgs());
          }
          message = new Message(MessageTypes.Event, (int)CommProtocolCodes.ReconnectDenied);

          message.CorrelationId = eventMessage.MessageId;
          message.DestinationId = eventMessage.SenderId;
          message.ContainerId = eventMessage.ContainerId;
          this.SendMessage(message);
          break;
        default:

          // Codes not handled here go to the base container.
          base.ProcessEventMessage(eventMessage);

          break;
      }

      return;
    } // ProcessEventMessage

    /// <summary>
    /// This method responds to a CHANNEL CREATED event 
    /// </summary>
    /// <param name="e">Event arguments</param>
    protected override void OnChannelCreated(ChannelEventArgs e)
    {
      // A channel id already known is ignored and no event is raised, so a server event that
      // echoes a local create does not raise it twice.
      if (!this.channels.ContainsChannel(e.ChannelId))
      {
        ClientChannel channel = new ClientChannel(e.ChannelId,
                                                  e.ChannelName);

        channel.Initialize();

        this.channels.AddChannel(channel);

        base.OnChannelCreated(e);
      }

      return;
    } // OnChannelCreated

    /// <summary>
    /// This method responds to a CHANNEL DESTROYED event by destroying the channel we have locally
    /// </summary>
    /// <param name="e">Event arguments</param>
    protected override void OnChannelDestroyed(ChannelEventArgs e)
    {
      if (this.channels.ContainsChannel(e.ChannelId))
      {
        IChannel channel = this.channels.GetChannelById(e.ChannelId);

        // Removed from the list before Destroy, so lookups no longer find a channel being torn
        // down.
        this.channels.RemoveChannel(e.ChannelId);
        channel.Destroy();

        base.OnChannelDestroyed(e);
      }

      return;
    } // OnChannelDestroyed

    /// <summary>
    /// This method responds to a USER CONNECTED event by creating an user
    /// </summary>
    /// <param name="e">Event arguments</param>
    protected override void OnUserConnected(UserEventArgs e)
    {
      ClientUser user;

      if (!UserDirectory.ContainsUser(e.UserId))
      {
        user = new ClientUser(e.UserId,
                              e.Username,
                              e.IsAdmin, e.IsHiddenObserver, e.Role);

        UserDirectory.AddUser(user);

        base.OnUserConnected(e);
      }
      else
      {
        // A second connect for the same id replaces the stored user with a new object built from
        // this event, and the event is raised again.
        UserDirectory.RemoveUser(e.UserId);

        ClientUser userConnected = new ClientUser(e.UserId,
                              e.Username,
                              e.IsAdmin, e.IsHiddenObserver, e.Role);

        UserDirectory.AddUser(userConnected);

        base.OnUserConnected(e);
      }
      return;
    } // OnUserConnected

    /// <summary>
    /// This method responds to a USER DISCONNECTED event by removing the user from the container
    /// </summary>
    /// <param name="e">Event arguments</param>
    protected override void OnUserDisconnected(UserEventArgs e)
    {
      // The event is raised only for users the directory held.
      if (UserDirectory.ContainsUser(e.UserId))
      {
        UserDirectory.RemoveUser(e.UserId);

        base.OnUserDisconnected(e);
      }

      return;
    } // OnUserDisconnected

    #endregion Protected Methods

  } // ClientChannelContainer

}
