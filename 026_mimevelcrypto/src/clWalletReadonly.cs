using Nethereum.Hex.HexConvertors.Extensions;
using Nethereum.RPC.Eth.DTOs;
using Nethereum.Web3;
using mimevel.common.Exceptions;
using Nethereum.Web3.Accounts;

namespace mimevel.crypto
{
	/// <summary>
	/// Readyonly Wallet only for identification, no write access possible
	/// </summary>
	public class clWalletReadonly : clWallet
	{
		/// <summary>
		/// A throwaway key, used only so GetWeb3 has an account to build with. It never controls
		/// Address, so nothing can be signed for Address.
		/// </summary>
		private string RandomPrvKey;

		/// <summary>
		/// Readyonly Wallet only for identification, no write access possible
		/// </summary>
		public clWalletReadonly( string chain) : base(chain)
		{
			// Without an address, the wallet takes the address of the random key. That address is
			// new and will normally be empty.
			RandomPrvKey = GetRandomPrivateKey();
			Address = clWalletTools.WalletPrvKeyToAddress(RandomPrvKey);
		}

		/// <summary>
		/// Readyonly Wallet only for identification, no write access possible
		/// </summary>
		public clWalletReadonly(string address, string chain) : base(chain)
		{
			RandomPrvKey = GetRandomPrivateKey();
			// The address is not checked against the key or for format. Balances and transaction
			// lists work, but sends fail in SignTransaction.
			Address = address;
		}

		private Account GetAccount()
		{
			return new Account(RandomPrvKey, Chain.EthereumChainId);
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
			return "0x" + clWalletTools.GetEntropy(32).ToHex();
		}

		/// <summary>
		/// Send and DeleteStuckTransaction reach this and throw, because there is no key for
		/// Address.
		/// </summary>
		public override string SignTransaction(TransactionInput trans)
		{
			throw new MimevelException("not implemented, dummy wallet");
		}

		/// <summary>
		/// There is no key to export, so this wallet cannot round-trip through FromReadableText.
		/// </summary>
		public override string ToReadableText()
		{
			throw new MimevelException("not implemented, dummy wallet");
		}
	}
}
