using System.Reflection;

namespace Veldevik.Syntax.Parsers.Roslyn;

/// <summary>
/// Provides extension methods for <see cref="CustomAttributeData"/>.
/// </summary>
internal static class CustomAttributesExtensions
{
    /// <summary>
    /// Determines whether specified attribute supports the language.
    /// </summary>
    /// <param name="attribute">The attribute.</param>
    /// <param name="language">The language.</param>
    /// <returns>
    ///   <c>true</c> if attribute supports the specified language; otherwise, <c>false</c>.
    /// </returns>
    public static bool IsSupportedLanguage(this CustomAttributeData attribute, string language)
    {
        // Export attributes take the language either as a single string or as an array of strings;
        // both forms are checked.
        foreach (var arg in attribute.ConstructorArguments)
        {
            if (arg.Value is string s)
            {
                if (s == language)
                    return true;
                continue;
            }

            // Array arguments read through attribute data arrive as typed arguments wrapping each
            // value, so the wrapped value is compared too.
            if (arg.Value is System.Collections.IEnumerable enumerable)
            {
                foreach (var item in enumerable)
                {
                    if (item is string s1 && s1 == language)
                    {
                        return true;
                    }

                    if (item is CustomAttributeTypedArgument item2)
                    {
                        if (item2.Value is string s2 && s2 == language)
                        {
                            return true;
                        }
                    }
                }
            }
        }

        // An attribute with no matching language argument, including one with no arguments,
        // supports no language.
        return false;
    }
}
