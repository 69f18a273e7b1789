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
    }
}
