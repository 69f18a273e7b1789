using System;
using System.Configuration;
using System.Threading;
using log4net;
using Mono.Unix;
using Mono.Unix.Native;
using Ixlarix.CommunicationLayer;
using Ixlarix.CommunicationLayer.Server;
using Ixlarix.GameManagement.Server;

namespace Ixlarix.LorraNor.Server
{
    /// <summary>
    /// The game server: starts the endpoint, the dispatcher and the channel container with the
    /// settings of LorraNorServer.exe.config, and runs until Enter, Ctrl-C or SIGTERM.
    ///   LorraNorServer.exe [port]   (the port argument overrides the serverPort setting)
    /// </summary>
    static class Program
    {
        static int Main(string[] args)
        {
            // 1. log4net from the log4net section of App.config (console and file)
            log4net.Config.XmlConfigurator.Configure();
            ILog logger = LogManager.GetLogger(typeof(Program));

            // the profile class of the profile section, found by name as in a web site
            AppDomain.CurrentDomain.TypeResolve += (s, e) => e.Name == "ProfileCommon" ? typeof(ProfileCommon).Assembly : null;

            // 2. the endpoint
            string address = ConfigurationManager.AppSettings["serverAddress"];
            int port = Convert.ToInt32(args.Length > 0 ? args[0] : ConfigurationManager.AppSettings["serverPort"]);
            ServerEndPoint endPoint = new ServerEndPoint(address, port, new VersionValidator(
                ConfigurationManager.AppSettings["currentClientVersion"],
                ConfigurationManager.AppSettings["lowestClientVersion"]));
            endPoint.Initialize();

            // 3. the dispatcher
            MessageDispatcher.Initialize(endPoint, Convert.ToInt32(ConfigurationManager.AppSettings["dispatcherThreads"]));

            // 4. the channel container, its default rooms and the rooms the code looks up by name
            ServerMatchChannelContainer container = new ServerMatchChannelContainer();
            container.Initialize();
            container.CreateDefaultChannels();
            container.CreateMatchChannel("Torneo");
            container.CreateMatchChannel("Tressette");
            container.CreateMatchChannel("Scopone");

            // 5. start; a client that drops is logged out
            endPoint.ClientAbnormallyDisconnected += (s, e) => container.Disconnect(e.UserId);
            endPoint.Start();
            logger.InfoFormat("LorraNor server listening on {0}:{1}", address, port);

            // 6. until Enter, Ctrl-C or SIGTERM
            ManualResetEvent stop = new ManualResetEvent(false);
            UnixSignal[] signals = { new UnixSignal(Signum.SIGINT), new UnixSignal(Signum.SIGTERM) };
            new Thread(() => { UnixSignal.WaitAny(signals); stop.Set(); }) { IsBackground = true }.Start();
            new Thread(() => { if (Console.ReadLine() != null) stop.Set(); }) { IsBackground = true }.Start();
            stop.WaitOne();

            logger.Info("LorraNor server stopping");
            endPoint.Stop();
            MessageDispatcher.Destroy();
            return 0;
        }
    }
}
