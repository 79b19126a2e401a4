/*
 * A wallet that holds no keys and signs through a WalletConnect session instead. Sessions are
 * cached in a static dictionary keyed "chain:address" with the canonical chain name, so later
 * instances for the same wallet reuse a live connection. A disconnected entry is dropped and a new
 * session is opened, whose pairing URI goes to the strPass callback for display. Web3 objects
 * built from the session send signing to the remote wallet and RPC reads to the chain's normal or
 * archive endpoint.
 */
using Nethereum.RPC.Eth.DTOs;
using Nethereum.Web3;
using System;
using System.Collections.Generic;
using System.Net.Http.Headers;
using System.Threading.Tasks;
using WalletConnectSharp.NEthereum;
using mimevel.common.Exceptions;
using mimevel.crypto;
using mimevel.crypto.WalletConnectSharp.NEthereum.Account;
using WalletConnectSharp.Core.Events;
using WalletConnectSharp.Core.Models;
using WalletConnectSharp.Core.Network;

namespace mimevel.crypto
{
    public class clWalletWC : clWallet
    {
        private WalletConnect client;
        private string Key = "";  // chain:adress

        static Dictionary<string, WalletConnect> cache = new Dictionary<string, WalletConnect>();

        /// <summary>
        /// The chain is normalised to its canonical name before the cache key is built. An empty
        /// strAddress accepts whatever account the remote wallet offers; a non-empty one must match
        /// it case-insensitively or the constructor throws. The session is stored in the cache only
        /// after these checks pass.
        /// </summary>
        public clWalletWC(string strAddress, String Chain, Func<string,string> strPass) : base(Chain)
        {
            clChain c = clChain.GetChainByNameOrCurrencySymbol(Chain);
            Chain = c.Name;

            Key = Chain + ":" + strAddress;
            lock (cache)
            {
                if (cache.TryGetValue(Key, out client))
                {
                    if (client == null || client.Connected == false)
                    {
                        cache.Remove(Key);
                        client = null;
                    }
                }
            }

            if (client == null) {
                    ClientMeta meta = new ClientMeta {
                    Name = "mimevel AG",
                    Description = "Software für Sachwerte",
                    Icons = [ "https://ether.mimevel.example/logo.png" ],
                    URL = "https://mimevel.example/"
                };

                // connect
                new EventDelegator();

                client = new WalletConnect(meta, null, null, null, (int)c.EthereumChainId, null);

                strPass(client.URI);

                // Waits up to 30 seconds for pairing. If none completes, the check below finds no
                // accounts and throws.
                client.Connect().Wait(30000);
            }

            if (client == null || client.Accounts == null || client.Accounts.Length == 0) throw new MimevelException("connection failed");

            if (!string.IsNullOrEmpty(strAddress) && strAddress.ToLower() != client.Accounts[0].ToLower()) throw new MimevelException("wrong account selected");

            lock (cache) { cache[Key] = client; }

            this.Address = client.Accounts[0];
        }

        public object Info { get; internal set; }

        public override Web3 GetWeb3()
        {
            return client.BuildWeb3(new Uri(this.Chain.GetRpcAddress(false)), null).AsWalletAccount(false);
        }
        public override Web3 GetWeb3ForArchive()
        {
            return client.BuildWeb3(new Uri(this.Chain.GetRpcAddress(true)), null).AsWalletAccount(false);
        }
        /// <summary>
        /// The signing request goes to the remote wallet with a 30-second wait. A null result
        /// clears the cache entry, so the next constructor opens a new session.
        /// </summary>
        public override string SignTransaction(TransactionInput trans)
        {
            Task<string> ash=GetWeb3().Eth.TransactionManager.SignTransactionAsync(trans);
            ash.Wait(30000);
            if (ash.Result == null) {
                cache[Key] = null;
                throw new MimevelException("timeout on siging transaction");
            }
            return ash.Result;
        }
        public override string ToReadableText()
        {
            return "Walletconnect " + this.Chain + "\r\n" + "Adresse " + this.Address + "\r\n" + "Erzeugung " + DateTime.Now.ToString("dd.MM.yyyy");
        }
    }
}
