using Nethereum.Hex.HexConvertors.Extensions;
using Nethereum.Hex.HexTypes;
using Nethereum.RPC.Eth.DTOs;
using Nethereum.RPC.NonceServices;
using Nethereum.Signer;
using Nethereum.Web3;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using mimevel.common.Exceptions;
using Nethereum.Util;

namespace mimevel.crypto
{
	/// <summary>
	/// Base for wallets on one EVM chain. Subclasses must set Address in their constructor; the
	/// methods here read it without checking.
	/// </summary>
	public abstract class clWallet
	{
		protected clWallet(string chain)
		{
			this.Chain = clChain.GetChainByNameOrCurrencySymbol( chain);
		}

		public clChain Chain { get; private set; }
		/// <summary>
		/// Public Address of the Wallet, form: 0x followed by 40 hex digits
		/// </summary>
		public string Address;

		public abstract string ToReadableText();

		/// <summary>
		/// convert readable String to Wallet object different form for different chains in future, for now only private key is allowed.
		/// </summary>
		/// <param name="data">private key string, or starting with the key word walletconnect</param>
		/// <param name="chain">chain name or currency symbol</param>
		public static clWallet FromReadableText( string data, string chain)
		{
			// A "walletconnect" text yields null rather than a wallet, so callers must handle null
			// here.
			if (data.ToLower().Trim().StartsWith("walletconnect"))
			{
				var filter = data.Split(new char[] { '\n', '\r', ' ' }, StringSplitOptions.RemoveEmptyEntries);
				return null;
			}

			// The key is taken from the first token after the word "schlüssel". The text is
			// lowercased first, so the key reaches the wallet in lowercase hex.
			var regx2 = data.ToLower().Split(["schlüssel"], StringSplitOptions.RemoveEmptyEntries);
			// No marker means one piece, so this throws. If the text begins with the marker,
			// RemoveEmptyEntries also leaves one piece and it throws as well.
			if (regx2.Count() == 1)
			{
				throw new MimevelException("Data does not contain Private Key");
			}
			// Only the first whitespace-separated token after the marker is used, so a label like
			// "Privater Schlüssel 0x.." parses. A marker followed only by whitespace makes this
			// index fail.
			var prvKey = regx2[1].Split(new char[] { '\n', '\r', ' ' }, StringSplitOptions.RemoveEmptyEntries)[0];

			return new clWalletOffline(prvKey, chain);

		}

		/// <summary>
		/// returns Nethereum Web3 Object for calls to the blockchain using the private key file. For backend use authenticaion from the public key and web3 object is neccessary.
		/// </summary>
		/// <returns></returns>
		public abstract Nethereum.Web3.Web3 GetWeb3();

		/// <summary>
		/// for read only transactions, needs a full archive node
		/// </summary>
		/// <returns></returns>
		public abstract Nethereum.Web3.Web3 GetWeb3ForArchive();

		/// <summary>
		/// Returns "chainname:hash". The hash is computed locally from the signed bytes and must
		/// match what the node reports, otherwise this throws.
		/// </summary>
		public string SendTransactionRaw( string encoded)
		{
			// Hashing before sending means the expected hash is known even if the node answers
			// differently.
			var shouldBeHash = Chain.Name + ":" + CalcTransactionHashFromSignedTransaction(encoded);

			//with foreign chains you have to handcraft the chainId etc. Also in wallet connect.
			var tx = Chain.Name + ":" + clWalletTools.CallHelper(GetWeb3().Eth.Transactions.SendRawTransaction.SendRequestAsync(encoded));
			if (shouldBeHash != tx)
				throw new MimevelException("TransactionHashes unterschiedlich. Bitte mimevel kontaktieren!");
			return shouldBeHash;
		}

		/// <summary>
		/// Gets Balance in native chain currency
		/// </summary>
		/// <returns></returns>
		public decimal GetBalance()
		{
			var balance = GetWeb3().Eth.GetBalance.SendRequestAsync(Address);
			balance.Wait();
			// Wei to whole coins. For example, 1500000000000000000 wei gives 1.5.
			return Nethereum.Web3.Web3.Convert.FromWei(balance.Result.Value);
		}

		/// <summary>
		/// Send amount of native not motenary coins, which is Number X 10^18
		/// </summary>
		/// <param name="nETH"></param>
		/// <param name="strAddress"></param>
		/// <returns></returns>
		virtual public string Send(decimal nETH, string strAddress)
		{

			// This checks only the amount against the balance. Gas cost is not included, so an
			// amount just under the balance can still be rejected by the node.
			if (nETH > GetBalance())
				throw new MimevelException("not sufficient balance");
			var stats = clWalletTools.GetChainStats();


			return SendTrans(nETH, strAddress, stats);
		}

		public string SendAll(string strAddress)
		{
			var stats = clWalletTools.GetChainStats();

			// Subtracts the estimated fee so the transfer plus gas fits the balance. If the
			// balance is below the fee, this goes negative and ToWei will fail.
			var balance = GetBalance() - stats.GetTransactionCostsETH(Chain);

			return SendTrans(balance, strAddress, stats);

		}

		/// <summary>
		/// Builds a legacy transaction with GasPrice. The price from the stats is in gwei and is
		/// converted to wei. The nonce is fetched fresh on every send, so two quick sends can get
		/// the same nonce.
		/// </summary>
		private string SendTrans(decimal nETH, string strAddress, clWalletTools.clChainStats stats)
		{
			TransactionInput trans = new TransactionInput
			{
				From = Address,
				To = strAddress,
				GasPrice = new HexBigInteger(Nethereum.Web3.Web3.Convert.ToWei(stats.GetGasPrice(Chain),Nethereum.Util.UnitConversion.EthUnit.Gwei)),
				Gas = new HexBigInteger((System.Numerics.BigInteger)stats.GetGas(Chain)),
				Value = new HexBigInteger(Nethereum.Web3.Web3.Convert.ToWei(nETH)),
				Nonce = new HexBigInteger(GetNextNonce()),
				ChainId = new Nethereum.Hex.HexTypes.HexBigInteger(Chain.EthereumChainId.Value)

			};

			var encoded = SignTransaction(trans);

			return SendTransactionRaw(encoded);
		}

		/// <summary>
		/// Accepts either a bare hash or "chain:hash" / "chain_hash". With a prefix, the second
		/// part is used as the hash.
		/// </summary>
		internal Task<Transaction> GetTransactionTask(string transactionID)
		{
			var transId = transactionID.Split([':', '_'], 3);
			string transId2 = transactionID;
			if( transId.Length > 1)
			{
				transId2 = transId[1];
			}

			return GetWeb3().Eth.Transactions.GetTransactionByHash.SendRequestAsync(transId2);

		}

		/// <summary>
		/// The response shape from the transaction lookup service.
		/// </summary>
		public class AddressesTransactionResult
		{
			[JsonProperty("transactions")]
			public List<AddressTransaction> Transactions { get; set; }
		}


		// Hauptklasse, entspricht dem JSON-Objekt
		public class AddressTransaction
		{
			[JsonProperty("input")]
			public string Input { get; set; }

			[JsonProperty("to")]
			public string To { get; set; }

			[JsonProperty("gas")]
			public string Gas { get; set; }

			[JsonProperty("v")]
			public string V { get; set; }

			[JsonProperty("s")]
			public string S { get; set; }

			[JsonProperty("value")]
			public string Value { get; set; }

			[JsonProperty("r")]
			public string R { get; set; }

			[JsonProperty("from")]
			public string From { get; set; }

			[JsonProperty("blockHash")]
			public string BlockHash { get; set; }

			[JsonProperty("gasPrice")]
			public string GasPrice { get; set; }

			[JsonProperty("nonce")]
			public string Nonce { get; set; }

			[JsonProperty("blockNumber")]
			public string BlockNumber { get; set; }

			[JsonProperty("contract")]
			public Contract Contract { get; set; }

			[JsonProperty("type")]
			public string Type { get; set; }

			[JsonProperty("hash")]
			public string Hash { get; set; }

			[JsonProperty("transactionIndex")]
			public string TransactionIndex { get; set; }

			[JsonProperty("chainId")]
			public string ChainId { get; set; }
		}

		// Unteréquivalent für "Contract"
		public class Contract
		{
			[JsonProperty("blockHash")]
			public string BlockHash { get; set; }

			[JsonProperty("contractAddress")]
			public string ContractAddress { get; set; }

			[JsonProperty("status")]
			public string Status { get; set; }

			[JsonProperty("type")]
			public string Type { get; set; }

			[JsonProperty("transactionIndex")]
			public string TransactionIndex { get; set; }

			[JsonProperty("transactionHash")]
			public string TransactionHash { get; set; }

			/// <summary>
			/// Null for contract creations, so object keeps deserialization from failing.
			/// </summary>
			[JsonProperty("to")]
			public object To { get; set; } // "To" ist null im JSON, verwende `object` für variablen Datentyp

			[JsonProperty("blockNumber")]
			public string BlockNumber { get; set; }

			[JsonProperty("logsBloom")]
			public string LogsBloom { get; set; }

			[JsonProperty("cumulativeGasUsed")]
			public string CumulativeGasUsed { get; set; }

			[JsonProperty("effectiveGasPrice")]
			public string EffectiveGasPrice { get; set; }

			[JsonProperty("from")]
			public string From { get; set; }

			[JsonProperty("gasUsed")]
			public string GasUsed { get; set; }

			[JsonProperty("logs")]
			public List<Log> Logs { get; set; }
		}

		// Unteréquivalent für `Log`
		public class Log
		{
			[JsonProperty("blockHash")]
			public string BlockHash { get; set; }

			[JsonProperty("transactionHash")]
			public string TransactionHash { get; set; }

			[JsonProperty("address")]
			public string Address { get; set; }

			[JsonProperty("blockNumber")]
			public string BlockNumber { get; set; }

			[JsonProperty("data")]
			public string Data { get; set; }

			[JsonProperty("transactionIndex")]
			public string TransactionIndex { get; set; }

			[JsonProperty("removed")]
			public bool Removed { get; set; }

			[JsonProperty("logIndex")]
			public string LogIndex { get; set; }

			[JsonProperty("topics")]
			public List<string> Topics { get; set; }
		}
		/// <summary>
		/// read all transactions from our proxy. attention, can only list about 10.000 transactions, for many tokens too many. use getBalance or a nethereum filter request in this case.
		/// </summary>
		/// <exception cref="HttpRequestException"></exception>
		/// <returns></returns>
		public List<AddressTransaction> GetTransactions()
		{
			// Lists at most about 10,000 entries per the service. Results are only as current as
			// the service.
			string uri = "https://ether.example/addresses/transactions/" + Chain.Name + "/" + Address;
			string result = "";
			try
			{
				result = mimevel.common.Globals.WebRequestCreatorSite.FetchString(uri);
				// A reply that is not a JSON object counts as "no transactions" and gives an empty
				// list instead of an error.
				if (result.StartsWith("{"))
				{
					// The service sends empty arrays as {}. They are rewritten to [] so the List
					// properties deserialize.
					if (result.Contains("\"transactions\":{}"))
						result = result.Replace("\"transactions\":{}", "\"transactions\":[]");
					if (result.Contains("\"logs\":{}"))
						result = result.Replace("\"logs\":{}", "\"logs\":[]");
					var trans = JsonConvert.DeserializeObject<AddressesTransactionResult>(result);
					return trans.Transactions;
				}
				else
					return new List<AddressTransaction>();
			}
			catch (Exception ex)
			{
				// Any failure, including a JSON parse error, is wrapped as an HTTP error carrying
				// the raw server reply.
				throw new HttpRequestException("ether.example/addresses/transactions failed, Result from Server: " + result, ex);
			}
		}

		/// <summary>
		/// Fügt eine Transaktion auf denselben Nonce mit einem höheren GasPreis von 10 gWei hinzu.
		/// </summary>
		/// <param name="transHash">Nur für Nethereumtransaktion</param>
		/// <returns></returns>
		public string[] DeleteStuckTransaction(string transHash = null)
		{
			// Replaces a pending transaction with a 0-value self-transfer on the same nonce, with
			// the gas price raised by 10 gwei. If none is given, the first pending entry from
			// txpool is used. It returns null when there is none, otherwise the old and new hash.
			Transaction? t = null;
			if (string.IsNullOrEmpty(transHash))
			{
				var transactions = GetStuckTransactions();

				if (transactions.Count == 0)
				{
					return null;
				}
				t = transactions[0];
			}
			else
				t = GetTransactionTask(transHash).Result;

			TransactionInput input = new TransactionInput();
			input.From = t.From;
			input.Gas = t.Gas;
			// ToUlong caps the old gas price at the ulong range. The added 10 gwei lets the node
			// accept a replacement at the same nonce.
			input.GasPrice = new HexBigInteger((t.GasPrice).ToUlong() + Nethereum.Web3.Web3.Convert.ToWei(10, Nethereum.Util.UnitConversion.EthUnit.Gwei));
			// 21000 is the fixed gas for a plain transfer with no data. It overrides the copied
			// Gas set above.
			input.Gas = new HexBigInteger(21000);
			input.Data = "";
			// Sending to itself means the replacement moves no value away.
			input.To = t.From;
			input.Value = new HexBigInteger(0);
			input.Nonce = t.Nonce;
			input.ChainId = new Nethereum.Hex.HexTypes.HexBigInteger(Chain.EthereumChainId.Value);

			var encoded = SignTransaction(input);

			var signedHash = SendTransactionRaw(encoded);

			return [t.TransactionHash, signedHash];
		}

		/// <summary>
		/// Signs Transaction, also needed for walletconnect
		/// </summary>
		/// <param name="trans"></param>
		/// <returns></returns>
		public abstract string SignTransaction(TransactionInput trans);

		/// <summary>
		/// splits a composit address with name
		/// </summary>
		/// <param name="compoundAddress"></param>
		/// <param name="chain"></param>
		/// <param name="address"></param>
		/// <returns></returns>
		public static bool ParseAddress(string compoundAddress, out clChain chain, out string address)
		{
			chain = null;
			address = compoundAddress;

			if (string.IsNullOrEmpty(compoundAddress))
				return false;

			// Splits only at the first colon, so "chain:0xabc" gives the chain and the address.
			// The whole input is lowercased. Without a colon, the input is returned unchanged as
			// the address and the result is false.
			var s = compoundAddress.ToLower().Split(new char[] { ':' }, 2);
			if (s.Length == 2)
			{
				chain = clChain.GetChainByNameOrCurrencySymbol(s[0]);
				address = s[1];
				return true;
			}
			return false;
		}

		/// <summary>
		/// calculates the contract address from transactions nonce, needed for create transaction with eip1559
		/// </summary>
		/// <param name="nNonce"></param>
		/// <returns></returns>
		public string GetContractAddress(uint nNonce)
		{
			// CREATE address is keccak(rlp([sender, nonce])) with the last 20 bytes kept. Nonce 0
			// must be RLP-encoded as the empty byte string 0x80, not as 0x00, hence the separate
			// branch.
			var pK = Address;
			var pKB = pK.HexToByteArray();
			var nonceB = nNonce == 0 ? Nethereum.RLP.RLP.EncodeByte((byte)nNonce) : Nethereum.RLP.RLP.EncodeElement(new HexBigInteger(nNonce).ToHexByteArray());
			var elements = Nethereum.RLP.RLP.EncodeList(Nethereum.RLP.RLP.EncodeElement(pKB), nonceB);
			var hash = new Sha3Keccack().CalculateHash(elements).ToHex();
			// The hash is 64 hex characters. Skipping the first 24 leaves the last 40, which is
			// the address.
			var contractAddress = "0x" + hash.Substring(24);
			return contractAddress;

		}

		/// <summary>
		/// needed for signing transactions, needed for timeout DOS Protection. Attention: node cant see transactions which are older than a few minutes
		/// </summary>
		/// <returns></returns>
		public uint GetNextNonce()
		{
			// A new nonce service is built every call, so nothing is cached. The result is the
			// node's count, including pending transactions the node still sees.
			var service = new InMemoryNonceService(Address, GetWeb3().Client);
			var task = service.GetNextNonceAsync();
			task.Wait();
			return (uint)task.Result.ToUlong();
		}

		/// <summary>
		/// returns transaction hash from encoded signed transaction
		/// </summary>
		/// <param name="encoded"></param>
		/// <returns></returns>
		public static string CalcTransactionHashFromSignedTransaction(string encoded)
		{
			Sha3Keccack sha3Keccack = new Sha3Keccack();
			// The hash of the signed raw bytes equals the transaction hash the node reports.
			return "0x" + sha3Keccack.CalculateHashFromHex(encoded);
		}

		internal static EthECDSASignature CreateSignature(byte[] privateKey, byte[] rawHash, int? chainId)
		{
			// Passing chainId gives an EIP-155 V value. Null gives the plain 27/28 form.
			var key = new EthECKey(privateKey, true);

			EthECDSASignature signature = null;
			if (chainId != null)
			{
				signature = key.SignAndCalculateV(rawHash, chainId.Value);
			}
			else
			{
				signature = key.SignAndCalculateV(rawHash);
			}

			return signature;
		}

		/// <summary>
		/// Needs a node that exposes txpool_content. The pool is keyed by the address in the form
		/// GetWellformedAddress returns. Each child of the address entry is a nonce, and its first
		/// value is the transaction.
		/// </summary>
		public List<Transaction> GetStuckTransactions()
		{
			var stuckTransactions = new List<Transaction>();
			var txPoolTask = GetWeb3().Client.SendRequestAsync<JToken>("txpool_content");
			txPoolTask.Wait();
			var txPool = (JObject)txPoolTask.Result;
			var address = clWalletTools.GetWellformedAddress(this.Address);
			// If the node returns no "pending" object, this line throws outside the try.
			var pendingTxs = txPool["pending"][address];
			// Malformed or missing entries are swallowed, so the list may be partial or empty.
			try
			{
				if (pendingTxs != null)
				{
					var pendingTxList = pendingTxs?.Children();

					foreach (var item in pendingTxList)
					{
						var firstChild = item.First;
						var txn = new Nethereum.RPC.Eth.DTOs.Transaction();
						txn.From = firstChild.Value<string>("from");
						txn.To = firstChild.Value<string>("to");
						txn.TransactionHash = firstChild.Value<string>("hash");
						txn.Gas = new Nethereum.Hex.HexTypes.HexBigInteger(firstChild.Value<string>("gas"));
						txn.GasPrice = new Nethereum.Hex.HexTypes.HexBigInteger(firstChild.Value<string>("gasPrice"));
						txn.Input = firstChild.Value<string>("input");
						txn.Nonce = new Nethereum.Hex.HexTypes.HexBigInteger(firstChild.Value<string>("nonce"));
						txn.Value = new Nethereum.Hex.HexTypes.HexBigInteger(firstChild.Value<string>("value"));

						stuckTransactions.Add(txn);
					}
				}
			}
			catch (Exception)
			{
				//wenn gar nichts da ist mit anderen nodes wichtig
			}

			return stuckTransactions;
		}
	}
}
