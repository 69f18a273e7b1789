/*
 * Wraps one communication-layer ServerChannel as a match channel for three card games. It
 * subscribes to the channel's message, user and session events and turns them into player
 * tracking, match creation and destruction, query replies and chat relays. Matches are kept in
 * three collections by game: Burraco in matches, plus tressetteMatches and scoponeMatches. The
 * GameId in the session metadata, or the channel's name, picks which collection a call uses. For
 * tournaments, StartTurno creates one four-player match per sfida of the newest turno, can deal
 * identical cards to all of them, invites the players to their seats and starts a one-second timer
 * that flags every Burraco match for its last turn once durataTurno seconds pass.
 */
using System;
using System.Text;
using System.Xml;
using System.Data;
using System.Timers;
using System.Threading;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;

using Ixlarix.CommunicationLayer;
using Ixlarix.CommunicationLayer.Server;
using Ixlarix.GameManagement.Types;
using Ixlarix.GameManagement.Gateways;
using FenbeBex;


namespace Ixlarix.GameManagement.Server
{
  /// <summary>
  /// Holds the state for one ServerChannel; players keeps only user ids, while names and profiles
  /// are resolved through PlayersDirectory.
  /// </summary>
  public class ServerMatchChannel: BaseMatchChannel
  {
    private log4net.ILog logger;
    /// <summary>
    /// The underlying channel; every outgoing message and every session create or destroy goes
    /// through it, and its events drive the handlers below.
    /// </summary>
    protected ServerChannel channel;
    /// <summary>
    /// Used only by the stored-matches query to read a player's saved matches.
    /// </summary>
    protected MatchDataGateway matchDataGateway;


    /// <summary>
    /// Narrows the base container reference to the server type; the cast throws if the base field
    /// holds a different container type.
    /// </summary>
    public ServerMatchChannelContainer ParentContainer
    {
      get{ return (ServerMatchChannelContainer)parentMatchChannelContainer; }
    }
    /// <summary>
    /// Length of the current tournament turno in timer ticks (seconds), copied from the Torneo in
    /// StartTurno and compared against turnoElapsedTime.
    /// </summary>
    private int durataTurno;
    /// <summary>
    /// Seconds counted by the turno timer since StartTurno last reset it to zero; it is incremented
    /// on the timer's thread-pool thread.
    /// </summary>
    public int turnoElapsedTime;
    /// <summary>
    /// Null until the first StartTurno; each StartTurno replaces it with a new timer.
    /// </summary>
    private System.Timers.Timer turnoTimer;

    /// <summary>
    /// Takes the channel's id and name and subscribes to every channel event before any message can
    /// reach this object. The name later selects the Tressette and Scopone branches.
    /// </summary>
    public ServerMatchChannel(ServerChannel channel, ServerMatchChannelContainer parentContainer)
    {
      // TorneoId di default
      this.torneoID = 0;
      this.channel = channel;
      this.matchChannelId = channel.ChannelId;
      this.matchChannelName = channel.ChannelName;
      this.parentMatchChannelContainer = parentContainer;

      channel.CommandMessageReceived += new MessageEventHandler(channel_CommandMessageReceived);
      channel.DocumentMessageReceived += new MessageEventHandler(channel_DocumentMessageReceived);
      channel.EventMessageReceived += new MessageEventHandler(channel_EventMessageReceived);
      channel.ErrorMessageReceived += new MessageEventHandler(channel_ErrorMessageReceived);

      channel.UserJoinedChannel += new UserEventHandler(channel_UserJoinedChannel);
      channel.UserLeavedChannel += new UserEventHandler(channel_UserLeavedChannel);

      channel.SessionCreated += new SessionEventHandler(channel_SessionCreated);
      channel.SessionDestroyed += new SessionEventHandler(channel_SessionDestroyed);

      matchDataGateway = new MatchDataGateway();

      logger = log4net.LogManager.GetLogger(GetType());
    }

    /// <summary>
    /// Same wiring as the other constructor, but records the given torneoID instead of 0.
    /// </summary>
    public ServerMatchChannel(ServerChannel channel, ServerMatchChannelContainer parentContainer, int torneoID)
    {
      this.torneoID = torneoID;
      this.channel = channel;
      this.matchChannelId = channel.ChannelId;
      this.matchChannelName = channel.ChannelName;
      this.parentMatchChannelContainer = parentContainer;

      channel.CommandMessageReceived += new MessageEventHandler(channel_CommandMessageReceived);
      channel.DocumentMessageReceived += new MessageEventHandler(channel_DocumentMessageReceived);
      channel.EventMessageReceived += new MessageEventHandler(channel_EventMessageReceived);
      channel.ErrorMessageReceived += new MessageEventHandler(channel_ErrorMessageReceived);

      channel.UserJoinedChannel += new UserEventHandler(channel_UserJoinedChannel);
      channel.UserLeavedChannel += new UserEventHandler(channel_UserLeavedChannel);

      channel.SessionCreated += new SessionEventHandler(channel_SessionCreated);
      channel.SessionDestroyed += new SessionEventHandler(channel_SessionDestroyed);

      matchDataGateway = new MatchDataGateway();

      logger = log4net.LogManager.GetLogger(GetType());
    }

    /// <summary>
    /// Turns a channel join into a player join so the override below updates the players list.
    /// </summary>
    protected void channel_UserJoinedChannel(object sender, UserEventArgs e)
    {
      PlayerEventArgs playerEventArgs = new PlayerEventArgs(e.UserId, e.Username);

      OnPlayerJoinedChannel(playerEventArgs);
    }

    protected void channel_UserLeavedChannel(object sender, UserEventArgs e)
    {
      PlayerEventArgs playerEventArgs = new PlayerEventArgs(e.UserId, e.Username);

      OnPlayerLeavedChannel(playerEventArgs);
    }

    /// <summary>
    /// Runs when the channel reports a new session: the session metadata string is parsed into
    /// match settings, which OnMatchCreated turns into a game object.
    /// </summary>
    protected void channel_SessionCreated(object sender, SessionEventArgs e)
    {
      MatchType matchType = MatchType.NotSpecified;
      MatchSetType matchSetType = MatchSetType.NotSpecified;
      bool allowObservers = true;
      int matchID = -1;
      int torneoID = 0;
      int sfidaID = 0;
      int durataTurno = 120;
      int timeLessFourCards = 120;
      int timeLessTenCards = 120;
      int timeMoreTenCards = 120;
      int torneoTipologia = 0;
      GameIdType gameId = GameIdType.Burraco;

      // C# out arguments must be assigned by the callee, so every value used below comes from the
      // metadata, such as the string FormatMatchMetadata builds in CreateMatch.
      GameProtocolMessageInterpreter.ParseMatchMetadata(e.SessionMetadata, out matchType,
        out matchSetType, out allowObservers, out matchID, out torneoID, out sfidaID, out durataTurno,
        out timeLessFourCards, out timeLessTenCards, out timeMoreTenCards, out torneoTipologia, out gameId);

      // The session id becomes the args' Guid match id, which OnMatchCreated uses to fetch the
      // session; matchID is the separate integer id from the metadata, and CreateMatch writes -1
      // there.
      MatchEventArgs matchEventArgs = new MatchEventArgs(e.SessionId, e.SessionName,
        matchType, matchSetType, allowObservers, matchID);

      matchEventArgs.TorneoID = torneoID;
      matchEventArgs.SfidaID = sfidaID;
      matchEventArgs.DurataTurno = durataTurno;
      matchEventArgs.TimeLessFourCards = timeLessFourCards;
      matchEventArgs.TimeLessTenCards = timeLessTenCards;
      matchEventArgs.TimeMoreTenCards = timeMoreTenCards;
      matchEventArgs.TorneoTipologia = torneoTipologia;
      matchEventArgs.GameId = gameId;

      OnMatchCreated(matchEventArgs);
      logger.Warn("-----------------------> Sessione Creata");
    }

    /// <summary>
    /// Only the id and name are needed to find and destroy the match.
    /// </summary>
    protected void channel_SessionDestroyed(object sender, SessionEventArgs e)
    {
      MatchEventArgs matchEventArgs = new MatchEventArgs(e.SessionId, e.SessionName);

      OnMatchDestroyed(matchEventArgs);
    }

    /// <summary>
    /// The guard across all three collections means a second call for the same id adds nothing but
    /// still reaches the base. This covers the case where CreateMatch calls this directly and the
    /// SessionCreated handler also runs for the same session.
    /// </summary>
    protected override void OnMatchCreated(MatchEventArgs e)
    {
      //CREAZIONE TAVOLI !!!
      
      if (!this.matches.ContainsMatch(e.MatchId) && !this.tressetteMatches.ContainsMatch(e.MatchId) && !this.scoponeMatches.ContainsMatch(e.MatchId))
      {

        // The session is looked up by the Guid match id, so the channel session must exist before
        // the match object is built.
        Ixlarix.CommunicationLayer.ISession session = this.channel.GetSessionById(e.MatchId);
        ServerMatch match = null;
        TressetteServerMatch tressetteMatch = null;
        ScoponeServerMatch scoponeMatch = null; //ScoponeMatch

        // GameId picks the collection: Burraco and Tressette explicitly, and any other value falls
        // through to the Scopone branch.
        if (e.GameId == GameIdType.Burraco)
        {
          // A new match is initialized before its type and set type are applied. A restored one is
          // rebuilt around its stored integer MatchID and initialized after its settings are set.
          if (e.IsRestored == false) {
            match = new ServerMatch((ServerSession)session, this);
            match.Initialize();

            match.MatchType = e.MatchType;
            match.SetMatchSetType(e.MatchSetType);
            match.AllowObservers = e.AllowObservers;
          }
          else {
            match = new ServerMatch(e.MatchID, (ServerSession)session, this);

            match.SetMatchSetType(e.MatchSetType);
            match.AllowObservers = e.AllowObservers;
            match.Initialize();
          }

          // Tournament and timing settings are applied on both the new and the restored path.
          match.TorneoID = e.TorneoID;
          match.SfidaID = e.SfidaID;

          match.DurataTurno = e.DurataTurno;
          match.TimeLessFourCards = e.TimeLessFourCards;
          match.TimeLessTenCards = e.TimeLessTenCards;
          match.TimeMoreTenCards = e.TimeMoreTenCards;

          match.TorneoTipologia = e.TorneoTipologia;

          this.matches.AddMatch(match);
        }

        else if (e.GameId == GameIdType.Tressette)
        {
          // Mirrors the Burraco branch, using TressetteServerMatch.
          if (e.IsRestored == false) {
            tressetteMatch = new TressetteServerMatch((ServerSession)session, this);
            tressetteMatch.Initialize();

            tressetteMatch.MatchType = e.MatchType;
            tressetteMatch.SetMatchSetType(e.MatchSetType);
            tressetteMatch.AllowObservers = e.AllowObservers;
          }
          else {
            tressetteMatch = new TressetteServerMatch(e.MatchID, (ServerSession)session, this);
            tressetteMatch.AllowObservers = e.AllowObservers;
            tressetteMatch.Initialize();
          }

          tressetteMatch.TorneoID = e.TorneoID;
          tressetteMatch.SfidaID = e.SfidaID;

          tressetteMatch.DurataTurno = e.DurataTurno;
          tressetteMatch.TimeLessFourCards = e.TimeLessFourCards;
          tressetteMatch.TimeLessTenCards = e.TimeLessTenCards;
          tressetteMatch.TimeMoreTenCards = e.TimeMoreTenCards;

          tressetteMatch.TorneoTipologia = e.TorneoTipologia;

          tressetteMatches.AddMatch(tressetteMatch);
        }
        else
        {

          // Mirrors the Burraco branch, using ScoponeServerMatch.
          if (e.IsRestored == false) {
            scoponeMatch = new ScoponeServerMatch((ServerSession)session, this);
            scoponeMatch.Initialize();

            scoponeMatch.MatchType = e.MatchType;
            scoponeMatch.SetMatchSetType(e.MatchSetType);
            scoponeMatch.AllowObservers = e.AllowObservers;
          }
          else
          {
            scoponeMatch = new ScoponeServerMatch(e.MatchID, (ServerSession)session, this);
            scoponeMatch.AllowObservers = e.AllowObservers;
            scoponeMatch.Initialize();
          }

          scoponeMatch.TorneoID = e.TorneoID;
          scoponeMatch.SfidaID = e.SfidaID;

          scoponeMatch.DurataTurno = e.DurataTurno;
          scoponeMatch.TimeLessFourCards = e.TimeLessFourCards;
          scoponeMatch.TimeLessTenCards = e.TimeLessTenCards;
          scoponeMatch.TimeMoreTenCards = e.TimeMoreTenCards;

          scoponeMatch.TorneoTipologia = e.TorneoTipologia;

          this.scoponeMatches.AddMatch(scoponeMatch);
        }
      }

      // The base implementation runs even when the id was already present.
      base.OnMatchCreated (e);
    }

    /// <summary>
    /// Tressette is chosen by channel name, Scopone by membership, and Burraco otherwise. Each
    /// match is removed from its collection before Destroy is called on it, and an unknown id
    /// changes nothing here.
    /// </summary>
    protected override void OnMatchDestroyed(MatchEventArgs e)
    {
      // ToLower makes the name test case-insensitive, so a channel named Tressette also takes this
      // branch.
      if (this.matchChannelName.ToLower() == "tressette")
      {
        if (this.tressetteMatches.ContainsMatch(e.MatchId))
        {
          TressetteIMatch match = (TressetteIMatch)this.tressetteMatches.GetMatchById(e.MatchId);

          this.tressetteMatches.RemoveMatch(e.MatchId);

          match.Destroy();
        }
      }
      else if (this.scoponeMatches.ContainsMatch(e.MatchId))
      {
        ScoponeIMatch match = this.scoponeMatches.GetMatchById(e.MatchId);

        this.scoponeMatches.RemoveMatch(e.MatchId);

        match.Destroy();
      }
      else
      {
        if (this.matches.ContainsMatch(e.MatchId))
        {
          IMatch match = (IMatch)this.matches.GetMatchById(e.MatchId);

          this.matches.RemoveMatch(e.MatchId);

          match.Destroy();
        }
      }

      base.OnMatchDestroyed (e);
    }

    /// <summary>
    /// A duplicate join leaves the list unchanged; the add itself happens while holding a lock on
    /// the list.
    /// </summary>
    protected override void OnPlayerJoinedChannel(PlayerEventArgs e)
    {
      if (!this.players.Contains(e.UserId))
      {
        Monitor.Enter(this.players);

        this.players.Add(e.UserId);

        Monitor.Exit(this.players);
      }

      base.OnPlayerJoinedChannel(e);
    }

    /// <summary>
    /// Removes the id only when present, so a second leave for the same user has no further effect
    /// on the list.
    /// </summary>
    protected override void OnPlayerLeavedChannel(PlayerEventArgs e)
    {
      if (this.players.Contains(e.UserId))
      {
        Monitor.Enter(this.players);

        this.players.Remove(e.UserId);

        Monitor.Exit(this.players);
      }

      base.OnPlayerLeavedChannel(e);
    }

    /// <summary>
    /// The message handlers pass each message straight to the matching Process method.
    /// </summary>
    private void channel_CommandMessageReceived(object sender, MessageEventArgs e)
    {
      IMessage message = e.Message;

      this.ProcessCommandMessage(message);
    }

    private void channel_DocumentMessageReceived(object sender, MessageEventArgs e)
    {
      IMessage message = e.Message;

      this.ProcessDocumentMessage(message);
    }

    private void channel_EventMessageReceived(object sender, MessageEventArgs e)
    {
      IMessage message = e.Message;

      this.ProcessEventMessage(message);
    }

    private void channel_ErrorMessageReceived(object sender, MessageEventArgs e)
    {
      IMessage message = e.Message;
    }

    protected override void ProcessEventMessage(IMessage eventMessage)
    {
      Guid matchId = Guid.Empty;
      Guid userId = Guid.Empty;
      string errorText = string.Empty;

      int eventCode = eventMessage.Code;
    }

    /// <summary>
    /// Handles two command codes and ignores any other. Each reply is a Document message that
    /// reuses the request's code, is addressed back to the sender and is correlated to the
    /// request's MessageId.
    /// </summary>
    protected override void ProcessCommandMessage(IMessage commandMessage)
    {
      Guid userId = Guid.Empty;
      string username = string.Empty;

      int commandCode = commandMessage.Code;


      switch (commandCode)
      {
        case 2030:
          List<Guid> matchList = null;
          ServerMatch match = null;
          TressetteServerMatch tressetteMatch = null;

          // Fills matchList with the match ids the request asks about.
          GameProtocolMessageInterpreter.ParseCommandMessageQueryMatchInfo(commandMessage,
            out matchList);

          IMessage matchInfo = new Message(MessageTypes.Document, 2030);
          matchInfo.ContainerId = this.channel.UniqueId;
          matchInfo.CorrelationId = commandMessage.MessageId;
          matchInfo.DestinationId = commandMessage.SenderId;

          StringBuilder matchListDoc = new StringBuilder();

          // Ids with no match in the chosen collection are skipped, so an unknown id adds nothing
          // and an empty list yields an empty body.
          foreach (Guid mGuid in matchList)
          {
            // The channel name, not the match, picks the collection: "scopone" reads Scopone
            // matches, "tressette" reads Tressette matches, and any other name reads Burraco
            // matches.
            if (this.matchChannelName.ToLower() == "scopone")
            {
              ScoponeServerMatch scoponeMatch = (ScoponeServerMatch)this.GetScoponeMatchById(mGuid);
              if (scoponeMatch != null)
                matchListDoc.Append(scoponeMatch.GetMatchDetails());
            }
            else if (this.matchChannelName.ToLower() != "tressette")
            {
              match = (ServerMatch)this.GetMatchById(mGuid);
              if (match != null)
                matchListDoc.Append(match.GetMatchDetails());
            }
            else
            {
              tressetteMatch = (TressetteServerMatch)this.GetTressetteMatchById(mGuid);
              if (tressetteMatch != null)
                matchListDoc.Append(tressetteMatch.GetMatchDetails());
            }
          }

          matchInfo.Body = matchListDoc.ToString();
          this.channel.SendMessage(matchInfo);
          break;

        // Replies with the serialized MatchDetails of every match stored for the player; if the
        // user id is not found in PlayersDirectory, no reply is sent.
        case 2035:
          GameProtocolMessageInterpreter.ParseCommandMessageQueryPlayerStoredMatches(commandMessage,
            out userId);

          ServerPlayer serverPlayer = (ServerPlayer)this.GetPlayerById(userId);
          if (serverPlayer != null)
          {
            // Stored matches are keyed by the profile's ProviderUserKey, not by the player Guid.
            int userKey = serverPlayer.Profile.ProviderUserKey;
            ArrayList matchList2 = this.matchDataGateway.GetAllStoredMatches(userKey);

            IMessage matchInfo2 = new Message(MessageTypes.Document, 2035);
            matchInfo2.ContainerId = this.channel.UniqueId;
            matchInfo2.CorrelationId = commandMessage.MessageId;
            matchInfo2.DestinationId = commandMessage.SenderId;

            StringBuilder matchListDoc2 = new StringBuilder();

            foreach (MatchDetails m in matchList2)
              matchListDoc2.Append(m.Serialize());

            matchInfo2.Body = matchListDoc2.ToString();
            this.channel.SendMessage(matchInfo2);
          }
          break;
      }
    }

    protected override void ProcessDocumentMessage(IMessage documentMessage)
    {
      Guid userId = Guid.Empty;
      string username = string.Empty;

      int documentCode = documentMessage.Code;

      switch (documentCode)
      {
        // Code 3008 is chat. The message is relayed unchanged to everyone on the channel, then the
        // chat event is raised with the sender's id and name from PlayersDirectory, so the sender
        // must be listed there.
        case 3008:
          IPlayer player = this.GetPlayerById(documentMessage.SenderId);
          this.channel.SendMessageToAll(documentMessage);

          ChatMessageEventArgs chatMessageEventArgs = new ChatMessageEventArgs(player.PlayerId, player.Username, documentMessage.Body);

          OnChatMessageReceived(chatMessageEventArgs);
          break;
      }
    }


    #region IGameSession Members

    public override void Initialize()
    {

    }

    /// <summary>
    /// Forgets all player ids, then destroys the underlying channel.
    /// </summary>
    public override void Destroy()
    {
      this.players.Clear();

      this.channel.Destroy();
    }

    /// <summary>
    /// Creates a non-tournament match whose metadata carries matchID -1, torneo, sfida and
    /// tipologia 0, and 120 for each timing value. The session is created first because
    /// OnMatchCreated fetches it by the returned id.
    /// </summary>
    public override Guid CreateMatch(string matchName, MatchType matchType, MatchSetType matchSetType, bool allowObservers, GameIdType gameId)
    {
      Guid sessionId = this.channel.CreateSession(matchName,
        this.messageFactory.FormatMatchMetadata(matchType, matchSetType, allowObservers, -1, 0, 0, 120, 120, 120, 120, 0, gameId));

      MatchEventArgs matchEventArgs = new MatchEventArgs(sessionId, matchName, matchType, matchSetType, allowObservers, -1);
      matchEventArgs.GameId = gameId;

      this.OnMatchCreated(matchEventArgs);

      return sessionId;
    }

    /// <summary>
    /// Tournament overload, always Burraco; the same values go into both the session metadata and
    /// the args passed to OnMatchCreated.
    /// </summary>
    public override Guid CreateMatch(string matchName, MatchType matchType, MatchSetType matchSetType, 
  bool allowObservers, int torneoID, int sfidaID, int durataTurno, int timeLessFourCards, int timeLessTenCards, int timeMoreTenCards,
  int torneoTipologia)
    {
      Guid sessionId = this.channel.CreateSession(matchName,
        this.messageFactory.FormatMatchMetadata(matchType, matchSetType, allowObservers, -1, torneoID, sfidaID, durataTurno,
        timeLessFourCards, timeLessTenCards, timeMoreTenCards, torneoTipologia, GameIdType.Burraco));

      MatchEventArgs matchEventArgs = new MatchEventArgs(sessionId, matchName);

      matchEventArgs.TorneoID = torneoID;
      matchEventArgs.SfidaID = sfidaID;
      matchEventArgs.DurataTurno = durataTurno;
      matchEventArgs.TimeLessFourCards = timeLessFourCards;
      matchEventArgs.TimeLessTenCards = timeLessTenCards;
      matchEventArgs.TimeMoreTenCards = timeMoreTenCards;
      matchEventArgs.TorneoTipologia = torneoTipologia;
      matchEventArgs.GameId = GameIdType.Burraco;

      this.OnMatchCreated(matchEventArgs);

      return sessionId;
    }

    public override void DestroyMatch(Guid matchId)
    {
      IMatch match = matches.GetMatchById(matchId);

      // The session's destroyed event lets OnMatchDestroyed find the match and destroy it, so the
      // session goes first.
      this.channel.DestroySession(matchId);

      // Removal is attempted in all three collections because the id alone does not say which game
      // the match belongs to.
      this.matches.RemoveMatch(matchId);
      this.tressetteMatches.RemoveMatch(matchId);
      this.scoponeMatches.RemoveMatch(matchId);
    }

    /// <summary>
    /// Player lookups go through the shared PlayersDirectory, while this channel keeps only ids.
    /// </summary>
    public override IPlayer GetPlayerById(Guid playerId)
    {
      return PlayersDirectory.GetPlayerById(playerId);
    }

    public override Guid GetPlayerId(string username)
    {
      return PlayersDirectory.GetPlayerId(username);
    }

    /// <summary>
    /// Checks only this channel's id list, not the directory.
    /// </summary>
    public override bool IsPlayerInMatchChannel(Guid playerId)
    {
      return this.players.Contains(playerId);
    }

    /// <summary>
    /// Resolves this channel's ids to players through the directory.
    /// </summary>
    public override PlayersCollection GetPlayers()
    {
      return PlayersDirectory.GetPlayers(this.players);
    }

    /// <summary>
    /// Returns the Burraco collection only; Tressette and Scopone matches are reached through their
    /// own getters.
    /// </summary>
    public override MatchCollection GetMatches()
    {
      return this.matches;
    }

    /// <summary>
    /// The players list is updated by the UserJoinedChannel handler, not here.
    /// </summary>
    public override void JoinMatchChannel(Guid playerId, string username)
    {
      this.channel.JoinChannel(playerId, username);
    }

    public override void LeaveMatchChannel(Guid playerId)
    {
      this.channel.LeaveChannel(playerId);
    }

    public override IMatch GetMatchById(Guid matchId)
    {
      IMatch match = this.matches.GetMatchById(matchId);

      return match;
    }


    public override TressetteIMatch GetTressetteMatchById(Guid matchId)
    {
      TressetteIMatch match = this.tressetteMatches.GetMatchById(matchId);

      return match;
    }

    public override ScoponeIMatch GetScoponeMatchById(Guid matchId)
    {
      logger.Warn("----------------> Matches :" + scoponeMatches.Count);
      ScoponeIMatch match = this.scoponeMatches.GetMatchById(matchId);

      return match;
    }

    /// <summary>
    /// Searches Burraco matches by name only.
    /// </summary>
    public override Guid GetMatchId(string matchName)
    {
      return this.matches.GetMatchId(matchName);
    }

    /// <summary>
    /// Uses the same 3008 code as incoming chat and sends to every user on the channel.
    /// </summary>
    public override void SendChatMessage(string message)
    {
      IMessage chatMessage  = new Message(MessageTypes.Document, 3008);

      chatMessage.Body = message;

      this.channel.SendMessageToAll(chatMessage);
    }

    public void SendMessageToAll(IMessage message)
    {
      this.channel.SendMessageToAll(message);
    }

    #endregion

    /// <summary>
    /// Builds one score element per ranking row, compresses the text and broadcasts it as event
    /// 1030. Afterwards it marks the turno concluded in storage once Turno.IsCompleted reports it
    /// done.
    /// </summary>
    public void UpdateTorneoStats(int torneoID, int turno, int torneoTipologia)
    {
      DataTable dt;

      if (torneoTipologia == 1)
        dt = TorneoClassifica.GetDTClassificaUCT(torneoID);
      else
        dt = TorneoClassifica.GetDTClassifica(torneoID);


      StringBuilder emacdoc = new StringBuilder();


      for (int i = 0; i < dt.Rows.Count; i++)
      {
        DataRow dr = dt.Rows[i];

        // For tipologia 1, coppia is the row's username and girone is always 0. Otherwise coppia
        // joins usernameI and usernameII with a hyphen and girone comes from the row. For example,
        // a, b, turno 3, vp 12, risultato 5, girone 2 gives <score coppia="a-b" pg="3" vp="12"
        // risultato="5" girone="2" />.
        if (torneoTipologia == 1)
          emacdoc.AppendFormat("<score coppia=\"{0}\" pg=\"{1}\" vp=\"{2}\" risultato=\"{3}\" girone=\"{4}\" />",
            dr["username"], turno, dr["vp"], dr["risultato"], 0);
        else
          emacdoc.AppendFormat("<score coppia=\"{0}\" pg=\"{1}\" vp=\"{2}\" risultato=\"{3}\" girone=\"{4}\" />",
            dr["usernameI"] + "-" + dr["usernameII"], turno, dr["vp"], dr["risultato"], dr["girone"]);
      }

      // The whole concatenated document is compressed into one string before it becomes the event
      // body.
      string compressedDoc = pelvibex.ZipLib.GetCompressedString(emacdoc.ToString());

      IMessage m = new Message(MessageTypes.Event, 1030);

      m.Body = compressedDoc;

      // INVIA IL MESSAGGIO
      this.SendMessageToAll(m);

      // AGGIORNA IL TURNO
      if (Turno.IsCompleted(turno, torneoID))
      {
        // Marks the stored turno concluded and saves it, then lets Torneo.IsCompleted check the
        // tournament with the same id.
        Turno t = Turno.GetItem(turno, torneoID);

        t.TurnoConcluso = Turno.TurnoStato.Concluso;
        t.Update();

        Torneo.IsCompleted(torneoID);
      }
    }

    /// <summary>
    /// Starts the last turno in c.Turni with one four-player Burraco match per sfida, optional
    /// identical deals, and seat invitations to both coppie. Each sfida is then saved as InCorso,
    /// and a fresh one-second turno timer starts last.
    /// </summary>
    public void StartTurno(int torneoID, int turnoID)
    {
      Torneo t = Torneo.GetItem(torneoID);
      TorneoClassifica c = TorneoClassifica.GetItem(torneoID);
      Turno turno = c.Turni[c.Turni.Count - 1];

      Collection<Coppia> lstCoppia;

      MatchSetType matchSetType = MatchSetType.DueSet;
      // The value GetNMTByID returns is cast straight to MatchSetType, replacing the DueSet
      // default.
      int ModoNumeroMani = Torneo.GetNMTByID(t.NMT);
      matchSetType = (MatchSetType)ModoNumeroMani;

      Guid sessionID = Guid.Empty;
      ServerMatch match;
      int ramoID = 0;

      // Only for tipologia 1 does the coppia lookup use the turno id; otherwise ramoID stays 0.
      if (t.TorneoTipologia == 1)
        ramoID = turno.TurnoID;


      // PER LA STESSA CAPO MANO
      Card[] top = new Card[11];
      // Three deals of 11-card arrays, each holding two pozzetti and four hands, plus a CardStack
      // snapshot per deal of what remains in the deck.
      Card[] bottom = new Card[11];
      Card[] ss = new Card[11];
      Card[] sd = new Card[11];
      Card[] cs = new Card[11];
      Card[] cd = new Card[11];

      CardStack cstack = new CardStack();


      Card[] top1 = new Card[11];
      Card[] bottom1 = new Card[11];
      Card[] ss1 = new Card[11];
      Card[] sd1 = new Card[11];
      Card[] cs1 = new Card[11];
      Card[] cd1 = new Card[11];

      CardStack cstack1 = new CardStack();


      Card[] top2 = new Card[11];
      Card[] bottom2 = new Card[11];
      Card[] ss2 = new Card[11];
      Card[] sd2 = new Card[11];
      Card[] cs2 = new Card[11];
      Card[] cd2 = new Card[11];

      CardStack cstack2 = new CardStack();


      // Tables are created in Sfide order, so the first sfida's match is the one used to prepare
      // the shared deals.
      for (int i = 0; i < turno.Sfide.Count; i++)
      {
        int tavNumero = turno.Sfide[i].TavoloNumero;

        sessionID = this.CreateMatch("Tavolo N° " + tavNumero, MatchType.FourPlayer, matchSetType, true,
          t.TorneoID, turno.Sfide[i].SfidaID, t.DurataTurno, t.TimeLessFourCards, t.TimeLessTenCards, t.TimeMoreTenCards,
          t.TorneoTipologia);
        match = (ServerMatch)this.GetMatchById(sessionID);



        // For an identical-cards turno, the first match deals three times, calling
        // RecreateMatchStructures before each deal and shuffling 1, 3 and 4 times. Each time it
        // copies the rest of its deck by passing Serialize output into Deserialize.
        if (turno.CarteUguali == 1 && i == 0)
        {


          // SESIONE 1
          match.RecreateMatchStructures();

          match.PlayingCardStack.Shuffle();

          match.PlayingCardStack.Cut();
          match.PlayingCardStack.GetPozzetti(out top, 11, out bottom, 11);
          match.PlayingCardStack.GetCardSets(out ss, out sd, out cs, out cd, 11);

          cstack.Deserialize(match.PlayingCardStack.Serialize());




          // SESIONE 2
          match.RecreateMatchStructures();

          match.PlayingCardStack.Shuffle();
          match.PlayingCardStack.Shuffle();
          match.PlayingCardStack.Shuffle();

          match.PlayingCardStack.Cut();
          match.PlayingCardStack.GetPozzetti(out top1, 11, out bottom1, 11);
          match.PlayingCardStack.GetCardSets(out ss1, out sd1, out cs1, out cd1, 11);

          cstack1.Deserialize(match.PlayingCardStack.Serialize());




          // SESSIONE 3
          match.RecreateMatchStructures();

          match.PlayingCardStack.Shuffle();
          match.PlayingCardStack.Shuffle();
          match.PlayingCardStack.Shuffle();
          match.PlayingCardStack.Shuffle();

          match.PlayingCardStack.Cut();
          match.PlayingCardStack.GetPozzetti(out top2, 11, out bottom2, 11);
          match.PlayingCardStack.GetCardSets(out ss2, out sd2, out cs2, out cd2, 11);

          cstack2.Deserialize(match.PlayingCardStack.Serialize());

          new CardSet(ss);
          new CardSet(ss1);
          new CardSet(ss2);
        }

        // Every match of the turno, the first included, gets these arrays. Arrays are references,
        // so all matches share the same Card[] objects, while each match gets its own CardStack
        // rebuilt from the snapshots.
        if (turno.CarteUguali == 1)
        {
          match.isCarteUgualiTurno = true;
          match.cu_bottomPozzetto = bottom;
          match.cu_topPozzetto = top;
          match.cu_firstCardSet = ss;
          match.cu_secondCardSet = sd;
          match.cu_thirdCardSet = cs;
          match.cu_fourthCardSet = cd;

          match.cu_bottomPozzetto1 = bottom1;
          match.cu_topPozzetto1 = top1;
          match.cu_firstCardSet1 = ss1;
          match.cu_secondCardSet1 = sd1;
          match.cu_thirdCardSet1 = cs1;
          match.cu_fourthCardSet1 = cd1;

          match.cu_bottomPozzetto2 = bottom2;
          match.cu_topPozzetto2 = top2;
          match.cu_firstCardSet2 = ss2;
          match.cu_secondCardSet2 = sd2;
          match.cu_thirdCardSet2 = cs2;
          match.cu_fourthCardSet2 = cd2;


          match.cu_playingCardStack = new CardStack();
          match.cu_playingCardStack.Deserialize(cstack.Serialize());

          match.cu_playingCardStack1 = new CardStack();
          match.cu_playingCardStack1.Deserialize(cstack1.Serialize());

          match.cu_playingCardStack2 = new CardStack();
          match.cu_playingCardStack2.Deserialize(cstack2.Serialize());
        }




        // COPPIA 1 (NORD-SUD)

        lstCoppia = Coppia.GetCoppiaCognomiClass(torneoID, turno.Sfide[i].Coppia1Numero, ramoID);
        // Coppia1 takes Nord and Sud, and Coppia2 takes Est and Ovest. Only the first entry of
        // each Coppia lookup is used, and usernames are resolved to Guids through
        // PlayersDirectory.
        this.MatchCalls(sessionID, this.GetPlayerId(lstCoppia[0].UsernameI), OnTablePosition.Nord);
        this.MatchCalls(sessionID, this.GetPlayerId(lstCoppia[0].UsernameII), OnTablePosition.Sud);


        // COPPIA 2 (EST-OVEST)
        lstCoppia = Coppia.GetCoppiaCognomiClass(torneoID, turno.Sfide[i].Coppia2Numero, ramoID);
        this.MatchCalls(sessionID, this.GetPlayerId(lstCoppia[0].UsernameI), OnTablePosition.Est);
        this.MatchCalls(sessionID, this.GetPlayerId(lstCoppia[0].UsernameII), OnTablePosition.Ovest);


        // AGGIORNA LO STATO DELLA SFIDA
        turno.Sfide[i].Stato = Sfida.SfidaStato.InCorso;
        // The sfida is saved as InCorso right after its four invitations are sent.
        turno.Sfide[i].Update();
      }



      // On the first StartTurno, turnoTimer is still null and this access throws, which the empty
      // catch absorbs. On later calls it detaches the handler from the previous timer, so that
      // timer's ticks no longer reach OnTurnoTimerElapsed.
      try {
        turnoTimer.Elapsed -= new ElapsedEventHandler(OnTurnoTimerElapsed);
      } catch { }

      this.durataTurno = t.DurataTurno;

      // The new timer ticks every second with AutoReset, so turnoElapsedTime counts seconds from
      // 0; for example, DurataTurno 1800 triggers CloseMatches after about 30 minutes.
      turnoTimer = new System.Timers.Timer();
      turnoTimer.Interval = 1000;
      turnoTimer.Enabled = false;
      turnoTimer.AutoReset = true;
      turnoTimer.Elapsed += new ElapsedEventHandler(OnTurnoTimerElapsed);
      turnoElapsedTime = 0;

      turnoTimer.Enabled = true;
      turnoTimer.Start();
    }

    // INVITA I GIOCATORI A SEDERSI
    private void MatchCalls(Guid matchGuid, Guid playerGuid, OnTablePosition position)
    {
      // Event 1029 goes to a single player and names the match and seat. The body is two XML
      // fragments, matchguid and position, with the position as the enum's integer value.
      IMessage call = new Message(MessageTypes.Event, 1029);
      call.DestinationId = playerGuid;

      StringBuilder play = new StringBuilder();
      play.AppendFormat("<matchguid>{0}</matchguid>", matchGuid);
      play.AppendFormat("<position>{0}</position>", (int)position);

      call.Body = play.ToString();

      this.channel.SendMessage(call);
    }

    /// <summary>
    /// Runs once per second on a thread-pool thread. When the counter reaches durataTurno, the
    /// timer stops and CloseMatches runs; any exception also stops the timer, without closing
    /// matches.
    /// </summary>
    private void OnTurnoTimerElapsed(object sender, ElapsedEventArgs e)
    {
      try
      {
        turnoElapsedTime += 1;
        int tempoRimasto = Math.Abs(durataTurno - turnoElapsedTime);

        if (turnoElapsedTime >= durataTurno)
        {
          turnoTimer.Stop();
          turnoTimer.Enabled = false;
          CloseMatches();
        }
      }
      catch (Exception)
      {
        turnoTimer.Stop();
        turnoTimer.Enabled = false;
      }
    }

    /// <summary>
    /// Sets lastTurn and resets playedCount to 0 on every Burraco match not already flagged,
    /// leaving flagged ones as they are. It then detaches the tick handler so no further tick
    /// reaches this channel.
    /// </summary>
    private void CloseMatches()
    {
      ServerMatch match = null;

      foreach (IMatch item in this.matches.GetMatches())
      {
        match = (ServerMatch)item;

        if (match.lastTurn == false)
        {
          match.lastTurn = true;
          match.playedCount = 0;
        }
        
      }

      turnoTimer.Elapsed -= new ElapsedEventHandler(OnTurnoTimerElapsed);
    }

  }
}
