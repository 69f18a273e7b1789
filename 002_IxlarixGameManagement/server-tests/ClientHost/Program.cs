using System;
using System.Collections;
using System.Collections.Generic;
using System.Threading;
using Ixlarix.CommunicationLayer;
using Ixlarix.CommunicationLayer.Client;
using Ixlarix.GameManagement;
using Ixlarix.GameManagement.Client;
using Ixlarix.GameManagement.Types;

/// <summary>
/// Test helper: one client of the game server in its own process (the MessageDispatcher is
/// process-wide), joined as the client program joins it; prints what it sees one line at a time
/// and takes commands from its standard input.
///   ClientHost PORT VERSION USERNAME PASSWORD   (USERNAME "-": the handshake only)
/// </summary>
static class Program
{
    static ClientEndPoint endPoint;
    static ClientMatchChannelContainer container;
    static MatchChannelCollection rooms;
    static string username;

    static int Main(string[] args)
    {
        // never outlive the test that started it
        new Thread(() => { Thread.Sleep(120000); Environment.Exit(3); }) { IsBackground = true }.Start();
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
        MessageDispatcher.Initialize(endPoint, 4);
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
        foreach (IPlayer player in container.GetPlayers())
            Hook(player.PlayerId);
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
                case "sit":
                    Table(command[1], command[2]).JoinMatch(endPoint.ID, username);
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
                Say("table " + name + " " + e.MatchName);
                ((ClientMatch)room.GetMatchById(e.MatchId)).PlayerChangedStatus += (s2, e2) =>
                    Say("status " + e2.Username + " " + ((ClientPlayer)room.GetMatchById(e.MatchId).GetPlayerById(e2.UserId)).PlayerStatus);
            };
        }
        return room;
    }
    static List<string> hooked = new List<string>();

    static ClientMatch Table(string room, string name)
    {
        ClientMatchChannel channel = Room(room);
        return (ClientMatch)channel.GetMatchById(channel.GetMatchId(name));
    }

    static void Users()
    {
        List<Guid> ids = new List<Guid>();
        foreach (IPlayer player in container.GetPlayers())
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
