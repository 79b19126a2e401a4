using System;
using System.ComponentModel;
using System.Drawing;
using System.Threading.Tasks;
using System.Windows.Forms;

using Veldevik.Common;

namespace Veldevik.Editor.Common
{
    /// <summary>
    /// Creates parser by type.
    /// </summary>
    /// <param name="type">Type of the parser.</param>
    /// <returns>Created parser.</returns>
    public delegate Syntax.Lexer.ILexer CreateParserFunc(Type type);

    /// <summary>
    /// Implements base class for the <see cref="IScriptEdit"/>.
    /// </summary>
    public interface IScriptEdit : IControl
    {
        /// <summary>
        /// Occurs when current file name is changed.
        /// </summary>
        event EventHandler StatusChanged;

        /// <summary>
        /// Occurs when current text is changed.
        /// </summary>
        event EventHandler TextChanged;

        /// <summary>
        /// Occurs when a parser for current file has been changed.
        /// </summary>
        event EventHandler ParserChanged;

        /// <summary>
        /// Occurs when the <see cref="Modified"/> property value has changed.
        /// </summary>
        event EventHandler ModifiedChanged;

        /// <summary>
        /// Gets or sets file name which is currently loaded.
        /// </summary>
        string FileName { get; set; }

        /// <summary>
        /// Gets or sets current status text.
        /// </summary>
        [Obsolete("Use Status instead.")]
        string[] StatusText { get; }

        /// <summary>
        /// Return current status information if it is implemented. Otherwise <see langword="null"/>.
        /// </summary>
        ScriptCodeEditStatus Status { get; }

        /// <summary>
        /// Returns default context menu.
        /// </summary>
        ContextMenuStrip DefaultMenu { get; }

        /// <summary>
        /// Returns <see langword="true"/> if Cut command can be performed.
        /// </summary>
        bool CanCut { get; }

        /// <summary>
        /// Returns <see langword="true"/> if Copy command can be performed.
        /// </summary>
        bool CanCopy { get; }

        /// <summary>
        /// Returns <see langword="true"/> if Paste command can be performed.
        /// </summary>
        bool CanPaste { get; }

        /// <summary>
        /// Returns <see langword="true"/> if Delete command can be performed.
        /// </summary>
        bool CanDelete { get; }

        /// <summary>
        /// Returns <see langword="true"/> if Undo command can be performed.
        /// </summary>
        bool CanUndo { get; }

        /// <summary>
        /// Returns <see langword="true"/> if Redo command can be performed.
        /// </summary>
        bool CanRedo { get; }

        /// <summary>
        /// Gets a value indicating whether the contents of the control have been modified.
        /// </summary>
        bool Modified { get; }

        /// <summary>
        /// Gets current LINE index of cursor.
        /// </summary>
        int CurrentLine { get; }

        /// <summary>
        /// Gets current character index of cursor.
        /// </summary>
        int CurrentChar { get; }

        /// <summary>
        /// Gets or sets whether the control is read-only.
        /// </summary>
        bool ReadOnly { get; set; }

        /// <summary>
        /// Gets or sets text in the edit control.
        /// </summary>
        string Text { get; set; }

        /// <summary>
        /// Gets or sets current cursor position.
        /// </summary>
        Point Position { get; set; }

        /// <summary>
        /// Deletes the current selection, if any, in the document, and copies a replica of the selected content into the Clipboard. 
        /// </summary>
        /// <remarks>
        /// If nothing is selected in the document, this method will still copy an empty content to the Clipboard.
        /// </remarks>
        /// <remarks>See Also:<br/><see cref="Copy"/><br/><see cref="Paste"/></remarks>
        void Cut();

        /// <summary>
        /// Copies a replica of the current selection, if any, in the document to the Clipboard. 
        /// </summary>
        /// <remarks>
        /// If nothing is selected in the document, this method will still copy an empty content to the Clipboard.
        /// </remarks>
        /// <remarks>See Also:<br/><see cref="Cut"/><br/><see cref="Paste"/></remarks>
        void Copy();

        /// <summary>
        /// Replaces the current selection, if any, in the document with the contents of the Clipboard.
        /// </summary>
        /// <remarks>
        /// If nothing is selected in the document, the Clipboard content is inserted at the insertion point. 
        /// </remarks>
        /// <remarks>See Also:<br/><see cref="Cut"/><br/><see cref="Copy"/></remarks>
        void Paste();

        /// <summary>
        /// Deletes the current selection, if any, in the document. 
        /// </summary>
        /// <remarks>
        /// If nothing is selected in the document, this method will do nothing.
        /// </remarks>
        void Delete();

        /// <summary>
        /// Selects everything in the text control.
        /// </summary>
        void SelectAll();

        /// <summary>
        /// Deselects text in the text control.
        /// </summary>
        void DeselectAll();

        /// <summary>
        /// Selects current word.
        /// </summary>
        void SelectWord();

        /// <summary>
        /// Undoes the last edit operation.
        /// </summary>
        void Undo();

        /// <summary>
        /// Redoes the last operation that was undone.
        /// </summary>
        void Redo();

        /// <summary>
        /// Search text in the document.
        /// </summary>
        void Search();

        /// <summary>
        /// Search and replace text in document.
        /// </summary>
        void Replace();

        /// <summary>
        /// Shows dialog box for going to the defined line.
        /// </summary>
        void GotoLine();

        /// <summary>
        /// Scrolls the contents of control to the specified location.
        /// </summary>
        /// <param name="position">Coordinates of location for SymbolInfo.</param>
        /// <param name="centerLine">Indicates whether to center asked line.</param>
        void MakeVisible(Point position, bool centerLine);

        /// <summary>
        /// Saves text into file.
        /// </summary>
        /// <param name="fileName">File to save text into.</param>
        void SaveFile(string fileName);

        /// <summary>
        /// Loads text from file into control.
        /// </summary>
        /// <param name="fileName">File to load text from.</param>
        void LoadFile(string fileName);

        /// <summary>
        /// Prints text from control.
        /// </summary>
        void Print();

        /// <summary>
        /// Shows print preview.
        /// </summary>
        void PrintPreview();

        /// <summary>
        /// Searches the specified text.
        /// </summary>
        /// <param name="text">Text to search.</param>
        /// <returns><see langword="true"/> if text is found; otherwise <see langword="false"/>.</returns>
        bool Find(string text);

        /// <summary>
        /// Moves current cursor position to the specified line.
        /// </summary>
        /// <param name="y">Index of line in text.</param>
        void MoveToLine(int y);

        /// <summary>
        /// Moves cursor position to the end of current line.
        /// </summary>
        void MoveLineEnd();

        /// <summary>
        /// Returns string at cursor position.
        /// </summary>
        string GetSymbolAtCursor();

        /// <summary>
        /// Returns object at the specified position.
        /// </summary>
        /// <param name="position">Position to get object from.</param>
        object GetSymbolAt(Point position);

        /// <summary>
        /// Locks updating of the current text.
        /// </summary>
        /// <returns>New lock count.</returns>
        /// <remarks>
        /// Typical code to use this mechanism looks like:
        /// <code>
        /// edit.BeginUpdate();
        /// try
        /// {
        ///     edit.Text = "...";
        ///     edit.MoveToLine(0);
        ///     edit.Selection = \"word"\;
        /// }
        /// finally
        /// {
        ///     edit.EndUpdate();
        /// }
        /// </code>
        /// </remarks>
        /// <seealso cref="EndUpdate"/>
        int BeginUpdate();

        /// <summary>
        /// Unlocks updating of the current text.
        /// </summary>
        /// <returns>New lock count.</returns>
        /// <remarks>
        /// Typical code to use this mechanism looks like:
        /// <code>
        /// edit.BeginUpdate();
        /// try
        /// {
        ///     edit.Text = "...";
        ///     edit.MoveToLine(0);
        ///     edit.Selection = \"word"\;
        /// }
        /// finally
        /// {
        ///     edit.EndUpdate();
        /// }
        /// </code>
        /// </remarks>
        /// <seealso cref="BeginUpdate"/>
        int EndUpdate();

        /// <summary>
        /// Updates parsed text if code parser exists.
        /// </summary>
        void UpdateSyntax();

        /// <summary>
        /// Gets text for the specified line.
        /// </summary>
        /// <param name="index">Line index</param>
        /// <returns>Text of the line.</returns>
        string GetLine(int index);

        /// <summary>
        /// Finds a declaration of the symbol.
        /// </summary>
        /// <returns>
        /// A <see cref="SymbolLocation"/> instance that shows the declaration's symbol position and identifier position within a
        /// source document. If not found <see langword="null"/>.
        /// </returns>
        SymbolLocation FindDeclaration();


        /// <summary>
        /// Finds a declaration of the symbol at the specified position.
        /// </summary>
        /// <param name="position">An absolute position, relative to the start of the symbol information document.</param>
        /// <param name="includeNonSource">
        /// if set to <see langword="true"/> indicates that non source declarations should be taken.
        /// </param>
        /// <returns>
        /// A <see cref="SymbolLocation"/> instance that shows the declaration's symbol position and identifier position within a
        /// source document. If not found <see langword="null"/>.
        /// </returns>
        SymbolLocation FindDeclaration(Point position, bool includeNonSource = false);

        /// <summary>
        /// Finds a declaration of the symbol in asynchronous manner.
        /// </summary>
        /// <returns>
        /// A <see cref="SymbolLocation"/> instance that shows the declaration's symbol position and identifier position within a
        /// source document. If not found <see langword="null"/>.
        /// </returns>
        Task<SymbolLocation> FindDeclarationAsync();

        /// <summary>
        /// Finds a declaration of the symbol at the specified position in asynchronous manner.
        /// </summary>
        /// <param name="position">An absolute position, relative to the start of the symbol information document.</param>
        /// <param name="includeNonSource">
        /// if set to <see langword="true"/> indicates that non source declarations should be taken.
        /// </param>
        /// <returns>
        /// A <see cref="SymbolLocation"/> instance that shows the declaration's symbol position and identifier position within a
        /// source document. If not found <see langword="null"/>.
        /// </returns>
        Task<SymbolLocation> FindDeclarationAsync(Point position, bool includeNonSource = false);

        /// <summary>
        /// Finds all references of the symbol at the specified position.
        /// </summary>
        /// <param name="position">An absolute position, relative to the start of the symbol information document.</param>
        /// <param name="references">List of references to be filled.</param>
        /// <returns>
        /// Count of found references.
        /// </returns>
        int FindReferences(Point position, IRangeList references);

        /// <summary>
        /// Finds all references of the symbol at the specified position in asynchronous manner.
        /// </summary>
        /// <param name="position">An absolute position, relative to the start of the syntax document.</param>
        /// <param name="references">List of references to be filled.</param>
        /// <returns>
        /// Count of found references.
        /// </returns>
        Task<int> FindReferencesAsync(Point position, IRangeList references);

        /// <summary>
        /// Finds all implementations of the symbol at the specified position.
        /// </summary>
        /// <param name="position">An absolute position, relative to the start of the syntax document.</param>
        /// <param name="references">List of references to be filled.</param>
        /// <returns>
        /// Count of found references.
        /// </returns>
        int FindImplementations(Point position, IRangeList references);

        /// <summary>
        /// Finds all implementations of the symbol at the specified position in asynchronous manner.
        /// </summary>
        /// <param name="position">An absolute position, relative to the start of the syntax document.</param>
        /// <param name="references">List of references to be filled.</param>
        /// <returns>
        /// Count of found references.
        /// </returns>
        Task<int> FindImplementationsAsync(Point position, IRangeList references);

        /// <summary>
        /// Goes to the declaration position and set default editor to focus.
        /// </summary>
        void JumpToDeclaration();
    }
}
