/*
 * Defines what a token sale backend must offer: loading or deploying a sale with a wallet, signing
 * and submitting actions, checking confirmation and the allowlist, and reading token data. The
 * extension methods need only the transfer history and balanceOf: holders come from the history's
 * recipients, and each balance is then queried once per holder.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Net.Http.Json;
using System.Numerics;
using System.Security;
using System.Text.Json;
using mimevel.apiclient;

namespace mimevel.crypto
{
    public interface ITokenSale
    {
        String address();
        String provider();
        ITokenSale Factory(Func<string, Object> SettingsProvider);
        void LoadTokenSale(clWallet access, string strAddress);
        void CreateNewTokenSale(clWallet access, string chain, string mandator, string symbol, string name, string isin, string issuer, string registrar, string rescuewallet, byte[] contractsha256, long initialsupply, DateTime lockintime, int decimals);
        bool IsActionSupported(enTokenSaleActionType action);
        string SignPayload(clWallet wallet, clTokenSaleAction payload, out GasResult gas);
        String[] SubmitSignedPayload(clWallet wallet, clTokenSaleAction payload);
        enConfirmationStatus IsTransactionConfirmed(clTokenSaleAction payload);
        bool IsAllowlisted(string address); 
        string symbol();
        string name();
        string issuer();
        string registrar();
        decimal totalSupply();
        int decimals();
        string terms();
        DateTime lockDown();
        string contractClass();
        decimal balanceOf(String issuer);
        List<TransferHistory> GetTransferHistory();
        List<string> GetAllowlist();

    }

    /// <summary>
    /// Holders and balances derived from the transfer history of any token sale (net48 has no
    /// default interface members).
    /// </summary>
    public static class TokenSaleExtensions
    {
        /// <summary>
        /// Only recipients count, so an address that has only sent tokens never appears. Distinct
        /// compares strings exactly, so the same address in different letter case gives two
        /// entries.
        /// </summary>
        public static String[] GetHolders(this ITokenSale tokenSale)
        {
            return tokenSale.GetTransferHistory()
            .Select(h => h.Recipient)
            .Distinct()
            .ToArray();
        }
        /// <summary>
        /// Balances are read live through balanceOf, not summed from the history. Holders whose
        /// balance is now zero still get an entry.
        /// </summary>
        public static Dictionary<string, decimal> GetBalances(this ITokenSale tokenSale)
        {
            Dictionary<string, decimal> _balances = new();
            foreach (string h in tokenSale.GetHolders())
            {
                _balances[h] = tokenSale.balanceOf(h);
            }
            return _balances;
        }
    }

    /// <summary>
    /// One transfer record; the extension methods read only Recipient.
    /// </summary>
    public class TransferHistory
    {
        public String Sender { get; set; }
        public String Recipient { get; set; }
        public String InvokedBy { get; set; }
        public decimal Value { get; set; }
        public String TransferID { get; set; }
        public DateTime Timestamp { get; set; }
        public String TransactionID { get; set; }
    }
}
