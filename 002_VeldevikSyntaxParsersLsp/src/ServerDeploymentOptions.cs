using System;

namespace Veldevik.Syntax.Parsers.Lsp
{
    /// <summary>
    /// Specifies LSP server's deployment options.
    /// </summary>
    public class ServerDeploymentOptions
    {
        /// <summary>
        /// Holds the enum's default value until Mode is assigned, so an options object that is
        /// never configured resolves through whichever mode that default is.
        /// </summary>
        private ServerDeploymentMode mode;
        private string? applicationDefinedServerDirectory;
        private string? embeddedDeploymentTargetPath;
        /// <summary>
        /// Queried on every effective setter call; the options object never caches connection
        /// state, so the rule tracks the live connection.
        /// </summary>
        private Func<bool> isConnectedToServer;

        /// <summary>
        /// Initializes a new instance of the <see cref="ServerDeploymentOptions"/> class.
        /// </summary>
        public ServerDeploymentOptions(Func<bool> isConnectedToServer)
        {
            if (isConnectedToServer == null)
            {
                throw new ArgumentNullException(nameof(isConnectedToServer));
            }

            // Kept so every setter can refuse changes once a server connection exists, since later
            // changes would not reach a server already started.
            this.isConnectedToServer = isConnectedToServer;
        }

        public ServerDeploymentMode Mode
        {
            get => mode;
            set
            {
                // Assigning the current value is a no-op even after connecting, so re-applying
                // identical settings never throws.
                if (mode == value)
                    return;
                // The connection check runs only for real changes; it comes after the equality
                // test so that test stays cheap and harmless.
                if (isConnectedToServer())
                {
                    throw new Exception($"Setting ServerDeploymentOptions.{nameof(Mode)} " +
                        "property is allowed only before the connection to LSP server has been made. " +
                        "Please set this property earlier in the initialization process.");
                }

                mode = value;
            }
        }

        /// <summary>
        /// In <see cref="ServerDeploymentMode.ApplicationDefined"/> mode,
        /// this property is used to locate the server.
        /// </summary>
        public string? ApplicationDefinedServerDirectory
        {
            get => applicationDefinedServerDirectory;

            // Setting this property is allowed only before the connection to LSP server
            // has been made. Enforce this invariant.
            set
            {
                // Equal values, including null to null, return early and never trip the connection
                // check.
                if (applicationDefinedServerDirectory == value)
                    return;

                if (isConnectedToServer())
                {
                    throw new Exception($"Setting {nameof(ServerDeploymentOptions)}" +
                        $".{nameof(ApplicationDefinedServerDirectory)} property is allowed " +
                        $"only before the connection to LSP server has been made. " +
                        $"Please set this property earlier in the initialization process.");
                }

                applicationDefinedServerDirectory = value;
            }
        }


        /// <summary>
        /// If this value is non-empty, the LSP packages will be unpacked to this directory
        /// and used from there. Otherwise an application-specific directory under the user's
        /// local data directory will be created.
        /// </summary>
        public string? EmbeddedDeploymentTargetDirectory
        {
            get => embeddedDeploymentTargetPath;

            // Setting this property is allowed only before the connection to LSP server
            // has been made. Enforce this invariant.
            set
            {
                // Same rule as the other setters: an unchanged value is accepted at any time.
                if (embeddedDeploymentTargetPath == value)
                    return;

                if (isConnectedToServer())
                {
                    throw new Exception($"Setting {nameof(ServerDeploymentOptions)}" +
                        $".{nameof(EmbeddedDeploymentTargetDirectory)} property is allowed " +
                        $"only before the connection to LSP server has been made. " +
                        $"Please set this property earlier in the initialization process.");
                }

                embeddedDeploymentTargetPath = value;
            }
        }
    }
}
