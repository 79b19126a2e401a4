namespace GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Grammar
{
    using System;

    //Various options enabling/disabling certain features.
    [Flags]
    internal enum LanguageFlags
    {
        None = 0,
        NewLineBeforeEOF = 0x01,
        EmitLineStartToken = 0x02,
        DisableScannerParserLink = 0x04,
        CreateAst = 0x08, //automatically create AST nodes according to grammar.

        /// <summary>
        /// Bits between 0x08 and 0x200 are unassigned; any new flag needs its own power of two.
        /// </summary>
        SupportsCommandLine = 0x200,
        TailRecursive = 0x400,

        SupportsBigInt = 0x1000,//Ruby bigint, Python long value
        SupportsComplex = 0x2000,
        SupportsRational = 0x4000,

        /// <summary>
        /// Default equals None, so it enables no feature at all.
        /// </summary>
        Default = None,
    }

}
