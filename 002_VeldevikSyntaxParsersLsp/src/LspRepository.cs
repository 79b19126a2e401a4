using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using Veldevik.Common;
using Veldevik.Syntax.CodeCompletion;
using Veldevik.Syntax.Parsers.Lsp.Detail;
using OmniSharp.Extensions.JsonRpc.Server;
using OmniSharp.Extensions.LanguageServer.Protocol;
using OmniSharp.Extensions.LanguageServer.Protocol.Document;
using OmniSharp.Extensions.LanguageServer.Protocol.Models;
using ParameterInfo = Veldevik.Syntax.CodeCompletion.ParameterInfo;
using Range = OmniSharp.Extensions.LanguageServer.Protocol.Models.Range;

#pragma warning disable CA1416 // Validate platform compatibility

namespace Veldevik.Syntax.Parsers.Lsp
{
    /// <summary>
    /// Repository of code completion providers for language server protocol clients.
    /// </summary>
    /// <remarks>
    /// https://microsoft.github.io/language-server-protocol/specifications/specification-current/.
    /// </remarks>
    public class LspRepository : CodeCompletionRepository, ILspDocumentProvider
    {
        private ImageList? internalImages;
        private ImageList? internalImagesHighDpi;
        private AlphaImageList? internalImagesAlpha;
        private AlphaImageList? internalImagesAlphaHighDpi;

        /// <summary>
        /// Initializes a new instance of the <see cref="LspRepository"/> class.
        /// </summary>
        /// <param name="caseSensitive">A boolean value that determines whether commands are case sensitive.</param>
        /// <param name="documentProvider">Document that is edited.</param>
        /// <param name="syntaxTree">Syntax tree to use.</param>
        public LspRepository(bool caseSensitive, ILspDocumentProvider documentProvider, ISyntaxTree? syntaxTree = null)
            : base(caseSensitive, syntaxTree)
        {
            // The image properties throw InvalidOperationException until this has assigned the
            // lists, so it runs in the constructor before anything can read them.
            LoadImages();
            DocumentProvider = documentProvider;
        }

        /// <summary>
        /// Gets a value that provides the Image List for displaying.
        /// </summary>
        /// <value>The Image List to be used for members.</value>
        public override ImageList Images => internalImages ?? throw new InvalidOperationException();

        /// <summary>
        /// Gets a value that provides the Image List for displaying members with large sizes.
        /// </summary>
        /// <value>The Image List to be used for members.</value>
        public override ImageList ImagesHighDpi =>
            internalImagesHighDpi ?? throw new InvalidOperationException();

        /// <summary>
        /// Gets a value that provides the Alpha Image List for displaying.
        /// </summary>
        /// <value>The Image List to be used for commands and members.</value>
        public override AlphaImageList AlphaImages =>
            internalImagesAlpha ?? throw new InvalidOperationException();

        /// <summary>
        /// Gets a value that provides the Alpha Image List for displaying members with large sizes.
        /// </summary>
        /// <value>The Image List to be used for members.</value>
        public override AlphaImageList AlphaImagesHighDpi =>
            internalImagesAlphaHighDpi ?? throw new InvalidOperationException();

        /// <summary>
        /// Gets the document that is edited.
        /// </summary>
        public LspDocument Document => DocumentProvider.Document;

        /// <summary>
        /// Gets document provider that provides documents that are edited.
        /// </summary>
        protected ILspDocumentProvider DocumentProvider { get; }

        /// <summary>
        /// Fills the given items and <see cref="IListMembers"/> with the given completion items
        /// and sets <see cref="IListMembers.SelIndex"/> property.
        /// </summary>
        /// <param name="completionItems">The completion items.</param>
        /// <param name="members">The members.</param>
        /// <param name="selectedIndex">The selected index.</param>
        public virtual void FillMembers(
            CompletionItem[] completionItems,
            IListMembers members,
            out int selectedIndex)
        {
            // Assigned before items are added, so each new member is created with the image lists
            // already set.
            members.Images = internalImages;
            members.ImagesHighDpi = internalImagesHighDpi;

            selectedIndex = -1;

            for (var i = 0; i < completionItems.Length; i++)
            {
                var item = completionItems[i];
                var newItem = CreateLspListMember(members, item);
                members.Add(newItem);
                // Only the first preselected item counts. If none is preselected, selectedIndex
                // stays -1.
                if (selectedIndex < 0 && newItem.Selected)
                {
                    selectedIndex = i;
                }
            }
        }

        /// <summary>
        /// Asynchronously fills <paramref name="e"/> object with the details of code competion/parameters info/quick info.
        /// </summary>
        /// <param name="position">The document position relative to the start of the document.</param>
        /// <param name="e">The code completion parameters.</param>
        /// <param name="cancellationToken">The token to cancel the operation.</param>
        public virtual async Task CodeCompletionAsync(
            System.Drawing.Point position,
            CodeCompletionArgs e,
            CancellationToken cancellationToken)
        {
            // None returns before the document is read, and e is left untouched.
            if (e.CompletionType == CodeCompletionType.None)
                return;

            var document = Document;

            if (document is null)
                return;

            // Each case sets e.Provider and e.ToolTip only when the server returns something
            // usable.
            switch (e.CompletionType)
            {
                case CodeCompletionType.ParameterInfo:
                case CodeCompletionType.InfoAndParameterInfo:
                    await ParameterInfoAsync(position, e, document, cancellationToken);
                    break;

                case CodeCompletionType.AutoComplete:
                case CodeCompletionType.ListMembers:
                    await ListMembersAsync(position, e, document, cancellationToken);
                    break;

                case CodeCompletionType.QuickInfo:
                    await QuickInfoAsync(position, e, document, cancellationToken);
                    break;
            }
        }

        /// <summary>
        /// Loads the images.
        /// </summary>
        protected override void LoadImages()
        {
            internalImages = LoadImageListFromStrip("LspImages.png");
            internalImagesHighDpi = LoadImageListFromStrip("LspImagesHighDpi.png");
            internalImagesAlpha = LoadAlphaImageListFromStrip("LspImagesAlpha" + ImagesResourceNameSuffix + ".png");
            internalImagesAlphaHighDpi = LoadAlphaImageListFromStrip(
                "LspImagesAlphaHighDpi" + ImagesResourceNameSuffix + ".png");
        }

        /// <summary>
        /// According to LSP spec, listmember parameters that don't have any <c>kind</c>
        /// should be considered as <c>Text</c> members (<c>kind = 1</c>).
        /// </summary>
        /// <param name="members">Instance of object that fills code completion data.</param>
        /// <param name="r">Completion item.</param>
        /// <returns>List members item instance.</returns>
        protected virtual LspListMember CreateLspListMember(IListMembers members, CompletionItem r)
        {
            return new(members, r.Kind)
            {
                Name = GetListMemberName(r),
                ImageIndex = (int)(r.Kind - 1),
                InsertText = GetListMemberInsertText(r),
                Selected = r.Preselect,
                Description = r.Documentation is not null ? GetMarkupHtml(r.Documentation) : string.Empty,
            };
        }

        /// <summary>
        /// Gets a value that determines whether the given completion item should be included in the listmembers.
        /// </summary>
        /// <param name="value">The completion item value.</param>
        protected virtual bool IsCompletionItemIncludedInListMembers(CompletionItem value) => true;

        /// <summary>
        /// Gets member name from the given completion item.
        /// </summary>
        /// <param name="value">The completion item.</param>
        protected virtual string GetListMemberName(CompletionItem value) => value.Label!;

        /// <summary>
        /// Gets text to be inserted from the given completion item.
        /// </summary>
        /// <param name="item">The completion item.</param>
        protected virtual string? GetListMemberInsertText(CompletionItem item)
        {
            // InsertText wins over the edit's NewText. Null is returned only when the item has
            // neither.
            var newText = item.InsertText;
            if (newText is not null)
                return newText;

            var textEdit = item.TextEdit;
            if (textEdit is null)
                return null;
            if (textEdit.IsInsertReplaceEdit)
                return (textEdit.InsertReplaceEdit ?? throw new InvalidOperationException()).NewText;
            if (textEdit.IsTextEdit)
                return (textEdit.TextEdit ?? throw new InvalidOperationException()).NewText;

            // A TextEdit that holds neither variant throws here instead of being treated as having
            // no insert text.
            throw new InvalidOperationException();
        }

        /// <summary>
        /// Fills members of type <see cref="IParameterMember"/> using the information from <paramref name="signatureHelp"/>.
        /// </summary>
        /// <param name="signatureHelp">The signature help object that provides signature information.</param>
        /// <param name="members">List members object that receives parameters signature.</param>
        protected virtual void FillParameterInfo(SignatureHelp signatureHelp, IListMembers members)
        {
            var signatures = signatureHelp.Signatures.ToArray();
            // The server's active signature is used when it sends one. Otherwise the loop below
            // chooses one.
            var selSignatureIndex = signatureHelp.ActiveSignature ?? -1;
            for (var i = 0; i < signatures.Length; i++)
            {
                var item = signatures[i];
                var newItem = new LspListMember(members)
                {
                    Name = GetSignatureName(item),
                    Parameters = new ParameterMembers(),
                };

                // Only parameters with string labels are listed. Offset labels are filtered out,
                // so GetSignatureParameterName never reaches its throw for these parameters.
                IEnumerable<ParameterInformation> parameters = item.Parameters?.Where(x => x.Label.IsLabel) ?? Enumerable.Empty<ParameterInformation>();
                foreach (var cur in parameters)
                {
                    var newCur = newItem.Parameters.AddParameterMember();
                    newCur.Name = GetSignatureParameterName(cur);
                    newCur.Text = GetSignatureParameterName(cur);
                    newCur.Description = GetSignatureParameterDescription(cur);
                }

                if (selSignatureIndex < 0 && parameters.Count() == signatures.Length)
                    selSignatureIndex = i;

                newItem.Description = GetSignatureDescription(item);
                // Every signature gets the same active parameter index, and it is -1 when the
                // server gives none.
                newItem.CurrentParamIndex = signatureHelp.ActiveParameter ?? -1;

                members.Add(newItem);
            }

            // SelIndex is left as it was when no signature was chosen.
            if (selSignatureIndex >= 0)
            {
                members.SelIndex = selSignatureIndex;
            }
        }

        /// <summary>
        /// Gets description from <see cref="SignatureInformation"/>.
        /// </summary>
        /// <param name="value">The instance of signature information.</param>
        protected virtual string? GetSignatureDescription(SignatureInformation value)
        {
            var doc = value.Documentation;
            if (doc is null)
                return null;

            return GetMarkupHtml(doc);
        }

        /// <summary>
        /// Gets description from <see cref="ParameterInformation"/>.
        /// </summary>
        /// <param name="value">The instance of parameter information.</param>
        protected virtual string? GetSignatureParameterDescription(ParameterInformation value)
        {
            var doc = value.Documentation;
            if (doc is null)
                return null;

            return GetMarkupHtml(doc);
        }

        /// <summary>
        /// Gets the name of the signature parameter from <see cref="ParameterInformation"/>.
        /// </summary>
        /// <param name="value">The instance of parameter information.</param>
        protected virtual string GetSignatureParameterName(ParameterInformation value)
        {
            // A label given as offsets into the signature label is not supported and throws.
            if (!value.Label.IsLabel)
                throw new NotImplementedException();
            return value.Label.Label!;
        }

        /// <summary>
        /// Gets the display name of the specified signature information.
        /// </summary>
        /// <param name="value">The signature information.</param>
        protected virtual string? GetSignatureName(SignatureInformation value) => value.Label;

        /// <inheritdoc/>
        protected override void Dispose(bool disposing) => base.Dispose(disposing);

        /// <summary>
        /// Render <c>Hover</c> type as a (marked-up) HTML string.
        /// </summary>
        /// <param name="hover">Instance of hover object.</param>
        protected virtual string? GetHoverHtml(Hover hover) => GetMarkupHtml(hover.Contents);

        /// <summary>
        /// Render <c>MarkedStringsOrMarkupContent</c> type as a (marked-up) HTML string.
        /// </summary>
        /// <param name="contents"><see cref="MarkedStringsOrMarkupContent"/> object to be rendered as a HTML string.</param>
        protected virtual string? GetMarkupHtml(MarkedStringsOrMarkupContent contents)
        {
            if (contents.HasMarkedStrings && contents.MarkedStrings != null)
            {
                return GetMarkupHtml(contents.MarkedStrings);
            }

            if (contents.HasMarkupContent && contents.MarkupContent != null)
            {
                return GetMarkupHtml(contents.MarkupContent);
            }

            // Contents that hold neither variant, or a variant that is null, throw here instead of
            // returning null.
            throw new Exception();
        }

        /// <summary>
        /// Render <c>StringOrMarkupContent</c> type as a (marked-up) HTML string.
        /// </summary>
        /// <param name="contents"><see cref="StringOrMarkupContent"/> object to be rendered as a HTML string.</param>
        protected virtual string? GetMarkupHtml(StringOrMarkupContent contents)
        {
            if (contents.HasString && contents.String != null)
            {
                return GetMarkupHtml(contents.String);
            }

            if (contents.HasMarkupContent && contents.MarkupContent != null)
            {
                return GetMarkupHtml(contents.MarkupContent);
            }

            // Same rule as the overload above: a value with neither variant set throws.
            throw new Exception();
        }

        /// <summary>
        /// Render string with html formatting.
        /// </summary>
        /// <param name="string">Input string with html.</param>
        protected virtual string? GetMarkupHtml(string @string) => PlainTextToHtml(@string);

        /// <summary>
        /// Render <c>Container&lt;MarkedString&gt;</c> type as a (marked-up) HTML string.
        /// </summary>
        /// <param name="strings">Collections of <see cref="MarkedString"/>.</param>
        protected virtual string? GetMarkupHtml(Container<MarkedString> strings)
        {
            // An empty container, or one whose strings are all null or empty, returns null so that
            // no empty description is shown.
            if (!strings.Any() || strings.All(x => string.IsNullOrEmpty(x.Value)))
                return null;

            return PlainTextToHtml(GetMarkedStringsText(strings));
        }

        /// <summary>
        /// Render a <c>MarkupContent</c> type as a (marked-up) HTML string.
        /// </summary>
        /// <param name="markupContent">Instance of <see cref="MarkupContent"/>.</param>
        protected virtual string? GetMarkupHtml(MarkupContent markupContent)
        {
            switch (markupContent.Kind)
            {
                case MarkupKind.PlainText:
                    if (markupContent.Value == null)
                    {
                        return null;
                    }

                    return PlainTextToHtml(markupContent.Value);

                case MarkupKind.Markdown:
                    if (markupContent.Value == null)
                    {
                        return null;
                    }

                    return MarkdownToHtml(markupContent.Value);

                default:
                    // Only plaintext and markdown are rendered. Any other kind throws.
                    throw new Exception();
            }
        }

        /// <summary>
        /// Gets a string from <c>Container&lt;MarkedString&gt;</c> object.
        /// </summary>
        /// <param name="strings">Container instance.</param>
        protected virtual string GetMarkedStringsText(Container<MarkedString> strings)
        {
            // The strings are joined with newlines, which PlainTextToHtml then turns into <br/>.
            return string.Join("\n", strings.Select(x => x.Value).ToArray());
        }

        /// <summary>
        /// Converts the contents of a <see cref="string"/> into a (marked-up) HTML string.
        /// </summary>
        /// <param name="text">The string to convert into a (marked-up) HTML string.</param>
        protected virtual string? PlainTextToHtml(string? text)
        {
            // Ampersands are escaped first; otherwise the entities added by the later replacements
            // would be escaped again, so "<" would end up as "&amp;lt;" instead of "&lt;".
            return text?.Replace("&", "&amp;")
                .Replace("<", "&lt;")
                .Replace(">", "&gt;")
                .Replace("\"", "&quot;")
                .Replace("\n", "<br/>");
        }

        /// <summary>
        /// Converts the contents of a <see cref="string"/> containing markdown
        /// into a (marked-up) HTML string.
        /// </summary>
        /// <param name="text">The string to convert into a (marked-up) HTML string.</param>
        protected virtual string? MarkdownToHtml(string? text) => Markdig.Markdown.ToHtml(text!);

        /// <summary>
        /// Gets <c>TextEdit</c> from <see cref="CompletionItem"/> for listmembers.
        /// </summary>
        /// <param name="item">The instance of completion item.</param>
        protected virtual TextEditOrInsertReplaceEdit? GetListMembersTextEdit(CompletionItem item)
        {
            return item.TextEdit;
        }

        private static ImageList LoadImageListFromStrip(string resourceName)
        {
            return ImageListHelper.FastLoadImageListFromStrip(
                typeof(LspRepository).Assembly,
                $"Veldevik.Syntax.Parsers.Lsp.Images.{resourceName}");
        }

        private static AlphaImageList LoadAlphaImageListFromStrip(string resourceName)
        {
            return AlphaImageListHelper.FastLoadImageListFromStrip(
                typeof(LspRepository).Assembly,
                $"Veldevik.Syntax.Parsers.Lsp.Images.{resourceName}");
        }

        /// <summary>
        /// Gets information about parameter info.
        /// </summary>
        /// <param name="position">Position of the caret.</param>
        /// <param name="e">Code completion args.</param>
        /// <param name="document">Document to inspect.</param>
        /// <param name="cancellationToken">Cancellation token.</param>
        private async Task ParameterInfoAsync(
            System.Drawing.Point position,
            CodeCompletionArgs e,
            LspDocument document,
            CancellationToken cancellationToken)
        {
            SignatureHelp? signatureHelp = null;
            try
            {
                signatureHelp = await document.Client.TextDocument.RequestSignatureHelp(
                    new SignatureHelpParams()
                    {
                        TextDocument = document.FileName,
                        Position = new(position.Y, position.X),
                    },
                    cancellationToken);
            }
            catch (RequestException)
            {
            }
            catch (OperationCanceledException)
            {
            }

            // A reply with no signatures leaves e unchanged, so no parameter tooltip is shown.
            if (signatureHelp is not null && signatureHelp.Signatures.Any())
            {
                var newProvider = new ParameterInfo();
                FillParameterInfo(signatureHelp, newProvider);
                e.Provider = newProvider;
                e.ToolTip = true;
            }
        }

        private TextEditOrInsertReplaceEdit? CalculateListMembersTextEdit(System.Drawing.Point position, LspDocument document)
        {
            var text = document.Strings[position.Y];

            // An empty line has no word to replace, and the clamps below would get an upper bound
            // of -1.
            if (text.Length == 0)
                return null;

            bool white = false;

            // Scans left from the character before the caret across letters, digits and
            // underscores. For "a.fooBar" with the caret at 5, the scan goes 4, 3, 2 and stops on
            // '.' at 1, so the range starts at 2. The clamp keeps a caret at or past the end of
            // the line inside the string.
            int start = MathUtilities.Clamp(position.X - 1, 0, text.Length - 1);
            for (; start >= 0; start--)
            {
                var c = text[start];
                if (char.IsLetterOrDigit(c) || c == '_')
                {
                    white = true;
                    continue;
                }

                break;
            }

            // If no word character sits before the caret, the range starts at the caret itself.
            var startPoint = white ? new System.Drawing.Point(start + 1, position.Y) : position;

            white = false;
            // Scans right from the caret. In the same example it reads 'B', 'a', 'r' and stops at
            // the line length 8, so the range is 2..8 and covers "fooBar". A caret at the end of
            // the line is clamped to the last character, which is then scanned again.
            int end = MathUtilities.Clamp(position.X, 0, text.Length - 1);
            for (; end < text.Length; end++)
            {
                var c = text[end];
                if (char.IsLetterOrDigit(c) || c == '_')
                {
                    white = true;
                    continue;
                }

                break;
            }

            // Math.Max keeps the end from falling before the caret when the clamp moved the scan
            // start left of it.
            var endPoint = white
                ? new System.Drawing.Point(Math.Max(end, position.X), position.Y)
                : position;

            return new TextEdit() { Range = new(startPoint.PointToLspPosition(), endPoint.PointToLspPosition()) };
        }

        private async Task ListMembersAsync(
            System.Drawing.Point position,
            CodeCompletionArgs e,
            LspDocument document,
            CancellationToken cancellationToken)
        {
            CompletionItem[]? completionItems = null;
            try
            {
                var completionList = await document.Client.TextDocument.RequestCompletion(
                    new CompletionParams()
                    {
                        TextDocument = document.FileName,
                        Position = new(position.Y, position.X),
                    },
                    cancellationToken);

                // Items are filtered before they are sorted, and the sort uses SortText with the
                // default string ordering. Items whose SortText is null sort first.
                completionItems = completionList?
                    .Where(IsCompletionItemIncludedInListMembers)
                    .OrderBy(x => x.SortText)
                    .ToArray();
            }
            catch (RequestException)
            {
            }
            catch (OperationCanceledException)
            {
            }

            // With no items, whether from an empty reply, a failed request or a cancelled one, e
            // keeps its provider and tooltip settings.
            if (completionItems is null || completionItems.Length == 0)
                return;

            var newProvider = new LspListMembers();
            FillMembers(completionItems, newProvider, out var selectedIndex);
            // These replace the lists set by FillMembers, because the provider shows the scaled
            // images.
            newProvider.Images = ScaledImages;
            newProvider.AlphaImages = ScaledAlphaImages;
            e.Provider = newProvider;
            e.ToolTip = false;
            newProvider.SelIndex = selectedIndex;
            newProvider.InvokeChar = e.KeyChar;

            // The first item's own edit, if it has one, sets the replacement range for the whole
            // list. Only when it has none is the range worked out from the word around the caret.
            var textEdit = GetListMembersTextEdit(completionItems[0])
                ?? CalculateListMembersTextEdit(position, document);

            // Only a plain TextEdit supplies the range here. For an insert/replace edit both
            // values are null, and the start and end positions of e stay as they were.
            var memberStart = textEdit?.TextEdit?.Range.Start;
            var memberEnd = textEdit?.TextEdit?.Range.End;

            if (memberStart is not null && memberEnd is not null)
            {
                e.StartPosition = memberStart.LspPositionToPoint();
                e.EndPosition = memberEnd.LspPositionToPoint();
            }

            e.Provider = newProvider;
        }

        private async Task QuickInfoAsync(
            System.Drawing.Point position,
            CodeCompletionArgs e,
            LspDocument document,
            CancellationToken cancellationToken)
        {
            // Hover is only requested when the server advertises it, either with an options object
            // or with a boolean set to true. A missing client, missing settings or false skips the
            // request.
            if (document.Client?.ServerSettings?.Capabilities?.HoverProvider is not BooleanOr<HoverRegistrationOptions.StaticOptions> hoverProvider
                || (!hoverProvider.IsValue && !hoverProvider.Bool))
            {
                return;
            }

            Hover? hover = null;
            try
            {
                // With no client, a completed task holding null stands in for the request, so the
                // awaited value is simply null.
                hover = await (document.Client?.TextDocument.RequestHover(
                    new()
                    {
                        TextDocument = DocumentUri.FromFileSystemPath(document.FileName),
                        Position = new(position.Y, position.X),
                    },
                    cancellationToken) ?? Task.FromResult((Hover?)null));
            }
            catch (RequestException)
            {
            }
            catch (OperationCanceledException)
            {
            }

            // Request failures and cancellations also end here, because hover is still null.
            if (hover is null)
                return;

            var text = GetHoverHtml(hover);
            // A hover whose marked strings are all empty, or whose markup value is null, renders
            // as null, and then no tooltip is shown.
            if (text is null)
            {
                return;
            }

            e.Provider = new QuickInfo() { Text = text };
            e.ToolTip = true;
        }
    }
}
