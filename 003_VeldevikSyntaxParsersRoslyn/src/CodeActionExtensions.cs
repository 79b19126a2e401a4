/*
 * Decides by runtime type name whether a Roslyn code action may be offered: null actions and two
 * named types are rejected, and other actions pass.
 */
using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.CodeActions;
using System.Reflection;

namespace Veldevik.Syntax.Parsers.Roslyn;

internal static class CodeActionExtensions
{
    public static bool CanBeApplied(this CodeAction codeAction, Document document, bool allDocuments)
    {
        if (codeAction == null)
            return false;
        var type = codeAction.GetType();
        if (type.Name == "GenerateTypeCodeActionWithOption")
            return false;
        if (type.Name == "ChangeSignatureCodeAction")
            return false;
        if (type.Name == "GenerateTypeCodeAction" && (!allDocuments))
        {
            // Without allDocuments, the private _inNewFile flag is read and a new-file action is
            // rejected; a missing or non-bool field falls through to true.
            var field = type.GetField("_inNewFile", BindingFlags.Instance | BindingFlags.NonPublic);
            var value = field?.GetValue(codeAction);
            if (value is bool inNewFile)
                return !inNewFile;
        }

        return true;
    }
}
