/*
 * Wraps a trading smart contract. Factory stores a settings provider. LoadDexTrader then attaches
 * to a deployed address, or CreateNewDexTrader checks its inputs, fills the Solidity template and
 * deploys it. Either one sets the shared sc field that every other method reads, so one of them
 * must run first. Reads and writes go to the contract by function name. Failures come back as
 * values: -1 from estimateTrade, and exception text from the write methods.
 */
using Nethereum.Signer;
using Nethereum.Util;
using Nethereum.Web3;
using Nethereum.Web3.Accounts;
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Numerics;
using System.Text.Encodings.Web;
using System.Text.Json;
using mimevel.apiclient;
using mimevel.common.Exceptions;

namespace mimevel.crypto
{
    /// <summary>
    /// This class allows trading by using trading smart contracts
    /// </summary>
    public class mimevelDexTrader 
    {
        /// <summary>
        /// Null until LoadDexTrader or CreateNewDexTrader runs; the accessors below use it
        /// unchecked and would throw NullReferenceException.
        /// </summary>
        clSmartContract? sc;
        Func<string, Object>? settingsProvider;

        public mimevelDexTrader()
        {

        }

        /// <summary>
        /// Must be called before LoadDexTrader, which passes the stored provider on;
        /// CreateNewDexTrader does not use it.
        /// </summary>
        public mimevelDexTrader Factory(Func<string, Object> SettingsProvider)
        {
            this.settingsProvider = SettingsProvider;
            return this;
        }

        public Int64 contractVersion()
        {
            return sc.contractVersion();
        }
        public string contractClass()
        {
            return sc.contractClass();
        }
        public string mimevelMandator()
        {
            return sc.mimevelMandator();
        }

        public string address()
        {
            return sc.Address;
        }

        public string provider()
        {
            return "mimevel";
        }

        public Decimal estimateTrade(string[] _routers, string[] _tokens, Decimal _amount)
        {
            try
            {
                // The BigInteger conversion drops the fraction, so 12.7 becomes 12.
                BigInteger _amt = new BigInteger(_amount);
                var result = sc.ReadByName<BigInteger>("estimateTrade", _routers, _tokens, _amt);
                // The explicit long conversion throws OverflowException for results beyond Int64.
                // That is caught, so it also yields -1, the same as any other failure.
                return (Decimal)(Int64)result;
            } 
            catch 
            {
                return -1;
            }
        }

        public string targetTrade(string[] _routers, string[] _tokens, Decimal _amount, Decimal _amountTarget)
        {
            try
            {
                // Math.Floor rounds down, so 10.9 becomes 10 but -2.5 becomes -3, unlike the
                // truncation used in estimateTrade.
                BigInteger _amt = new BigInteger(Math.Floor(_amount));
                BigInteger _amtTarget = new BigInteger(Math.Floor(_amountTarget));
                return sc.WriteByName("targetTrade", _routers, _tokens, _amt, _amtTarget);
            }
            catch (Exception ex)
            {
                // The exception text replaces the normal result, so callers can tell success from
                // failure only by the string content.
                return ex.ToString();
            }
        }

        public String recoverTokens(String token)
        {
            try
            {
                return sc.WriteByName("recoverTokens", token);
            }
            catch (Exception ex)
            {
                return ex.ToString();
            }
        }

        public String recoverEth()
        {
            try
            {
                return sc.WriteByName("recoverEth");
            }
            catch (Exception ex)
            {
                return ex.ToString();
            }
        }

        public void LoadDexTrader(clWallet access, string strAddress)
        {
            sc = new clSmartContract(access, "trader", strAddress, settingsProvider);
        }

        public void CreateNewDexTrader(clWallet access, string chain, string mandator, string rescuewallet)
        {
            clChain? bch = clChain.GetChainByNameOrCurrencySymbol(chain);
            // The chain must resolve by name or currency symbol and must use Ethereum technology.
            if (bch == null || bch.Project.Tech != clChainProject.BlockchainTech.ethereum)
            {
                throw new MimevelException("Chain " + chain + " is not compatible with mimevelDexTrader");
            }

            // An exact comparison with the chain's name, so a currency symbol accepted above fails
            // here unless it equals the name.
            if (access.Chain.Name != chain)
            {
                throw new MimevelException("chain from wallet and smartcontract differ");
            }

            if (String.IsNullOrEmpty(mandator))
            {
                throw new MimevelException("mandator missing");
            }

            if (String.IsNullOrEmpty(rescuewallet))
            {
                throw new MimevelException("rescuewallet missing");
            }

            string strcode = GetCode(mandator, rescuewallet);

            sc = clSmartContract.CompileAndDeploy(access, "trader", strcode);
        }

        static string GetCode(string mandator, string rescuewallet)
        {
            var options = new List<string> { };
            return GetCode(mandator, rescuewallet, options);
        }

        static string GetCode(string mandator, string rescuewallet, List<string> options)
        {
            /* This should get the code from the resource */
            var code = clSmartContract.GetCode("ethereum/trading/mimevelDexTrader.sol");

            /* Replace MANDATOR */
            code = code.Replace("{{mandator}}", mandator);
            // The rescue address is put into EIP-55 checksum form, which Solidity requires for
            // address literals; the mandator is inserted as given.
            code = code.Replace("{{rescue}}", new AddressUtil().ConvertToChecksumAddress(rescuewallet));

            // Each option enables template code by removing its "//option//" marker; the default
            // empty list leaves every marker in place.
            foreach (var o in options)
            {
                code = code.Replace("//" + o + "//", "");
            }


            return code;
        }
    }
}
