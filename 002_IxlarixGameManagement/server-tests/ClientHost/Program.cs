using System;
using System.Collections;
using System.Collections.Generic;
using System.Threading;
using Ixlarix.CommunicationLayer;
using Ixlarix.CommunicationLayer.Client;
using Ixlarix.GameManagement;
using Ixlarix.GameManagement.Client;
using Ixlarix.GameManagement.RuleEngine;
using Ixlarix.GameManagement.Scopone.RuleEngine;
using Ixlarix.GameManagement.Scopone.Types;
using Ixlarix.GameManagement.Tressette.RuleEngine;
using Ixlarix.GameManagement.Tressette.Types;
using Ixlarix.GameManagement.Types;

/// <summary>
/// Test helper: one client of the game server in its own process (the MessageDispatcher is
/// process-wide), joined as the client program joins it; prints what it sees one line at a time
/// and takes commands from its standard input.
///   ClientHost PORT VERSION USERNAME PASSWORD   (USERNAME "-": the handshake only)
/// At a table it plays as the client window does: each command is one call of the game's client
/// match, and each event the match raises is one line (the rules stay 002's).
/// </summary>
static class Program
{
    static ClientEndPoint endPoint;
    static ClientMatchChannelContainer container;
    static MatchChannelCollection rooms;
    static string username;

    static int Main(string[] args)
    {
        // never outlive the test that started it (ten minutes leave time for a hand by hand)
        new Thread(() => { Thread.Sleep(600000); Environment.Exit(3); }) { IsBackground = true }.Start();
        try
        {
            Run(int.Parse(args[0]), args[1], args[2], args[3]);
        }
        catch (Exception e)
        {
            Say("exception " + e.GetType().Name + " " + e.Message.Replace('\n', ' '));
        }
        Environment.Exit(0);
        return 0;
    }

    static void Say(string line)
    {
        Console.WriteLine(line);
    }

    static void Run(int port, string version, string name, string password)
    {
        username = name;
        endPoint = new ClientEndPoint("127.0.0.1", port, port, 30);
        endPoint.ClientVersion = version;
        ManualResetEvent connected = new ManualResetEvent(false);
        endPoint.Connected += (s, e) => { Say("handshake " + e.Response); connected.Set(); };
        endPoint.Error += (s, e) => { Say("error " + e.ErrMsg); connected.Set(); };
        // one dispatch thread: the events of a table are handled in the order the server sent them
        MessageDispatcher.Initialize(endPoint, 1);
        endPoint.Initialize();
        endPoint.Connect();
        if (!connected.WaitOne(30000) || username == "-")
        {
            Console.ReadLine();
            return;
        }

        container = new ClientMatchChannelContainer();
        container.PlayerConnected += (s, e) => { Say("connected " + e.Username); Hook(e.UserId); };
        container.PlayerDisconnected += (s, e) => Say("disconnected " + e.Username);
        container.ChatMessageReceived += (s, e) => Say("chat " + e.Username + " " + e.Message);
        container.Initialize();

        CommProtocolStatusCodes status;
        UserRole role;
        container.Connect(endPoint.ID, username, password, out status, out role);
        Say("login " + (int)status + " " + (int)role);
        if (status != CommProtocolStatusCodes.OK && status != CommProtocolStatusCodes.FreeRoomAccess)
        {
            Console.ReadLine();
            return;
        }
        // a user who logged in while this one did is in the list, and is not announced again
        foreach (IPlayer player in Online())
        {
            Hook(player.PlayerId);
            if (player.PlayerId != endPoint.ID)
                Say("connected " + player.Username);
        }
        rooms = container.GetMatchChannels();
        Say("ready");

        string line;
        while ((line = Console.ReadLine()) != null)
        {
            // a command, then its arguments; the last one is the rest of the line (a message)
            string[] command = line.Split(new char[] { ' ' }, line.StartsWith("chat ") ? 2 : 3);
            switch (command[0])
            {
                case "users":
                    Users();
                    break;
                case "rooms":
                    Rooms();
                    break;
                case "join":
                    Room(command[1]).JoinMatchChannel(endPoint.ID, username);
                    Say("in " + command[1] + " " + Names(Room(command[1]).GetPlayers()));
                    break;
                case "leave":
                    Room(command[1]).LeaveMatchChannel(endPoint.ID);
                    Say("out " + command[1] + " " + Names(Room(command[1]).GetPlayers()));
                    break;
                case "chat":
                    container.SendChatMessage(command[1]);
                    break;
                case "roomchat":
                    Room(command[1]).SendChatMessage(command[2]);
                    break;
                case "private":
                    ((ClientPlayer)container.GetPlayerByUsername(command[1])).SendUserPrivateMessage(command[2]);
                    break;
                case "trill":
                    ((ClientPlayer)container.GetPlayerByUsername(command[1])).SendTrillMessage(command[2]);
                    break;
                case "table":
                    Room(command[1]).CreateMatch(command[2], MatchType.FourPlayer, MatchSetType.DueSet, true, GameIdType.Burraco);
                    break;
                case "create":
                    // create ROOM NAME GAME TYPE SETTYPE OBSERVERS, as the create dialogs give them
                    string[] create = command[2].Split(' ');
                    ids.Remove(create[0]);
                    Room(command[1]).CreateMatch(create[0], (MatchType)Enum.Parse(typeof(MatchType), create[2]),
                        (MatchSetType)Enum.Parse(typeof(MatchSetType), create[3]), bool.Parse(create[4]), (GameIdType)Enum.Parse(typeof(GameIdType), create[1]));
                    // the next command (a seat) waits for the table's event to this client
                    for (int wait = 0; wait < 200 && !ids.ContainsKey(create[0]); wait++)
                        Thread.Sleep(50);
                    break;
                case "sit":
                    // sit ROOM NAME [POSITION]: joins the table, then asks for the seat
                    string[] sit = command[2].Split(' ');
                    Sit(command[1], sit[0], sit.Length > 1 ? sit[1] : null);
                    break;
                case "observe":
                    Sit(command[1], command[2], "observe");
                    break;
                case "ready":
                case "start":
                case "draw":
                case "takediscards":
                case "pozzetto":
                case "putdown":
                case "discard":
                case "play":
                case "hand":
                case "legal":
                case "score":
                    Play(command[0], command.Length > 1 ? command[1] + (command.Length > 2 ? " " + command[2] : "") : "");
                    break;
                case "status":
                    string[] tableStatus = command[2].Split(' ');
                    Table(command[1], tableStatus[0]).ChangeStatus(endPoint.ID, (PlayerPersonalStatus)Enum.Parse(typeof(PlayerPersonalStatus), tableStatus[1]));
                    break;
                case "tableinfo":
                    ClientMatchChannel room = Room(command[1]);
                    ClientMatch table = Table(command[1], command[2]);
                    room.QueryMatchInfo(new List<Guid> { table.MatchId });
                    Say("tableinfo " + table.MatchName + " " + table.MatchType + " " + table.MatchSetType + " " + table.AllowObservers);
                    break;
                case "tables":
                    Tables(Room(command[1]));
                    break;
                case "profile":
                    ClientPlayerProfile own = (ClientPlayerProfile)container.GetPlayerById(endPoint.ID).GetProfile();
                    Say("profile " + own.Username + " " + own.ProviderUserKey + " " + own.Gender);
                    ClientPlayerProfile other = container.GetPlayerProfile(container.GetPlayerId(command[1]));
                    Say("read " + command[1] + " " + other.ProviderUserKey + " " + other.Gender);
                    break;
                case "friends":
                    Say("friends " + Join(container.GetPlayerFriendsList(endPoint.ID)));
                    Say("blacklist " + Join(container.GetPlayerBlackList(endPoint.ID)));
                    break;
                case "sponsors":
                    List<string> sponsors = new List<string>();
                    foreach (Sponsor sponsor in container.GetSponsorsList(endPoint.ID))
                        sponsors.Add(sponsor.Nome);
                    Say("sponsors " + string.Join(",", sponsors.ToArray()));
                    break;
                // the tournament's commands, as the client's "Gestisci torneo" sends them
                case "torneo":
                    // torneo ID: the tournament's status, and its round started when it can start
                    int turnoID;
                    string metadata;
                    int stato = container.ChannelContainer.GetStatusTorneoAndStart(username, true, int.Parse(command[1]), out turnoID, out metadata);
                    Say("torneo " + stato + " " + turnoID + " " + metadata);
                    break;
                case "assenti":
                    // assenti ID TRILLONLY: the absent players removed (False), or only called by a trill (True)
                    stato = container.ChannelContainer.TorneoEliminaAssenti(username, int.Parse(command[1]), bool.Parse(command[2]), out metadata);
                    Say("assenti " + stato + " " + metadata);
                    break;
                // suspended and stored matches, a lost connection, abandons
                case "suspend":
                case "abandon":
                case "technical":
                case "noreason":
                case "answer":
                case "leavetable":
                case "stored":
                case "resume":
                case "leaved":
                case "substitute":
                case "rejoin":
                    Stored(command[0], command.Length > 1 ? command[1] + (command.Length > 2 ? " " + command[2] : "") : "");
                    break;
                case "quit":
                    container.Disconnect(endPoint.ID);
                    Say("bye");
                    return;
            }
        }
    }

    /// <summary>
    /// Tells of the private messages, trills and the match statuses that reach a player.
    /// </summary>
    static void Hook(Guid playerId)
    {
        ClientPlayer player = (ClientPlayer)container.GetPlayerById(playerId);
        if (player == null)
            return;
        player.UserPrivateMessageReceived += (s, e) => Say("private " + e.Username + " " + e.Message);
        player.TrillMessageReceived += (s, e) => Say("trill " + e.Username + " " + e.Message);
    }

    static ClientMatchChannel Room(string name)
    {
        ClientMatchChannel room = (ClientMatchChannel)rooms.GetMatchChannelById(rooms.GetMatchChannelId(name));
        if (!hooked.Contains(name))
        {
            hooked.Add(name);
            room.PlayerJoinedChannel += (s, e) => Say("joined " + name + " " + e.Username);
            room.PlayerLeavedChannel += (s, e) => Say("left " + name + " " + e.Username);
            room.ChatMessageReceived += (s, e) => Say("roomchat " + name + " " + e.Username + " " + e.Message);
            room.MatchCreated += (s, e) =>
            {
                games[e.MatchName] = e.GameId;
                ids[e.MatchName] = e.MatchId;
                Say("table " + name + " " + e.MatchName + " " + e.GameId + " " + e.MatchType + " " + e.MatchSetType + " " + e.AllowObservers);
                if (e.GameId == GameIdType.Burraco)
                    ((ClientMatch)room.GetMatchById(e.MatchId)).PlayerChangedStatus += (s2, e2) =>
                        Say("status " + e2.Username + " " + ((ClientPlayer)room.GetMatchById(e.MatchId).GetPlayerById(e2.UserId)).PlayerStatus);
            };
            // a seat taken at any table of the room, as the tables list shows it
            room.MatchStatusUpdated += (s, e) => Say("seat " + name + " " + e.Username + " " + e.Position);
            Torneo(room, name);
        }
        return room;
    }
    static List<string> hooked = new List<string>();

    /// <summary>
    /// A room's tournament events: the call to a table's seat (1029), taken as the client takes
    /// it, and the standings (1030) as they come.
    /// </summary>
    static void Torneo(ClientMatchChannel room, string name)
    {
        room.TorneoAddToMatch += (s, e) =>
        {
            string table = room.GetMatchById(e.MatchGuid).MatchName;
            string position = ((OnTablePosition)e.Position).ToString();
            Say("called " + table + " " + position);
            // off the network thread, which the seat's answer must reach
            new Thread(() => Sit(name, table, position)).Start();
        };
        room.UpdateTorneoStats += (s, text) => Say("standings " + text);
    }
    static Dictionary<string, GameIdType> games = new Dictionary<string, GameIdType>();
    static Dictionary<string, Guid> ids = new Dictionary<string, Guid>();

    static ClientMatch Table(string room, string name)
    {
        ClientMatchChannel channel = Room(room);
        return (ClientMatch)channel.GetMatchById(channel.GetMatchId(name));
    }

    // the table this client sits at or observes: a ClientMatch, TressetteClientMatch or
    // ScoponeClientMatch, whose commands and events have the same names
    static dynamic table;
    static GameIdType game;
    // the discards the player took this turn, which 002's rule reads
    static CardSet lastTaken = new CardSet();

    /// <summary>
    /// Joins a table of the room and takes the seat (Nord, Est, Sud, Ovest) or observes, hooking
    /// the match's events first.
    /// </summary>
    static void Sit(string roomName, string name, string position)
    {
        ClientMatchChannel room = Room(roomName);
        ClientPlayer own = (ClientPlayer)container.GetPlayerById(endPoint.ID);
        own.CardsReceived += (s, e) => Say("cards " + Cards(Hand()));
        own.CardReceivedFromStack += (s, e) => Say("drawn " + e.Card);
        own.PozzettoReceived += (s, e) => Say("pozzettocards " + Cards(Hand()));
        own.DiscardSetReceived += (s, e) => { lastTaken = e.CardSet; Say("discards " + Cards(e.CardSet.ListOfPlayingCards)); };
        game = games[name];
        dynamic m = game == GameIdType.Tressette ? room.GetTressetteMatchById(ids[name]) : game == GameIdType.Scopone ? (object)room.GetScoponeMatchById(ids[name]) : room.GetMatchById(ids[name]);
        table = m;
        m.PlayerSetPosition += new PlayerEventHandler((s, e) => Say("seated " + e.Username + " " + ((ClientPlayer)container.GetPlayerById(e.UserId)).TablePosition));
        m.PlayerObservingMatch += new PlayerEventHandler((s, e) => Say("observer " + e.Username));
        m.PlayerReadyToPlay += new PlayerEventHandler((s, e) => Say("isready " + e.Username));
        m.MatchStarted += new MatchEventHandler((s, e) => Say("started"));
        m.SetStarted += new SetEventHandler((s, e) => Say("set " + e.CurrentSet));
        m.PlayerTurnedFor += new PlayerEventHandler((s, e) => Say("turn " + e.Username));
        m.CardTakenFromStack += new CardStackEventHandler((s, e) => Say("drew " + e.Username));
        m.DiscardSetTaken += new CardSetEventHandler((s, e) => Say("tookdiscards " + e.Username));
        m.PozzettoTaken += new CardSetEventHandler((s, e) => Say("pozzetto " + e.Username));
        m.CardDiscarded += new CardEventHandler((s, e) => Say("discarded " + e.Username + " " + (e.Card ?? e.TressetteCard ?? (object)e.ScoponeCard).ToString().Trim()
            + (game == GameIdType.Tressette ? " " + e.DeclarationValue : "")));
        // Burraco: a set put down; Tressette: the trick's pile; Scopone: the taker's pile and its score
        m.CardSetPulledDown += new CardSetEventHandler((s, e) => Say("putdown " + e.Username + " " + (game == GameIdType.Scopone ? e.ScoponeCardSet.NumberOfCards + " " + e.ScoponeCardSet.Score
            : game == GameIdType.Tressette ? e.TressetteCardSet.NumberOfCards.ToString() : e.CardSet.NumberOfCards.ToString())));
        m.SetCompleted += new SetEventHandler((s, e) => Say("handscore " + table.NordSudScoreTable.TotalScore + " " + table.EstOvestScoreTable.TotalScore + " " + table.NordSudScore + " " + table.EstOvestScore));
        m.MatchCompleted += new MatchEventHandler((s, e) => Say("matchscore " + table.NordSudScore + " " + table.EstOvestScore));
        if (game == GameIdType.Burraco)
            m.PlayerWhoStartTurn += new PlayerEventHandler((s, e) => Say("dealer " + e.Username));
        HookStored(m);
        m.JoinMatch(endPoint.ID, username);
        if (position == "observe")
        {
            m.ObserveMatch(endPoint.ID);
            Say("observing " + name);
        }
        else if (position != null)
        {
            MatchSetPositionResult result;
            m.SetPlayerPosition(endPoint.ID, (OnTablePosition)Enum.Parse(typeof(OnTablePosition), position), out result);
            Say("seatresult " + result);
        }
    }

    /// <summary>
    /// A move at the table, sent through the game's client match as the window sends it; cards
    /// are named by their place in the hand that "hand" prints.
    /// </summary>
    static void Play(string move, string args)
    {
        ArrayList hand = Hand();
        string[] a = args.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
        switch (move)
        {
            case "ready":
                table.ReadyToPlay(endPoint.ID);
                break;
            case "start":
                table.StartToPlay(endPoint.ID);
                break;
            case "draw":
                table.TakeACardFromStack(endPoint.ID);
                break;
            case "takediscards":
                table.TakeDiscardCardSet(endPoint.ID);
                break;
            case "pozzetto":
                table.TakePozzetto(endPoint.ID);
                break;
            case "putdown":
                // putdown I J K: a new set of those cards of the hand, as 002's rule makes it
                List<Card> set = new List<Card>();
                foreach (string i in a)
                    set.Add((Card)hand[int.Parse(i)]);
                ClientPlayer own = (ClientPlayer)container.GetPlayerById(endPoint.ID);
                bool nordSud = own.TablePosition == OnTablePosition.Nord || own.TablePosition == OnTablePosition.Sud;
                ApplicatedRule rule = new ApplicatedRule(nordSud ? table.NSCardSetOnTable : table.EOCardSetOnTable, new CardSet(set.ToArray()),
                    own.PlayingCardSet, nordSud ? table.NordSudPozzettoTaken : table.EstOvestPozzettoTaken, lastTaken);
                if (rule.IsCorrect())
                    table.PullDownCardSet(endPoint.ID, rule.GetNewCardSet());
                else
                    Say("refused " + rule.GetErrorMessage());
                break;
            case "discard":
                lastTaken = new CardSet();
                table.DiscardCard(endPoint.ID, (Card)hand[int.Parse(a[0])]);
                break;
            case "play":
                // play I [DECLARATION]: Tressette (its declaration, Nessuna if none) and Scopone
                if (game == GameIdType.Tressette)
                    table.DiscardCard(endPoint.ID, (TressetteCard)hand[int.Parse(a[0])],
                        a.Length > 1 ? (DeclarationType)Enum.Parse(typeof(DeclarationType), a[1]) : DeclarationType.Nessuna);
                else
                    table.DiscardCard(endPoint.ID, (ScoponeCard)hand[int.Parse(a[0])]);
                break;
            case "hand":
                Say("hand " + Cards(hand));
                break;
            case "legal":
                // the places of the cards that 002's discard rule lets the player play now; for
                // Scopone each with the takes the engine offers on the table
                List<string> legal = new List<string>();
                for (int i = 0; i < hand.Count; i++)
                {
                    if (game == GameIdType.Tressette && !TressetteDiscardRule.CheckDiscard((TressetteCard)hand[i], table.DiscardCardSet, ((ClientPlayer)container.GetPlayerById(endPoint.ID)).TressettePlayingCardSet))
                        continue;
                    string takes = "";
                    if (game == GameIdType.Scopone)
                        foreach (ScoponeCardSet take in ScoponeDiscardRule.CheckDiscard((ScoponeCard)hand[i], table.DiscardCardSet.Clone()))
                            takes += "+" + Cards(take.ListOfPlayingCards).Replace(' ', '&');
                    legal.Add(i + takes);
                }
                Say("legal " + string.Join(" ", legal.ToArray()));
                break;
            case "score":
                // the score as the server keeps it, asked as an observer's window asks it
                table.UpdateMatchForObserver();
                Say("serverscore " + table.NordSudScore + " " + table.EstOvestScore);
                break;
        }
    }

    #region Suspended and stored matches, a lost connection, abandons

    /// <summary>
    /// Tells of the polls of the table, their results and the answers to this player's requests.
    /// </summary>
    static void HookStored(dynamic m)
    {
        m.PollRequested += new PollEventHandler((s, e) =>
        {
            List<string> answers = new List<string>();
            foreach (KeyValuePair<int, string> answer in e.AllowedResponses)
                answers.Add(answer.Key + "=" + answer.Value.Replace(' ', '_'));
            Say("poll " + string.Join(" ", answers.ToArray()) + " " + e.Question);
        });
        m.PollCompleted += new PollEventHandler((s, e) => Say("pollresult " + e.WinnerResponseCode + " " + e.ResponseMessage));
        m.SuspensionRequestAllowed += new EventHandler((s, e) => Say("suspension allowed"));
        m.SuspensionRequestRefused += new EventHandler((s, e) => Say("suspension refused"));
        m.AbandonRequestAllowed += new EventHandler((s, e) => Say("abandon allowed"));
        m.AbandonRequestRefused += new EventHandler((s, e) => Say("abandon refused"));
        m.TechnicalAbandonRequestAllowed += new EventHandler((s, e) => Say("technical allowed"));
        m.TechnicalAbandonRequestRefused += new EventHandler((s, e) => Say("technical refused"));
        m.MatchSuspended += new MatchEventHandler((s, e) => Say("suspended"));
    }
    static ArrayList storedMatches = new ArrayList();
    static Guid leavedMatch;
    static OnTablePosition leavedPosition;

    static void Stored(string command, string args)
    {
        string[] a = args.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
        switch (command)
        {
            case "suspend":
                table.RequestToSuspend(endPoint.ID);
                break;
            case "abandon":
                table.RequestToAbandon(endPoint.ID);
                break;
            case "technical":
                table.RequestTechnicalAbandon(endPoint.ID);
                break;
            case "noreason":
                table.NoReasonAbandon(endPoint.ID);
                break;
            case "answer":
                // answer CODE: one of the codes the poll line offers
                table.SendResponseToPoll(int.Parse(a[0]));
                break;
            case "leavetable":
                table.LeaveMatch(endPoint.ID);
                Say("lefttable");
                break;
            case "stored":
                // stored ROOM: the player's suspended matches, as "Partite sospese" lists them
                storedMatches = Room(a[0]).QueryPlayerStoredMatches(endPoint.ID);
                List<string> list = new List<string>();
                foreach (MatchDetails details in storedMatches)
                    list.Add(details.ID + ":" + details.Name + ":" + details.Type + ":" + details.SetType + ":" + details.PlayerPosition + ":" + string.Join("/", details.PlayerNames));
                Say("stored " + string.Join(",", list.ToArray()));
                break;
            case "resume":
                // resume ROOM ID: a match the last "stored" listed, created again in the room
                foreach (MatchDetails details in storedMatches)
                    if (details.ID == int.Parse(a[1]))
                        Room(a[0]).ResumeStoredMatch(details.Name, details.Type, details.SetType, details.ID);
                break;
            case "substitute":
                // the hand of this player's seat in a match taken again, from the server
                table.SetAsSubstitute(((ClientPlayer)container.GetPlayerById(endPoint.ID)).TablePosition);
                Say("hand " + Cards(Hand()));
                break;
            case "leaved":
                // the match this player lost at its last connection, as the login offers it, and the
                // report of what happened meanwhile
                ((ClientPlayer)container.GetPlayerById(endPoint.ID)).LocalStatsReceived += (s, e) => Say("report " + e.Trim());
                int position;
                leavedMatch = container.ChannelContainer.GetLeavedMatch(username, out position);
                leavedPosition = (OnTablePosition)position;
                Say("leavedmatch " + leavedMatch + " " + position);
                break;
            case "rejoin":
                // rejoin ROOM: the seat of that match taken again, the table found in the room's list
                foreach (ClientMatch lost in Room(a[0]).GetMatches())
                    if (lost.MatchId == leavedMatch)
                    {
                        games[lost.MatchName] = GameIdType.Burraco;
                        ids[lost.MatchName] = lost.MatchId;
                        Sit(a[0], lost.MatchName, leavedPosition.ToString());
                    }
                break;
        }
    }

    #endregion

    static ArrayList Hand()
    {
        ClientPlayer own = (ClientPlayer)container.GetPlayerById(endPoint.ID);
        if (game == GameIdType.Tressette)
            return own.TressettePlayingCardSet.ListOfPlayingCards;
        if (game == GameIdType.Scopone)
            return own.ScoponePlayingCardSet.ListOfPlayingCards;
        return own.PlayingCardSet.ListOfPlayingCards;
    }

    static string Cards(ArrayList cards)
    {
        List<string> names = new List<string>();
        foreach (object card in cards)
            names.Add(card.ToString().Trim());
        return string.Join(" ", names.ToArray());
    }

    /// <summary>
    /// The room's tables as a client entering it lists them: the room's game's matches, then their
    /// details and seats from the server.
    /// </summary>
    static void Tables(ClientMatchChannel room)
    {
        string kind = room.MatchChannelName.ToLower();
        IEnumerable tables = kind == "tressette" ? (IEnumerable)room.GetTressetteMatches() : kind == "scopone" ? (IEnumerable)room.GetScoponeMatches() : room.GetMatches();
        List<Guid> tableIds = new List<Guid>();
        foreach (dynamic table in tables)
        {
            // a table made before this player joined can be sat at too
            tableIds.Add(table.MatchId);
            ids[table.MatchName] = table.MatchId;
            games[table.MatchName] = kind == "tressette" ? GameIdType.Tressette : kind == "scopone" ? GameIdType.Scopone : GameIdType.Burraco;
        }
        room.QueryMatchInfo(tableIds);
        List<string> list = new List<string>();
        foreach (dynamic table in tables)
            list.Add(table.MatchName + ":" + table.MatchType + ":" + (table.NordPlayer == null ? "" : table.NordPlayer.Username) + ":" + (table.EstPlayer == null ? "" : table.EstPlayer.Username)
                + ":" + (table.SudPlayer == null ? "" : table.SudPlayer.Username) + ":" + (table.OvestPlayer == null ? "" : table.OvestPlayer.Username));
        Say("tables " + string.Join(",", list.ToArray()));
    }

    // The directory's list is live: the dispatch thread adds a user who logs in meanwhile, so it
    // is copied under the lock its writers take.
    static IPlayer[] Online()
    {
        PlayersCollection players = container.GetPlayers();
        lock (players.SyncRoot)
        {
            IPlayer[] online = new IPlayer[players.Count];
            players.GetPlayers().CopyTo(online, 0);
            return online;
        }
    }

    static void Users()
    {
        List<Guid> ids = new List<Guid>();
        foreach (IPlayer player in Online())
            ids.Add(player.PlayerId);
        container.QueryPlayerProfiles(ids);
        List<string> users = new List<string>();
        foreach (Guid id in ids)
        {
            IPlayer player = container.GetPlayerById(id);
            users.Add(player.Username + ":" + player.Profile.ProviderUserKey + ":" + player.Profile.Score);
            Hook(id);
        }
        users.Sort(StringComparer.Ordinal);
        Say("users " + string.Join(",", users.ToArray()));
    }

    static void Rooms()
    {
        List<Guid> ids = new List<Guid>();
        foreach (IMatchChannel room in rooms)
            ids.Add(room.MatchChannelId);
        container.QueryMatchChannelInfo(ids);
        List<string> names = new List<string>();
        foreach (IMatchChannel room in rooms)
            names.Add(room.MatchChannelName + ":" + ((ClientMatchChannel)room).QueriedPlayersCount);
        names.Sort(StringComparer.Ordinal);
        Say("rooms " + string.Join(",", names.ToArray()));
    }

    static string Names(PlayersCollection players)
    {
        List<string> names = new List<string>();
        foreach (IPlayer player in players)
            names.Add(player.Username);
        names.Sort(StringComparer.Ordinal);
        return string.Join(",", names.ToArray());
    }

    static string Join(ArrayList list)
    {
        List<string> names = new List<string>();
        foreach (object o in list)
            names.Add(o.ToString());
        names.Sort(StringComparer.Ordinal);
        return string.Join(",", names.ToArray());
    }
}
