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
using static mimevel.crypto.clServices;

namespace mimevel.crypto
{
    /// <summary>
    /// Common contract for security-token sales; default members derive holders and balances from
    /// the transfer history.
    /// </summary>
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
        /// <summary>
        /// Holders are every distinct recipient in the transfer history, so an address that later
        /// sent away all its tokens still appears, with a zero balance.
        /// </summary>
        public String[] GetHolders()
        {
            return GetTransferHistory()
            .Select(h => h.Recipient)
            .Distinct()
            .ToArray();
        }
        /// <summary>
        /// Makes one balanceOf call per holder; an empty history gives an empty dictionary.
        /// </summary>
        public Dictionary<string, decimal> GetBalances()
        {
            Dictionary<string, decimal> _balances = new();
            foreach (string h in GetHolders())
            {
                // Indexer assignment rather than Add, so a repeated key overwrites instead of
                // throwing.
                _balances[h] = balanceOf(h);
            }
            return _balances;
        }
        
        List<TransferHistory> GetTransferHistory();
        List<string> GetAllowlist();

    }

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
