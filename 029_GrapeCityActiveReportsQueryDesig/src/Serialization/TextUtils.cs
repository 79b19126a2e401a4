namespace GrapeCity.ActiveReports.QueryDesigner.Serialization
{
    using System.Collections.Generic;

    /// <summary>
    /// Character set constants and string helpers.
    /// </summary>
    internal static class TextUtils
    {
        /// <summary>
        /// All latin letters.
        /// </summary>
        public const string AllLatinLetters = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz";

        /// <summary>
        /// Decimal digits.
        /// </summary>
        public const string DecimalDigits = "1234567890";

        /// <summary>
        /// The octal digits.
        /// </summary>
        public const string OctalDigits = "12345670";

        /// <summary>
        /// The hex digits.
        /// </summary>
        public const string HexDigits = "1234567890aAbBcCdDeEfF";

        /// <summary>
        /// The binary digits.
        /// </summary>
        public const string BinaryDigits = "01";

        /// <summary>
        /// Similar to string.Join
        /// </summary>
        /// <param name="separator">The separator.</param>
        /// <param name="values">The values to be joined.</param>
        public static string JoinStrings(string separator, IEnumerable<string> values)
        {
            // Values are copied into a collection and then into an array of its exact count before
            // string.Join runs. With no values the result is an empty string, and the separator
            // appears only between items, never at the ends.
            var strings = new StringCollection();
            strings.AddRange(values);
            var array = new string[strings.Count];
            strings.CopyTo(array, 0);
            return string.Join(separator, array);
        }
    }
}
