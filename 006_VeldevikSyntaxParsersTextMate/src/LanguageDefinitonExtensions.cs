namespace Veldevik.Syntax.Parsers.TextMate
{
    /// <summary>
    /// Represents a collection of extension methods for translating TextMate
    /// language definition components.
    /// </summary>
    public static class LanguageDefinitonExtensions
    {
        /// <summary>
        /// Retrieves an array of open brackets from a jagged array of opening/closing pairs.
        /// </summary>
        /// <param name="pairs">
        /// The jagged array of opening/closing pairs from which to retrieve the open brackets.
        /// </param>
        /// <returns>
        /// A character array containing the open brackets from the jagged array.
        /// </returns>
        public static char[] ToOpenBrackets(this IList<char>[] pairs)
        {
            // Only entries with exactly two elements are used; others are skipped, so the result
            // may be shorter than the input.
            IList<char> chars = new List<char>();
            foreach (IList<char> item in pairs)
            {
                if (item.Count == 2)
                {
                    // For pairs ['(', ')'] and ['[', ']'] this yields ['(', '['], index-aligned
                    // with the close brackets result.
                    chars.Add(item[0]);
                }
            }
            return chars.ToArray();
        }

        /// <summary>
        /// Retrieves an array of close brackets from a jagged array of opening/closing pairs.
        /// </summary>
        /// <param name="pairs">
        /// The jagged array of opening/closing pairs from which to retrieve the close brackets.
        /// </param>
        /// <returns>
        /// A character array containing the close brackets from the jagged array.
        /// </returns>
        public static char[] ToCloseBrackets(this IList<char>[] pairs)
        {
            // Skipping the same entries as ToOpenBrackets keeps the two arrays aligned position by
            // position.
            IList<char> chars = new List<char>();
            foreach (IList<char> item in pairs)
            {
                if (item.Count == 2)
                {
                    chars.Add(item[1]);
                }
            }
            return chars.ToArray();
        }

        /// <summary>
        /// Converts a jagged array of bracket pairs to an array of open brackets.
        /// </summary>
        /// <param name="pairs">
        /// The jagged array of bracket pairs.
        /// </param>
        /// <returns>
        /// An array of char representing the open brackets.
        /// </returns>
        public static char[] ToOpenBrackets(this IList<string>[] pairs)
        {
            IList<char> chars = new List<char>();
            foreach (IList<string> item in pairs)
            {
                if (item.Count == 2)
                {
                    // An empty opening string throws from First().
                    chars.Add(item[0].First());
                }
            }
            return chars.ToArray();
        }

        /// <summary>
        /// Converts a jagged array of string pairs representing opening/closing brackets pairs
        /// to an array of close brackets.
        /// </summary>
        /// <param name="pairs">
        /// The jagged array of string pairs.
        /// </param>
        /// <returns>
        /// An array of char representing the close brackets.
        /// </returns>
        public static char[] ToCloseBrackets(this IList<string>[] pairs)
        {
            // Filtering by exactly two entries keeps this array aligned with the open bracket
            // array.
            IList<char> chars = new List<char>();
            foreach (IList<string> item in pairs)
            {
                if (item.Count == 2)
                {
                    chars.Add(item[1].First());
                }
            }
            return chars.ToArray();
        }
    }
}
