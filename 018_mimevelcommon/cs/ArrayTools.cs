using System.Linq;

namespace mimevel.common.csharp
{
    public static class ArrayTools
    {
        /// <summary>Joins the values that are neither null nor empty.</summary>
        public static string JoinNotEmpty(string separator, params string[] values)
        {
            return JoinNotEmpty(separator, 0, values);
        }

        /// <summary>Joins the non-empty values from startIndex on.</summary>
        public static string JoinNotEmpty(string separator, int startIndex, string[] values)
        {
            return string.Join(separator, values.Skip(startIndex).Where(v => !string.IsNullOrEmpty(v)));
        }
    }
}
