using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.CodeActions;
using Microsoft.CodeAnalysis.Text;

namespace Veldevik.Syntax.Parsers.Roslyn
{
    /// <summary>
    /// Represents Code fix collection.
    /// </summary>
    public class CodeFixCollection
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="CodeFixCollection" /> class.
        /// </summary>
        public CodeFixCollection(object provider, TextSpan texSpan, IEnumerable<CodeFix> fixes)
        {
            // The provider is stored as a plain object, so callers must know its concrete type
            // before casting it.
            Provider = provider;
            TextSpan = texSpan;
            // Fixes is kept as the sequence passed in, so a lazy sequence is enumerated again on
            // every read.
            Fixes = fixes;
        }

        /// <summary>Gets the CodeFix provider that provided the code fixes.</summary>
        public object Provider { get; }

        /// <summary>Gets the text span to which the code fixes apply.</summary>
        public TextSpan TextSpan { get; }

        /// <summary>Gets the list of code fixes.</summary>
        public IEnumerable<CodeFix> Fixes { get; }
    }

    /// <summary>The same  <see cref="CodeFix"/> from Roslyn.</summary>
    public class CodeFix
    {
        /// <summary>Initializes a new instance of the <see cref="CodeFix"/> class.</summary>
        /// <param name="project">The associated Project.</param>
        /// <param name="action">The associated code action.</param>
        /// <param name="diagnostics">The Diagnostic(s), if any, associated with this code action.</param>
        public CodeFix(Project project, CodeAction action, IEnumerable<Diagnostic> diagnostics)
        {
            Project = project;
            Action = action;
            // Diagnostics is kept as the sequence passed in and is never checked for null or
            // emptiness here.
            Diagnostics = diagnostics;
        }

        /// <summary>Gets the associated Project.</summary>
        public Project Project { get; }

        /// <summary>Gets the associated Code action.</summary>
        public CodeAction Action { get; }

        /// <summary> Gets the Diagnostics associated with this code action. </summary>
        public IEnumerable<Diagnostic> Diagnostics { get; }

        /// <summary> Gets the Diagnostic associated with this code action. </summary>
        public Diagnostic? PrimaryDiagnostic { get; }
    }

    /// <summary>
    /// Represents Code refactoring.
    /// </summary>
    public class CodeRefactoring
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="CodeRefactoring" /> class.
        /// </summary>
        public CodeRefactoring(object provider, TextSpan texSpan, IEnumerable<CodeAction> actions)
        {
            // The provider and actions are kept exactly as given, so a lazy Actions sequence is
            // enumerated again on every read.
            Provider = provider;
            TextSpan = texSpan;
            Actions = actions;
        }

        /// <summary>Gets the CodeFix provider that provided the code refactorings.</summary>
        public object Provider { get; }

        /// <summary>Gets the text span to which the code refactorings apply.</summary>
        public TextSpan TextSpan { get; }

        /// <summary>Gets the list of code refactorings.</summary>
        public IEnumerable<CodeAction> Actions { get; }
    }

    /// <summary>
    /// Represents Signature help trigger information.
    /// </summary>
    public struct SignatureHelpTriggerInfo
    {
        /// <summary>
        /// Gets the help trigger reason when query SignatureHelp items.
        /// </summary>

        public SignatureHelpTriggerReason TriggerReason { get; set; }
        /// <summary>
        /// Gets the trigger character, if signature help was triggered by typing.
        /// </summary>

        public char? TriggerCharacter { get; set; }
    }
}
