/*
 * Completion list container for LSP results whose NeedSort override always returns false.
 */
using Veldevik.Syntax.CodeCompletion;

namespace Veldevik.Syntax.Parsers.Lsp
{
    public class LspListMembers : ListMembers
    {
        public override bool NeedSort => false;
    }
}
