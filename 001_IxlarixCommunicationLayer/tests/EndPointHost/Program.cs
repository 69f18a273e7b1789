using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Ixlarix.CommunicationLayer;
using Ixlarix.CommunicationLayer.Client;
using Ixlarix.CommunicationLayer.Server;

/// <summary>
/// Test helper: runs one endpoint of the communication layer in its own process (the
/// MessageDispatcher is process-wide), prints what it sees one line at a time and takes
/// commands from its standard input.
///   EndPointHost server                          a ServerEndPoint on 127.0.0.1 and a free port
///   EndPointHost client PORT USERNAME PASSWORD   a ClientEndPoint that logs in
/// </summary>
static class Program
{
    static int Main(string[] args)
    {
        // never outlive the test that started it
        new Thread(() => { Thread.Sleep(120000); Environment.Exit(3); }) { IsBackground = true }.Start();
        if (args[0] == "server")
            Server();
        else
            Client(int.Parse(args[1]), args[2], args[3]);
        Environment.Exit(0);
        return 0;
    }

    /// <summary>
    /// Each dispatch thread holds a pool thread for the dispatcher's lifetime, and Mono adds pool
    /// threads about two a second: with the default 20 the socket callbacks wait some 9 seconds.
    /// </summary>
    const int DispatchThreads = 4;

    static void Say(string line)
    {
        Console.WriteLine(line);
    }

    /// <summary>
    /// Accepts the password "secret" as an Administrator and refuses any other.
    /// Command: channel NAME (creates a channel on the server).
    /// </summary>
    static void Server()
    {
        TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        int port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();

        ServerEndPoint endPoint = new ServerEndPoint("127.0.0.1", port, null);
        endPoint.Initialize();
        MessageDispatcher.Initialize(endPoint, DispatchThreads);

        ServerChannelContainer container = new ServerChannelContainer();
        container.UserConnecting += (s, e) => { e.Role = UserRole.Administrator; e.Cancel = e.Password != "secret"; };
        container.Initialize();
        endPoint.Start();
        Say("port " + port);

        string line;
        while ((line = Console.ReadLine()) != null)
        {
            string[] command = line.Split(' ');
            if (command[0] == "channel")
            {
                ServerChannel channel = (ServerChannel)container.GetChannelById(container.CreateChannel(command[1]));
                channel.UserJoinedChannel += (s, e) => Say("joined " + e.Username);
                channel.SessionCreated += (s, e) => Say("session " + e.SessionName);
                Say("channel " + channel.ChannelName);
            }
        }
    }

    /// <summary>
    /// Commands: users, join CHANNEL, session NAME (in the joined channel), quit.
    /// </summary>
    static void Client(int port, string username, string password)
    {
        ClientEndPoint endPoint = new ClientEndPoint();
        endPoint.IP = "127.0.0.1";
        endPoint.Port = port;
        ManualResetEvent connected = new ManualResetEvent(false);
        endPoint.Connected += (s, e) => { Say("handshake " + e.Response); connected.Set(); };
        endPoint.Initialize();
        MessageDispatcher.Initialize(endPoint, DispatchThreads);
        endPoint.Connect();
        if (!connected.WaitOne(30000))
            return;

        ClientChannelContainer container = new ClientChannelContainer();
        container.UserConnected += (s, e) => Say("connected " + e.Username);
        container.UserDisconnected += (s, e) => Say("disconnected " + e.Username);
        container.Initialize();

        CommProtocolStatusCodes status;
        UserRole role;
        container.Connect(endPoint.ID, username, password, out status, out role);
        Say("login " + (int)status + " " + (int)role);
        if (status != CommProtocolStatusCodes.OK)
            return;

        ClientChannel channel = null;
        string line;
        while ((line = Console.ReadLine()) != null)
        {
            string[] command = line.Split(' ');
            if (command[0] == "users")
            {
                Say("users " + Names(container.GetUsers()));
            }
            else if (command[0] == "join")
            {
                ChannelCollection channels = container.GetChannels();
                channel = (ClientChannel)channels.GetChannelById(channels.GetChannelId(command[1]));
                channel.JoinChannel(endPoint.ID, username);
                Say("in " + channel.ChannelName + " " + channel.IsUserInChannel(endPoint.ID));
            }
            else if (command[0] == "session")
            {
                channel.CreateSession(command[1], "meta");
                List<string> names = new List<string>();
                foreach (ISession session in channel.GetSessions())
                    names.Add(session.SessionName);
                Say("sessions " + string.Join(",", names.ToArray()));
            }
            else if (command[0] == "quit")
            {
                container.Disconnect(endPoint.ID);
                return;
            }
        }
    }

    static string Names(UserCollection users)
    {
        List<string> names = new List<string>();
        foreach (IUser user in users)
            names.Add(user.Username);
        names.Sort(StringComparer.Ordinal);
        return string.Join(",", names.ToArray());
    }
}
