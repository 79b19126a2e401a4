namespace mimevel.ericclient
{
    /// <summary>
    /// Values are single bits, so flags combine with bitwise OR, for example validate and send
    /// gives 2 | 4 = 6.
    /// </summary>
    public enum eric_bearbeitung_flag
    {
        /// <summary>
        /// Bitmaske zum Validieren des XML-Datensatzes
        /// </summary>
        ERIC_VALIDIERE = 2,
        ERIC_SENDE = 4,
        ERIC_DRUCKE = 32,
    };
}
