namespace GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Terminals
{
    using GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Scanner;
    using GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Utilities;

    /// <summary>Restrictions on case of letters.</summary>
    /// <remarks>
    /// Essentially, the combination of ignore-case setting and CaseRestriction field indicates how a particular
    /// identifier behaves with regard to case of letters. The cases and related behavior are presented in the table below.
    /// The first column shows value of CaseRestriction enum for the identifier terminal - like ignoreCaseId or IdentifierTerminal.IgnoreCaseId, and
    /// Language.DefaultCaseRestriction object.
    /// <code>
    /// CaseRestriction    Ignore-Case  Recognized       Produces (token.Text)   Produces (token.Value)
    /// ------------------------------------------------------------------------------------------------------
    /// AllUpper            Yes         Any combination  always upper case "UPPER"            "UPPER"
    /// FirstUpper          Yes         Any combination  exactly as written     Normalized "Upper"
    /// FirstLower          Yes         Any combination  exactly as written     Normalized "lower"
    /// AllLower            Yes         Any combination  always lower case      "lower"
    /// None                Yes         Any combination  exactly as written     As written
    /// AllUpper            No          UPPER only       always upper case      "UPPER"
    /// FirstUpper          No          Initial upper + any other letters       Normalized "Upper"
    /// FirstLower          No          Initial lower + any other letters       Normalized "lower"
    /// AllLower            No          lower only       always lower case      "lower"
    /// None                No          Any combination  exactly as written     As written
    /// </code>
    /// 'Ignore-case' means here that the language ignores cases of letters when comparing keywords with identifiers. If a language "is case-sensitive", then
    /// the keywords which contain letters, must match exactly as specified, including case. Case difference is treated as difference of characters.
    /// For Visual Basic language, ignore-case is true, meaning it does not distinguish cases when comparing identifiers and keywords.
    /// </remarks>
    internal enum CaseRestriction
    {
        /// <summary>
        /// Explicit values keep each member's number fixed if members are reordered. None leaves
        /// the case as written in both modes.
        /// </summary>
        None = 0,
        /// <summary>
        /// In case-sensitive mode, "SELECT" is recognized because it starts with an upper-case
        /// letter, and its Value is normalized to "Select". "sELECT" is rejected.
        /// </summary>
        FirstUpper = 1,
        /// <summary>
        /// The mirror of FirstUpper: in case-sensitive mode only spellings with a lower-case first
        /// letter are recognized, and the Value is normalized as shown in the table.
        /// </summary>
        FirstLower = 2,
        /// <summary>
        /// With ignore-case, "Select" is recognized, and both Text and Value become "SELECT".
        /// </summary>
        AllUpper = 3,
        /// <summary>
        /// In case-sensitive mode, only all-lowercase spellings match: "select" is recognized,
        /// "Select" is not.
        /// </summary>
        AllLower = 4
    }
}
