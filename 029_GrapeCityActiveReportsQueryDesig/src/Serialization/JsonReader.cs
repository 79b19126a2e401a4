/*
 * Parses JSON text from a TextReader into plain .NET values in a single forward pass. Deserialize
 * consumes the first non-whitespace character and dispatches on it. Objects become
 * Dictionary<string, object>, arrays object[], strings string, numbers int or double, and
 * true/false bool. Any other character gives null. ReadObject and ReadArray call Deserialize again
 * for each value, then use SkipUntil to discard text up to the next separator or closing bracket.
 * ReadString, ReadObject and ReadArray therefore start just after their opening '"', '{' or '[',
 * which the caller has already consumed.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Text;
using System.Linq;
using System.IO;

namespace GrapeCity.ActiveReports.QueryDesigner.Serialization
{
    #region EAAIX
    internal class JsonReader
    {
        // Use type: object, string, int, double, bool, object[], Dictionary<string, object>
        public static object Deserialize(TextReader reader)
        {
            // The dispatch character is consumed here, so each branch continues from the character
            // after it. At end of input c is -1, which falls to the default case and yields null.
            var c = SkipWhiteSpace(reader);
            switch (c)
            {
                case '[':
                    return ReadArray(reader);
                case '{':
                    return ReadObject(reader);
                case '"':
                    return ReadString(reader);
                case '-':
                case '.':
                case '0':
                case '1':
                case '2':
                case '3':
                case '4':
                case '5':
                case '6':
                case '7':
                case '8':
                case '9':
                    // Numbers are collected by peeking, so the delimiter after them (comma,
                    // bracket or brace) stays in the reader for the caller's SkipUntil. After the
                    // first character only digits and '.' are accepted. For example, "12.5,"
                    // gathers "12.5" and stops before the comma.
                    var sb = new StringBuilder();
                    sb.Append((char) c);
                    while (true)
                    {
                        int peek = reader.Peek();
                        if (peek == -1)
                        {
                            break;
                        }

                        char ch = (char) peek;
                        if (!char.IsDigit(ch) && ch != '.')
                        {
                            break;
                        }

                        sb.Append(ch);
                        reader.Read();
                    }
                    var str = sb.ToString();
                    // A dot anywhere selects double, parsed with the invariant culture so that '.'
                    // is always the decimal separator. Otherwise int.Parse is used, so "-3"
                    // becomes -3.
                    if (str.IndexOf('.') >= 0)
                    {
                        return double.Parse(str, System.Globalization.CultureInfo.InvariantCulture);
                    }
                    else
                    {
                        return int.Parse(str);
                    }
                case 't': //true
                case 'f': //false
                    // Letters are peeked and appended until a non-letter appears, so "true}"
                    // yields "true" and leaves the brace in the reader. bool.Parse then ignores
                    // case.
                    var sb1 = new StringBuilder();
                    sb1.Append((char)c);
                    while (true)
                    {
                        int peek = reader.Peek();
                        if (peek == -1)
                        {
                            break;
                        }

                        char ch = (char)peek;
                        if (char.IsLetter(ch))
                        {
                            sb1.Append((char)reader.Read());
                            continue;
                        }
                        break;
                    }
                        return bool.Parse(sb1.ToString());
               default:
                    return null;
            }
        }
        /// <summary>
        /// Reads members until '}' and returns them in a dictionary; it is called after '{' was
        /// consumed. Keys may be quoted or bare. After each value, SkipUntil drops text up to ','
        /// or '}', so a closing '}' or end of input ends the loop.
        /// </summary>
        private static object ReadObject(TextReader reader)
        {
            var map = new Dictionary<string, object>();
            while (true)
            {
                var c = SkipWhiteSpace(reader);
                if (c == '}')
                {
                    break;
                }

                // For a bare key, the first character already consumed by SkipWhiteSpace must be
                // put back in front. In "{ name : 1 }", c is 'n' and ReadKey returns "ame", giving
                // "name".
                string key = (char) c == '"'?  ReadQuotedKey(reader): ((char) c).ToString() + ReadKey(reader);

                var value = Deserialize(reader);
                // Dictionary.Add throws ArgumentException if the same key appears twice in one
                // object.
                map.Add(key, value);

                var read = SkipUntil(reader, ',', '}');
                if (read == -1 || read == '}')
                {
                    break;
                }
            }

            return map;
        }

        /// <summary>
        /// Reads the key text after its opening quote, then discards everything through the ':' so
        /// the next read starts at the value.
        /// </summary>
        private static string ReadQuotedKey(TextReader reader)
        {
            var key = ReadString(reader);
            SkipUntil(reader, ':');
            return key;
        }
        /// <summary>
        /// Collects a bare key up to ':' or whitespace. On whitespace it also skips through the
        /// ':', so in both cases the colon is consumed before returning.
        /// </summary>
        private static string ReadKey(TextReader reader)
        {
            var sb = new StringBuilder();
            while(true)
            {
                var r = reader.Read();
                if(r == -1 || r == ':')
                {
                    break;
                }
                else
                {
                    var c = (char)r;
                    if(!char.IsWhiteSpace(c) && c != ':')
                    {
                        sb.Append(c);
                        continue;
                    }
                    SkipUntil(reader, ':');
                    break;
                }
            }
            return sb.ToString();
        }

        /// <summary>
        /// Reads up to the closing unescaped quote and consumes it; the opening quote must already
        /// be consumed. The escapes \n, \r and \t become control characters. Any other escaped
        /// character is appended without its backslash, so \" gives a quote and \\ a backslash. A
        /// backslash at end of input returns null; plain end of input returns the text read so far.
        /// </summary>
        private static string ReadString(TextReader reader)
        {
            var sb = new StringBuilder();
            while (true)
            {
                var r = reader.Read();
                if (r == -1)
                {
                    break;
                }

                var c = (char) r;
                if (c == '"')
                {
                    break;
                }

                if (c == '\\')
                {
                    int peek = reader.Read();
                    switch (peek)
                    {
                        case -1:
                            return null;
                        case 'n':
                            sb.Append('\n');
                            break;
                        case 'r':
                            sb.Append('\r');
                            break;
                        case 't':
                            sb.Append('\t');
                            break;
                        default:
                            sb.Append((char) peek);
                            break;
                    }
                    continue;
                }
                sb.Append(c);
            }

            return sb.ToString();
        }

        /// <summary>
        /// Consumes whitespace plus the first non-whitespace character, and returns that character,
        /// or -1 at end of input.
        /// </summary>
        private static int SkipWhiteSpace(TextReader reader)
        {
            int read;
            while ((read = reader.Read()) != -1 && char.IsWhiteSpace((char) read))
            {
            }

            return read;
        }

        /// <summary>
        /// Called after '['. Whitespace is peeked and skipped first, so "[ ]" returns an empty
        /// object[] with its ']' consumed.
        /// </summary>
        private static object ReadArray(TextReader reader)
        {
            while (true)
            {
                var p = reader.Peek();
                if (p == ']')
                {
                    reader.Read();
                    return new object[0];
                }

                if (char.IsWhiteSpace((char)p))
                {
                    reader.Read();
                    continue;
                }

                // Reached once a character other than whitespace or ']' is seen. Each element is
                // read with Deserialize, then SkipUntil drops text up to ',' or ']'. A ']' or end
                // of input finishes the array.
                var arr = new List<object>();
                while (true)
                {
                    arr.Add(Deserialize(reader));
                    var read = SkipUntil(reader, ',', ']');
                    if (read == -1 || read == ']')
                    {
                        break;
                    }
                }

                return arr.ToArray();
            }
        }

        private static int SkipUntil(TextReader reader, char c1)
        {
            int read;
            while ((read = reader.Read()) != -1 && read != c1)
            {
            }

            return read;
        }

        /// <summary>
        /// Consumes characters up to and including the first c1 or c2 and returns it, or returns -1
        /// if the input ends first; the one-character overload above works the same way.
        /// </summary>
        private static int SkipUntil(TextReader reader, char c1, char c2)
        {
            int read;
            while ((read = reader.Read()) != -1 && read != c1 && read != c2)
            {
            }

            return read;
        }
    }
    #endregion EAAIX
}
