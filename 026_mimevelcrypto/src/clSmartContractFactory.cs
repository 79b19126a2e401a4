using System.Diagnostics;
using System.Linq;
using System.Text.RegularExpressions;
using Nethereum.Hex.HexTypes;
using Nethereum.RPC.Eth.DTOs;
using Newtonsoft.Json.Linq;
using mimevel.common;
using mimevel.common.Exceptions;

namespace mimevel.crypto
{
    /// <summary>
    /// Compiles a Solidity source and deploys it from a wallet. The compiler is the program named
    /// by the setting "SolidityCompiler" (solc, or solcjs from the npm package solc, the default),
    /// called with its standard JSON interface.
    /// </summary>
    public class clSmartContractFactory
    {
        private readonly clWallet wallet;
        private readonly string code;

        public clSmartContractFactory(clWallet wallet, string code)
        {
            this.wallet = wallet;
            this.code = code;
        }

        internal string Kind { get; set; }
        public string Abi { get; private set; }
        public string Bytecode { get; private set; }
        public GasResult Gas { get; private set; }
        public clSmartContract Contract { get; private set; }

        /// <summary>
        /// Compiles the source; the last contract declared in it is the one deployed.
        /// </summary>
        public void CompileContract()
        {
            var input = new JObject
            {
                ["language"] = "Solidity",
                ["sources"] = new JObject { ["contract.sol"] = new JObject { ["content"] = code } },
                ["settings"] = new JObject { ["optimizer"] = new JObject { ["enabled"] = true }, ["outputSelection"] = JObject.Parse("{'*':{'*':['abi','evm.bytecode.object']}}") }
            };
            string compiler = mdCommonTypes.MakeText(Globals.Settings?.GetMimevelSetting("SolidityCompiler"));
            var start = new ProcessStartInfo(string.IsNullOrEmpty(compiler) ? "solcjs" : compiler, "--standard-json")
            {
                UseShellExecute = false,
                RedirectStandardInput = true,
                RedirectStandardOutput = true
            };
            string output;
            using (var process = Process.Start(start))
            {
                process.StandardInput.Write(input.ToString());
                process.StandardInput.Close();
                output = process.StandardOutput.ReadToEnd();
                process.WaitForExit();
            }
            var result = JObject.Parse(output.Substring(output.IndexOf('{')));
            var errors = result["errors"]?.Where(e => (string)e["severity"] == "error").Select(e => (string)e["formattedMessage"]).ToArray();
            if (errors != null && errors.Length > 0) throw new MimevelException("Solidity compilation failed: " + string.Join("\n", errors));
            string name = Regex.Matches(code, @"^\s*contract\s+(\w+)", RegexOptions.Multiline).Cast<Match>().Last().Groups[1].Value;
            var contract = result["contracts"]["contract.sol"][name];
            Abi = contract["abi"].ToString(Newtonsoft.Json.Formatting.None);
            Bytecode = "0x" + (string)contract["evm"]["bytecode"]["object"];
        }

        /// <summary>
        /// Estimates the deployment's gas on the node and prices it.
        /// </summary>
        public void EstimateContract()
        {
            var estimate = clWalletTools.CallHelper(wallet.GetWeb3().Eth.DeployContract.EstimateGasAsync(Abi, Bytecode, wallet.Address));
            Gas = new GasResult(estimate.Value, wallet.Chain);
        }

        /// <summary>
        /// Signs the deployment without sending it. The contract's address follows from the
        /// wallet's address and the nonce; without a nonce the wallet's next one is taken.
        /// </summary>
        public string CreateOfflineDeploymentSignature(ulong? nonce, out string precomputedAddress, out string deployData)
        {
            ulong n = nonce ?? wallet.GetNextNonce();
            deployData = Bytecode;
            var trans = new TransactionInput
            {
                From = wallet.Address,
                Data = deployData,
                Gas = Gas.Gas,
                GasPrice = Gas.GasPriceWei,
                Value = new HexBigInteger(0),
                Nonce = new HexBigInteger(n),
                ChainId = new HexBigInteger(wallet.Chain.EthereumChainId.Value)
            };
            precomputedAddress = wallet.GetContractAddress((uint)n);
            return wallet.SignTransaction(trans);
        }

        /// <summary>
        /// The contract at the address, with the ABI compiled here.
        /// </summary>
        public clSmartContract RegisterDeployedContract(string address)
        {
            Contract = new clSmartContract(wallet, Kind, address, Abi, null);
            return Contract;
        }

        /// <summary>
        /// Waits until the transaction ("chain:hash" or a bare hash, then looked for on every chain
        /// with a node) has a receipt; false after the timeout.
        /// </summary>
        public static bool WaitForTransaction(string transactionID, int timeoutSeconds)
        {
            var parts = transactionID.Split(new[] { ':', '_' }, 3);
            string hash = parts.Length > 1 ? parts[1] : parts[0];
            var chains = parts.Length > 1 ? new[] { clChain.GetChainByNameOrCurrencySymbol(parts[0]) } : clChain.GetChains().ToArray();
            var deadline = DateTime.Now.AddSeconds(timeoutSeconds);
            do
            {
                foreach (var chain in chains)
                {
                    try
                    {
                        if (clWalletTools.CallHelper(chain.GetWeb3(null).Eth.Transactions.GetTransactionReceipt.SendRequestAsync(hash)) != null) return true;
                    }
                    catch (MimevelException)
                    {
                        // no node for this chain in the settings
                    }
                }
                System.Threading.Thread.Sleep(2000);
            } while (DateTime.Now < deadline);
            return false;
        }
    }
}
