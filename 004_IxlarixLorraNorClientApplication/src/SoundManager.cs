/*
 * Plays short WAV sound effects for game and chat events: callers pass one of the static relative
 * paths to PlaySound, which resolves it against the application's startup folder.
 */
namespace Ixlarix.LorraNor.ClientApplication
{
    public class SoundManager
    {
        /// <summary>
        /// These paths are relative to the executable's folder and are not read-only, so callers
        /// can reassign them.
        /// </summary>
        public static string YOUR_TURN =  "Sounds\\Turno.wav";
        public static string WRONGMOVE =  "Sounds\\MossaSbagliata.wav";
        public static string POZZETTO = "Sounds\\Pozzetto.wav";
        public static string MESSAGE = "Sounds\\Messaggio.wav";
        public static string STARTSET = "Sounds\\InizioMano.wav";
        public static string ENDSET = "Sounds\\FineMano.wav";
        public static string BURRACO = "Sounds\\Burraco.wav";
        public static string CARD = "Sounds\\Carta.wav";
        public static string PINELLA = "Sounds\\PinellaJolly.wav";
        public static string WINNERS = "Sounds\\Vincitori.wav";
        public static string LOOSERS = "Sounds\\Perdenti.wav";
        public static string RINGIN = "Sounds\\Ringin.wav";
        public static string GONG = "Sounds\\Gong.wav";
        public static string INVITE = "Sounds\\Invite.wav";

        /// <summary>
        /// Any exception, such as a missing file, is swallowed, so sound failures never reach the
        /// caller.
        /// </summary>
        public static void PlaySound(string soundToPlay)
        {
            try
            {
                // For example, STARTSET resolves to the startup folder followed by
                // \Sounds\InizioMano.wav.
                System.Media.SoundPlayer player = new System.Media.SoundPlayer(System.Windows.Forms.Application.StartupPath + "\\" + soundToPlay);
                player.Play();
                player.Dispose();
            }
            catch
            {
                return;
            }

        }
    }
}
