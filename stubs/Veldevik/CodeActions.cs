// Stand-in for the editor core's code actions: fixes and refactorings that a parser offers, and their list items.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading;
using System.Threading.Tasks;
using Veldevik.Syntax.CodeCompletion;

namespace Veldevik.Syntax
{
    public interface ICodeFix
    {
        string Name { get; set; }
        string Description { get; set; }
        Func<CancellationToken, Task<ITextUndoList>> GetTextChangesAsync { get; set; }
    }

    public class CodeFix : ICodeFix
    {
        public string Name { get; set; }
        public string Description { get; set; }
        public Func<CancellationToken, Task<ITextUndoList>> GetTextChangesAsync { get; set; }
    }

    public interface ICodeRefactor : ICodeFix
    {
        string ActionName { get; set; }
        string ActionDescription { get; set; }
        IList<ICodeRefactor> Children { get; }
    }

    public class CodeRefactor : CodeFix, ICodeRefactor
    {
        public string ActionName { get; set; }
        public string ActionDescription { get; set; }
        public IList<ICodeRefactor> Children { get; } = new List<ICodeRefactor>();
    }

    public class CodeActionEventArgs : EventArgs
    {
        public CodeActionEventArgs(Point position, Point startPosition, Point endPosition, ISyntaxError error, bool hasFixes, bool hasRefactors)
        {
            Position = position;
            StartPosition = startPosition;
            EndPosition = endPosition;
            Error = error;
            HasFixes = hasFixes;
            HasRefactors = hasRefactors;
        }

        public Point Position { get; }
        public Point StartPosition { get; }
        public Point EndPosition { get; }
        public ISyntaxError Error { get; }
        public bool HasFixes { get; }
        public bool HasRefactors { get; }
    }
}

namespace Veldevik.Syntax.CodeCompletion
{
    public interface ICodeActionItems : IListMembers
    {
    }

    public class CodeActionItems : ListMembers, ICodeActionItems
    {
    }

    /// <summary>A list item that carries a fix or a refactoring; an empty item separates the two groups.</summary>
    public class CodeActionItem : ListMember
    {
        private ICodeFix codeFix;
        private ICodeRefactor codeRefactor;

        public CodeActionItem() { }

        public CodeActionItem(IListMembers owner) : base(owner) { }

        public ICodeFix CodeFix
        {
            get => codeFix;
            set
            {
                codeFix = value;
                Name = value?.Description;
                Description = value?.Description;
            }
        }

        public ICodeRefactor CodeRefactor
        {
            get => codeRefactor;
            set
            {
                codeRefactor = value;
                Name = value?.ActionName ?? value?.Name;
                Description = value?.ActionDescription ?? value?.Description;
            }
        }
    }
}
