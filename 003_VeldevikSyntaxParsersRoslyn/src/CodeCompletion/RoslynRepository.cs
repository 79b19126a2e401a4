using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Immutable;
using System.IO;
using System.Linq;
using System.Threading;
using System.Reflection;
using System.Resources;
using System.Threading.Tasks;
using Veldevik.Common;
using Veldevik.Syntax.CodeCompletion;
using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.CodeActions;
using Microsoft.CodeAnalysis.Completion;
using Microsoft.CodeAnalysis.FindSymbols;
using Microsoft.CodeAnalysis.Formatting;
using Microsoft.CodeAnalysis.Options;
using Microsoft.CodeAnalysis.Text;

using ACP = Veldevik.Syntax.CodeCompletion;
using APARAM = Veldevik.Syntax.CodeCompletion.ParameterInfo;

using Color = System.Drawing.Color;
using Document = Microsoft.CodeAnalysis.Document;
using OptionsCollection = System.Collections.Generic.Dictionary<Microsoft.CodeAnalysis.Options.OptionKey, object>;
using Range = Veldevik.Common.Range;
using SyntaxKindList = System.Collections.Generic.List<Microsoft.CodeAnalysis.CSharp.SyntaxKind>;
using Syntax = Veldevik.Syntax;

namespace Veldevik.Syntax.Parsers.Roslyn.CodeCompletion
{
    /// <summary>
    /// Represents a repository of code completion data.
    /// </summary>
    public partial class RoslynRepository : CodeCompletionRepository, IRoslynRepository
    {
        /// <summary>
        /// Read by reflection because the property is not public; stays null when the running
        /// Roslyn build has no such property, and ShouldShowCompletionItem then shows every item.
        /// </summary>
        private static PropertyInfo completionItemFlags = typeof(CompletionItem).GetProperty("Flags",
            BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic);

        private ISyntaxParser owner;
        private DocumentId documentId;
        private System.Windows.Forms.ImageList internalImages;
        private System.Windows.Forms.ImageList internalImagesHighDpi;
        private AlphaImageList internalAlphaImages;
        private AlphaImageList internalAlphaImagesHighDpi;
        private System.Collections.Hashtable codeSnippets;
        private IRoslynSolution roslynSolution;
        private string projectName;

        /// <summary>
        /// Initializes a new instance of the <see cref="RoslynRepository"/> class.
        /// </summary>
        /// <param name="roslynSolution">The Roslyn solution containing project, document and code compilation information.</param>
        /// <param name="owner">The contaoning parser.</param>
        /// <param name="caseSensitive">A value indicating whether this repository is case-sensitive.</param>
        public RoslynRepository(
            ISyntaxParser owner,
            IRoslynSolution roslynSolution,
            bool caseSensitive)
            : base(caseSensitive, owner?.SyntaxTree)
        {
            this.owner = owner;
            this.Solution = roslynSolution;
            this.codeSnippets = new System.Collections.Hashtable();
            this.LoadImages();
        }

        /// <summary>
        /// Occurs when a project formatting options are created upon a separate request.
        /// </summary>
        /// <remarks>This event allows you to change a project formatting options.</remarks>
        public event EventHandler<FormattingOptionsEventArgs> CustomFormattingOptions;

        /// <summary>
        /// Gets image containing colored icons for various code completion members.
        /// </summary>
        public override System.Windows.Forms.ImageList Images => this.internalImages;

        /// <summary>
        /// Gets image containing alpha colored icons for various code completion members.
        /// </summary>
        /// <remarks>Can be null.</remarks>
        public override AlphaImageList AlphaImages => this.internalAlphaImages;

        /// <summary>
        /// Gets or sets RoslynSolution object.
        /// </summary>
        /// <value>Contains project, document and code compilation information.</value>
        public IRoslynSolution Solution
        {
            get
            {
                return this.roslynSolution;
            }

            set
            {
                this.roslynSolution = value;
            }
        }

        /// <summary>
        /// Gets image containing colored icons for various code completion members with double size (resolution).
        /// </summary>
        public override System.Windows.Forms.ImageList ImagesHighDpi
        {
            get
            {
                return this.internalImagesHighDpi;
            }
        }

        /// <summary>
        /// Gets image containing alpha colored icons for various code completion members with double size (resolution).
        /// </summary>
        /// <remarks>Can be null.</remarks>
        public override AlphaImageList AlphaImagesHighDpi
        {
            get
            {
                return this.internalAlphaImagesHighDpi;
            }
        }

        /// <summary>
        /// Gets colors of user-defined language lexemes.
        /// </summary>
        protected Color[] LexerColors
        {
            get
            {
                // Order is keywords, types, methods. The keyword slot stays Empty when no style is
                // found, while types fall back to blue and methods to the default method color.
                Color[] result = new Color[]
                {
                    Color.Empty,
                    Color.Empty,
                    Color.Empty,
                };

                if (this.owner != null)
                {
                    var stl = this.owner.Scheme.Styles.FindLexStyle(StringConsts.ReswordsInternalName);

                    result[0] = stl?.ForeColor ?? Color.Empty;

                    stl = this.owner.Scheme.Styles.FindLexStyle("Types");
                    result[1] = stl?.ForeColor ?? Color.Blue;

                    stl = this.owner.Scheme.Styles.FindLexStyle("Methods");
                    result[2] = stl?.ForeColor ?? ParserConsts.DefaultMethodForeColor;
                }

                return result;
            }
        }

        /// <summary>
        /// Gets parser instance that owns this repository.
        /// </summary>
        protected ISyntaxParser Owner => this.owner;

        /// <summary>
        /// Gets a value indicating whether to use format service when smart formatting.
        /// </summary>
        protected virtual bool UseFormattService { get; set; }

        /// <summary>
        /// Gets a value indicating whether to use indent service when getting smart indentation.
        /// </summary>
        protected virtual bool UseIndentService => true;

        /// <summary>
        /// Gets a value indicating whether to show items method from not imported namespaces.
        /// </summary>
        protected virtual bool ShowItemsFromUnimportedNamespaces => true;

        /// <summary>
        /// Loads image lists used to display code completion members.
        /// </summary>
        protected override void LoadImages()
        {
            // The scaled caches are cleared first so no images scaled from the previous lists are
            // served after a reload.
            this.DisplayScaledAlphaImages.ClearCache();
            this.DisplayScaledImages.ClearCache();
            this.internalImages = LoadImageListFromStrip("RoslynImages" + this.ImagesResourceNameSuffix + ".png");
            this.internalImagesHighDpi = LoadImageListFromStrip("RoslynImagesHighDpi" + this.ImagesResourceNameSuffix + ".png");
            // Alpha images are optional: if a strip fails to load, the alpha lists stay as they
            // were, which is null on first load, and AlphaImages documents that it can be null.
            try
            {
                this.internalAlphaImages = LoadAlphaImageListFromStrip("RoslynImagesAlpha" + this.ImagesResourceNameSuffix + ".png");
                this.internalAlphaImagesHighDpi = LoadAlphaImageListFromStrip("RoslynImagesAlphaHighDpi" + this.ImagesResourceNameSuffix + ".png");
            }
            catch
            {
            }
        }

        /// <summary>
        /// Retrieves the snippets based on language and alpha cache.
        /// </summary>
        /// <param name="language">Language for which to retrieves snippets.</param>
        /// <returns>Instance of <see cref="ICodeSnippetsProvider"/> interface.</returns>
        public override ICodeSnippetsProvider GetCodeSnippets(string language)
        {
            // Providers are cached per language, so each snippet set is built and loaded only once
            // for the life of the repository.
            var result = this.codeSnippets[language] as ICodeSnippetsProvider;

            if (result != null)
                return result;

            if(this.HasSnippetMembers(language))
            {
                result = new CodeSnippetMembers();
            }
            else
            {
                result = new CodeSnippets();
            }

            result.Images = this.ScaledImages;
            result.AlphaImages = this.ScaledAlphaImages;

            var rm = new ResourceManager(typeof(RoslynParser));
            // VB snippets come from an embedded XML file; other languages come from a string
            // resource named CodeSnippets plus the language, and a missing resource leaves the
            // provider empty.
            if (language == "vb")
            {
                this.GetResourceTextFile(result, "VB.xml");
            }
            else
            {
                object textObj = rm.GetObject("CodeSnippets." + language);
                if (textObj != null)
                    ((IImport)result).LoadStream(new StringReader((string)textObj));
            }

            this.codeSnippets[language] = result;

            return result;
        }

        /// <summary>
        /// Determines whether to show snippet members.
        /// </summary>
        /// <param name="language">Language for which to check.</param>
        /// <returns>true if snippet members should be shown, otherwise false.</returns>
        protected virtual bool HasSnippetMembers(string language)
        {
            return false;
        }

        /// <summary>
        /// Gets name that shown when mouse hovers on syntax node.
        /// </summary>
        /// <param name="node">Syntax node.</param>
        /// <returns>Name of the syntax node.</returns>
        protected virtual string GetQuickInfoName(SyntaxNode node)
        {
            return node.ToString();
        }

        /// <summary>
        /// Determines whether a symbol could be evaluated.
        /// </summary>
        /// <param name="symbol">Symbol to check.</param>
        /// <returns>true if the symbol could be evaluated, otherwise false.</returns>
        protected virtual bool CanEvaluateSymbol(ISymbol symbol)
        {
            switch (symbol.Kind)
            {
                case SymbolKind.Field:
                case SymbolKind.Local:
                case SymbolKind.Parameter:
                case SymbolKind.Property:
                case SymbolKind.RangeVariable:
                    return true;
                default:
                    break;
            }

            return false;
        }

        /// <summary>
        /// Determines whether code completion is possible for specified syntax node.
        /// </summary>
        /// <param name="root">Root node.</param>
        /// <param name="position">Position in text document.</param>
        /// <returns>true if code completion is possible at specified position, otherwise false.</returns>
        protected virtual bool CanProvideCodeCompletion(SyntaxNode root, int position)
        {
            return true;
        }

        /// <summary>
        /// Gets detailed information about the code at the specified position in a text document.
        /// </summary>
        /// <param name="position">Position in text document.</param>
        /// <returns>Information about the code at the specified position in a text document.</returns>
        protected virtual IQuickInfo QuickInfo(int position)
        {
            // Quick info needs the semantic model; no document or model means no tooltip.
            if (!this.GetModel(out var model, out var tree))
                return null;

            var root = tree.GetRoot();
            if (!this.CanProvideCodeCompletion(root, position))
                return null;

            var token = root.FindToken(position);
            // Only tokens accepted by IsValidReferenceToken are looked up; the rest show nothing.
            var node = this.IsValidReferenceToken(token) ? token.Parent : null;

            if (node != null)
            {
                var symbol = this.FindDeclaration(
                    model,
                    node,
                    true,
                    -1);

                if (symbol != null)
                {
                    var imageIndex = this.GetMemberImageIndex(symbol);
                    var quickInfo = new QuickInfo((int)imageIndex);
                    quickInfo.Images = this.ScaledImages;
                    quickInfo.AlphaImages = this.ScaledAlphaImages;
                    var s = symbol.ToExtendedDisplayString(
                        quickInfo.UseHtmlFormatting,
                        this.LexerColors);

                    var doc = symbol.GetDocumentationComment();

                    if (doc != null)
                    {
                        if (!string.IsNullOrWhiteSpace(doc.SummaryText))
                        {
                            // The summary always starts on a new line; the returns section uses
                            // HTML or plain line breaks depending on the tooltip format.
                            s += SyntaxConsts.DefaultBrTag + doc.SummaryText.Trim();
                        }

                        if (!string.IsNullOrWhiteSpace(doc.ReturnsText))
                        {
                            var s1 = quickInfo.UseHtmlFormatting
                                ? SyntaxConsts.DefaultBrTag
                                : "\r\n";

                            s += s1 + s1 + SyntaxConsts.ReturnsDescription + ":";
                            // Only the returns text is HTML-escaped; the summary text is appended
                            // as it is.
                            s += s1 + "  " + doc.ReturnsText.Trim().ToHtml();
                        }
                    }

                    quickInfo.Text = s;
                    quickInfo.Symbol = this.GetQuickInfoName(node);
                    quickInfo.CanEvaluateSymbol = this.CanEvaluateSymbol(symbol);

                    return quickInfo;
                }
            }

            return null;
        }

        private static System.Windows.Forms.ImageList LoadImageListFromStrip(string resourceName)
        {
            return ImageListHelper.FastLoadImageListFromStrip(
                typeof(RoslynRepository).Assembly,
                "Veldevik.Syntax.Parsers.Roslyn.Images." + resourceName);
        }

        private static AlphaImageList LoadAlphaImageListFromStrip(string resourceName)
        {
            return AlphaImageListHelper.FastLoadImageListFromStrip(
                typeof(RoslynRepository).Assembly,
                "Veldevik.Syntax.Parsers.Roslyn.Images." + resourceName);
        }

        /// <summary>
        /// Gets index of image in the <see cref="Repository.ITEM_IMAGES"/> 
        /// associated with specified symbol kind.
        /// </summary>
        /// <param name="symbol">Instance of <see cref="ISymbol"/>.</param>
        /// <returns>Index of image in the <see cref="Repository.ITEM_IMAGES"/> 
        /// associated with specified symbol kind.</returns>
        private MemberImageIndex GetMemberImageIndex(ISymbol symbol)
        {
            switch (symbol.Kind)
            {
                case SymbolKind.Assembly:
                    return MemberImageIndex.Assembly;
                case SymbolKind.Field:
                    return MemberImageIndex.Field;
                case SymbolKind.Event:
                    return MemberImageIndex.Event;
                case SymbolKind.Local:
                    return MemberImageIndex.Local;
                case SymbolKind.Method:
                    return MemberImageIndex.Method;
                case SymbolKind.Namespace:
                    return MemberImageIndex.Namespace;
                case SymbolKind.Parameter:
                case SymbolKind.TypeParameter:
                    return MemberImageIndex.Parameter;
                case SymbolKind.Property:
                    return MemberImageIndex.Property;
                case SymbolKind.NamedType:
                    if (symbol is INamedTypeSymbol nts)
                    {
                        switch (nts.TypeKind)
                        {
                            case TypeKind.Class:
                                return MemberImageIndex.Class;
                            case TypeKind.Delegate:
                                return MemberImageIndex.Delegate;
                            case TypeKind.Enum:
                                return MemberImageIndex.Enum;
                            case TypeKind.Interface:
                                return MemberImageIndex.Interface;
                            case TypeKind.Module:
                                return MemberImageIndex.Module;
                            case TypeKind.Struct:
                                return MemberImageIndex.Struct;
                            default:
                                break;
                        }
                    }

                    return MemberImageIndex.None;
                default:
                    break;
            }

            return MemberImageIndex.None;
        }

        private void GetResourceTextFile(ICodeSnippetsProvider provider, string filename)
        {
            using (Stream stream = GetType().Assembly.GetManifestResourceStream("Veldevik.Syntax.Parsers.Roslyn.Classes." + filename))
            {
                if (stream != null)
                {
                    ((IImport)provider).LoadStream(new StreamReader(stream));
                }
            }
        }

        /// <summary>
        /// Releases the unmanaged resources used by this object and, optionally, releases the managed resources.
        /// </summary>
        /// <param name="disposing">A value indicating whether to release both managed and unmanaged resources.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // The document is removed from the workspace when it belongs to the default
                // project and only closed otherwise, so documents of other projects remain in the
                // solution.
                if (this.documentId != null && this.roslynSolution != null)
                {
                    if (this.roslynSolution.DocumentBelongsToDefaultProject(this.documentId))
                    {
                        this.RemoveDocument();
                    }
                    else
                    {
                        this.CloseDocument();
                    }
                }

                // Cleared after the document is released so that later calls on this repository
                // fall into their null-solution branches.
                this.roslynSolution = null;
            }

            base.Dispose(disposing);
        }

        /// <summary>
        /// Gets the document in the solution with the specified ID.
        /// </summary>
        /// <value>The document instance, or null if the solution doesn't contain the document
        ///                 in any project.</value>
        public virtual Document Document
        {
            get
            {
                if (this.documentId != null && this.roslynSolution != null)
                {
                    var sln = this.roslynSolution.Solution;
                    if ((sln is null))
                        return null;

                    return sln.GetDocument(this.documentId);
                }
                else
                {
                    return null;
                }
            }
        }

        /// <summary>
        /// Gets or sets document ID.
        /// </summary>
        /// <value>Containing document ID.</value>
        public virtual DocumentId DocumentId
        {
            get
            {
                return this.documentId;
            }

            set
            {
                this.documentId = value;
            }
        }

        /// <summary>
        /// Gets or sets the ID identifying the project that this repository is bound to.
        /// </summary>
        public ProjectId ProjectId { get; set; }

        /// <summary>
        /// Gets or sets project name associated with this repository.
        /// </summary>
        public string ProjectName
        {
            get
            {
                return this.projectName;
            }

            set
            {
                this.projectName = value;

                // The project is looked up only when a solution exists and the name is not empty;
                // otherwise the old ProjectId is kept. An unknown name sets ProjectId to null.
                if (this.roslynSolution == null || string.IsNullOrEmpty(this.projectName))
                    return;

                var prj = this.roslynSolution.GetProject(this.projectName);
                this.ProjectId = prj?.Id;
            }
        }

        /// <summary>
        /// Gets the text Syntax Tree associated with the Document.
        /// </summary>
        public virtual SyntaxTree Tree
        {
            get
            {
                var doc = this.Document;

                if (doc == null)
                    return null;

                if (doc.TryGetSyntaxTree(out SyntaxTree result))
                {
                    return result;
                }

                // Blocking fallback when the tree is not cached; the same .Result pattern is used
                // for Text and Model.
                return doc.GetSyntaxTreeAsync().Result;
            }
        }

        /// <summary>
        /// Gets the document text.
        /// </summary>
        /// <value>Document SourceText.</value>
        public virtual SourceText Text
        {
            get
            {
                var doc = this.Document;

                if (doc == null)
                    return null;

                if (doc.TryGetText(out SourceText result))
                    return result;

                return doc.GetTextAsync().Result;
            }
        }

        /// <summary>
        /// Gets document semantic model for the current document.
        /// </summary>
        /// <value>Document semantic model, not available for some languages like XML, JSON, HTML.</value>
        public virtual SemanticModel Model
        {
            get
            {
                var doc = this.Document;

                if (doc == null)
                    return null;

                if (doc.TryGetSemanticModel(out SemanticModel result))
                    return result;

                return doc.GetSemanticModelAsync().Result;
            }
        }

        /// <summary>
        /// Determines whether the specified syntax node can be used as content divider 
        /// (the content above and below the divider can be parsed independently).
        /// </summary>
        /// <param name="node">Syntax node to check.</param>
        /// <returns>True if the specified syntax node can be used as content divider,
        ///             otherwise false.</returns>
        public virtual bool IsContentDivider(SyntaxNode node, out Microsoft.CodeAnalysis.Text.TextSpan span)
        {
            span = default;
            return false;
        }

        /// <summary>
        /// Adds specified assembly to solution.
        /// </summary>
        /// <param name="name">Assembly name without path and extension.</param>
        /// <returns><c>true</c> if specified assembly loaded successfully;
        ///    Returns <c>false</c> if specified assembly could not be loaded.</returns>
        public virtual bool RegisterAssembly(string name)
        {
            if (this.roslynSolution == null)
                return false;

            return this.roslynSolution.RegisterAssembly(name, this.ProjectId);
        }

        /// <summary>
        /// Removes specified assembly from this repository.
        /// </summary>
        /// <param name="name">Assembly name without path and extension.</param>        
        /// <value><c>true</c> if specified assembly was removed successfully;
        ///    Returns <c>false</c> if specified assembly was not found.
        /// </value>
        public bool UnregisterAssembly(string name)
        {
            if (this.roslynSolution == null)
                return false;

            return this.roslynSolution.UnregisterAssembly(name, this.ProjectId);
        }

        /// <summary>
        /// Adds specified set of assemblies to the solution.
        /// </summary>
        /// <param name="assemblies">An array of assembly names to load.
        ///    Each name is an assembly name without a path and an extension.
        /// </param>
        public virtual void RegisterAssemblies(string[] assemblies)
        {
            if (this.roslynSolution == null)
                return;

            this.roslynSolution.BeginUpdate();
            try
            {
                foreach (string name in assemblies)
                {
                    this.roslynSolution.RegisterAssembly(name, this.ProjectId);
                }
            }
            finally
            {
                this.roslynSolution.EndUpdate();
            }
        }

        /// <summary>
        /// Removes specified set of assemblies from this repository.
        /// </summary>
        /// <param name="assemblies">An array of assembly names to unload.
        ///    Each name is an assembly name without a path and an extension.
        /// </param>
        public void UnregisterAssemblies(string[] assemblies)
        {
            if (this.roslynSolution == null)
                return;

            this.roslynSolution.BeginUpdate();
            try
            {
                foreach (string name in assemblies)
                {
                    this.roslynSolution.UnregisterAssembly(name, this.ProjectId);
                }
            }
            finally
            {
                this.roslynSolution.EndUpdate();
            }
        }

        /// <summary>
        /// Adds namespaces to the default project of this solution.
        /// </summary>
        /// <param name="nameSpaces">Array of namespace names.</param>
        /// <param name="rootNamespace">Namespace that shold be added.</param>
        public virtual void RegisterNamespaces(string[] nameSpaces, string rootNamespace = null)
        {
            if (this.roslynSolution != null)
            {
                this.roslynSolution.RegisterNamespaces(nameSpaces, this.ProjectId, rootNamespace);
            }
        }

        /// <summary>
        /// Loads default namespaces of this solution.
        /// </summary>
        public virtual void RegisterDefaultNamespaces(TechnologyEnvironment technology = TechnologyEnvironment.Classic)
        {
            this.RegisterDefaultAssemblies(technology, false, false);
        }

        /// <summary>
        /// Loads default assemblies to solution.
        /// </summary>
        public virtual void RegisterDefaultAssemblies(
            TechnologyEnvironment technology = TechnologyEnvironment.Classic,
            bool keepExisting = false,
            bool minimal = false)
        {
            if (this.roslynSolution != null)
            {
                this.roslynSolution.WithDefaultAssemblies(
                    technology,
                    keepExisting,
                    this.ProjectId,
                    minimal: minimal);
            }
        }

        /// <summary>
        /// Adds specified reference to project assembly referece collection.
        /// </summary>
        /// <param name="reference">A metadata reference to add.</param>
        public virtual void AddReference(MetadataReference reference)
        {
            if (this.roslynSolution != null)
            {
                this.roslynSolution.AddReference(reference, this.ProjectId);
            }
        }

        /// <summary>
        /// Loads assembly file and add it to solution.
        /// </summary>
        /// <param name="assemblyLocation">Full path to the assembly file.</param>
        public virtual void AddFileReference(string assemblyLocation)
        {
            if (this.roslynSolution != null)
            {
                var mdr = MetadataReference.CreateFromFile(
                    assemblyLocation,
                    new MetadataReferenceProperties(MetadataImageKind.Assembly),
                    null);
                this.roslynSolution.AddReference(mdr, this.ProjectId);
            }
        }

        /// <summary>
        /// Loads assembly from memory image and adds its to solution.
        /// </summary>
        /// <param name="assemblyImage">Assembly image containing full metadata.</param>
        public virtual void AddImageReference(byte[] assemblyImage)
        {
            if (this.roslynSolution != null)
            {
                var mdr = MetadataReference.CreateFromImage(
                    assemblyImage,
                    new MetadataReferenceProperties(MetadataImageKind.Assembly),
                    null,
                    null);
                this.roslynSolution.AddReference(mdr, this.ProjectId);
            }
        }

        /// <summary>
        /// Adds files to the solution.
        /// </summary>
        /// <param name="files">Files to add.</param>
        public void RegisterCodeFiles(string[] files)
        {
            if (this.roslynSolution != null)
            {
                this.roslynSolution.RegisterCodeFiles(files, this.ProjectId);
            }
        }

        /// <summary>
        /// Adds code to the solution
        /// </summary>
        /// <param name="fileName">A file name corresponding to the code</param>
        /// <param name="text">The code text</param>
        public void RegisterCode(string fileName, string text)
        {
            if (this.roslynSolution != null)
            {
                this.roslynSolution.RegisterCode(fileName, text, this.ProjectId);
            }
        }

        /// <summary>
        /// Removes files from the solution.
        /// </summary>
        /// <param name="fileName">File name.</param>
        public void UnregisterCode(string fileName)
        {
            if (this.roslynSolution != null)
            {
                this.roslynSolution.UnregisterCode(fileName, this.ProjectId);
            }
        }

        /// <summary>
        /// Removes files from the solution.
        /// </summary>
        /// <param name="files">Files to remove.</param>
        public void UnregisterCodeFiles(string[] files)
        {
            if (this.roslynSolution != null)
            {
                this.roslynSolution.UnregisterCodeFiles(files, this.ProjectId);
            }
        }

        /// <summary>
        /// Converts specified position to the absolute position in 
        /// the text of the document.
        /// </summary>
        /// <param name="text">The document text.</param>
        /// <param name="position">The position to convert.</param>
        /// <returns>Integer value containing absolute position in 
        /// the text of the document.
        /// Result value is -1 if specified position is invalid.</returns>
        public virtual int GetPosFromPosition(SourceText text, System.Drawing.Point position)
        {
            // Only the line is range-checked here; a column past the end of the line is checked by
            // GetPosition and the length test below. Any invalid point gives -1.
            if (text != null && position.Y >= 0 && position.Y < text.Lines.Count)
            {
                var val = text.Lines.GetPosition(new LinePosition(position.Y, position.X));
                if (val >= 0 && val <= text.Length)
                    return val;
            }

            return -1;
        }

        /// <summary>
        /// Returns diagnostics from this model.
        /// </summary>
        /// <returns>IEnumerable containing the diagnostics.</returns>
        public virtual IEnumerable<Diagnostic> GetDiagnostics()
        {
            var result = this.Model?.GetDiagnostics();

            if (result is null)
                return ImmutableArray<Diagnostic>.Empty;

            return result.Value;
        }

        /// <summary>
        /// Returns a position from absolute position in 
        /// the text of the document.
        /// </summary>
        /// <param name="pos">Absolute position.</param>
        /// <returns>A position as a pair of the zero-based line and 
        /// character positions.</returns>
        public virtual System.Drawing.Point GetPositionFromPos(SourceText text, int pos)
        {
            // Expects a position within the text; the result is x as the column and y as the line.
            var linePos = text.Lines.GetLinePosition(pos);
            return new System.Drawing.Point(linePos.Character, linePos.Line);
        }

        /// <summary>
        /// Gets a text range of syntax node that contains 
        /// specified position.
        /// </summary>
        /// <param name="position">Position to test.</param>
        /// <returns>IRange containing start and end position of range.
        /// null if there is no any syntax node at specified position.</returns>
        public virtual IRange GetRangeAt(System.Drawing.Point position)
        {
            return this.GetRangeAt(position, null);
        }

        /// <summary>
        /// Gets a text range of syntax node that contains 
        /// specified position.
        /// </summary>
        /// <param name="position">Position to test.</param>
        /// <param name="ranges">List to fill with language specific matching ranges, or null.</param>
        /// <returns>IRange containing start and end position of range.
        /// null if there is no any syntax node at specified position.</returns>
        public virtual IRange GetRangeAt(System.Drawing.Point position, IList<IRange> ranges)
        {
            if (!this.GetDocumentTextAndTree(out Document document, out SourceText text, out SyntaxTree tree))
                return null;

            var root = tree.GetRoot();

            var pos = this.GetPosFromPosition(text, position);
            // A position at or past the end of the root span gives no range, so the caret at the
            // very end of the file does not match the last node.
            if (pos < 0 || root.Span.End <= pos)
                return null;

            var span = new Microsoft.CodeAnalysis.Text.TextSpan(pos, 0);
            var node = root.FindNode(span, false);

            if (node != null)
            {
                node = this.GetBlockNode(node);
            }

            // Rejects an enclosing block that starts after the caret, which can happen when the
            // caret is in leading trivia.
            if (node != null && node.SpanStart <= span.Start)
            {
                var start = this.GetPositionFromPos(text, node.Span.Start);
                var end = this.GetPositionFromPos(text, node.Span.End);
                if (ranges != null)
                {
                    this.GetMatchingBlocksAt(text, node, pos, ranges);
                }

                return new Range(start, end);
            }

            return null;
        }

        /// <summary>
        /// Gets position range of the nearest syntax node that can be used as breakpoint.
        /// </summary>
        /// <param name="position">Position to test.</param>
        /// <returns>IRange containing start and end position of range.</returns>
        public virtual IRange GetBreakpointStatementAtPosition(System.Drawing.Point position)
        {
            IRange result = new Range();

            if (!this.GetDocumentTextAndTree(out Document document, out SourceText text, out SyntaxTree tree))
                return result;

            var root = tree.GetRoot();

            var pos = this.GetPosFromPosition(text, position);
            if (pos < 0 || root.Span.End <= pos)
                return result;

            // A failed breakpoint lookup returns an empty range, the same result as an invalid
            // position, not null.
            if (!this.TryGetBreakpointSpan(tree, pos, CancellationToken.None, out Microsoft.CodeAnalysis.Text.TextSpan breakpointSpan))
            {
                return new Range();
            }

            FileLinePositionSpan linePosSpan = tree.GetLineSpan(breakpointSpan);
            var start = new System.Drawing.Point(linePosSpan.StartLinePosition.Character, linePosSpan.StartLinePosition.Line);
            var end = new System.Drawing.Point(linePosSpan.EndLinePosition.Character, linePosSpan.EndLinePosition.Line);

            return new Range(start, end);
        }

        /// <summary>
        /// Gets a text range of syntax node with specified line.
        /// </summary>
        /// <param name="line">Line to test.</param>
        /// <returns>SyntaxNode or null if there is no any syntax node at specified line.</returns>
        public virtual SyntaxNode GetNodeAt(int line)
        {
            return this.GetNodeAt(new System.Drawing.Point(0, line));
        }

        /// <summary>
        /// Gets a text range of syntax node with specified position.
        /// </summary>
        /// <param name="position">Position (line) to test.</param>
        /// <returns>SyntaxNode or null if there is no any syntax node at specified line.</returns>
        public virtual SyntaxNode GetNodeAt(System.Drawing.Point position)
        {
            if (!this.GetDocumentTextAndTree(out Document document, out SourceText text, out SyntaxTree tree))
                return null;

            var root = tree.GetRoot();

            // Looks one column left of the point so a caret just after a token still finds that
            // token; column 0 stays at 0.
            var pos = this.GetPosFromPosition(text, new System.Drawing.Point(Math.Max(position.X - 1, 0), position.Y));
            if (pos < 0 || root.Span.End <= pos)
                return null;

            var span = new Microsoft.CodeAnalysis.Text.TextSpan(pos, 0);
            var node = root.FindNode(span, false);

            // FindNode is assumed to return a node here, since pos is already inside the root
            // span.
            var start = this.GetPositionFromPos(text, node.SpanStart);
            // A node that starts on a later line than the one asked for does not belong to that
            // line.
            if (start.Y > position.Y)
                return null;

            return node;
        }

        /// <summary>
        /// Determines text range of syntax node that is declaration.
        /// </summary>
        /// <param name="position">Position that should be tested.</param>
        /// <returns>IRange instance containing start and end position of range.
        /// Result is null if syntax node at specified position is not declaration.</returns>
        public virtual IRange GetDeclarationAt(System.Drawing.Point position)
        {
            if (!this.GetDocumentTextAndTree(out Document document, out SourceText text, out SyntaxTree tree))
                return null;

            var root = tree.GetRoot();

            var pos = this.GetPosFromPosition(text, position);
            if (pos < 0 || root.Span.End <= pos)
                return null;

            var span = new Microsoft.CodeAnalysis.Text.TextSpan(pos, 0);
            var node = root.FindNode(span, false);

            if (node != null && this.IsDeclarationNode(ref node) && node.SpanStart <= span.Start)
            {
                var start = this.GetPositionFromPos(text, node.Span.Start);
                var end = this.GetPositionFromPos(text, node.Span.End);

                return new Range(start, end);
            }

            return null;
        }

        /// <summary>
        /// Gets Xml comment for current node.
        /// </summary>
        /// <returns>String that represents Xml comment.
        ///    If Xml comment does not exists then method returns empty string.</returns>
        public virtual string GetXmlComment()
        {
            return string.Empty;
        }

        /// <summary>
        /// Called directly after a character is typed to a text document in a repository
        /// with <see cref="Repository.AutoComplete"/> property
        /// set to <c>true</c>.
        /// </summary>
        /// <param name="text">The document text.</param>
        /// <param name="position">The position of the typed character.</param>
        /// <param name="code">Autocomplete code to insert to the document. If an empty string is 
        /// returned it means that no text will be inserted to the document.
        /// </param>
        /// <returns>A value indicating whether the processing was completed.
        /// false to proceed processing of an event.
        /// true to stop notify handlers about an event.</returns>
        public virtual bool ProcessAutoComplete(string text, System.Drawing.Point position, out string code)
        {
            code = string.Empty;
            return false;
        }

        /// <summary>
        /// Called directly after the "Insert Snippet" command inserted a code snippet to the
        /// text document to process its body.
        /// </summary>
        /// <param name="text">The document text.</param>
        /// <param name="position">The body position.</param>
        /// <param name="code">Code snippet body. If an empty string is 
        /// returned it means that no text will be inserted to the document.
        /// </param>
        /// <returns>A value indicating whether the processing was completed.
        /// false to proceed processing of an event.
        /// true to stop notify handlers about an event.</returns>
        public virtual bool ProcessSnippetBody(string text, System.Drawing.Point position, out string code)
        {
            code = string.Empty;
            return false;
        }

        /// <summary>
        /// Determines whether the specified node can be collapsed and 
        /// retrieves outline tag and resulting text span for the collapsed code.
        /// </summary>
        /// <param name="node">Syntax node to check.</param>
        /// <param name="outlineText">Outline tag that will be shown in the collapsed code.</param>
        /// <param name="span">Text span of the node being collapsed.</param>
        /// <param name="checkStatements">Determines whether the node should be checked for statements</param>
        /// <returns>A value indicating whether the specified node can be collapsed.</returns>
        public virtual bool IsCollapsible(SyntaxNode node, out string outlineText, out Microsoft.CodeAnalysis.Text.TextSpan span, bool checkStatements)
        {
            span = node.Span;
            outlineText = "...";
            return false;
        }

        /// <summary>
        /// Determines whether the specified syntax trivia list a region trivia and 
        /// retrieves outline tag and resulting text span for the collapsed code.
        /// </summary>
        /// <param name="triviaList">Trivia list to check.</param>
        /// <param name="outlineText">Outline tag that will be shown in the collapsed code.</param>
        /// <param name="span">Text span of the node being collapsed.</param>
        /// <returns>A value indicating whether the specified syntax trivia list a region trivia.</returns>
        public virtual bool IsCollapsible(IEnumerable<SyntaxTrivia> triviaList, out string outlineText, out Microsoft.CodeAnalysis.Text.TextSpan span)
        {
            span = new Microsoft.CodeAnalysis.Text.TextSpan(0, 0);
            outlineText = "...";
            return false;
        }

        /// <summary>
        /// Determines whether the specified syntax node can be used as structure 
        /// guide node.
        /// </summary>
        /// <param name="node">Syntax node to check.</param>
        /// <param name="span">Separator text span, may be wider that 
        /// <see cref="SyntaxNode.Span"/> property.</param>
        /// <returns>A value indicating whether the specified syntax node represents 
        /// structure guide node..</returns>
        public virtual bool IsStructureGuideNode(SyntaxNode node, out Microsoft.CodeAnalysis.Text.TextSpan span)
        {
            span = new Microsoft.CodeAnalysis.Text.TextSpan(0, 0);
            return false;
        }

        /// <summary>
        /// Adds specified file to the solution.
        /// </summary>
        /// <param name="fileName">Document file name.</param>
        /// <param name="text">Document text.</param>
        /// <returns>ID of the added document or null if such document alreay exists.</returns>
        public virtual DocumentId AddDocument(string fileName, SourceText text)
        {
            if (this.roslynSolution == null)
                return null;

            // A name that is null or empty never matches an existing document, so a new one is
            // always added.
            var doc = !string.IsNullOrEmpty(fileName)
                ? this.roslynSolution.FindDocument(fileName, this.ProjectId)
                : null;

            // An existing document that is closed is reused: its text is replaced and it is
            // opened. An already open one causes a second document to be added.
            if (doc != null && !this.roslynSolution.IsDocumentOpen(doc.Id))
            {
                var result = doc.Id;
                this.ReplaceDocument(result, text);
                this.roslynSolution.OpenDocument(result);
                return result;
            }

            var op = this.roslynSolution.AddDocument(fileName, text, this.ProjectId, true);
            return op;
        }

        /// <summary>
        /// Adds specified file to the solution.
        /// </summary>
        /// <param name="fileName">Document file name.</param>
        /// <param name="text">Document text.</param>
        /// <returns>ID of the added document or null if such document alreay exists.</returns>
        public virtual DocumentId AddDocument(string fileName, string text)
        {
            if (this.roslynSolution == null)
                return null;

            var doc = this.roslynSolution.FindDocument(fileName, this.ProjectId);

            if (doc != null && !this.roslynSolution.IsDocumentOpen(doc.Id))
            {
                var result = doc.Id;
                this.ReplaceDocument(result, text);
                this.roslynSolution.OpenDocument(result);
                return result;
            }

            return this.roslynSolution.AddDocument(fileName, text, this.ProjectId, true);
        }

        /// <summary>
        /// Replaces document text.
        /// </summary>
        /// <param name="documentId">Document ID.</param>
        /// <param name="text">Text to replace in document.</param>
        /// <returns>true if document was replaced in solution, otherwise false.</returns>
        public bool ReplaceDocument(DocumentId documentId, string text)
        {
            if (this.roslynSolution == null)
                return false;
            return this.roslynSolution.ReplaceDocument(documentId, text);
        }

        /// <summary>
        /// Replaces document text.
        /// </summary>
        /// <param name="documentId">Document ID.</param>
        /// <param name="text">Text to replace in document.</param>
        /// <returns>true if document was replaced in solution, otherwise false.</returns>
        public bool ReplaceDocument(DocumentId documentId, SourceText text)
        {
            if (this.roslynSolution == null)
                return false;
            return this.roslynSolution.ReplaceDocument(documentId, text);
        }

        /// <summary>
        /// Removes specified document (code section) from this repository.
        /// </summary>
        /// <param name="file">File name of the document to remove.</param>
        /// <returns>true if specified document removed successfully, otherwise false.</returns>
        public virtual bool RemoveDocument(string file)
        {
            if (this.roslynSolution == null)
                return false;

            return this.roslynSolution.RemoveDocument(file, null);
        }

        /// <summary>
        /// Removes specified document (code section) from this repository.
        /// </summary>
        /// <param name="documentId">ID of the document to remove.</param>
        /// <returns>true if specified document removed successfully, otherwise false.</returns>
        public bool RemoveDocument(DocumentId documentId)
        {
            // Unlike the other members, this overload and the two below do not check for a missing
            // solution and throw once the repository has been disposed.
            return this.roslynSolution.RemoveDocument(documentId);
        }

        /// <summary>
        /// Removes current document (code section) from this solution.
        /// </summary>
        /// <returns>true if specified document removed successfully, otherwise false.</returns>
        public bool RemoveDocument()
        {
            // The stored id is cleared only when the removal succeeds, so a failed removal can be
            // tried again.
            if (this.documentId != null && this.roslynSolution.RemoveDocument(this.documentId))
            {
                this.documentId = null;
                return true;
            }

            return false;
        }

        /// <summary>
        /// Closes current document.
        /// </summary>
        /// <returns>true if specified document closed successfully, otherwise false.</returns>
        public bool CloseDocument()
        {
            if (this.documentId == null)
                return false;
            return this.roslynSolution.CloseDocument(this.documentId);
        }

        /// <summary>
        /// Fills code completion information.
        /// </summary>
        /// <param name="document">Document associated with completion items.</param>
        /// <param name="items">Kompletion items to fill.</param>
        /// <param name="members">Members instance.</param>
        /// <param name="selectedIndex">Index of selected completion item by default.</param>
        public virtual void FillMembers(
            Document document,
            IReadOnlyList<CompletionItem> items,
            ACP.IListMembers members,
            out int selectedIndex)
        {
            var catDict = new Dictionary<MemberImageIndex, CodeCompletionCategory>();

            selectedIndex = -1;

            for (int i = 0; i < items.Count; i++)
            {
                CompletionItem completion = items[i];
                // Items with no display text, and items ShouldShowCompletionItem rejects, are left
                // out. selectedIndex is then an index into items, not into members, so skipped
                // items can make the two differ.
                if (string.IsNullOrEmpty(completion.DisplayText) || !this.ShouldShowCompletionItem(completion))
                    continue;

                // catDict is shared by every member in this pass, so items of the same image kind
                // share one category object.
                var member = new RoslynListMember(members, document, completion, catDict);
                var displayText = completion.DisplayTextPrefix + completion.DisplayText +
                    completion.DisplayTextSuffix;

                // Angle brackets are escaped for HTML display so generic names such as List<T> are
                // not read as tags.
                if (members.UseHtmlFormatting)
                {
                    displayText = FormatHTMLText(displayText);
                }

                member.Name = displayText;
                member.DisplayText = displayText;

                member.LexerColors = this.LexerColors;

                members.Add(member);

                if (selectedIndex < 0 && member.Selected)
                    selectedIndex = i;
            }
        }

        /// <summary>
        /// Fills code completion method parameter information.
        /// </summary>
        /// <param name="helpItems">Help item.</param>
        /// <param name="members">Members instance.</param>
        public virtual void FillParameterInfo(
            ISignatureHelpItems helpItems,
            ACP.IListMembers members)
        {
            int selectedIndex = helpItems.SelectedItemIndex.HasValue ? helpItems.SelectedItemIndex.Value : -1;

            bool useHtml = members.UseHtmlFormatting;
            Color[] lc = this.LexerColors;

            for (int i = 0; i < helpItems.Items.Count; i++)
            {
                SignatureHelpItem item = helpItems.Items[i];

                var member = new RoslynListMember(members, item);
                member.Name = item.ToDisplayString(useHtml, lc);

                member.Parameters = new ACP.ParameterMembers();
                foreach (var p in item.Parameters)
                {
                    var param = member.Parameters.AddParameterMember();
                    param.Name = p.Name;
                    param.Text = p.ToDisplayString(useHtml, lc);
                    param.Description = p.GetDescription();
                }

                // With no selection from Roslyn, the first overload whose parameter count equals
                // the number of arguments typed so far is selected.
                if (selectedIndex < 0)
                {
                    if(item.Parameters.Count == helpItems.ArgumentCount)
                        selectedIndex = i;
                }

                member.Description = item.GetDescription();
                member.CurrentParamIndex = helpItems.ArgumentIndex;
                members.Add(member);
            }

            // When nothing matches, the list keeps its own default selection.
            if (selectedIndex >= 0)
                members.SelIndex = selectedIndex;
        }

        /// <summary>
        /// Fills code fixes.
        /// </summary>
        /// <param name="codeFixes">Code fixes.</param>
        /// <param name="items">Code actions.</param>
        public virtual void FillCodeFixes(IEnumerable<ICodeFix> codeFixes, ACP.ICodeActionItems items)
        {
            foreach (var codeFix in codeFixes)
            {
                var fix = new ACP.CodeActionItem(items);
                fix.CodeFix = codeFix;
                items.Add(fix);
            }
        }

        /// <summary>
        /// Fills code refactors.
        /// </summary>
        /// <param name="codeRefactors">Code refactors.</param>
        /// <param name="items">Code actions.</param>
        public virtual void FillCodeRefactors(IEnumerable<ICodeRefactor> codeRefactors, ACP.ICodeActionItems items)
        {
            foreach (var codeRefactor in codeRefactors)
            {
                var fix = new ACP.CodeActionItem(items);
                fix.CodeRefactor = codeRefactor;
                items.Add(fix);
            }
        }

        /// <summary>
        /// Gets code completion members.
        /// </summary>
        /// <param name="position">The position of a text to complete.</param>
        /// <param name="e"><see cref="CodeCompletionArgs"/> instance containing details such as completion text.</param>
        /// <param name="ct"><see cref="CancellationToken"/> instance containing eventual cancellation.</param>        
        public virtual async Task CodeCompletionAsync(
            System.Drawing.Point position,
            CodeCompletionArgs e,
            CancellationToken ct)
        {
            if (e.CompletionType == CodeCompletionType.None)
                return;

            var document = this.Document;

            if (document == null)
                return;

            var text = this.Text;

            if (text == null)
                return;

            var pos = this.GetPosFromPosition(text, position);

            switch (e.CompletionType)
            {
                case CodeCompletionType.Param:
                case CodeCompletionType.ParamInfo:
                    var signatureHelpProvider = new SignatureHelpProvider();

                    var triggerInfo = default(SignatureHelpTriggerInfo);
                    triggerInfo.TriggerReason = e.CompletionType == CodeCompletionType.Param
                        ? SignatureHelpTriggerReason.InvokeSignatureHelpCommand
                        : SignatureHelpTriggerReason.InvokeSignatureHelpCommand;
                    triggerInfo.TriggerCharacter = e.KeyChar;

                    var n = signatureHelpProvider.GetItems(document, pos, triggerInfo, CancellationToken.None);

                    // Parameter info is shown only when at least one signature is returned;
                    // otherwise the event args are left as they were.
                    if (n is not null && n.Items.Count > 0)
                    {
                        var members = new APARAM();

                        this.FillParameterInfo(n, members);

                        e.StartPosition = this.GetPositionFromPos(text, n.ApplicableSpan.Start);
                        e.EndPosition = this.GetPositionFromPos(text, n.ApplicableSpan.End);
                        e.Provider = members;
                        e.ToolTip = true;
                    }

                    break;

                case CodeCompletionType.TypedMembers:
                case CodeCompletionType.UntypedMembers:
                case CodeCompletionType.InstanceMembers:
                case CodeCompletionType.CustomMembers:
                case CodeCompletionType.NamespaceMembers:

                    var completionService = CompletionService.GetService(document);
                    if (completionService == null)
                        return;

                    var triggerKind = this.GetCompletionTrigger(e.KeyChar);

                    CompletionList data = null;
                    try
                    {
                        // Interval 0 awaits on the calling context; otherwise the request runs on
                        // the thread pool so a delayed popup does not block the UI thread.
                        if (e.Interval == 0)
                        {
                            data = await completionService
                            .GetCompletionsAsync(document, pos, triggerKind, null, null, ct);
                        }
                        else
                        {
                            data = await Task.Run(() =>
                            {
                                return completionService
                                    .GetCompletionsAsync(document, pos, triggerKind, null, null, ct);
                            }, ct);
                        }
                    }
                    catch
                    {
                    }

                    // No items, no provider: the popup stays closed.
                    if (data == null || !data.ItemsList.Any())
                        return;

                    var providerMembers = new RoslynListMembers();
                    var startPos = e.StartPosition;

                    this.FillMembers(
                        document,
                        data.ItemsList,
                        providerMembers,
                        out var selectedIndex);
                    providerMembers.Images = this.ScaledImages;
                    providerMembers.AlphaImages = this.ScaledAlphaImages;
                    e.Provider = providerMembers;
                    e.ToolTip = false;
                    // The completion span is read by reflection under the name "Span" and, failing
                    // that, "DefaultSpan", so either property name works; if neither exists
                    // propInfo is null and GetValue throws.
                    var propInfo = typeof(CompletionList).GetProperty("Span");

                    if (propInfo == null)
                    {
                        propInfo = typeof(CompletionList).GetProperty("DefaultSpan");
                    }

                    // StartPosition, EndPosition and CompletionName all come from this span, so
                    // the editor replaces exactly the typed prefix that Roslyn matched against,
                    // not the position the request was made at.
                    var span = (Microsoft.CodeAnalysis.Text.TextSpan)propInfo.GetValue(data);
                    e.StartPosition = this.GetPositionFromPos(text, span.Start);
                    e.EndPosition = this.GetPositionFromPos(text, span.End);
                    e.CompletionName = text.GetSubText(span).ToString();
                    providerMembers.SelIndex = selectedIndex;
                    // The handler is subscribed on each new members object, so one handler per
                    // list that is shown.
                    providerMembers.ClosePopup += Members_ClosePopup;
                    providerMembers.InvokeChar = e.KeyChar;
                    providerMembers.FocusMode = this.CodeCompletionFocusMode(data, selectedIndex);

                    break;
                case CodeCompletionType.QuickInfo:
                    pos = this.GetPosFromPosition(text, position);
                    if (pos < 0)
                        return;
                    e.Provider = this.QuickInfo(pos);
                    e.ToolTip = true;
                    break;
                case CodeCompletionType.CodeFixes:
                    var codeFix = e.CustomData as ISyntaxError;
                    if (codeFix == null)
                        return;
                    var lis2 = await this.GetCodeFixesAsync(
                        document,
                        codeFix,
                        e.AllowMultipleDocuments,
                        ct);
                    if (lis2 is null || !lis2.Any())
                        return;
                    var codeActions2 = new ACP.CodeActionItems();
                    this.FillCodeFixes(lis2, codeActions2);
                    e.Provider = codeActions2;
                    e.ToolTip = false;
                    e.Button = true;
                    codeActions2.ShowDescriptions = true;
                    e.NeedShow = codeActions2.Count > 0;
                    break;
                case CodeCompletionType.CodeRefactor:
                    var lis3 = await this.GetCodeRefactorsAsync(
                        e.StartPosition,
                        e.EndPosition,
                        e.AllowMultipleDocuments,
                        ct);
                    if (lis3 is null || !lis3.Any())
                        return;
                    var codeActions3 = new ACP.CodeActionItems();
                    this.FillCodeRefactors(lis3, codeActions3);
                    e.Provider = codeActions3;
                    e.ToolTip = false;
                    e.Button = true;
                    codeActions3.ShowDescriptions = true;
                    e.NeedShow = codeActions3.Count > 0;
                    break;
                case CodeCompletionType.CodeFixesAndRefactors:
                    codeFix = e.CustomData as ISyntaxError;
                    IList<ICodeFix> lis4 = null;
                    if (codeFix != null)
                        lis4 = await this.GetCodeFixesAsync(
                            document,
                            codeFix,
                            e.AllowMultipleDocuments,
                            ct);

                    var lis5 = await this.GetCodeRefactorsAsync(
                        e.StartPosition,
                        e.EndPosition,
                        e.AllowMultipleDocuments,
                        ct);

                    ACP.CodeActionItems codeActions = null;
                    if (lis4 != null && lis4.Any())
                    {
                        codeActions = new ACP.CodeActionItems();
                        this.FillCodeFixes(lis4, codeActions);
                    }

                    // When both lists are present, an empty item goes between fixes and
                    // refactorings, and it is added only when fixes came first.
                    if (lis5 != null && lis5.Any())
                    {
                        codeActions ??= new ACP.CodeActionItems();
                        if (codeActions.Count > 0)
                            codeActions.Add(new ACP.CodeActionItem());
                        this.FillCodeRefactors(lis5, codeActions);
                    }

                    // Neither fixes nor refactorings: the provider is left unset.
                    if (codeActions is null)
                        return;

                    e.Provider = codeActions;
                    e.ToolTip = false;
                    e.Button = true;
                    codeActions.ShowDescriptions = true;
                    e.NeedShow = codeActions.Count > 0;
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Gets the document syntax tree.
        /// </summary>
        /// <param name="document">Document to get the value from.</param>
        /// <param name="tree">Document syntax tree.</param>
        /// <returns>true if the syntax tree was gotten successfully, otherwise false.</returns>
        protected virtual bool GetSyntaxTree(Document document, out SyntaxTree tree)
        {
            tree = null;
            if (!document.TryGetSyntaxTree(out tree))
                tree = document.GetSyntaxTreeAsync().Result;
            // False only when the async parse returns no tree, which languages without syntax
            // trees can do.
            return tree != null;
        }

        /// <summary>
        /// Gets the document text and syntax tree.
        /// </summary>
        /// <param name="document">Document to get the value from.</param>
        /// <param name="text">Document text.</param>
        /// <param name="tree">Document syntax tree.</param>
        /// <returns>true if the text and syntax tree was gotten successfully, otherwise false.</returns>
        protected virtual bool GetDocumentTextAndTree(out Document document, out SourceText text, out SyntaxTree tree)
        {
            text = null;
            tree = null;
            document = this.Document;
            if (document is null)
                return false;
            // When either the tree or the text is not yet cached, the tree is parsed synchronously
            // and the text is taken from the tree, so text and tree always come from the same
            // snapshot.
            if (!document.TryGetSyntaxTree(out tree) || !document.TryGetText(out text))
            {
                // Blocks on the async call; calling this on a thread with a synchronization
                // context that the parse needs would deadlock.
                tree = document.GetSyntaxTreeAsync().Result;
                text = tree.GetText();
            }

            return text != null && tree != null;
        }

        /// <summary>
        /// Gets language specific ranges.
        /// </summary>
        /// <param name="text">Text.</param>
        /// <param name="node">Syntax node.</param>
        /// <param name="position">Location.</param>
        /// <param name="ranges">Language specific ranges.</param>
        protected virtual void GetMatchingBlocksAt(SourceText text, SyntaxNode node, int position, IList<IRange> ranges)
        {
        }

        /// <summary>
        /// Gets code completion focus mode.
        /// </summary>
        /// <param name="data">Completion data.</param>
        /// <param name="selectedIndex">Selected completion item index.</param>
        /// <returns><see cref="ItemFocusMode"/> value.</returns>
        protected virtual ItemFocusMode CodeCompletionFocusMode(CompletionList data, int selectedIndex)
        {
            // With a suggestion-mode item the first match is only suggested, so typing does not
            // commit it; otherwise it is selected automatically.
            if (data.SuggestionModeItem == null)
                return ItemFocusMode.AutomaticSelect;

            return ItemFocusMode.AutomaticSuggestion;
        }

        /// <summary>
        /// offset adds up the length change of every change that comes before the first change
        /// touching span. Example: before it, one change replaces 2 characters with 5 and another
        /// removes 1, so offset is 2. With no intersecting change the first change is returned
        /// along with the total offset of all changes.
        /// </summary>
        private TextChange FindBestChange(IEnumerable<TextChange> changes, Microsoft.CodeAnalysis.Text.TextSpan span, out int offset)
        {
            offset = 0;

            foreach (var texChange in changes)
            {
                if (texChange.Span.IntersectsWith(span))
                    return texChange;
                offset += string.IsNullOrEmpty(texChange.NewText) ? 0 : texChange.NewText.Length;
                offset -= texChange.Span.Length;
            }

            return changes.FirstOrDefault();
        }

        /// <summary>
        /// Gets the document semantic model and syntax tree.
        /// </summary>
        /// <param name="model">Document semantic model.</param>
        /// <param name="tree">Document syntax tree.</param>
        /// <returns>true if the model and syntax tree was gotten successfully, otherwise false.</returns>
        public virtual bool GetModel(out SemanticModel model, out SyntaxTree tree)
        {
            tree = null;
            model = null;

            var document = this.Document;

            if (document is null)
                return false;

            // Falls back to building the semantic model synchronously; model is null for documents
            // whose language has none.
            if (!document.TryGetSemanticModel(out model))
                model = document.GetSemanticModelAsync().Result;
            tree = model?.SyntaxTree;

            return model != null && tree != null;
        }

        private TextSpan GetBlockNodeSpan(SyntaxNode root, TextSpan span)
        {
            var result = span;
            var node = root.FindNode(span, false);
            // Climbs until a block node is found and then takes its parent; the loop stops at the
            // root, so without a match the root span is used and the whole document is formatted.
            for (; node is not null && node.Parent is not null; node = node.Parent)
            {
                if (this.IsBlockNode(node, span.End))
                {
                    node = node.Parent;
                    break;
                }
            }

            // When the loop leaves node null, which only happens when FindNode returns null, this
            // line throws.
            result = node.Span;

            return result;
        }

        /// <summary>
        /// Determines breakpoint range of the nearest syntax node that can be used as breakpoint.
        /// </summary>
        /// <param name="tree">Document syntax tree.</param>
        /// <param name="position">Text position.</param>
        /// <param name="cancellationToken">A cancellation token that can be used to cancel the operation.</param>
        /// <returns>Span of node that can be used as breakpoint.</returns>
        protected virtual bool TryGetBreakpointSpan(SyntaxTree tree, int position, CancellationToken cancellationToken, out TextSpan breakpointSpan)
        {
            breakpointSpan = default;
            return false;
        }

        /// <summary>
        /// Formats part of document text.start, end, operations, parser, useSpaces, spacesInTab
        /// </summary>
        /// <param name="start">Start of range to format. .</param>
        /// <param name="end">End of range to format.</param>
        /// <param name="useSpaces">true to use space characters when formatting, otherwise false.</param>
        /// <param name="spacesInTab">Number of spaces in tab character.</param>
        /// <param name="extended">To to smart format root node that is intersect with range.</param>
        /// <param name="operations">Text operations that represents smart formatting.</param>
        /// <returns>true is formatting done, otherwise false.</returns>
        public virtual bool SmartFormat(ref System.Drawing.Point start, ref System.Drawing.Point end, bool useSpaces, int spacesInTab, bool extended, ITextUndoList operations)
        {
            if (!this.GetDocumentTextAndTree(out Document document, out SourceText text, out SyntaxTree tree))
                return false;

            var root = tree.GetRoot();

            // The start is moved one character back so the character just before the range is
            // formatted too; Math.Max keeps it at 0, so an invalid start of -1 also becomes 0 and
            // passes the check below.
            var pos1 = Math.Max(this.GetPosFromPosition(text, start) - 1, 0);
            var pos2 = this.GetPosFromPosition(text, end);

            if (pos1 < 0 || pos2 < 0 || pos1 > pos2)
                return false;

            var span = extended
                ? this.GetBlockNodeSpan(root, new TextSpan(pos1, pos2 - pos1))
                : new TextSpan(pos1, pos2 - pos1);

            var changes = this.SmartFormat(document, tree, ref text, span, useSpaces, spacesInTab);

            var endPos = pos2;
            foreach (var texChange in changes)
            {
                var linePosSpan = tree.GetLineSpan(texChange.Span);

                if (!this.IsValidChange(linePosSpan, start, end))
                    continue;

                operations.Add(new TextUndo(
                    this.GetPointFromLinePos(linePosSpan.StartLinePosition),
                    this.GetPointFromLinePos(linePosSpan.EndLinePosition),
                    texChange.NewText,
                    null));

                // Shifts the range end by each change that starts at or before the original end.
                // Example: end at 50, a change at 10 replacing 4 characters with 8 gives an end of
                // 54. Changes after the end leave it alone.
                if (endPos >= texChange.Span.Start)
                {
                    // This assumes NewText is not null; a pure deletion must carry an empty
                    // string.
                    pos2 = pos2 - texChange.Span.Length + texChange.NewText.Length;
                }
            }

            if (text != null)
            {
                // The end is clamped to the formatted text, since the adjusted offset can run past
                // it when the changes shorten the text.
                pos2 = Math.Max(0, Math.Min(pos2, text.Length));
                var newPos = text.Lines.GetLinePosition(pos2);
                end = this.GetPointFromLinePos(newPos);
            }

            return true;
        }

        /// <summary>
        /// Smart upper-cased specified ranges in document associated with this instance.
        /// </summary>
        /// <param name="start">Range start position.</param>
        /// <param name="end">Range end position.</param>
        /// <param name="operations">Text operations that represents smart captilization of the ranges.</param>
        public virtual void SmartCapitalize(System.Drawing.Point start, System.Drawing.Point end, ITextUndoList operations)
        {
        }

        /// <summary>
        /// Formats part of document text.
        /// </summary>
        /// <param name="position">Position of document to be formatted.</param>
        /// <param name="useSpaces">true to use space characters when formatting, otherwise false.</param>
        /// <param name="spacesInTab">Number of spaces in tab character.</param>
        /// <param name="operations">Text operations that represents smart formatting.</param>
        /// <returns>true is formatting done, otherwise false.</returns>
        public virtual bool SmartFormat(ref System.Drawing.Point position, bool useSpaces, int spacesInTab, ITextUndoList operations)
        {
            if (!this.GetDocumentTextAndTree(out Document document, out SourceText text, out SyntaxTree tree))
                return false;

            var root = tree.GetRootAsync().Result;

            // pos1 is the character before the caret, so the token just typed (for example a
            // closing brace) is found instead of whatever follows the caret.
            var pos1 = this.GetPosFromPosition(text, new System.Drawing.Point(Math.Max(position.X - 1, 0), position.Y));
            var pos2 = this.GetPosFromPosition(text, position);
            if (pos1 < 0 || pos2 < 0)
                return false;

            var token = root.FindToken(pos1);

            if (token.Parent == null)
                return false;

            var node = token.Parent;

            // For a block node the parent is formatted, so the statement that owns the block is
            // formatted together with its braces.
            if (this.IsBlockSyntax(node))
            {
                if (node.Parent != null)
                    node = node.Parent;
            }

            if (!this.IsValidSmartFormatNode(node))
                return false;

            // Formats from the start of the node's leading trivia up to the caret; text after the
            // caret is not touched.
            var span = new TextSpan(node.FullSpan.Start, pos2 - node.FullSpan.Start);

            var changes = this.SmartFormat(document, tree, ref text, span, useSpaces, spacesInTab);

            // pos1 is reused as the fixed caret offset, so every shift below is measured against
            // the caret as it was before formatting.
            pos1 = pos2;
            foreach (var texChange in changes)
            {
                var linePosSpan = tree.GetLineSpan(texChange.Span);

                if (!this.IsValidChange(linePosSpan, span))
                    continue;

                operations.Add(new TextUndo(
                    this.GetPointFromLinePos(linePosSpan.StartLinePosition),
                    this.GetPointFromLinePos(linePosSpan.EndLinePosition),
                    texChange.NewText,
                    null));

                // Same shift as in the range overload: only changes that start at or before the
                // caret move it. Example: caret at 30, a change at 5 removing 3 spaces leaves the
                // caret at 27.
                if (pos1 >= texChange.Span.Start)
                {
                    pos2 = pos2 - texChange.Span.Length + texChange.NewText.Length;
                }
            }

            if (text != null)
            {
                pos2 = Math.Max(0, Math.Min(pos2, text.Length));
                var newPos = text.Lines.GetLinePosition(pos2);
                position = this.GetPointFromLinePos(newPos);
            }

            return true;
        }

        /// <summary>
        /// Gets string that contains smart indentation.
        /// </summary>
        /// <param name="index">Index of line.</param>
        /// <param name="autoIndent">true to include auto indentation to resulting indentation string, 
        /// otherwise false.
        /// Auto indentation is whitespace characters that appended to the end of resulting string.
        /// For C# auto indentation is one tab.
        /// Such indentation is added after tab character when user press Enter.
        /// </param>
        /// <param name="useSpaces">true to use spaces in resulting string, otherwise false.</param>
        /// <param name="spacesInTab">Spaces in one tab character. Works only when parameter 
        /// <paramref name="useSpaces"/> is true.</param>
        /// <returns>String that contains smart indentation.</returns>
        public virtual string GetSmartIndent(int index, bool autoIndent, bool useSpaces, int spacesInTab)
        {
            if (this.CanUseIndentService(index))
            {
                IIndentationProvider provider = new IndentationProvider();
                var indent = this.GetSmartIndent(provider, index, useSpaces, spacesInTab);
                if (indent > 0)
                {
                    if (useSpaces)
                    {
                        return new string(' ', indent);
                    }

                    // Splits the column count into tabs and leftover spaces. Example: indent 10
                    // with spacesInTab 4 gives two tabs and two spaces. spacesInTab must be
                    // greater than zero or this divides by zero.
                    return new string('\t', indent / spacesInTab) + new string(' ', indent % spacesInTab);
                }
                else
                if (indent == 0)
                {
                    return string.Empty;
                }
            }

            if (!this.GetDocumentTextAndTree(out Document document, out SourceText text, out SyntaxTree tree))
                return null;

            var root = tree.GetRoot();

            var pos = this.GetPosFromPosition(text, new System.Drawing.Point(0, index));

            if (pos >= 0)
            {
                // The token is looked up one character before the start of the line, which is the
                // end of the previous line, so the line break is not what gets found.
                var token = root.FindToken(pos > 0 ? pos - 1 : pos);

                if (token.Parent != null)
                {
                    var node = token.Parent;

                    // Unless the token itself decides the indent, the method walks up to the
                    // nearest enclosing block node that contains the position; if none is found
                    // node ends as null and the result is an empty string.
                    if (!this.IsIndentToken(token, pos))
                    {
                        for (; node != null; node = node.Parent)
                        {
                            if (this.IsIndentNode(node, pos))
                                break;
                        }
                    }

                    var result = string.Empty;

                    if (node != null)
                    {
                        var start = this.GetPositionFromPos(text, node.SpanStart);
                        foreach (var t in node.GetLeadingTrivia())
                        {
                            // Only trivia on or after the node's first line counts, so whitespace
                            // that belongs to earlier lines does not add to the indent.
                            if (this.GetPositionFromPos(text, t.SpanStart).Y >= start.Y)
                            {
                                var s = t.ToFullString();
                                // The scan stops at the first trivia that is not whitespace, such
                                // as a comment, and at a line break once some indent has been
                                // collected, so only the whitespace directly before the node is
                                // copied.
                                if (!string.IsNullOrWhiteSpace(s) || (s == "\r\n" && result != string.Empty))
                                    break;
                                if (s != "\r\n" && s.Trim() == string.Empty)
                                {
                                    result += s;
                                }
                            }
                        }

                        if (autoIndent)
                        {
                            token = root.FindToken(pos);
                            // When a closing token is at the position, the extra level is not
                            // added, so the closing brace lines up with its block.
                            if (this.IsCloseToken(token, pos))
                                return result;

                            // The extra level is placed in front of the copied indent; with spaces
                            // it is spacesInTab spaces wide.
                            if (useSpaces)
                                return new string(' ', spacesInTab) + result;

                            return "\t" + result;
                        }
                    }

                    return result;
                }
            }

            return null;
        }

        /// <summary>
        /// Find all references to a symbol throughout a solution.
        /// </summary>
        /// <param name="symbol">Symbol information.</param>
        /// <param name="cancellationToken">A cancellation token that can be used to cancel the operation.</param>
        /// <returns><see cref="Task"> instance containing <see cref="IEnumerable<T>"/>
        /// instance with <see cref="ReferencedSymbol"/> instance.</returns>
        /// <exception cref="Exception">Thrown when SymbolFinder.FindReferencesAsync generates an exception.
        /// </exception>
        public virtual async Task<IEnumerable<ReferencedSymbol>> FindReferencesAsync(
            ISymbol symbol,
            bool allDocuments,
            CancellationToken cancellationToken)
        {
            // With allDocuments false the search is limited to this repository's document only.
            var result = allDocuments
                ? await SymbolFinder.FindReferencesAsync(
                    symbol,
                    this.roslynSolution.Solution,
                    cancellationToken).ConfigureAwait(false)
                : await SymbolFinder.FindReferencesAsync(
                    symbol,
                    this.roslynSolution.Solution,
                    ImmutableHashSet<Document>.Empty.Add(this.Document),
                    cancellationToken).ConfigureAwait(false);

            return result;
        }

        /// <summary>
        /// Find all symbols that implements interface method throughout a solution.
        /// </summary>
        /// <param name="symbol">Symbol information.</param>
        /// <param name="cancellationToken">A cancellation token that can be used to cancel the operation.</param>
        /// <returns><see cref="Task"> instance containing <see cref="IEnumerable<T>"/>
        /// instance with <see cref="ISymbol"/> instance.</returns>
        public virtual async Task<IEnumerable<ISymbol>> FindImplementations(
            ISymbol symbol,
            CancellationToken cancellationToken)
        {
            var result = await SymbolFinder.FindImplementationsAsync(
                symbol, this.roslynSolution.Solution, null, cancellationToken).ConfigureAwait(false);

            return result;
        }

        /// <summary>
        /// Gets <see cref="CodeFixCollection"/> objects for fixing all occurrences 
        /// of the given code issue.
        /// </summary>
        /// <param name="error">Represents a syntax error.</param>
        /// <param name="allDocuments">Find for fixes in all solution files.</param>
        /// <param name="cancellationToken">A cancellation token that can be used to cancel the operation.</param>
        /// <returns><see cref="Task"> instance containing <see cref="CodeFixCollection"/> list or null.</returns>
        /// <exception cref="Exception">Thrown when CodeFixService.GetCodeFixes generates an exception.
        /// </exception>
        public virtual async Task<IList<ICodeFix>> GetCodeFixesAsync(
            ISyntaxError error,
            bool allDocuments,
            CancellationToken cancellationToken)
        {
            var document = this.Document;

            if (document == null)
                return null;

            var result = await this.GetCodeFixesAsync(document, error, allDocuments, cancellationToken);

            return result;
        }

        /// <summary>
        /// Determines whether any <see cref="CodeFixCollection"/> objects exists for fixing all occurrences 
        /// of the given code issue.
        /// </summary>
        /// <param name="error">Represents a syntax error.</param>
        /// <param name="allDocuments">Find for fixes in all solution files.</param>
        /// <param name="cancellationToken">A cancellation token that can be used to cancel the operation.</param>
        /// <returns><see cref="Task"> instance containing <see cref="bool"/> value indicating
        /// whether code fixes exists.</returns>
        public virtual async Task<bool> HasCodeFixesAsync(
            ISyntaxError error,
            bool allDocuments,
            CancellationToken cancellationToken)
        {
            var document = this.Document;

            if (document == null)
                return false;

            var result = await this.HasCodeFixesAsync(document, error, allDocuments, cancellationToken);

            return result;
        }

        /// <summary>
        /// Determines whether there are any <see cref="CodeRefactoring"/> objects exist.
        /// </summary>
        /// <param name="startPos">Range start position.</param>
        /// <param name="endPos">Range end position.</param>
        /// <param name="allDocuments">Find for refactors in all solution files.</param>
        /// <param name="cancellationToken">A cancellation token that can be used to cancel the operation.</param>
        /// <returns><see cref="Task"> instance containing <see cref="bool"/> value indicating
        /// whether code refactors exist.</returns>
        public virtual async Task<bool> HasCodeRefactorsAsync(
            System.Drawing.Point startPos,
            System.Drawing.Point endPos,
            bool allDocuments,
            CancellationToken cancellationToken)
        {
            var document = this.Document;

            if (document == null)
                return false;

            var text = await document.GetTextAsync(cancellationToken);

            var start = this.GetPosFromPosition(text, startPos);
            var end = this.GetPosFromPosition(text, endPos);

            // An invalid start position means no refactorings, and no search is made.
            if (start < 0)
                return false;

            var textSpan = new TextSpan(start, end > start ? end - start : 0);

            var result = await this.HasCodeRefactorsAsync(document, textSpan, allDocuments, cancellationToken);

            return result;
        }

        /// <summary>
        /// Gets <see cref="CodeRefactoring"/> objects for a given range of text.
        /// </summary>
        /// <param name="startPos">Range start position.</param>
        /// <param name="endPos">Range end position.</param>
        /// <param name="allDocuments">Find for refactors in all solution files.</param>
        /// <param name="cancellationToken">A cancellation token that can be used to cancel the operation.</param>
        /// <returns><see cref="Task"> instance containing <see cref="CodeRefactoring"/> objects or null.</returns>
        public virtual async Task<IList<ICodeRefactor>> GetCodeRefactorsAsync(
            System.Drawing.Point startPos,
            System.Drawing.Point endPos,
            bool allDocuments,
            CancellationToken cancellationToken)
        {
            var document = this.Document;

            if (document == null)
                return null;

            var text = await document.GetTextAsync(cancellationToken);

            var start = this.GetPosFromPosition(text, startPos);
            var end = this.GetPosFromPosition(text, endPos);

            // An end before the start gives an empty span at the start. A start of -1 is not
            // rejected here, unlike in HasCodeRefactorsAsync.
            var textSpan = new TextSpan(start, end > start ? end - start : 0);

            // The caller's token is not passed on, so cancelling does not stop the refactoring
            // search.
            var result = await this
                .GetCodeRefactorsAsync(document, textSpan, allDocuments, CancellationToken.None);

            return result;
        }

        /// <summary>
        /// Gets a value indicating whether smart indenting can be done.
        /// </summary>
        /// <param name="index">Line index to test.</param>
        /// <returns>true if smart indenting can be done, otherwise false.</returns>
        /// <seealso cref="GetSmartIndent(int, bool, bool, int)"/>
        protected virtual bool CanUseIndentService(int index)
        {
            return this.UseIndentService;
        }

        /// <summary>
        /// Determines whether a completion item can be added to code completion members.
        /// </summary>
        /// <param name="item">Completion item to test.</param>
        /// <returns>true if a completion item can be added to code completion members, otherwise false.</returns>
        protected virtual bool ShouldShowCompletionItem(CompletionItem item)
        {
            if (this.ShowItemsFromUnimportedNamespaces)
                return true;

            // Without the reflected Flags property the items cannot be told apart, so everything
            // is shown.
            if (completionItemFlags == null)
                return true;

            try
            {
                // Flag values of 2 or more are filtered out here, and only when
                // ShowItemsFromUnimportedNamespaces is false; any failure to read the value shows
                // the item.
                var val = (int)completionItemFlags.GetValue(item);
                return val < 2;
            }
            catch
            {
                return true;
            }
        }

        /// <summary>
        /// Gets smart indentation level.
        /// </summary>
        /// <param name="provider">Indentation provider instance.</param>
        /// <param name="index">Index of line in document.</param>
        /// <param name="useSpaces">true to use spaces in resulting string, otherwise false.</param>
        /// <param name="spacesInTab">Spaces in one tab character. Works only when parameter 
        /// <paramref name="useSpaces"/> is true.</param>
        /// <returns>A number of indent or -1 if indentation is unknown and needs to be determined
        /// some other way.</returns>
        protected virtual int GetSmartIndent(IIndentationProvider provider, int index, bool useSpaces, int spacesInTab)
        {
            var document = this.Document;
            if (document == null)
                return 0;
            return provider.GetIndent(document, index, useSpaces, spacesInTab, CancellationToken.None);
        }

        /// <summary>
        /// Gets child code actions.
        /// </summary>
        /// <param name="codeAction">Code action.</param>
        /// <returns>Nested code actions, or null if there are none.</returns>
        protected IEnumerable<CodeAction> GetChildActions(CodeAction codeAction)
        {
            var type = codeAction.GetType();
            // NestedCodeActions is a non-public instance property, read by reflection; when it is
            // absent or null the action is treated as having no children.
            var property = type.GetProperty("NestedCodeActions",
                BindingFlags.NonPublic | BindingFlags.Instance);
            var value = property?.GetValue(codeAction);
            if (value == null)
                return null;

            var list = value as IEnumerable<CodeAction>;

            return list;
        }

        /// <summary>
        /// Adds code fixes to repository.
        /// </summary>
        protected virtual void AddCodeFix(
            CodeAction codeAction,
            Document document,
            bool allDocuments,
            IList<ICodeFix> codeFixes)
        {
            if (codeAction == null)
                return;

            var children = this.GetChildActions(codeAction);
            // Actions that have children are not offered themselves; only the children that can be
            // applied are added, flattened into one list.
            if (children != null && children.Any())
            {
                foreach (var childAction in children)
                {
                    if (childAction.CanBeApplied(document, allDocuments))
                        this.AddCodeFix(childAction, document, allDocuments, codeFixes);
                }

                return;
            }

            var codeFix = new Syntax.CodeFix();
            codeFix.Description = codeAction.Title;
            // Text changes are computed only when the fix is applied, from the document captured
            // now; any failure becomes a null result.
            codeFix.GetTextChangesAsync = async (CancellationToken cancellationToken) =>
            {
                try
                {
                    return await this.GetTextChanges(
                        codeAction,
                        document.Id,
                        allDocuments,
                        cancellationToken);
                }
                catch
                {
                    return null;
                }
            };
            codeFixes.Add(codeFix);
        }

        /// <summary>
        /// Adds code refactors to repository.
        /// </summary>
        protected virtual void AddCodeRefactor(
            CodeAction codeAction,
            Document document,
            bool allDocuments,
            IList<ICodeRefactor> codeRefactors)
        {
            if (codeAction == null)
                return;

            var res = new CodeRefactor();

            res.Description = codeAction.Title;
            res.Name = codeAction.Title;
            res.ActionName = codeAction.Title;
            res.ActionDescription = codeAction.Title;

            res.GetTextChangesAsync = async (CancellationToken cancellationToken) =>
            {
                try
                {
                    return await this.GetTextChanges(
                        codeAction,
                        document.Id,
                        allDocuments,
                        cancellationToken);
                }
                catch
                {
                    return null;
                }
            };
            // Unlike fixes, a refactoring with children is kept as an entry of its own, and its
            // children are nested under it in res.Children.
            codeRefactors.Add(res);

            var children = this.GetChildActions(codeAction);

            if (children != null && children.Any())
            {
                foreach (var childAction in children)
                {
                    if (childAction.CanBeApplied(document, allDocuments))
                        this.AddCodeRefactor(childAction, document, allDocuments, res.Children);
                }
            }
        }

        /// <summary>
        /// Gets <see cref="CodeFixCollection"/> objects for fixing all occurrences 
        /// of the given code issue.
        /// </summary>
        /// <param name="document">A document where the code issue was detected.</param>
        /// <param name="error">Represents a syntax error.</param>
        /// <param name="allDocuments">Find for fixes in all solution files.</param>
        /// <param name="cancellationToken">A cancellation token that can be used to cancel the operation.</param>
        /// <returns><see cref="Task"> instance containing <see cref="CodeFixCollection"/> list or null.</returns>
        /// <exception cref="Exception">Thrown when CodeFixService.GetCodeFixes generates an exception.
        /// </exception>
        protected virtual async Task<IList<ICodeFix>> GetCodeFixesAsync(
            Document document,
            ISyntaxError error,
            bool allDocuments,
            CancellationToken cancellationToken)
        {
            // Only errors carrying a Roslyn Diagnostic in UserData can be fixed; other errors give
            // null.
            if (!(error.UserData is Diagnostic diagnostic))
                return null;

            var span = diagnostic.Location.SourceSpan;

            ICodeFixServiceProvider provider = new CodeFixServiceProvider();

            var fixCollections = await provider.GetCodeFixes(
                document,
                span,
                diagnostic,
                allDocuments,
                cancellationToken);

            if (fixCollections == null || !fixCollections.Any())
                return null;

            var result = new List<ICodeFix>();

            foreach (CodeFixCollection fixCollection in fixCollections)
            {
                foreach (CodeFix fix in fixCollection.Fixes)
                {
                    this.AddCodeFix(fix.Action, document, allDocuments, result);
                }
            }

            return result;
        }

        /// <summary>
        /// Determines whether any <see cref="CodeFixCollection"/> objects exists for fixing all occurrences 
        /// of the given code issue.
        /// </summary>
        /// <param name="document">A document where the code issue was detected.</param>
        /// <param name="error">Represents a syntax error.</param>
        /// <param name="allDocuments">Find for fixes in all solution files.</param>
        /// <param name="cancellationToken">A cancellation token that can be used to cancel the operation.</param>
        /// <returns><see cref="Task"> instance containing <see cref="bool"/> value indicating 
        /// whether code fixes exists.</returns>
        protected virtual async Task<bool> HasCodeFixesAsync(
            Document document,
            ISyntaxError error,
            bool allDocuments,
            CancellationToken cancellationToken)
        {
            if (!(error?.UserData is Diagnostic diagnostic))
                return false;

            var documentId = document.Id;
            var span = diagnostic.Location.SourceSpan;

            ICodeFixServiceProvider provider = new CodeFixServiceProvider();

            var result = await provider.HasCodeFixes(
                document,
                span,
                diagnostic,
                allDocuments,
                cancellationToken);

            return result;
        }

        /// <summary>
        /// Gets <see cref="CodeRefactoring"/> objects for a given range of text.
        /// </summary>
        /// <param name="document">A document content to refactor.</param>
        /// <param name="textSpan">Range of text to refactor.</param>
        /// <param name="allDocuments">Find for refactors in all solution files.</param>
        /// <param name="cancellationToken">A cancellation token that can be used to cancel the operation.</param>
        /// <returns><see cref="Task"> instance containing <see cref="CodeRefactoring"/> objects or null.</returns>
        protected virtual async Task<IList<ICodeRefactor>> GetCodeRefactorsAsync(
            Document document,
            TextSpan textSpan,
            bool allDocuments,
            CancellationToken cancellationToken)
        {
            ICodeRefactoringServiceProvider provider = new CodeRefactoringServiceProvider();

            var refactorings = await provider.GetRefactoringsAsync(
                document,
                textSpan,
                allDocuments,
                cancellationToken);

            if (refactorings == null || !refactorings.Any())
                return null;

            var result = new List<ICodeRefactor>();

            foreach (CodeRefactoring refactoring in refactorings)
            {
                foreach (CodeAction action in refactoring.Actions)
                {
                    this.AddCodeRefactor(action, document, allDocuments, result);
                }
            }

            return result;
        }

        /// <summary>
        /// Determines whether there are any <see cref="CodeRefactoring"/> objects exist.
        /// </summary>
        /// <param name="document">A document to test.</param>
        /// <param name="textSpan">Range of text to refactor.</param>
        /// <param name="allDocuments">Find for refactors in all solution files.</param>
        /// <param name="cancellationToken">A cancellation token that can be used to cancel the operation.</param>
        /// <returns><see cref="Task"> instance containing <see cref="bool"/> value indicating 
        /// whether code refactors exist.</returns>
        protected virtual async Task<bool> HasCodeRefactorsAsync(
            Document document,
            TextSpan textSpan,
            bool allDocuments,
            CancellationToken cancellationToken)
        {
            DocumentId documentId = document.Id;

            ICodeRefactoringServiceProvider provider = new CodeRefactoringServiceProvider();

            var result = await provider.HasCodeRefactors(document, textSpan, allDocuments, cancellationToken);

            return result;
        }
        
        /// <summary>
        /// Gets object containing information about text changes when 
        /// specifific CodeAction applied to specified solution or document.
        /// </summary>
        /// <param name="codeAction">Instance of CodeAction class.</param>
        /// <param name="documenId">ID of a document to apply a code action.</param>
        /// <param name="allDocuments">Value indicating whether to apply code action to all 
        /// documents in a solution.</param>
        /// <param name="cancellationToken">Instance of <see cref="CancellationToken"/>.</param>
        /// <returns>Object containing information about text changes when 
        /// specifific CodeAction applied to specified solution or document.</returns>
        protected virtual async Task<ITextUndoList> GetTextChanges(
            CodeAction codeAction,
            DocumentId documenId,
            bool allDocuments,
            CancellationToken cancellationToken)
        {
            var solutuon = this.roslynSolution?.Solution;
            if (solutuon == null)
                return null;

            var changes = new TextUndoList();

            foreach (var op in await codeAction.GetOperationsAsync(cancellationToken))
            {
                if (op is ApplyChangesOperation applyChangesOperation)
                {
                    var solutionChanges = applyChangesOperation.ChangedSolution.GetChanges(solutuon);

                    foreach (var projectChanges in solutionChanges.GetProjectChanges())
                    {
                        foreach (var changedDocument in projectChanges.GetChangedDocuments())
                        {
                            // Unless allDocuments is set, only changes to this repository's own
                            // document are returned; changes that the action makes elsewhere are
                            // dropped.
                            if (changedDocument != this.documentId && !allDocuments)
                                continue;
                                
                            var originalDocument = projectChanges.OldProject.Solution.GetDocument(changedDocument);
                            var updatedDocument = projectChanges.NewProject.Solution.GetDocument(changedDocument);
                            var textChanges = await updatedDocument.GetTextChangesAsync(
                                originalDocument, cancellationToken);

                            // Line and column positions are taken from the original tree, because
                            // the editor applies the edits to the text as it was before the
                            // action.
                            var tree = await originalDocument.GetSyntaxTreeAsync(cancellationToken);
                            foreach (var textChange in textChanges)
                            {
                                if (!this.IsValidChange(tree, textChange))
                                    continue;

                                var linePosSpan = tree.GetLineSpan(textChange.Span);

                                changes.Add(new TextUndo(
                                    this.GetPointFromLinePos(linePosSpan.StartLinePosition),
                                    this.GetPointFromLinePos(linePosSpan.EndLinePosition),
                                    textChange.NewText,
                                    originalDocument.FilePath));
                            }
                        }

                        // Documents that the action adds are returned only in all-documents mode,
                        // as a single insert at 0,0 holding the whole text and named after the new
                        // document.
                        if (allDocuments)
                        {
                            foreach (var changedDocument in projectChanges.GetAddedDocuments())
                            {
                                var originalDocument = projectChanges.NewProject.Solution.GetDocument(changedDocument);
                                var txt = await originalDocument.GetTextAsync(cancellationToken);
                                changes.Add(new TextUndo(0, 0, txt.ToString(), originalDocument.Name));
                            }
                        }
                    }
                }
            }

            return changes;
        }

        /// <summary>
        /// Gets a declaration node for a specified node that is an identified node.
        /// </summary>
        /// <param name="node">Semantic model.</param>
        /// <param name="pos">Position of a text to search.</param>
        /// <returns>Returns a declaration node for a specified node that is an identified node.</returns>
        protected virtual SyntaxNode GetDeclarationNode(SyntaxNode node, int pos)
        {
            return node;
        }

        /// <summary>
        /// Determines a declaration symbol for the specified code element.
        /// </summary>
        /// <param name="model">Semantic model.</param>
        /// <param name="node">Code element for which the symbol needs to be found.</param>
        /// <param name="includeCandidates">Specifies whether the symbol candidates should be considered.</param>
        /// <param name="pos">Position of a text to search.</param>
        /// <returns>An instance of the <see cref="ISymbol"/> interface describing the specified code element.</returns>
        protected virtual ISymbol FindDeclaration(SemanticModel model, SyntaxNode node, bool includeCandidates = true, int pos = -1)
        {
            node = this.GetDeclarationNode(node, pos);

            // Declared symbols come first, so a node that declares a name resolves to what it
            // declares, not to what it refers to.
            var result = model?.GetDeclaredSymbol(node);
            if (result != null)
                return result;

            var nfo = model.GetSymbolInfo(node);
            // Bound symbols come before candidates; candidates cover overloads and members that do
            // not resolve.
            result = nfo.Symbol != null ? nfo.Symbol : includeCandidates ? nfo.CandidateSymbols.FirstOrDefault() : null;

            if (result != null)
                return result;

            // As a last step, the first descendant is tried, but only when it covers pos or when
            // no position was given.
            var node1 = node.DescendantNodes().FirstOrDefault();

            if (node1 != null)
            {
                if (pos < 0 || (node1.Span.Start <= pos) && (node1.Span.End >= pos))
                {
                    nfo = model.GetSymbolInfo(node1);
                    if (nfo.Symbol == null)
                    {
                        return includeCandidates ? nfo.CandidateSymbols.FirstOrDefault() : null;
                    }

                    return nfo.Symbol;
                }
            }

            return null;
        }

        /// <summary>
        /// Determines whether token represents a valid reference token.
        /// </summary>
        /// <param name="token">Token to test.</param>
        protected virtual bool IsValidReferenceToken(SyntaxToken token)
        {
            return true;
        }

        /// <summary>
        /// Determines a declaration symbol for the specified code element.
        /// </summary>
        /// <param name="model">Semantic model.</param>
        /// <param name="position">Position that should be tested.</param>
        /// <param name="includeCandidates">Specifies whether the symbol candidates should be considered.</param>
        /// <returns>An instance of the <see cref="ISymbol"/> interface describing the specified code element.</returns>
        public virtual ISymbol FindDeclaration(SemanticModel model, System.Drawing.Point position, bool includeCandidates = true)
        {
            var tree = model?.SyntaxTree;
            if (tree == null)
                return null;

            if (this.FindTokenAt(tree, position, out SyntaxToken token, out int pos) &&
                this.IsValidReferenceToken(token))
            {
                var node = token.Parent;
                if (node != null)
                {
                    if (node.Span.Start <= pos)
                    {
                        if (node.Span.End >= pos)
                        {
                            return this.FindDeclaration(model, node, includeCandidates, pos);
                        }
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// Finds syntax node by position.
        /// </summary>
        /// <param name="tree">Tree in which attempt to find the node.</param>
        /// <param name="position">Position in a document.</param>
        /// <param name="node">When the method is returned this parameter contains found node;
        /// when node is not found this parameter contains null.</param>
        /// <param name="pos">When the method is returned this parameter contains position in tree;
        /// when node is not found this parameter contains -1.</param>
        /// <returns>true if noe is found, otherwise false.</returns>
        protected virtual bool FindNodeAt(SyntaxTree tree, System.Drawing.Point position, out SyntaxNode node, out int pos)
        {
            if (this.FindTokenAt(tree, position, out SyntaxToken token, out pos))
            {
                node = token.Parent;
            }
            else
            {
                node = null;
            }

            if (node != null)
            {
                if (node.Span.Start <= pos)
                {
                    return node.Span.End >= pos;
                }
            }

            return false;
        }

        /// <summary>
        /// Finds syntax node by position.
        /// </summary>
        /// <param name="tree">Tree in which attempt to find the node.</param>
        /// <param name="position">Position in a document.</param>
        /// <param name="token">When the method is returned this parameter contains found token;
        /// when node is not found this parameter contains null.</param>
        /// <param name="pos">When the method is returned this parameter contains position in tree;
        /// when node is not found this parameter contains -1.</param>
        /// <returns>true if noe is found, otherwise false.</returns>
        protected virtual bool FindTokenAt(SyntaxTree tree, System.Drawing.Point position, out SyntaxToken token, out int pos)
        {
            token = default;
            pos = -1;
            var root = tree.GetRoot();
            var text = tree.GetText();
            pos = this.GetPosFromPosition(text, position);

            // Unlike GetRangeAt, a position equal to the end of the root is accepted, so a caret
            // at the end of the file finds the last token.
            if (pos < 0 || pos > root.Span.End)
                return false;

            token = root.FindToken(pos);
            return true;
        }

        /// <summary>
        /// Converts <see cref="LinePosition"/> object to <see cref="System.Drawing.Point"/>.
        /// </summary>
        /// <param name="linePos">A position expressed as a pair of the zero-based line and character positions.</param>
        /// <returns><see cref="System.Drawing.Point"/> instance corresponding to linePos argument.</returns>
        protected virtual System.Drawing.Point GetPointFromLinePos(LinePosition linePos)
        {
            return new System.Drawing.Point(linePos.Character, linePos.Line);
        }

        /// <summary>
        /// Retrieves formating options after processing of the <see cref="CustomFormattingOptions"/> event.
        /// </summary>
        /// <param name="options">Original formating options.</param>
        /// <returns>Custom or original formating options.</returns>
        protected virtual OptionSet GetCustomFormattingOptions(OptionSet options)
        {
            if (this.CustomFormattingOptions != null)
            {
                var e = new FormattingOptionsEventArgs(options);
                this.CustomFormattingOptions(this, e);

                return e.Options;
            }

            return options;
        }

        /// <summary>
        /// Gets formating options for specific document before call to Format method.
        /// </summary>
        /// <param name="options">Original formating options.</param>
        /// <param name="root">Syntax node to format.</param>
        /// <param name="useSpaces">true to use space characters when formatting, otherwise false.</param>
        /// <param name="spacesInTab">Number of spaces in tab character.</param>
        /// <returns>Custom or original formating options.</returns>
        protected virtual OptionSet GetFormatOptions(
            OptionSet options,
            SyntaxNode root,
            bool useSpaces,
            int spacesInTab)
        {
            // The editor's tab settings override the workspace options for this language, and one
            // tab width is used for both tab size and indentation size.
            options = options.WithChangedOption(FormattingOptions.UseTabs, root.Language, !useSpaces);
            options = options.WithChangedOption(FormattingOptions.TabSize, root.Language, spacesInTab);
            options = options.WithChangedOption(FormattingOptions.IndentationSize, root.Language, spacesInTab);

            // Handlers of CustomFormattingOptions see the editor's settings and can replace the
            // whole option set.
            return this.GetCustomFormattingOptions(options);
        }

        /// <summary>
        /// Determines whether syntax node can be overwritten by smart format oparation.
        /// </summary>
        /// <param name="node">Node to test.</param>
        /// <return>true if node can be used in smart format operation, otherwise false.
        /// </return>
        protected virtual bool IsValidSmartFormatNode(SyntaxNode node)
        {
            return true;
        }

        /// <summary>
        /// Searches for a node that represents specified range and if node is found then trys to format
        /// this node and returns any changes.
        /// </summary>
        /// <param name="document">Document to format.</param>
        /// <param name="tree">Tree associated with the document to format.</param>
        /// <param name="text">Text of the document, if changed then corresponding value of this parameter 
        /// is updated.</param>
        /// <param name="span">Range of text to search node to format.</param>
        /// <param name="useSpaces">true to use space characters when formatting, otherwise false.</param>
        /// <param name="spacesInTab">Number of spaces in tab character.</param>
        /// <returns>Changes in text of the specified document.</returns>
        protected virtual IEnumerable<TextChange> SmartFormat(
            Document document,
            SyntaxTree tree,
            ref SourceText text,
            Microsoft.CodeAnalysis.Text.TextSpan span,
            bool useSpaces,
            int spacesInTab)
        {
            if (!this.UseFormattService)
            {
                var root = tree.GetRoot();
                // Direct path: the span is formatted on the syntax root, then diffed against the
                // original document to get text changes, and text is updated to the formatted
                // text.
                var opt = this.GetFormatOptions(this.roslynSolution.Workspace.Options, root, useSpaces, spacesInTab);
                var newRoot = Formatter.Format(root, span, this.roslynSolution.Workspace, opt);

                var newDocument = this.CreateFormattedDocument(document, newRoot, span, useSpaces, spacesInTab);
                var resultChanges = newDocument.GetTextChangesAsync(document).Result;
                text = newDocument.GetTextAsync().Result;
                return resultChanges;
            }
            else
            {
                var resultChanges = this.FormatChanges(document, tree, ref text, span, useSpaces, spacesInTab);
                return resultChanges;
            }
        }

        /// <summary>
        /// Searches for a node that represents specified range and if node is found then trys to format
        /// this node and returns any changes.
        /// </summary>
        /// <param name="document">Document to format.</param>
        /// <param name="tree">Tree associated with the document to format.</param>
        /// <param name="text">Text of the document, if changed then corresponding value of this parameter 
        /// is updated.</param>
        /// <param name="span">Range of text to search node to format.</param>
        /// <param name="useSpaces">true to use space characters when formatting, otherwise false.</param>
        /// <param name="spacesInTab">Number of spaces in tab character.</param>
        /// <returns>Changes in text of the specified document.</returns>
        protected virtual IEnumerable<TextChange> FormatChanges(
            Document document,
            SyntaxTree tree,
            ref SourceText text,
            Microsoft.CodeAnalysis.Text.TextSpan span,
            bool useSpaces,
            int spacesInTab)
        {
            var preprocessChanges = this.PreProcessFormatChanges(document, tree, text, span);
            if (preprocessChanges != null && preprocessChanges.Any())
            {
                // Preprocessing edits are applied first and the tree is reparsed, so the formatter
                // works on the edited text. span is not adjusted for these edits.
                var newText = text.WithChanges(preprocessChanges);
                tree = tree.WithChangedText(newText);
                var root = tree.GetRoot();
                var opt = this.GetFormatOptions(this.roslynSolution.Workspace.Options, root, useSpaces, spacesInTab);
                var e = Formatter.GetFormattedTextChanges(root, span, this.roslynSolution.Workspace, opt);

                if (e.Count != 0)
                {
                    var newText1 = newText.WithChanges(e);
                    
                    // Both sets are merged into one list against the original text; when
                    // formatting changes nothing, only the preprocessing changes are returned.
                    preprocessChanges = this.MergeChanges(newText1, preprocessChanges, e);
                    text = newText1;
                }
            }
            else
            {
                var root = tree.GetRoot();
                var opt = this.GetFormatOptions(this.roslynSolution.Workspace.Options, root, useSpaces, spacesInTab);
                preprocessChanges = Formatter.GetFormattedTextChanges(root, span, this.roslynSolution.Workspace, opt);
                // Changes are returned relative to the original text, while text is moved on to
                // the formatted result for the caller's caret mapping.
                text = text.WithChanges(preprocessChanges);
            }

            return preprocessChanges;
        }

        /// <summary>
        /// Preprocess changes before passing them to Formatter.GetFormattedTextChanges method.
        /// </summary>
        /// <param name="document">Document to format.</param>
        /// <param name="tree">Tree associated with the document to format.</param>
        /// <param name="text">Text of the document.</param>
        /// <param name="span">Range of text to search node to format.</param>
        /// <returns>Preprocessed changes in text of the specified document.</returns>
        protected virtual IEnumerable<TextChange> PreProcessFormatChanges(Document document, SyntaxTree tree, SourceText text, Microsoft.CodeAnalysis.Text.TextSpan span)
        {
            return null;
        }

        /// <summary>
        /// Merges two sets of text changes.
        /// text, oldChanges, newChanges
        /// </summary>
        /// <param name="text">Text of the document.</param>
        /// <param name="oldChanges">First set of text changes.</param>
        /// <param name="newChanges">Second set of text changes.</param>
        /// <returns>Merged set of text changes.</returns>
        protected virtual IList<TextChange> MergeChanges(SourceText text, IEnumerable<TextChange> oldChanges, IEnumerable<TextChange> newChanges)
        {
            // With one set empty the other is returned as a list and no merge is done.
            if (!oldChanges.Any())
                return newChanges.ToList();
            if (!newChanges.Any())
                return oldChanges.ToList();
            return TextChangesExtensions.MergeChanges(text, oldChanges, newChanges);
        }

        /// <summary>
        /// Determins whether text change could be applied to specific tree.
        /// </summary>
        /// <param name="tree">Tree to check.</param>
        /// <param name="textChange">Text change to check.</param>
        /// <returns>true if text change could be applmied to tree, otherwise false.</returns>
        protected virtual bool IsValidChange(SyntaxTree tree, TextChange textChange)
        {
            return true;
        }

        /// <summary>
        /// Determins whether text change could be applied to the text between two points.
        /// </summary>
        /// <param name="linePos">Line position span of text change.</param>
        /// <param name="start">Start of range to test.</param>
        /// <param name="end">End of range to test.</param>
        /// <returns>true if text change could be applmied to text, otherwise false.</returns>
        protected virtual bool IsValidChange(FileLinePositionSpan linePos, System.Drawing.Point start, System.Drawing.Point end)
        {
            // A range inside a single line accepts only changes whose lines cover that line; a
            // range over several lines accepts every change.
            if (start.Y == end.Y)
            {
                return linePos.StartLinePosition.Line <= start.Y &&
                    linePos.EndLinePosition.Line >= end.Y;
            }
            else
            {
                return true;
            }
        }

        /// <summary>
        /// Determins whether text change could be applied to the text.
        /// </summary>
        /// <param name="linePos">Line position span of text change.</param>
        /// <param name="span">Span to test.</param>
        /// <returns>true if text change could be applmied to text, otherwise false.</returns>
        protected virtual bool IsValidChange(FileLinePositionSpan linePos, Microsoft.CodeAnalysis.Text.TextSpan span)
        {
            return true;
        }

        /// <summary>
        /// Creates a new document with specified document root.
        /// </summary>
        /// <param name="document">Document text of which is to be replaced.</param>
        /// <param name="newRoot">New root to set.</param>
        /// <param name="span">Range of text to format.</param>
        /// <param name="useSpaces">true to use space characters when formatting, otherwise false.</param>
        /// <param name="spacesInTab">Number of spaces in tab character.</param>
        /// <returns>A new document with new text.</returns>
        protected virtual Document CreateFormattedDocument(Document document, SyntaxNode newRoot, Microsoft.CodeAnalysis.Text.TextSpan span, bool useSpaces, int spacesInTab)
        {
            return document.WithSyntaxRoot(newRoot);
        }

        /// <summary>
        /// Determines whether the specified syntax node can be used as indent node.
        /// </summary>
        /// <param name="node">Node to check.</param>
        /// <param name="pos">Position in the document.</param>
        /// <returns>true if node can be used as indent node, otherwise false.</returns>
        protected virtual bool IsIndentNode(SyntaxNode node, int pos)
        {
            if (this.IsBlockNode(node, pos))
            {
                // A block node counts only when it contains pos, with its end excluded, so a
                // position right after a closing brace goes to the outer block.
                if (node.Span.Start <= pos)
                {
                    return node.Span.End > pos;
                }
            }

            return false;
        }

        /// <summary>
        /// Determines whether the specified syntax token can be used as indent token.
        /// </summary>
        /// <param name="token">Token to check.</param>
        /// <param name="pos">Position in the document.</param>
        /// <returns>true if token can be used as indent token, otherwise false.</returns>
        protected virtual bool IsIndentToken(SyntaxToken token, int pos)
        {
            return false;
        }

        /// <summary>
        /// Determines whether the specified syntax node contains statements.
        /// </summary>
        /// <param name="node">Node to check.</param>
        /// <returns>true if node contains statements, otherwise false.</returns>
        protected virtual bool IsBlockSyntax(SyntaxNode node)
        {
            return false;
        }

        /// <summary>
        /// Determines whether the specified node is valid for smart formatting.
        /// </summary>
        /// <param name="node">Node to check.</param>
        /// <param name="pos">Position in the document.</param>
        /// <returns>true if valid, otherwise false.</returns>
        protected virtual bool IsBlockNode(SyntaxNode node, int pos)
        {
            return false;
        }

        /// <summary>
        /// Determines whether the specified token is used to close block code.
        /// </summary>
        /// <param name="token">Code token to check.</param>
        /// <param name="pos">Position of token.</param>
        /// <returns>true if token is close token, otherwise false.</returns>
        protected virtual bool IsCloseToken(SyntaxToken token, int pos)
        {
            return false;
        }

        /// <summary>
        /// Determines whether the specified syntax node can be used to store statements.
        /// </summary>
        /// <param name="node">A node to test.</param>
        /// <returns>true if specified node can be used as parent of statements, otherwise false.</returns>
        protected virtual bool IsSyntaxBlockNode(SyntaxNode node)
        {
            return false;
        }

        /// <summary>
        /// Gets syntax node that is a block node for the specified node.
        /// </summary>
        /// <param name="node">Parent of the block node or node itself.</param>
        /// <returns>Syntax node that is a block node for the specified node, or null.</returns>
        protected virtual SyntaxNode GetBlockNode(SyntaxNode node)
        {
            // Walks up from the node itself; null when nothing up to the root is a block.
            for (; node != null; node = node.Parent)
            {
                if (this.IsSyntaxBlockNode(node))
                    return node;
            }

            return null;
        }

        /// <summary>
        /// Determines whether the specified syntax node is a declaration node.
        /// </summary>
        /// <param name="node">Node to check.</param>
        /// <returns>true if node is a declaration node, otherwise false.</returns>
        protected virtual bool IsDeclarationNode(ref SyntaxNode node)
        {
            return false;
        }

        /// <summary>
        /// Gets node name.
        /// </summary>
        /// <param name="node">Syntax node.</param>
        /// <returns>Text of the node without leading and trailing white space.</returns>
        protected virtual string GetNodeName(SyntaxNode node)
        {
            return node.GetText(null).ToString().Trim();
        }

        /// <summary>
        /// Determines whether the specified code node can be used as content divider 
        /// (the content above and below the divider can be parsed independently).
        /// </summary>
        /// <param name="node">Code node to check.</param>
        /// <returns>True if the specified code node can be used as content divider,
        ///             otherwise false.</returns>
        protected virtual bool IsContentDivider(SyntaxNode node)
        {
            return false;
        }

        private CompletionTrigger GetCompletionTrigger(char triggerChar)
        {
            if (triggerChar != 0)
            {
                return CompletionTrigger.CreateInsertionTrigger(triggerChar);
            }

            // The trigger for an explicit invoke is read by reflection from a static field named
            // "Invoke", falling back to "Default"; if neither exists GetValue is called on null
            // and throws.
            var fieldInfo = typeof(CompletionTrigger).GetField("Invoke");
            if (fieldInfo != null)
                return (CompletionTrigger)fieldInfo.GetValue(null);

            fieldInfo = typeof(CompletionTrigger).GetField("Default");
            return (CompletionTrigger)fieldInfo.GetValue(null);
        }

        private string FormatHTMLText(string text)
        {
            return text.Replace("<", "&lt;").Replace(">", "&gt;");
        }

        /// <summary>
        /// Gets the number of pending updates.
        /// </summary>
        public int UpdateCount
        {
            get
            {
                if (this.roslynSolution == null)
                    return 0;

                return this.roslynSolution.UpdateCount;
            }
        }

        /// <summary>
        /// Increments UpdateCount property value.
        /// </summary>
        /// <returns>The value of UpdateCount property.</returns>
        public virtual int BeginUpdate()
        {
            if (this.roslynSolution == null)
                return 0;

            return this.roslynSolution.BeginUpdate();
        }

        /// <summary>
        /// Decrements UpdateCount property value.
        /// </summary>
        /// <returns>The value of UpdateCount property.</returns>
        public virtual int EndUpdate()
        {
            if (this.roslynSolution == null)
                return 0;

            return this.roslynSolution.EndUpdate();
        }

        /// <summary>
        /// Sets UpdateCount value to 1.
        /// </summary>
        /// <returns>The value of UpdateCount before method call.</returns>
        public int DisableUpdate()
        {
            if (this.roslynSolution == null)
                return 0;

            return this.roslynSolution.DisableUpdate();
        }

        /// <summary>
        /// Sets UpdateCount value to 0.
        /// </summary>
        /// <returns>The value of UpdateCount before method call.</returns>
        public int EnableUpdate()
        {
            if (this.roslynSolution == null)
                return 0;

            return this.roslynSolution.EnableUpdate();
        }

        /// <summary>
        /// Updates all callers if UpdateCount property value is 0.
        /// </summary>
        public void Update()
        {
            if (this.roslynSolution != null)
                this.roslynSolution.Update();
        }
    }
}
