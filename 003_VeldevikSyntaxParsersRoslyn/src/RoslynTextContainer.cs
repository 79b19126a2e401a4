#nullable enable

using System;

using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.Text;

namespace Veldevik.Syntax.Parsers.Roslyn
{
    /// <summary>
    /// This an implementation of the container for text.
    /// It allows the Roslyn text source to be connected to the editor's text.
    /// </summary>
    public class RoslynTextContainer : SourceTextContainer
    {
        /// <summary>
        /// Limit on incremental edits since the last UpdateText. Once exceeded, OnTextChanged
        /// returns false until UpdateText resets the counter.
        /// </summary>
        public const int MaxChangesCount = 512;

        public override event EventHandler<TextChangeEventArgs>? TextChanged;

        public override SourceText CurrentText
        {
            // Null until UpdateText has been called once.
            get { return currentText!; }
        }

        public bool Changed { get => changed; set => changed = true; }

        private SourceText? currentText;
        private bool changed = true;

        private int changesCount;

        /// <summary>
        /// Updates the text.
        /// Called when a new version should become the current version.
        /// </summary>
        /// <param name="text">The text.</param>
        public void UpdateText(string text)
        {
            var newText = new RoslynSourceText(this, text);

            // Identical content keeps the existing text and its edit count, so no new version is
            // created.
            if (currentText is null || !currentText.ContentEquals(newText))
            {
                currentText = newText;
                changesCount = 0;
                changed = true;
            }
        }

        /// <summary>
        /// Called when text is changed.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="operation">The operation.</param>
        public bool OnTextChanged(object sender, ITextUndo operation)
        {
            // No edits can be applied before the first UpdateText.
            if (currentText is null)
            {
                return false;
            }

            if (changesCount > MaxChangesCount)
            {
                return false;
            }

            var oldText = currentText;

            // The range of text that is changed.
            var span = new TextSpan(operation.Start, operation.Len);

            // Check if changed text is inside of text span we hold.
            if (operation.Start + operation.Len > currentText.Length)
            {
                return false;
            }

            var textChangeRange = new TextChangeRange(span, operation.Text == null ? operation.Len : 0);
            // A null operation text is a deletion: the span is replaced with an empty string.
            currentText =
                currentText.WithChanges(new TextChange[] { new TextChange(span, operation.Text != null ? operation.Text : string.Empty) });

            // Raised after currentText is replaced, so handlers see both the old and the new text.
            TextChanged?.Invoke(sender: this, new TextChangeEventArgs(oldText, currentText, new[] { textChangeRange }));

            changesCount++;

            changed = true;
            return true;
        }
    }
}
