namespace Ixlarix.CommunicationLayer.Networking
{
    #region Client's ENUMS
    /// <summary>
    /// Specifies response codes of server to query an client version
    /// </summary>
    public enum ValidatorResponse
    {
        /// <summary>
        /// Undefined is -1, so OK is 0 and the later values count up from there.
        /// </summary>
        Undefined = -1,
        OK,
        UpdateRecommended,
        UpdateMandatory,
        Error
    }

    #endregion
}
