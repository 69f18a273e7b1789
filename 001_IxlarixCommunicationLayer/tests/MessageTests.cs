using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using Xunit;
using Ixlarix.CommunicationLayer.Server;

namespace Ixlarix.CommunicationLayer.Tests
{
    /// <summary>
    /// The protocol's user data, and the process-wide MessageDispatcher over an endpoint of this
    /// test's own: the only tests of this assembly that use the dispatcher in its process.
    /// </summary>
    public class MessageTests
    {
        [Fact]
        public void AUserNameWithMarkupIsListedAsItIs()
        {
            CommProtocolMessageFactory factory = new CommProtocolMessageFactory();
            UserCollection users = new UserCollection();
            users.AddUser(new ServerUser(Guid.NewGuid(), "Bob<3", false, false, UserRole.NormalUser));
            users.AddUser(new ServerUser(Guid.NewGuid(), "Tom & Jerry", false, false, UserRole.NormalUser));

            UserCollection listed;
            Assert.True(CommProtocolMessageInterpreter.ParseResponseMessageGetUsers(factory.CreateResponseMessageGetUsers(factory.CreateCommandMessageGetUsers(), users), out listed));
            Assert.Equal(new[] { "Bob<3", "Tom & Jerry" }, listed.Cast<IUser>().Select(u => u.Username).OrderBy(n => n, StringComparer.Ordinal));
        }

        [Fact]
        public void ASendAfterAFailedOneStillGoesOut()
        {
            Wire wire = new Wire();
            MessageDispatcher.Initialize(wire, 1);
            ServerChannel channel = new ServerChannel(Guid.NewGuid(), "Lobby");
            wire.Fail = true;
            Assert.Throws<IOException>(() => channel.SendMessage(new Message(MessageTypes.Event, 1)));
            // a thread of its own: the dispatcher's workers hold pool threads for good
            Thread other = new Thread(() => channel.SendMessage(new Message(MessageTypes.Event, 2)));
            other.Start();
            Assert.True(other.Join(5000));
            Assert.Single(wire.Sent);
        }

        [Fact]
        public void AfterASecondInitializeACommandIsAnsweredOnce()
        {
            Wire wire = new Wire();
            MessageDispatcher.Initialize(wire, 1);
            MessageDispatcher.Initialize(wire, 1);
            ServerChannel channel = new ServerChannel(Guid.NewGuid(), "Lobby");
            channel.Initialize();
            IMessage ask = new CommProtocolMessageFactory().CreateCommandMessageGetUsers();
            ask.ContainerId = channel.UniqueId;
            wire.Receive(ask);

            for (int i = 0; i < 200 && wire.Answers(ask) == 0; i++)
                Thread.Sleep(50);
            Thread.Sleep(300);
            Assert.Equal(1, wire.Answers(ask));
        }

        /// <summary>
        /// Records what the dispatcher sends, failing once when told to, and hands it messages
        /// as if they had come from the network.
        /// </summary>
        class Wire : BaseEndPoint
        {
            public readonly List<IMessage> Sent = new List<IMessage>();
            public bool Fail;

            public override void SendMessage(IMessage message)
            {
                if (Fail)
                {
                    Fail = false;
                    throw new IOException("rete caduta");
                }
                lock (Sent) Sent.Add(message);
            }

            public void Receive(IMessage message)
            {
                OnMessageReceived(this, new MessageEventArgs(message));
            }

            public int Answers(IMessage ask)
            {
                lock (Sent) return Sent.Count(m => m.CorrelationId == ask.MessageId);
            }
        }
    }
}
