/*
 * Builds a gas cost estimate and a family of serializable token-sale action records. GasResult
 * turns a gas amount and current chain statistics into a gas price in gwei and wei and a total
 * cost in ether. The abstract action base holds the fields every action shares, and each subclass
 * adds its own payload, built through static factory methods that set the matching action type.
 * XmlInclude attributes and proxy properties let the XML serializer round-trip the subclasses, the
 * nullable nonce and the sync dictionary.
 */
using Nethereum.Hex.HexTypes;
using Nethereum.Util;
using Nethereum.Web3;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Numerics;
using System.Xml.Serialization;

namespace mimevel.crypto
{
        /// <summary>
        /// Computes every figure once in its constructor from a single chain-statistics snapshot,
        /// so the price, the total and the alert all come from the same data.
        /// </summary>
        public class GasResult
        {
            public bool HighGasAlert;
            public HexBigInteger Gas;
            public decimal GasSumEth;
            public HexBigInteger GasPriceWei;
            public decimal GasPriceGwei;
            public decimal GasMax;
            public clWalletTools.clChainStats GasStats;

            public GasResult(BigInteger nGas, clChain chain, decimal? nAddGasPricePercent = null)
            {
                // Fetches fresh statistics on each construction, so two results for the same gas
                // can differ.
                GasStats = clWalletTools.GetChainStats();

                Gas = new HexBigInteger(nGas);
               
                // The markup is a percentage on top of the chain price, in decimal arithmetic. For
                // example, a 20 gwei price with 10 gives 20 * 1.1 = 22 gwei, and null counts as 0,
                // which leaves the price unchanged.
                GasPriceGwei = GasStats.GetGasPrice(chain) * (1 + (nAddGasPricePercent ?? 0) / 100);
                // With 22 gwei this gives 22,000,000,000 wei.
                GasPriceWei = new HexBigInteger(Web3.Convert.ToWei(GasPriceGwei, UnitConversion.EthUnit.Gwei));
                // The total is gas times the wei price, in ether. For example, 21,000 gas at
                // 22,000,000,000 wei is 462,000,000,000,000 wei, which is 0.000462 ETH.
                GasSumEth = Web3.Convert.FromWei(Gas.Value * GasPriceWei, UnitConversion.EthUnit.Ether);
                HighGasAlert = GasStats.HighGasAlert(chain);
            }
    }

    /// <summary>
    /// XmlSerializer can write and read a subclass through a base-typed reference only if that
    /// subclass is listed here, so a new action type needs its own entry.
    /// </summary>
    [XmlInclude(typeof(clTokenSaleDeploymentAction))]
    [XmlInclude(typeof(clTokenSaleAllowlistSetupAction))]
    [XmlInclude(typeof(clTokenSaleCareAction))]
    [XmlInclude(typeof(clTokenSaleAllowlistAction))]
    [XmlInclude(typeof(clTokenSaleTransactionAction))]
    [XmlInclude(typeof(clTokenSaleSyncAction))]
    public abstract class clTokenSaleAction
    {
        public string JobID { get; set; }
        public string SignatureBlob { get; set; }
        public string UnsignedBlob { get; set; }
        public decimal GasNeededEth { get; set; }
        public decimal GasPriceGwei { get; set; }

        /// <summary>
        /// Hidden from XML and written through NonceSerialized instead.
        /// </summary>
        [XmlIgnore]
        public ulong? Nonce { get; set; }

        /// <summary>
        /// A null nonce is written as an empty string, and an empty string reads back as null. Any
        /// other text goes to ulong.Parse, which throws on non-numeric or out-of-range input. If
        /// the element is missing, the setter is not called and Nonce stays null.
        /// </summary>
        [XmlElement("Nonce")]
        public string NonceSerialized
        {
            get => Nonce == null ? string.Empty : Nonce.Value.ToString();
            set => Nonce = string.IsNullOrEmpty(value) ? null : ulong.Parse(value);
        }
        /// <summary>
        /// Under System.Text.Json the action type is written as its enum name instead of a number.
        /// </summary>
        [System.Text.Json.Serialization.JsonConverter(typeof(System.Text.Json.Serialization.JsonStringEnumConverter))]
        public enTokenSaleActionType Action { get; set; }

        /// <summary>
        /// Each new action gets a fresh GUID. During deserialization the property setter replaces
        /// it with the stored value, so an action keeps its identity across a round trip.
        /// </summary>
        public string IdempotencyId { get; set; } = Guid.NewGuid().ToString();
    }

    public class clTokenSaleSyncAction : clTokenSaleAction
    {
        /// <summary>
        /// Hidden from XmlSerializer, which does not handle dictionaries, and carried by
        /// SyncedProxy instead.
        /// </summary>
        [XmlIgnore]
        public Dictionary<string, string> Synced { get; set; } = new();

        public class SyncPair
        {
            [XmlAttribute]
            public string Id { get; set; }

            [XmlText]
            public string Value { get; set; }
        }

        [XmlArray("Synced")]
        [XmlArrayItem("Transfer")]
        public List<SyncPair> SyncedProxy
        {
            get
            {
                // Builds a new list of pairs from the dictionary on every read. Each key becomes
                // the Id attribute and each value the element text.
                return Synced.Select(kvp => new SyncPair { Id = kvp.Key, Value = kvp.Value }).ToList();
            }
            set
            {
                // Rebuilds the dictionary from the pairs. Duplicate or null Ids make ToDictionary
                // throw, and so does a null list.
                Synced = value.ToDictionary(x => x.Id, x => x.Value);
            }
        }

        public static clTokenSaleSyncAction CreateSyncFromChain()
        {
            return new clTokenSaleSyncAction
            {
                Action = enTokenSaleActionType.SyncFromChain,
            };
        }

    }
    /// <summary>
    /// Value is used by the mint and burn factories and StringValue by UpdateTerms. The other
    /// factories leave both at their defaults, 0 and null.
    /// </summary>
    public class clTokenSaleCareAction : clTokenSaleAction
    {
        public decimal Value { get; set; }

        public string StringValue { get; set; }

        public static clTokenSaleCareAction CreateMintIssuerTokens(decimal value)
        {
            return new clTokenSaleCareAction
            {
                Action = enTokenSaleActionType.MintIssuerTokens,
                Value = value
            };
        }
        public static clTokenSaleCareAction CreateBurnIssuerTokens(decimal value)
        {
            return new clTokenSaleCareAction
            {
                Action = enTokenSaleActionType.BurnIssuerTokens,
                Value = value
            };
        }
        public static clTokenSaleCareAction CreatePauseContract()
        {
            return new clTokenSaleCareAction
            {
                Action = enTokenSaleActionType.PauseContract
            };
        }
        public static clTokenSaleCareAction CreateUnPauseContract()
        {
            return new clTokenSaleCareAction
            {
                Action = enTokenSaleActionType.UnPauseContract
            };
        }
        public static clTokenSaleCareAction CreateClearTerms()
        {
            return new clTokenSaleCareAction
            {
                Action = enTokenSaleActionType.ClearTerms
            };
        }
        /// <summary>
        /// Stores the given hash text unchanged, with no format check.
        /// </summary>
        public static clTokenSaleCareAction CreateUpdateTerms(string sha256)
        {
            return new clTokenSaleCareAction
            {
                Action = enTokenSaleActionType.UpdateTerms,
                StringValue = sha256
            };
        }
    }
    /// <summary>
    /// The three arrays serve the batch factories (issue, burn-from, redeem). HolderAddress,
    /// DestinationAddress and Value serve only the forced transfer.
    /// </summary>
    public class clTokenSaleTransactionAction : clTokenSaleAction
    {
        public string[] Ids { get; set; }
        public string[] Addresses { get; set; }
        public decimal[] Values { get; set; }
        
        public string HolderAddress { get; set; }
        public string DestinationAddress { get; set; }
        public decimal Value { get; set; }

        public static clTokenSaleTransactionAction CreateIssue(string[] ids, string[] addresses, decimal[] values)
        {
            return new clTokenSaleTransactionAction
            {
                Action = enTokenSaleActionType.IssueTokens,
                Ids = ids,
                Addresses = addresses,
                Values = values
            };
        }
        public static clTokenSaleTransactionAction CreateBurnFrom(string[] ids, string[] addresses, decimal[] values)
        {
            return new clTokenSaleTransactionAction
            {
                Action = enTokenSaleActionType.BurnFromTokens,
                Ids = ids,
                Addresses = addresses,
                Values = values
            };
        }
        public static clTokenSaleTransactionAction CreateRedeem(string[] ids, string[] addresses, decimal[] values)
        {
            return new clTokenSaleTransactionAction
            {
                Action = enTokenSaleActionType.RedeemTokens,
                Ids = ids,
                Addresses = addresses,
                Values = values
            };
        }
        /// <summary>
        /// Despite its plural name, the values parameter is one decimal, and it is stored in Value.
        /// </summary>
        public static clTokenSaleTransactionAction CreateForceTransfer( string holderAddress, string destinationAddress, decimal values)
        {
            return new clTokenSaleTransactionAction
            {
                Action = enTokenSaleActionType.ForceTransferToken,
                HolderAddress = holderAddress,
                DestinationAddress = destinationAddress,
                Value = values
            };
        }
    }
    /// <summary>
    /// PrecomputedAddress is not set by CreateDeployment and stays null until assigned elsewhere.
    /// </summary>
    public class clTokenSaleDeploymentAction : clTokenSaleAction
    {
        public string PrecomputedAddress { get; set; }
        public string Chainname { get; set; }
        public string Mandator { get; set; }
        public string Symbol { get; set; }
        public string Name { get; set; }
        public string Isin { get; set; }
        public string Issuer { get; set; }
        public string Registrar { get; set; }
        public string RescueWallet { get; set; }
        public byte[] ContractSha256 { get; set; }
        public long InitialSupply { get; set; }
        public DateTime LockinTime { get; set; }
        public int Decimals { get; set; }

        /// <summary>
        /// The chain argument is stored in Chainname. All other arguments map one-to-one onto the
        /// property of the same name.
        /// </summary>
        public static clTokenSaleDeploymentAction CreateDeployment(string mandator, string chain, string symbol,string name, string isin, string issuer,
            string registrar,string rescueWallet, byte[] contractSha256, long initialSupply, DateTime lockinTime, int decimals)
        {
            return new clTokenSaleDeploymentAction
            {
                Action = enTokenSaleActionType.Deploy,
                Mandator = mandator,
                Chainname = chain,
                Symbol = symbol,
                Name = name,
                Isin = isin,
                Issuer = issuer,
                Registrar = registrar,
                RescueWallet = rescueWallet,
                ContractSha256 = contractSha256,
                InitialSupply = initialSupply,
                LockinTime = lockinTime,
                Decimals = decimals
            };
        }
    }

    public class clTokenSaleAllowlistAction : clTokenSaleAction
    {
        public string[] Addresses { get; set; }

        /// <summary>
        /// Because of params, callers can pass separate addresses or an array. A call with no
        /// arguments yields an empty array.
        /// </summary>
        public static clTokenSaleAllowlistAction CreateAdd(params string[] addresses)
        {
            return new clTokenSaleAllowlistAction
            {
                Action = enTokenSaleActionType.AddToAllowlist,
                Addresses = addresses
            };
        }
        public static clTokenSaleAllowlistAction CreateRemove( params string[] addresses)
        {
            return new clTokenSaleAllowlistAction
            {
                Action = enTokenSaleActionType.RemoveFromAllowlist,
                Addresses = addresses
            };
        }


    }
    /// <summary>
    /// Carries no payload beyond the shared base fields; only its action type tells it apart.
    /// </summary>
    public class clTokenSaleAllowlistSetupAction: clTokenSaleAction
    {
        public static clTokenSaleAllowlistSetupAction Create()
        {
            return new clTokenSaleAllowlistSetupAction
            {
                Action = enTokenSaleActionType.AllowlistSetup,
            };
        }

    }
}
