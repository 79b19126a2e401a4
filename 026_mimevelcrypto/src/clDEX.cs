/*
 * Reads a token contract pair and a swap router on an EVM chain, and turns its chain logs into
 * typed records. Instance methods read token0 and token1 through the base class's Read. Static
 * helpers probe an address with a fixed call payload, quote an amount through getAmountsOut, and
 * convert logs fetched by GetChainLog into transfer or swap records. Both log helpers copy the
 * emitting contract address, transaction hash and log index from each raw log onto its decoded
 * event.
 */
using Newtonsoft.Json;
using Nethereum.ABI.FunctionEncoding.Attributes;
using Nethereum.BlockchainProcessing.BlockStorage.Entities.Mapping;
using System.Linq;
using System.Numerics;

namespace mimevel.crypto
{
    public class clDEX : clSmartContract
    {
        public clDEX(clWalletOffline access, string strAddress) : base(access, "dexrouter", strAddress, null)
        {
        }

        public clDEX(clSmartContract contract) : base(contract)
        {
        }

        public string token0()
        {
            return Read<string>("token0");
        }

        public string token1()
        {
            return Read<string>("token1");
        }

        public static bool IsDexV2(string chain, string address)
        {
            // This fixed hex call payload is passed unchanged to CheckIfFunctionIsAvailable, whose
            // answer for this chain and address is returned as is.
            var oFunctionSignature = "0x1f00ca7400000000000000000000000000000000000000000000000000000000000000010000000000000000000000000000000000000000000000000000000000000040000000000000000000000000000000000000000000000000000000000000000200000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000";

            return CheckIfFunctionIsAvailable(chain, address, oFunctionSignature);
        }

        public static decimal GetQuote(string chain, string router, string token0, string token1, decimal amount)
        {
            var oTempWallet = new clWalletReadonly(chain);

            // This inline ABI declares only getAmountsOut, so the call needs no other ABI for the
            // router.
            string strABI = @"[
				{
					""constant"": true,
					""inputs"": [
						{""name"": ""amountIn"", ""type"": ""uint256""},
						{""name"": ""path"", ""type"": ""address[]""}
					],
					""name"": ""getAmountsOut"",
					""outputs"": [{""name"": """", ""type"": ""uint256[]""}],
					""type"": ""function""
				}
			]";

            var oGetAmountsFunction = oTempWallet.GetWeb3().Eth.GetContract(strABI, router).GetFunction("getAmountsOut");
            // Converting to BigInteger drops any fraction, so 1.9 becomes 1. No decimals scaling
            // is applied, so the amount must already be in the token's smallest units.
            var oAmountIn = new BigInteger(amount);
            // The path has two entries, token0 then token1. Because .Result blocks, a failed call
            // surfaces as an AggregateException.
            var oAmounts = oGetAmountsFunction.CallAsync<System.Collections.Generic.List<BigInteger>>(oAmountIn, new string[] { token0, token1 }).Result;

            // The last element is the output amount for the final token in the path. Casting to
            // decimal throws OverflowException for values above about 7.9e28.
            return (decimal)oAmounts.Last();
        }

        public static System.Collections.Generic.List<mimevelTokenSaleMinimalContract.TransferHistoryDTO> GetLastTransfers(clWallet wallet)
        {
            // Each decoded event object is mutated in place. Asset receives the address of the
            // contract that emitted the log.
            var oResult = new System.Collections.Generic.List<mimevelTokenSaleMinimalContract.TransferHistoryDTO>(GetChainLog<mimevelTokenSaleMinimalContract.TransferHistoryDTO>(wallet)
                .Select(l =>
                {
                    var oLog = l.Event;
                    oLog.Asset = l.Log.Address;
                    oLog.TransactionHash = l.Log.TransactionHash;
                    oLog.LogIndex = (int)l.Log.LogIndex.ToLong();
                    return oLog;
                }));

            return oResult;
        }

        public static System.Collections.Generic.List<SwapEventDTO> GetLastSwaps(clWallet wallet)
        {
            var oResult = new System.Collections.Generic.List<SwapEventDTO>(GetChainLog<SwapEventDTO>(wallet)
                .Select(l =>
                {
                    var oLog = l.Event;
                    // PairAddress is the address of the contract that emitted the Swap log.
                    oLog.PairAddress = l.Log.Address;
                    oLog.TransactionHash = l.Log.TransactionHash;
                    oLog.LogIndex = (int)l.Log.LogIndex.ToLong();
                    return oLog;
                }));

            return oResult;
        }

        /// <summary>
        /// Sender and to are indexed, so they are read from topics, while the four amounts come
        /// from log data. TransactionHash, PairAddress and LogIndex are not event parameters and
        /// are filled in by GetLastSwaps.
        /// </summary>
        [Event("Swap")]
        public class SwapEventDTO : IEventDTO
        {
            public string TransactionHash { get; set; }
            public string PairAddress { get; set; }

            [Parameter("address", "sender", 1, true)]
            public string From { get; set; }

            [Parameter("uint256", "amount0In", 2, false)]
            public BigInteger Amount0In { get; set; }

            [Parameter("uint256", "amount1In", 3, false)]
            public BigInteger Amount1In { get; set; }

            [Parameter("uint256", "amount0Out", 4, false)]
            public BigInteger Amount0Out { get; set; }

            [Parameter("uint256", "amount1Out", 5, false)]
            public BigInteger Amount1Out { get; set; }

            [Parameter("address", "to", 6, true)]
            public string To { get; set; }

            public int LogIndex { get; internal set; }
        }

    }
}
