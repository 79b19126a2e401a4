/*
 * Compares, copies and hashes lists of strings. ScriptReferenceResolver uses these helpers for
 * value equality and hashing of its search paths.
 */
using System;
using System.Collections.Generic;
using System.Linq;

#nullable enable

namespace Veldevik.Syntax.Parsers.Roslyn
{
    internal static class ListExtension
    {
        /// <summary>
        /// Lists are equal only when they have the same count and the strings at each index compare
        /// equal, so order matters.
        /// </summary>
        public static bool EqualsTo(this IList<string> x, IList<string> y, bool ignoreCase)
        {
            if (x.Count != y.Count)
            {
                return false;
            }

            for (int i = 0; i < x.Count; i++)
            {
                if (string.Compare(x[i], y[i], ignoreCase) != 0)
                {
                    return false;
                }
            }

            return true;
        }

        public static void CopyTo(this IList<string> source, IList<string> dest)
        {
            // The destination is cleared first, so it ends holding exactly the source items in
            // order.
            dest.Clear();
            foreach (var item in source)
            {
                dest.Add(item);
            }
        }

        /// <summary>
        /// Multiplies the new hash by a constant and adds the running hash; unchecked lets overflow
        /// wrap instead of throwing.
        /// </summary>
        public static int CombineHash(int newHash, int currentHash)
        {
            unchecked
            {
                return (newHash * -1521134295) + currentHash;
            }
        }

        /// <summary>
        /// An empty list hashes to 0, and because each step multiplies only the new item's hash,
        /// reordering items generally changes the result.
        /// </summary>
        public static int GetHashValues(this IList<string> values)
        {
            var result = default(int);
            foreach (var item in values)
            {
                result = CombineHash(item.GetHashCode(), result);
            }

            return result;
        }
    }
}
