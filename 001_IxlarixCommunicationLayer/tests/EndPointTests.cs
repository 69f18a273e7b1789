using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Xunit;

namespace Ixlarix.CommunicationLayer.Tests
{
    /// <summary>
    /// A server endpoint and client endpoints over loopback, each in its own EndPointHost process
    /// because the MessageDispatcher is process-wide.
    /// </summary>
    public class EndPointTests
    {
        [Fact]
        public void ClientsLogInJoinAChannelAndSeeEachOther()
        {
            using (Host server = new Host("server"))
            {
                string port = server.Expect("port ").Substring(5);
                using (Host alice = new Host("client", port, "alice", "secret"))
                {
                    alice.Expect("handshake OK");
                    alice.Expect("login 200 40");   // OK, Administrator
                    using (Host carol = new Host("client", port, "carol", "secret"))
                    {
                        carol.Expect("login 200 40");
                        alice.Expect("connected carol");

                        using (Host bob = new Host("client", port, "bob", "wrong"))
                            bob.Expect("login 400 0");  // InvalidCredentials, NotSet
                        using (Host twin = new Host("client", port, "alice", "wrong"))
                            twin.Expect("login 401 0"); // UserAlreadyConnected

                        carol.Send("users");
                        carol.Expect("users alice,carol");

                        server.Send("channel Lobby");
                        server.Expect("channel Lobby");
                        alice.Send("join Lobby");
                        alice.Expect("in Lobby True");
                        server.Expect("joined alice");

                        alice.Send("session Table");
                        alice.Expect("sessions Table");
                        server.Expect("session Table");

                        alice.Send("quit");
                        carol.Expect("disconnected alice");
                    }
                }
            }
        }

        /// <summary>
        /// One EndPointHost process: its output lines are collected as they come, and Expect
        /// waits a bounded time for a line that starts with the given text.
        /// </summary>
        class Host : IDisposable
        {
            readonly Process process;
            readonly List<string> lines = new List<string>();

            public Host(params string[] args)
            {
                string exe = Path.Combine(Path.GetDirectoryName(new Uri(typeof(Host).Assembly.CodeBase).LocalPath), "EndPointHost.exe");
                ProcessStartInfo info = new ProcessStartInfo("mono", "\"" + exe + "\" " + string.Join(" ", args));
                info.UseShellExecute = false;
                info.RedirectStandardInput = true;
                info.RedirectStandardOutput = true;
                process = new Process { StartInfo = info };
                process.OutputDataReceived += (s, e) => { lock (lines) { if (e.Data != null) lines.Add(e.Data); Monitor.PulseAll(lines); } };
                process.Start();
                process.BeginOutputReadLine();
            }

            public void Send(string command)
            {
                process.StandardInput.WriteLine(command);
                process.StandardInput.Flush();
            }

            public string Expect(string start)
            {
                DateTime end = DateTime.Now.AddSeconds(30);
                lock (lines)
                {
                    while (true)
                    {
                        string line = lines.Find(l => l.StartsWith(start, StringComparison.Ordinal));
                        if (line != null)
                        {
                            lines.Remove(line);
                            return line;
                        }
                        TimeSpan left = end - DateTime.Now;
                        Assert.True(left > TimeSpan.Zero, "no \"" + start + "\" in: " + string.Join(" | ", lines.ToArray()));
                        Monitor.Wait(lines, left);
                    }
                }
            }

            public void Dispose()
            {
                if (!process.HasExited)
                    process.Kill();
                process.WaitForExit(10000);
            }
        }
    }
}
