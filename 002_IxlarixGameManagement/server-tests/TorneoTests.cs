using System;
using System.Collections.Generic;
using FenbeBex;
using Xunit;

namespace Ixlarix.LorraNor.Server.Tests
{
    /// <summary>
    /// A tournament made through FenbeBex (as examples/FenbeBexExample makes it) and run by
    /// LorraNorServer.exe: the administrator's commands 70 and 71, the players called to their
    /// seats in the room "Torneo", the matches scored into FenbeBex and the standings (1030).
    /// </summary>
    public class TorneoTests
    {
        static readonly string[] Names = { "TorAnna", "TorBruno", "TorCarlo", "TorDora", "TorEzio" };
        const int Punteggio = 9215;

        /// <summary>
        /// A tournament under way of the first four members, two pairs (1: Anna-Bruno, 2:
        /// Carlo-Dora), with its first round drawn as the type says: a scoring table of one hand
        /// and a round of the given seconds.
        /// </summary>
        static int MakeTorneo(Turno.Tipo tipo, int durata, int[] members)
        {
            Db.Sql("DELETE FROM TblTorneoPunteggio WHERE PunteggioID = ?id", "?id", Punteggio);
            foreach (int[] band in new int[][] { new int[] { 0, 0, 10, 10 }, new int[] { 1, 50, 12, 8 }, new int[] { 51, 9999, 15, 5 } })
                Db.Sql("INSERT INTO TblTorneoPunteggio (PunteggioID, Nome, NMT, PunteggioValoreMin, PunteggioValoreMax, PunteggioVittoria, PunteggioSconfitta) " +
                    "VALUES (?id, 'Tor', 1, ?min, ?max, ?win, ?lose)", "?id", Punteggio, "?min", band[0], "?max", band[1], "?win", band[2], "?lose", band[3]);
            Torneo t = new Torneo();
            t.Descrizione = "Tor " + tipo;
            t.TorneoInizioData = DateTime.Today.ToShortDateString();
            t.TurniNumero = 1;
            t.NMT = Punteggio;
            t.DurataTurno = durata;
            t.TorneoTipologia = tipo == Turno.Tipo.UNOCONNTROTUTTI ? 1 : 0;
            t.Stato = FenbeBex.Types.TorneoStato.Svolgimento;
            int torneoID = t.AddNew();
            List<int> partecipanti = new List<int>();
            foreach (int member in members)
            {
                Partecipante p = new Partecipante();
                p.TorneoID = torneoID;
                p.AssociatoID = member;
                partecipanti.Add(p.AddNew());
            }
            Turno turno = new Turno();
            turno.TurnoID = 1;
            turno.TorneoID = torneoID;
            turno.TurnoTipo = tipo;
            turno.TurnoData = DateTime.Today.ToShortDateString();
            turno.AddNew();
            if (tipo == Turno.Tipo.UNOCONNTROTUTTI)
            {
                TorneoClassifica.DefinisciTurnoUNOCONTROTUTTI(torneoID, 1);
                return torneoID;
            }
            for (int n = 1; n <= 2; n++)
            {
                Coppia c = new Coppia();
                c.TorneoID = torneoID;
                c.TurnoID = 1;
                c.CoppiaNumerazione = n;
                c.Partecipante1ID = partecipanti[2 * n - 2];
                c.Partecipante2ID = partecipanti[2 * n - 1];
                c.AddNew();
            }
            TorneoClassifica.DefinisciPrimoTurno(torneoID);
            return torneoID;
        }

        /// <summary>
        /// Runs a test with the server, a tournament of the first four members and the first count
        /// members logged in and in the room "Torneo"; the tournament is deleted after.
        /// </summary>
        static void InTorneo(Turno.Tipo tipo, int durata, int count, Action<int, Host[]> test)
        {
            Host[] hosts = new Host[count];
            int torneoID = 0;
            try
            {
                int[] members = new int[Names.Length];
                for (int i = 0; i < Names.Length; i++)
                    members[i] = Db.AddMember(Names[i], "secret", 1);
                torneoID = MakeTorneo(tipo, durata, new int[] { members[0], members[1], members[2], members[3] });
                using (Server server = new Server())
                {
                    try
                    {
                        for (int i = 0; i < count; i++)
                        {
                            hosts[i] = server.Client(Names[i], "secret");
                            hosts[i].Expect("ready");
                            hosts[i].Send("join Torneo");
                            hosts[i].Expect("in Torneo");
                        }
                        test(torneoID, hosts);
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
                if (torneoID > 0)
                    Torneo.Delete(torneoID);
                foreach (string name in Names)
                    Db.RemoveMember(name);
            }
        }

        [Fact]
        public void TheRoundStartsWithEachPlayerSeatedAtHisTable()
        {
            InTorneo(Turno.Tipo.MITCHELL, 600, 5, (torneoID, p) =>
            {
                p[4].Send("torneo " + torneoID);
                p[4].Expect("torneo 1 ");
                string[] seats = { "Nord", "Sud", "Est", "Ovest" };
                for (int i = 0; i < 4; i++)
                {
                    Assert.EndsWith(" 1 " + seats[i], p[i].Expect("called Tavolo N"));
                    p[i].Expect("seatresult Libero");
                }
                Assert.Equal(Sfida.SfidaStato.InCorso, Turno.GetItem(1, torneoID).Sfide[0].Stato);
            });
        }
    }
}
