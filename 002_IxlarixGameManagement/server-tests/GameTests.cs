using System;
using System.Collections.Generic;
using Xunit;

namespace Ixlarix.LorraNor.Server.Tests
{
    /// <summary>
    /// The tables and the three games against LorraNorServer.exe: each player a ClientHost process
    /// that sends each move through the game's client match, as the table window sends it.
    /// </summary>
    public class GameTests
    {
        static readonly string[] Names = { "H6Anna", "H6Bruno", "H6Carlo" };

        /// <summary>
        /// Runs a test with the server and the first count members logged in, all in room Azzurra.
        /// </summary>
        static void InRoom(int count, Action<Host[]> test)
        {
            Host[] hosts = new Host[count];
            try
            {
                for (int i = 0; i < count; i++)
                    Db.AddMember(Names[i], "secret", 1);
                using (Server server = new Server())
                {
                    try
                    {
                        for (int i = 0; i < count; i++)
                        {
                            hosts[i] = server.Client(Names[i], "secret");
                            hosts[i].Expect("ready");
                            hosts[i].Send("join Azzurra");
                            hosts[i].Expect("in Azzurra");
                        }
                        test(hosts);
                    }
                    finally
                    {
                        foreach (Host host in hosts)
                            if (host != null)
                                host.Dispose();
                    }
                }
            }
            finally
            {
                for (int i = 0; i < count; i++)
                    Db.RemoveMember(Names[i]);
            }
        }

        [Fact]
        public void ATableIsCreatedWithItsCreatorSeated()
        {
            InRoom(2, p =>
            {
                p[0].Send("create Azzurra T1 Tressette TwoPlayer To31 True");
                p[1].Expect("table Azzurra T1 Tressette TwoPlayer To31 True");
                p[0].Send("sit Azzurra T1 Nord");
                p[0].Expect("seatresult Libero");
                p[1].Expect("seat Azzurra H6Anna Nord");
            });
        }

        /// <summary>
        /// Mend: the creator's client makes one session of a table it creates, though the server's
        /// notice of it comes while CreateSession still runs; with two, the seat's answer went to
        /// the other and taking a seat never returned.
        /// </summary>
        [Fact]
        public void ACreatorSitsAtEachTableItCreates()
        {
            InRoom(1, p =>
            {
                for (int i = 0; i < 10; i++)
                {
                    p[0].Send("create Azzurra T" + i + " Scopone TwoPlayer To21 True");
                    p[0].Send("sit Azzurra T" + i + " Nord");
                    p[0].Expect("seatresult Libero");
                }
            });
        }

        [Fact]
        public void ASeatIsTakenAndATakenSeatRefused()
        {
            InRoom(3, p =>
            {
                p[0].Send("create Azzurra T1 Scopone FourPlayer To21 True");
                p[2].Expect("table Azzurra T1 Scopone");
                p[0].Send("sit Azzurra T1 Sud");
                p[0].Expect("seatresult Libero");
                p[1].Send("sit Azzurra T1 Est");
                p[1].Expect("seatresult Libero");
                p[0].Expect("seated H6Bruno Est");
                p[2].Expect("seat Azzurra H6Bruno Est");
                p[2].Send("sit Azzurra T1 Sud");
                p[2].Expect("seatresult Occupato");
            });
        }

        /// <summary>
        /// Mend: the server has a room "Scopone", where the code lists and destroys Scopone
        /// tables by the room's name; a Scopone table elsewhere was listed with no type and no
        /// seats to a client entering the room.
        /// </summary>
        [Fact]
        public void AClientEnteringTheRoomSeesItsTablesWithTheirSeats()
        {
            InRoom(2, p =>
            {
                p[0].Send("join Scopone");
                p[0].Expect("in Scopone");
                p[0].Send("create Scopone T1 Scopone FourPlayer To21 True");
                p[0].Send("sit Scopone T1 Ovest");
                p[0].Expect("seatresult Libero");
                p[1].Send("join Scopone");
                p[1].Send("tables Scopone");
                p[1].Expect("tables T1:FourPlayer::::H6Anna");
            });
        }

        [Fact]
        public void AMatchIsObserved()
        {
            InRoom(2, p =>
            {
                p[0].Send("create Azzurra T1 Burraco FourPlayer DueSet True");
                p[1].Expect("table Azzurra T1");
                p[0].Send("sit Azzurra T1 Nord");
                p[0].Expect("seatresult Libero");
                p[1].Send("observe Azzurra T1");
                p[1].Expect("observing T1");
                p[0].Expect("observer H6Bruno");
            });
        }

        /// <summary>
        /// Two players sit at a new table of the game, are ready, and play a whole hand: on each turn
        /// the player in turn makes the move that play gives; the hand's score as the clients
        /// receive it is the score the server keeps.
        /// </summary>
        static void PlayHand(string table, Action<Host, string, Host[]> play)
        {
            InRoom(2, p =>
            {
                p[0].Send("create Azzurra " + table);
                p[1].Expect("table Azzurra");
                p[0].Send("sit Azzurra T1 Nord");
                p[0].Expect("seatresult Libero");
                p[1].Send("sit Azzurra T1 Est");
                p[1].Expect("seatresult Libero");
                p[0].Send("ready");
                p[1].Send("ready");
                p[0].Expect("started");
                if (table.Contains("Burraco"))
                    Player(p, p[0].Expect("dealer ")).Send("start");
                p[0].Expect("cards ");
                p[1].Expect("cards ");
                string line;
                int turns = 0;
                while ((line = p[0].Expect("turn ", "handscore ")).StartsWith("turn "))
                {
                    play(Player(p, line), line.Substring(5), p);
                    turns++;
                }
                Assert.True(turns > 10, turns + " turns");
                string[] score = line.Split(' ');
                Assert.Equal(line, p[1].Expect("handscore "));
                p[0].Send("score");
                p[0].Expect("serverscore " + score[3] + " " + score[4]);
            });
        }

        static Host Player(Host[] p, string line)
        {
            return line.EndsWith(Names[0]) ? p[0] : p[1];
        }

        [Fact]
        public void ABurracoHandIsPlayed()
        {
            // each player draws from the stack, puts down three cards of a value when the hand
            // holds them, and discards the first card of the hand, until the stack runs out.
            // Mends: the cards dealt reach the player (a reply to a command this client did not
            // send is processed), and so does the card drawn (a reply sent through the user goes
            // to the user)
            int melds = 0;
            PlayHand("T1 Burraco TwoPlayer DueSet True", (player, name, p) =>
            {
                player.Send("draw");
                player.Expect("drawn ");
                player.Send("hand");
                string meld = Meld(player.Expect("hand ").Split(' '));
                if (meld != null)
                {
                    player.Send("putdown " + meld);
                    if (player.Expect("putdown " + name, "refused ").StartsWith("putdown "))
                        melds++;
                    // a hand put down whole is followed by the pozzetto
                    player.Send("hand");
                    if (player.Expect("hand ") == "hand ")
                        player.Expect("pozzettocards ");
                }
                player.Send("discard 0");
                player.Expect("discarded " + name);
            });
            Assert.True(melds > 0);
        }

        /// <summary>
        /// The places in the hand ("hand" and its cards) of the first three cards of one value, not
        /// jolly or two.
        /// </summary>
        static string Meld(string[] hand)
        {
            Dictionary<string, List<int>> values = new Dictionary<string, List<int>>();
            for (int i = 1; i < hand.Length; i++)
            {
                string value = System.Text.RegularExpressions.Regex.Match(hand[i], "^[A-Z][a-z]+").Value;
                if (value == "Jolly" || value == "Two")
                    continue;
                if (!values.ContainsKey(value))
                    values[value] = new List<int>();
                values[value].Add(i - 1);
                if (values[value].Count == 3)
                    return string.Join(" ", values[value]);
            }
            return null;
        }

        [Fact]
        public void ATressetteHandIsPlayed()
        {
            // the first card the suit followed allows, once the card before it is on the table
            PlayHand("T1 Tressette TwoPlayer To31 True", (player, name, p) =>
            {
                player.Send("legal");
                player.Send("play " + player.Expect("legal ").Split(' ')[1]);
                player.Expect("discarded " + name);
            });
        }

        [Fact]
        public void AScoponeHandIsPlayed()
        {
            // the first card of the hand; the engine takes the first capture it offers
            PlayHand("T1 Scopone TwoPlayer To21 True", (player, name, p) =>
            {
                player.Send("legal");
                player.Send("play " + player.Expect("legal ").Split(' ', '+')[1]);
                player.Expect("discarded " + name);
            });
        }
    }
}
