using System.Collections.Generic;

namespace mimevel.common.csharp
{
    /// <summary>
    /// An error with a code and its text in German and English; {0}-style placeholders are filled
    /// from the arguments.
    /// </summary>
    public class MimevelError
    {
        /// <summary>Language of getMessage() without argument; the host sets it from the UI language.</summary>
        public static string ReturnMessageLanguage = "de";

        public string errorCode;
        public Dictionary<string, string> errorMessages = new Dictionary<string, string>();

        public MimevelError(string code, string textDe, string textEn, params object[] args)
        {
            errorCode = code;
            errorMessages["de"] = Format(textDe, args);
            errorMessages["en"] = Format(textEn, args);
        }

        private static string Format(string text, object[] args)
        {
            return args == null || args.Length == 0 || text == null ? text : string.Format(text, args);
        }

        /// <summary>Puts a prefix such as "4 WARN" in front of the text in every language.</summary>
        public void setErrorPrefix(string prefix)
        {
            foreach (string language in new List<string>(errorMessages.Keys))
                errorMessages[language] = prefix + " " + errorMessages[language];
        }

        public string getMessage()
        {
            return getMessage(ReturnMessageLanguage);
        }

        /// <summary>Languages other than German get the English text.</summary>
        public string getMessage(string language)
        {
            return errorMessages.TryGetValue(language ?? "", out string text) ? text : errorMessages["en"];
        }
    }
}
