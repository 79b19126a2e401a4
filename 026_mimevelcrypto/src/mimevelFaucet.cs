/*
 * Sends test ETH to a recipient from a faucet wallet chosen by the recipient's chain. The faucet
 * data is looked up by Ethereum chain id in a bundled JSON resource and decrypted into a wallet.
 * Stuck transactions on that wallet are cleared before the transfer.
 */
using Nethereum.BlockchainProcessing.BlockStorage.Entities;
using Nethereum.JsonRpc.Client;
using Nethereum.Signer;
using Nethereum.Util;
using Nethereum.Web3;
using Nethereum.Web3.Accounts;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Numerics;
using System.Text.Encodings.Web;
using System.Text.Json;
using System.Text.Json.Serialization;
using mimevel.apiclient;
using static System.Collections.Specialized.BitVector32;
using static System.Net.WebRequestMethods;


namespace mimevel.crypto
{
    /// <summary>
    /// This class sends test ETH from a faucet wallet to a recipient wallet
    /// </summary>
    public class mimevelFaucet
    {
        public static string getETH(clWallet recipient, decimal valueETH)
        {
            /* This should get the code from the resource */
            var faucets = clSmartContract.GetCode("ethereum/faucets.json");

            var chainid = recipient.Chain.EthereumChainId.Value.ToString();

            // If the resource has no entry for this chain id, SelectToken returns null and the
            // next call throws.
            var data = Newtonsoft.Json.Linq.JObject.Parse(faucets).SelectToken("networks").SelectToken(chainid).Value<string>("data");

            var source = clWallet.FromReadableText(clPGP.DecryptString(data, "<FAUCET_DECRYPTION_KEY>"), recipient.Chain.Name);

            //wait for stuck transactions to pass

            try
            {
                // Each pass waits two minutes, deletes the first stuck transaction, then waits for
                // that hash. It repeats until none remain.
                while (true)
                {
                    List<Nethereum.RPC.Eth.DTOs.Transaction> stucks = source.GetStuckTransactions();

                    if (stucks == null || stucks.Count == 0)
                    {
                        break;
                    }
                    else
                    {
                        System.Threading.Thread.Sleep(120000);
                        string stuckhash = stucks[0].TransactionHash;
                        //delete stuck transaction
                        source.DeleteStuckTransaction(stuckhash);
                        clSmartContractFactory.WaitForTransaction(stuckhash, 120);

                    }
                }
            } catch
            {

            }


            return source.Send(valueETH, recipient.Address);
        }
    }
}
