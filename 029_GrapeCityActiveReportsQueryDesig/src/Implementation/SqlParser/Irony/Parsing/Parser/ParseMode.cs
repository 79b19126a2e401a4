namespace GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Parser
{
    using GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Data;
    using GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Grammar;
    using GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Utilities;

    /// <summary>
    /// File is the zero value, so an unset mode means whole-content parsing. The other two modes
    /// handle line-by-line and command-line input.
    /// </summary>
    internal enum ParseMode
    {
        File,           //regular content - source code, markup etc
        VsLineScan,     //line-by-line scan requested by VS
        CommandLine,    //parsing command line in console app
    }
}
