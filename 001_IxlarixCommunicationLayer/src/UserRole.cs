namespace Ixlarix.CommunicationLayer
{
    public enum UserRole
    {
        /// <summary>
        /// The gaps of ten leave room for new roles without renumbering the stored values.
        /// </summary>
        NotSet = 0,
        Trialer = 10,
        NormalUser = 20,
        HiddenObserver = 30,
        Administrator = 40,
        FreeUser = 50,
        TresettePlayer = 60,
        BurracoPlayer = 70,
        ServerMonitor = 80,
        Ambasciatore = 90,

        /// <summary>
        /// The names the game code gives to the roles above: a guest is a trialer (tracked by its
        /// hardware serial), an observer watches without a profile of its own.
        /// </summary>
        NotSpecified = NotSet,
        Guest = Trialer,
        Player = NormalUser,
        User = NormalUser,
        Observer = HiddenObserver,
        FreeUserPlayer = FreeUser,
    }
}
