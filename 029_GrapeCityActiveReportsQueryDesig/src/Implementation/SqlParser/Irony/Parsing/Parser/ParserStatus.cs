namespace GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Parser
{
    internal enum ParserStatus
    {
        /// <summary>
        /// Init is zero, so it is the status before any parsing starts.
        /// </summary>
        Init,
        Parsing,
        Previewing,
        Recovering,
        Accepted,
        AcceptedPartial, // it is accepted and scanner is at eof
        Error,
    }
}
