/*
 * Bit-test helpers for the parser's flag and option enums; each overload ANDs the two values and
 * reports whether any bit remains.
 */
namespace GrapeCity.ActiveReports.QueryDesigner.Serialization
{
    using Implementation.SqlParser.Irony.Parsing.Data;
    using Implementation.SqlParser.Irony.Parsing.Grammar;

    using ParseOptions = Implementation.SqlParser.Irony.Parsing.Parser.ParseOptions;

    internal static class FlagExtensions
    {
        public static bool IsSet(this TermFlags flags, TermFlags flag)
        {
            // A multi-bit argument counts as set when any one of its bits is present, not all of
            // them; a zero argument always yields false.
            return (flags & flag) != 0;
        }

        public static bool IsSet(this LanguageFlags flags, LanguageFlags flag)
        {
            return (flags & flag) != 0;
        }

        public static bool IsSet(this ParseOptions options, ParseOptions option)
        {
            return (options & option) != 0;
        }

        public static bool IsSet(this TermListOptions options, TermListOptions option)
        {
            return (options & option) != 0;
        }

        public static bool IsSet(this ProductionFlags flags, ProductionFlags flag)
        {
            return (flags & flag) != 0;
        }
    }
}
