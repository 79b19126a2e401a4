namespace GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Terminals.WikiTerminals
{
    /// <summary>A classification of terms to control line breaks between productions in the wiki output</summary>
    internal enum WikiTermType
    {
        /// <summary>
        /// Text is zero, so an unclassified term is treated as starting a line.
        /// </summary>
        Text,    //First term in any line, except special cases below
        Element,  //any simple element used after beginning; new term/element on the same line is added without line break
        Format,  //Formatted text, prohibits new line to end of the current element
        Heading, //New line is added
        List,    //New line, one level deeper
        Block, //Multi-line element (code, table), add new line and buffer
        Table,
    }

}
