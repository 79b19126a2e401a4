/*
 * Bundles a file name, an OmniSharp LanguageClient and an IStringList into one object; the
 * constructor sets all three, and they are exposed through get-only properties.
 */
using Veldevik.Syntax;
using OmniSharp.Extensions.LanguageServer.Client;

namespace Veldevik.Syntax.Parsers.Lsp
{
    public class LspDocument
    {
        public LspDocument(
            string fileName,
            LanguageClient client,
            IStringList strings)
        {
            FileName = fileName;
            Client = client;
            Strings = strings;
        }

        public string FileName
        {
            get;
        }

        public LanguageClient Client
        {
            get;
        }

        public IStringList Strings
        {
            get;
        }
    }
}
