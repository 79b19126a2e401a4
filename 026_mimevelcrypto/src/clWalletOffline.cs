/*
 * Holds a raw private key and supplies the key-dependent parts of the base wallet: Web3 clients
 * bound to an account built from that key, offline signing, and a text export. Base sends call
 * SignTransaction here, then broadcast the signed result.
 */
using System;
using Nethereum.Hex.HexConvertors.Extensions;
using Nethereum.RPC.Eth.DTOs;
using Nethereum.Web3;
using Nethereum.Web3.Accounts;

namespace mimevel.crypto
{


	public class clWalletOffline : clWallet
	{
		public string PrvKey;



		public clWalletOffline(string key, string chain) : base(chain)
		{
			PrvKey = key;
			Address = clWalletTools.WalletPrvKeyToAddress(key);
		}

		private Account GetAccount()
		{
			// An empty key yields a null account, which GetWeb3 passes on to Chain.GetWeb3.
			if (string.IsNullOrEmpty(PrvKey))
				return null;
			return new Account(PrvKey, Chain.EthereumChainId);
		}



		/// <summary>
		/// returns Nethereum Web3 Object for calls to the blockchain using the private key file. For backend use authenticaion from the public key and web3 object is neccessary.
		/// </summary>
		/// <returns></returns>
		public override Nethereum.Web3.Web3 GetWeb3()
		{
			return Chain.GetWeb3(GetAccount());
		}

		public override Nethereum.Web3.Web3 GetWeb3ForArchive()
		{
			return Chain.GetWeb3(GetAccount(), true);
		}

		public static string GetRandomPrivateKey()
		{
			// 32 bytes of entropy give 64 hex digits after the 0x.
			return "0x" + clWalletTools.GetEntropy(32).ToHex();
		}

		public override string SignTransaction(TransactionInput trans)
		{
			var txnSigner = new AccountOfflineTransactionSigner();
			var signedTxn = txnSigner.SignTransaction(GetAccount(), trans);
			// The 0x prefix gives the form that SendTransactionRaw hashes and broadcasts.
			return "0x" + signedTxn;
		}

		public Nethereum.Signer.EthECDSASignature CreateSignature(byte[] rawHash, int? chainId)
		{
			return CreateSignature(GetAccount().PrivateKey.HexToByteArray(), rawHash, chainId);
		}

		public override string ToReadableText()
		{
			// FromReadableText splits the lowercased text on "schlüssel" and takes the next word,
			// so this export reads back as the same key.
			return $"Privater Schlüssel {PrvKey}\r\n" +
					$"Adresse {Address}\r\n" +
					$"Erzeugung {DateTime.Now.ToString("dd.MM.yyyy")}";
		}
	}
}
