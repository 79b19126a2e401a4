using System.Text.Json;
using TextMateSharp.Grammars;
using TextMateSharp.Internal.Themes.Reader;
using TextMateSharp.Registry;
using TextMateSharp.Themes;

namespace Veldevik.Syntax.Parsers.TextMate
{
    /// <summary>
    /// Represents a TextMate language definition.
    /// </summary>
    public class LanguageDefinition
    {
        /// <summary>
        /// Each field is replaced independently by the load methods, so a theme and a grammar may
        /// come from different sources.
        /// </summary>
        private Theme? theme;
        private IRawTheme? rawTheme;
        private IGrammar? grammar;
        private Language? language;
        private GrammarDefinition? grammarDefinition;

        /// <summary>
        /// Gets the UI theme for this language definition.
        /// </summary>
        public Theme? Theme => theme;

        /// <summary>
        /// Gets the raw theme information that has been used to define <see cref="Theme"/>.
        /// </summary>
        public IRawTheme? RawTheme => rawTheme;

        /// <summary>
        /// Gets the grammar definition for the language.
        /// </summary>
        public IGrammar? Grammar => grammar;

        /// <summary>
        /// Gets the language definition.
        /// </summary>
        public Language? Language => language;

        /// <summary>
        /// Gets the grammar definition.
        /// </summary>
        public GrammarDefinition? GrammarDefinition => grammarDefinition;

        /// <summary>
        /// Gets the library configuration that defines language elements and tokens.
        /// </summary>
        public LanguageConfiguration? Configuration => language?.Configuration;

        /// <summary>
        /// Gets the library snippets, abbreviations and macros.
        /// </summary>
        public LanguageSnippets? Snippets => grammarDefinition?.LanguageSnippets;

        /// <summary>
        /// Gets the dictionary of theme colors.
        /// </summary>
        /// <remarks>
        /// The keys are in the format "{scopeName}.{colorName}".
        /// </remarks>
        public IDictionary<string, object>? ThemeColors => rawTheme
            as IDictionary<string, object>;

        /// <summary>
        /// Gets the array of punctuation pairs that define brackets.
        /// </summary>
        /// <remarks>
        /// Each item contains an array of two elements: the first one represents
        /// the opening bracket, the second one represents the closing bracket.
        /// </remarks>
        public IList<string>[]? Brackets => language?.Configuration?.Brackets;

        /// <summary>
        /// Loads a theme by its name.
        /// </summary>
        /// <param name="themeName">
        /// The theme name as defined in the TextMateSharp assembly (e.g. Dark+).
        /// </param>
        public void LoadTheme(ThemeName themeName)
        {
            // The registry reads its theme from these options, so the theme object and the raw
            // theme both describe the same named theme.
            var options = new RegistryOptions(themeName.ToRegistryTheme());
            var registry = new Registry(options);
            theme = registry.GetTheme();
            rawTheme = options.GetDefaultTheme();
        }

        /// <summary>
        /// Loads a grammar by its extension (including dot, e.g. ".json").
        /// </summary>
        /// <param name="extension">
        /// The extension of of the text file, including dot.
        /// </param>
        public void LoadGrammar(string extension)
        {
            // The theme passed here only satisfies the registry constructor; this method never
            // sets the theme fields.
            var options = new RegistryOptions(TextMateSharp.Grammars.ThemeName.Dark);
            var registry = new Registry(options);
            // When the extension maps to a language, its scope is resolved by language ID;
            // otherwise the scope is looked up from the extension directly.
            Language? lang = options.GetLanguageByExtension(extension);
            string? scopeName = lang != null
                ? options.GetScopeByLanguageId(lang.Id)
                : options.GetScopeByExtension(extension);
            grammar = registry.LoadGrammar(scopeName);
            // The language is looked up again so that a failed lookup leaves it null, which also
            // clears the grammar definition below.
            language = options.GetLanguageByExtension(extension);
            if (language != null)
            {
                // The definition is matched to the language ID by name, ignoring case; with no
                // match it becomes null.
                grammarDefinition = options.GetAvailableGrammarDefinitions().Where(
                    x => string.Compare(x.Name, language.Id, true) == 0).FirstOrDefault();
            }
            else grammarDefinition = null;
        }

        /// <summary>
        /// Loads the grammar definition from the specified JSON file path.
        /// </summary>
        /// <param name="path">
        /// The file path of the JSON file representing the grammar.
        /// </param>
        /// <returns>
        /// <see langword="true"/> if the grammar definition was successfully
        /// loaded, <see langword="false"/> otherwise.
        /// </returns>
        public bool LoadGrammarFromPath(string path)
        {
            // Load the grammar definition from the specified JSON file:
            GrammarDefinition? grammarDefinition = LoadGrammarDefinitionPath(path);

            // Check if the grammar definition is not null and contains grammar:
            IGrammar? grammar = null;
            // Only the first grammar contributed by the definition is used; any further grammars
            // are ignored.
            if (grammarDefinition != null)
            {
                // Get the path to the grammar:
                var defn = grammarDefinition.Contributes.Grammars.FirstOrDefault();
                if (defn != null)
                {
                    // The grammar path in the definition is relative to the folder of the
                    // definition file.
                    string? grammarPath = Path.Combine(Path.GetDirectoryName(path)!, defn.Path);

                    // Create registry options and grammar registry:
                    RegistryOptions options = new(TextMateSharp.Grammars.ThemeName.Dark);
                    Registry registry = new(options);

                    // Load grammar synchronously from the grammar path:
                    grammar = registry.LoadGrammarFromPathSync(grammarPath, 0, null);
                }
            }

            // Check if both grammar and definition are not null; update them
            // accordingly and return true or false if they are present or not:
            if (grammar != null && grammarDefinition != null)
            {
                // Fields change only when both parts loaded, so a failed call leaves any earlier
                // grammar in place; the language field is never updated here.
                this.grammar = grammar;
                this.grammarDefinition = grammarDefinition;
                return true;
            }
            return false;
        }

        /// <summary>
        /// Loads a theme from the specified path.
        /// </summary>
        /// <param name="path">
        /// The file path of the JSON file representing the theme.
        /// </param>
        /// <param name="options">
        /// The registration options for the theme, or null to
        /// use the defaults.
        /// </param>
        /// <returns>
        /// <see langword="true"/> if the theme is successfully loaded from the specified path,
        /// otherwise <see langword="false"/>.
        /// </returns>
        /// <remarks>
        /// This method loads a <see cref="Theme"/> from the file at the specified file path.
        /// If <see cref="IRegistryOptions"/> is not passed, the default will be used.
        /// </remarks>
        public bool LoadThemeFromPath(string path, IRegistryOptions? options = null)
        {
            // Any failure, including a missing or unreadable file, is reported as false rather
            // than thrown.
            try
            {
                using Stream stream = new FileStream(path, FileMode.Open,
                    FileAccess.Read, FileShare.ReadWrite);
                // The file is opened with shared read/write access so that a theme held open by
                // another process can still be read.
                return LoadThemeFromStream(stream, options);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Loads a theme from a stream.
        /// </summary>
        /// <param name="stream">
        /// The stream representing the theme.
        /// </param>
        /// <param name="options">
        /// The registration options for the theme, or null to
        /// use the defaults.
        /// </param>
        /// <returns>
        /// <see langword="true"/> if the theme was successfully loaded, otherwise <see langword="false"/>.
        /// </returns>
        /// <remarks>
        /// This method loads a <see cref="Theme"/> from the specified <see cref="Stream"/> instance.
        /// If <see cref="IRegistryOptions"/> is not passed, the default will be used.
        /// </remarks>
        public bool LoadThemeFromStream(Stream stream, IRegistryOptions? options = null)
        {
            try
            {
                // Without options, Dark+ settings are used when building the theme from the raw
                // data.
                options ??= new RegistryOptions(TextMateSharp.Grammars.ThemeName.DarkPlus);

                using StreamReader reader = new(stream);
                // The raw theme is assigned before the theme is built, so if building fails the
                // method returns false but the raw theme already holds the new data.
                rawTheme = ThemeReader.ReadThemeSync(reader);
                theme = Theme.CreateFromRawTheme(rawTheme, options);
                return true;
            }
            catch
            {
                // Read and parse errors of any kind are turned into false.
                return false;
            }
        }

        /// <summary>
        /// Loads the grammar definition from the specified path.
        /// </summary>
        /// <param name="path">
        /// The path to the grammar definition file.
        /// </param>
        /// <returns>
        /// The loaded <see cref="GrammarDefinition"/> object, or
        /// <see langword="null"/> if the grammar definition could not be loaded.
        /// </returns>
        protected GrammarDefinition? LoadGrammarDefinitionPath(string path)
        {
            // Check if the file exists
            if (!File.Exists(path))
                return null; // Return null if the file does not exist

            using Stream stream = new FileStream(path, FileMode.Open,
                    FileAccess.Read, FileShare.ReadWrite);

            // Trailing commas and comments are accepted because these definition files are
            // commonly written by hand in relaxed JSON.
            GrammarDefinition? result = JsonSerializer.Deserialize<GrammarDefinition>(
            stream, new JsonSerializerOptions
            {
                AllowTrailingCommas = true, // Allow trailing commas in the JSON
                ReadCommentHandling = JsonCommentHandling.Skip // Skip comments while reading the JSON
            });

            // Load the language configuration if a language is specified:
            Language? language = result?.Contributes?.Languages?.FirstOrDefault();
            // Only the first contributed language is configured; its configuration file is
            // resolved relative to the definition file.
            if (language != null)
            {
                var fileConfig = Path.Combine(Path.GetDirectoryName(path)!, language.ConfigurationFile);
                language.Configuration = LoadLanguageConfigurationFromPath(fileConfig);
            }

            // Load the snippets if a snippets file is specified:
            Snippet? snippets = result?.Contributes?.Snippets?.FirstOrDefault();
            if (snippets != null)
            {
                var fileSnippets = Path.Combine(Path.GetDirectoryName(path)!, snippets.Path);
                // Only the first snippets entry is loaded; its path is also relative to the
                // definition file's folder.
                result!.LanguageSnippets = LoadSnippetsFromPath(fileSnippets);
            }

            // Null for a literal JSON null; malformed JSON throws out of this method rather than
            // returning null.
            return result;
        }

        /// <summary>
        /// Loads the language configuration from the specified <paramref name="path"/>.
        /// </summary>
        /// <param name="path">
        /// The path to the JSON file containing the language configuration.
        /// </param>
        /// <returns>
        /// The language configuration loaded from the specified <paramref name="path"/>, or
        /// <see langword="null"/> if the file does not exist or deserialization fails.
        /// </returns>
        protected LanguageConfiguration? LoadLanguageConfigurationFromPath(string path)
        {
            // A missing file returns null; malformed content throws a JsonException from the
            // deserializer.
            if (!File.Exists(path))
                return null;
            using Stream stream = new FileStream(path, FileMode.Open,
                    FileAccess.Read, FileShare.ReadWrite);
            return JsonSerializer.Deserialize<LanguageConfiguration>(
            stream, new JsonSerializerOptions
            {
                AllowTrailingCommas = true,
                ReadCommentHandling = JsonCommentHandling.Skip
            });
        }

        /// <summary>
        /// Loads the language snippets from the specified file path.
        /// </summary>
        /// <param name="path">
        /// The file path to the JSON file containing the language snippets.
        /// </param>
        /// <returns>
        /// The loaded <see cref="LanguageSnippets"/> object, or
        /// <see langword="null"/> if the file does not exist or
        /// deserialization fails.
        /// </returns>
        protected LanguageSnippets? LoadSnippetsFromPath(string path)
        {
            // A missing file returns null; malformed content throws a JsonException from the
            // deserializer.
            if (!File.Exists(path))
                return null;
            using Stream stream = new FileStream(path, FileMode.Open,
                    FileAccess.Read, FileShare.ReadWrite);
            return JsonSerializer.Deserialize<LanguageSnippets>(
            stream, new JsonSerializerOptions
            {
                AllowTrailingCommas = true,
                ReadCommentHandling = JsonCommentHandling.Skip
            });
        }
    }
}
