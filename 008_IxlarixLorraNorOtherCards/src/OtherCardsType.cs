namespace Ixlarix.LorraNor.OtherCards {
    /// <summary>
    /// Tipo di Carte che verranno usate.
    /// </summary>
    public enum OtherCardsType {
        /// <summary>
        /// Carte da Napoli.
        /// </summary>
        Napoletane,
        /// <summary>
        /// Carte da Piacenza
        /// </summary>
        Piacentine,
        /// <summary>
        /// Carte Francesi.
        /// </summary>
        Francesi
    }
}
