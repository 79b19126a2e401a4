using System.Collections.Generic;
using System.Linq;
using Nethereum.Web3;
using Nethereum.Web3.Accounts;
using mimevel.common;
using mimevel.common.Exceptions;

namespace mimevel.crypto
{
    /// <summary>
    /// The kind of blockchain a chain belongs to.
    /// </summary>
    public class clChainProject
    {
        public enum BlockchainTech
        {
            ethereum
        }

        public string Name { get; }
        public BlockchainTech Tech { get; }

        public clChainProject(string name, BlockchainTech tech)
        {
            Name = name;
            Tech = tech;
        }
    }

    /// <summary>
    /// One EVM chain the wallets and contracts work on: its id, its explorer links and the node
    /// that calls go to. The node's URL is the setting "EthereumRpc_" plus the chain name, and for
    /// archive reads "EthereumArchiveRpc_" plus the name, which falls back to the first.
    /// </summary>
    public class clChain
    {
        private static readonly clChainProject Ethereum = new clChainProject("Ethereum", clChainProject.BlockchainTech.ethereum);
        private static readonly clChainProject Polygon = new clChainProject("Polygon", clChainProject.BlockchainTech.ethereum);

        private static readonly List<clChain> Chains = new List<clChain>
        {
            new clChain("ethereum", "ETH", 1, true, Ethereum, "https://etherscan.io/"),
            new clChain("sepolia", "SEP", 11155111, false, Ethereum, "https://sepolia.etherscan.io/"),
            new clChain("polygon", "POL", 137, true, Polygon, "https://polygonscan.com/"),
            new clChain("amoy", "AMOY", 80002, false, Polygon, "https://amoy.polygonscan.com/"),
        };

        private clChain(string name, string currencySymbol, long chainId, bool isMainNet, clChainProject project, string explorer)
        {
            Name = name;
            CurrencySymbol = currencySymbol;
            EthereumChainId = chainId;
            IsMainNet = isMainNet;
            Project = project;
            AddressTrackerUrl = explorer + "address/{0}";
            TokenTrackerUrl = explorer + "token/{0}";
            TransTrackerUrl = explorer + "tx/{0}";
        }

        public string Name { get; }
        public string CurrencySymbol { get; }
        public long? EthereumChainId { get; }
        public bool IsMainNet { get; }
        public bool IsTestnet => !IsMainNet;
        public bool IsDeprecated { get; }
        public clChainProject Project { get; }
        /// <summary>Token sale providers that can deploy on this chain.</summary>
        public string[] ProviderSupport { get; } = { "mimevel", "cashlink" };
        /// <summary>Explorer link templates; {0} takes the address or transaction hash.</summary>
        public string AddressTrackerUrl { get; }
        public string TokenTrackerUrl { get; }
        public string TransTrackerUrl { get; }

        public static List<clChain> GetChains() => Chains.ToList();

        /// <summary>
        /// Finds a chain by its name or currency symbol, in any letter case; null when none fits.
        /// </summary>
        public static clChain GetChainByNameOrCurrencySymbol(string nameOrSymbol)
        {
            return Chains.FirstOrDefault(c => string.Equals(c.Name, nameOrSymbol, System.StringComparison.OrdinalIgnoreCase)
                || string.Equals(c.CurrencySymbol, nameOrSymbol, System.StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// The URL of the node for this chain from the settings; archive reads may use a node of
        /// their own.
        /// </summary>
        public string GetRpcAddress(bool archive)
        {
            string url = archive ? mdCommonTypes.MakeText(Globals.Settings?.GetMimevelSetting("EthereumArchiveRpc_" + Name)) : "";
            if (string.IsNullOrEmpty(url)) url = mdCommonTypes.MakeText(Globals.Settings?.GetMimevelSetting("EthereumRpc_" + Name));
            if (string.IsNullOrEmpty(url)) throw new MimevelException("No node address (setting EthereumRpc_" + Name + ") for chain " + Name);
            return url;
        }

        /// <summary>
        /// A Web3 on this chain's node that signs with the account; without an account it can only
        /// read.
        /// </summary>
        public Web3 GetWeb3(Account account, bool archive = false)
        {
            return account == null ? new Web3(GetRpcAddress(archive)) : new Web3(account, GetRpcAddress(archive));
        }

        public override string ToString() => Name;
    }
}
