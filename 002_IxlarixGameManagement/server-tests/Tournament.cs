using System;
using System.Collections.Generic;
using FenbeBex;

namespace Ixlarix.LorraNor.Server.Tests
{
    /// <summary>
    /// A tournament made through FenbeBex, as examples/FenbeBexExample makes it, and its round's
    /// match played by ClientHost processes.
    /// </summary>
    static class Tournament
    {
        const int Punteggio = 9215;

        /// <summary>
        /// A tournament under way of four members (by their aspnet_users ids), in two pairs (the
        /// first two, the last two) unless one-against-all, with its round drawn as the type says (a
        /// DANESE one after a first MITCHELL round): a scoring table of one hand and a round of the given seconds.
        /// </summary>
        public static int Make(Turno.Tipo tipo, int durata, int[] members)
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
            t.NCG = 2;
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
            Turno turno = AddTurno(torneoID, 1, tipo == Turno.Tipo.DANESE ? Turno.Tipo.MITCHELL : tipo);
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
            if (tipo == Turno.Tipo.DANESE)
            {
                // a DANESE round follows the first, closed, from its standings
                turno = Turno.GetItem(1, torneoID);
                turno.TurnoConcluso = Turno.TurnoStato.Concluso;
                turno.Update();
                AddTurno(torneoID, 2, tipo);
                TorneoClassifica.DefinisciProssimoTurno(TorneoClassifica.GetItem(torneoID));
            }
            return torneoID;
        }

        static Turno AddTurno(int torneoID, int turnoID, Turno.Tipo tipo)
        {
            Turno turno = new Turno();
            turno.TurnoID = turnoID;
            turno.TorneoID = torneoID;
            turno.TurnoTipo = tipo;
            turno.TurnoData = DateTime.Today.ToShortDateString();
            turno.AddNew();
            return turno;
        }

        /// <summary>
        /// The four players seated at the round's table are ready, the dealer starts and each
        /// player in turn draws and discards his first card, until the match ends.
        /// </summary>
        public static void Play(Host[] p, string[] names)
        {
            for (int i = 0; i < 4; i++)
                p[i].Send("ready");
            p[0].Expect("started");
            Player(p, names, p[0].Expect("dealer ")).Send("start");
            string line;
            while ((line = p[0].Expect("turn ", "matchscore ")).StartsWith("turn "))
            {
                Host player = Player(p, names, line);
                player.Send("draw");
                player.Expect("drawn ");
                player.Send("discard 0");
                player.Expect("discarded " + line.Substring(5));
            }
        }

        static Host Player(Host[] p, string[] names, string line)
        {
            return p[Array.IndexOf(names, line.Substring(line.LastIndexOf(' ') + 1))];
        }
    }
}
