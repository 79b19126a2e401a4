using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Numerics;
using System.Reflection;
using Nethereum.ABI.FunctionEncoding.Attributes;
using Nethereum.Contracts;
using Nethereum.Hex.HexConvertors.Extensions;
using Nethereum.Hex.HexTypes;
using Nethereum.RPC.Eth.DTOs;
using Nethereum.Util;
using Nethereum.Web3;
using mimevel.common.Exceptions;

namespace mimevel.crypto
{
    /// <summary>
    /// A deployed contract on the caller's chain, read and written through its ABI. The ABI of a
    /// kind ("erc20", "trader", "dexrouter", "timestamp") ships as the resource
    /// ethereum/abi/KIND.json; a contract compiled here uses the compiler's ABI.
    /// </summary>
    public class clSmartContract
    {
        /// <summary>Blocks searched back from the newest one by GetChainLog.</summary>
        private const int ChainLogBlocks = 1000;

        public clWallet Caller { get; }
        public string Address { get; }
        protected string Kind { get; }
        protected string Abi { get; }
        protected Func<string, object> SettingsProvider { get; }

        public clSmartContract(clWallet caller, string kind, string address, Func<string, object> settingsProvider)
            : this(caller, kind, address, GetCode("ethereum/abi/" + kind + ".json"), settingsProvider)
        {
        }

        public clSmartContract(clSmartContract contract)
            : this(contract.Caller, contract.Kind, contract.Address, contract.Abi, contract.SettingsProvider)
        {
        }

        internal clSmartContract(clWallet caller, string kind, string address, string abi, Func<string, object> settingsProvider)
        {
            Caller = caller;
            Kind = kind;
            Address = address;
            Abi = abi;
            SettingsProvider = settingsProvider;
        }

        private Function GetFunction(string name) => Caller.GetWeb3().Eth.GetContract(Abi, Address).GetFunction(name);

        public T Read<T>(string name) => ReadByName<T>(name);

        public T ReadByName<T>(string name, params object[] args) => clWalletTools.CallHelper(GetFunction(name).CallAsync<T>(args));

        public BigInteger ReadByNameBigInteger(string name, params object[] args) => ReadByName<BigInteger>(name, args);

        /// <summary>
        /// Signs the call with the caller's wallet and sends it; returns "chain:hash".
        /// </summary>
        public string WriteByName(string name, params object[] args)
        {
            return Caller.SendTransactionRaw(CreateOfflineSignatureEx(Caller, name, null, out _, out _, args));
        }

        /// <summary>
        /// Signs a call of the function for the wallet without sending it. The gas is estimated on
        /// the node; without a nonce the wallet's next one is taken. The unsigned blob is the
        /// transaction before signing, as JSON.
        /// </summary>
        public string CreateOfflineSignatureEx(clWallet wallet, string name, ulong? nonce, out GasResult gas, out string unsignedBlob, params object[] args)
        {
            var function = GetFunction(name);
            var estimate = clWalletTools.CallHelper(function.EstimateGasAsync(wallet.Address, null, null, args));
            gas = new GasResult(estimate.Value, wallet.Chain);
            var trans = function.CreateTransactionInput(wallet.Address, gas.Gas, gas.GasPriceWei, new HexBigInteger(0), args);
            trans.Nonce = new HexBigInteger(nonce ?? wallet.GetNextNonce());
            trans.ChainId = new HexBigInteger(wallet.Chain.EthereumChainId.Value);
            unsignedBlob = Newtonsoft.Json.JsonConvert.SerializeObject(trans);
            return wallet.SignTransaction(trans);
        }

        /// <summary>
        /// Every event of the type that this contract logged, from the first block on.
        /// </summary>
        public List<EventLog<T>> GetLog<T>() where T : IEventDTO, new()
        {
            var ev = Caller.GetWeb3ForArchive().Eth.GetEvent<T>(Address);
            return clWalletTools.CallHelper(ev.GetAllChangesAsync(ev.CreateFilterInput(BlockParameter.CreateEarliest(), BlockParameter.CreateLatest())));
        }

        /// <summary>
        /// The events of the type that any contract on the wallet's chain logged in the latest blocks.
        /// </summary>
        public static List<EventLog<T>> GetChainLog<T>(clWallet wallet) where T : IEventDTO, new()
        {
            var web3 = wallet.GetWeb3ForArchive();
            var latest = clWalletTools.CallHelper(web3.Eth.Blocks.GetBlockNumber.SendRequestAsync()).Value;
            var from = new BlockParameter(new HexBigInteger(BigInteger.Max(0, latest - ChainLogBlocks)));
            var ev = web3.Eth.GetEvent<T>();
            return clWalletTools.CallHelper(ev.GetAllChangesAsync(ev.CreateFilterInput(from, BlockParameter.CreateLatest())));
        }

        /// <summary>
        /// True when the deployed code holds the function's selector, so contracts deployed from
        /// an older source are told apart.
        /// </summary>
        public bool HasFunction(string functionname)
        {
            var abi = Caller.GetWeb3().Eth.GetContract(Abi, Address).ContractBuilder.ContractABI;
            var function = abi.Functions.FirstOrDefault(f => f.Name == functionname);
            if (function == null) return false;
            var code = clWalletTools.CallHelper(Caller.GetWeb3().Eth.GetCode.SendRequestAsync(Address));
            return code.IndexOf(function.Sha3Signature, StringComparison.OrdinalIgnoreCase) >= 0;
        }

        /// <summary>
        /// Calls the contract with the call data; true when the call neither fails nor returns
        /// nothing.
        /// </summary>
        public static bool CheckIfFunctionIsAvailable(string chain, string address, string callData)
        {
            try
            {
                var web3 = new clWalletReadonly(chain).GetWeb3();
                var result = clWalletTools.CallHelper(web3.Eth.Transactions.Call.SendRequestAsync(new CallInput(callData, address)));
                return !string.IsNullOrEmpty(result) && result != "0x";
            }
            catch (Exception)
            {
                return false;
            }
        }

        public long contractVersion() => (long)Read<BigInteger>("contractVersion");

        public string contractClass() => Read<string>("contractClass");

        public string mimevelMandator() => Read<string>("mimevelMandator");

        /// <summary>
        /// Compiles the source, deploys it from the wallet and waits until it is mined.
        /// </summary>
        public static clSmartContract CompileAndDeploy(clWallet wallet, string kind, string code)
        {
            var factory = new clSmartContractFactory(wallet, code) { Kind = kind };
            factory.CompileContract();
            factory.EstimateContract();
            var signature = factory.CreateOfflineDeploymentSignature(null, out string address, out _);
            var transactionID = wallet.SendTransactionRaw(signature);
            if (!clSmartContractFactory.WaitForTransaction(transactionID, 600)) throw new MimevelException("deployment not mined: " + transactionID);
            return factory.RegisterDeployedContract(address);
        }

        /// <summary>
        /// The text of a resource shipped with this library, by its path below the project folder,
        /// such as "ethereum/trading/mimevelDexTrader.sol".
        /// </summary>
        public static string GetCode(string path)
        {
            var assembly = typeof(clSmartContract).Assembly;
            var name = assembly.GetManifestResourceNames().FirstOrDefault(n => n.Replace('\\', '/') == path);
            if (name == null) throw new MimevelException("resource " + path + " not found");
            using (var reader = new StreamReader(assembly.GetManifestResourceStream(name)))
                return reader.ReadToEnd();
        }

        public static DateTime FromTimestamp(uint timestamp) => DateTimeOffset.FromUnixTimeSeconds(timestamp).LocalDateTime;

        public static uint ToTimestamp(DateTime time) => (uint)new DateTimeOffset(time).ToUnixTimeSeconds();
    }
}
