/*
 * Helpers for an HD wallet: BIP39 phrases become seeds, seeds become BIP32 extended keys along a
 * path, and extended public keys yield child public keys and from them checksummed Ethereum-style
 * addresses. DeriveMimevelWalletAddress chains these steps, mapping a 9-character ID to a
 * two-level child path so an address can be computed from an xpub alone. Mnemonic phrases can be
 * stored as four-letter prefixes and expanded back against the English word list. The class also
 * parses gas and price statistics fetched over HTTP, checks address spelling, builds
 * block-explorer URLs from chain templates, and offers RunTest, which checks the whole derivation
 * chain against fixed vectors.
 */
using Nethereum.Hex.HexConvertors.Extensions;
using Nethereum.RPC.Eth.DTOs;
using Newtonsoft.Json.Linq;
using NBitcoin;
using Nethereum.Signer;
using Nethereum.Util;
using Nethereum.Web3;
using Nethereum.Web3.Accounts;
using System.Globalization;
using System.Net.Http;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using mimevel.common.Exceptions;
using System.Diagnostics;
using KeyPath = NBitcoin.KeyPath;

namespace mimevel.crypto
{
    public class clWalletTools
    {
        /// <summary>
        /// Holds prices and per-chain gas figures parsed from one JSON document. Both gas
        /// dictionaries are keyed by the canonical chain name that the clChain lookup returns, so
        /// queries by another spelling of the same chain still hit.
        /// </summary>
        public class clChainStats
        {
            public decimal EthPrice_USD = 0;
            public decimal EthPrice_EUR = 0;
            private Dictionary<string, decimal> GasPrice = new Dictionary<string, decimal>();
            private Dictionary<string, decimal> GasPriceMax = new Dictionary<string, decimal>();

            /// <summary>
            /// Expects "ethprice" with EUR and USD values, plus "gasprice" and "gasalert" objects
            /// whose property names are chain names or currency symbols.
            /// </summary>
            public clChainStats(string json)
            {
                JObject o = JObject.Parse(json);
                EthPrice_EUR = (decimal)o.SelectToken("ethprice.EUR");
                EthPrice_USD = (decimal)o.SelectToken("ethprice.USD");

                // Each gas price is clamped to at least 1.0, so a reported 0.4 is stored as 1.0.
                // Any entry that throws during chain lookup or numeric conversion is skipped
                // silently by the empty catch.
                foreach (JProperty j in o["gasprice"])
                    try { this.GasPrice[clChain.GetChainByNameOrCurrencySymbol(j.Name).Name] = Math.Max((decimal)j.Value, 1.0m); } catch (Exception) { }

                // Alert thresholds are stored as given, without the clamp applied to prices.
                foreach (JProperty j in o["gasalert"])
                    try { this.GasPriceMax[clChain.GetChainByNameOrCurrencySymbol(j.Name).Name] = (decimal)j.Value; } catch (Exception) { }
            }

            /// <summary>
            /// Multiplies price by gas units and divides by 10^9, converting through double. With a
            /// price of 30 and 21000 gas, the result is 630000 / 1e9 = 0.00063.
            /// </summary>
            public decimal GetTransactionCostsETH(clChain chain)
            {
                return (decimal)(Convert.ToDouble(this.GetGasPrice(chain) * this.GetGas(chain)) / Math.Pow(10, 9));
            }

            /// <summary>
            /// Testnet chains get a 50% surcharge, so 20 becomes 30. A chain absent from the parsed
            /// gasprice object makes the dictionary indexer throw KeyNotFoundException.
            /// </summary>
            internal decimal GetGasPrice(clChain chain)
            {
                if (chain.IsTestnet)
                {
                    return this.GasPrice[chain.Name] * 1.5m;
                }
                return this.GasPrice[chain.Name];
            }

            /// <summary>
            /// Fixed at 21000 for every chain; the argument is not consulted.
            /// </summary>
            internal decimal GetGas(clChain chain)
            {
                return 21000;
            }

            /// <summary>
            /// True only when the stored price is strictly above the threshold. The testnet
            /// surcharge from GetGasPrice is not applied here, and both dictionaries must contain
            /// the chain or the indexer throws.
            /// </summary>
            internal bool HighGasAlert(clChain chain)
            {
                return this.GasPrice[chain.Name] > this.GasPriceMax[chain.Name];
            }
        }

        public clWalletTools()
        {

        }

        /// <summary>
        /// Checks the seed, the root and path extended keys, eight child key/address rows, two
        /// ID-based addresses, the shorten/expand round trip and a rough uniformity test of the
        /// entropy source. Every mismatch throws.
        /// </summary>
        public void RunTest()
        {
            string mnemonics = "dice much bless clean material grit butter boring accuse ugly tonight lounge source swap lake";
            string pass = null;
            // Hardened BIP44 account path with coin type 60, ending in the unhardened chain 0.
            // Children below it can therefore be derived from the xpub alone.
            string path = "m/44'/60'/0'/0";


            string strXpub = "xpub6ET7WB4o58tKLRkseFNmeQ882pVdQoJVveCjQ1AbEnhnQ55n7EY4mXTnKrn5YAr3Pdn9QhE5Yo1Tpc5m46AqM454GjVQgzMsgRCLfLMszuN";
            string strXprv = "xprvA1Tm6fXuEmL27wgQYDqmHGBPUnf91LaeZRH8bckygTAoXGkdZhDpDj9JUbaUFvcBhGrEgKPEuTMMXzP6VLKTY4MBYJq9S2qvZBtYjcuxu5f";
            string strEntropy = "23feed6bb3408f879358dc78067b629cafc5218d887d06a1b52d6d9085701142338e3171c868918950e4e60f061d004b57131a2754486645b640c55a060f11bb";
            string strXprv0 = "xprv9s21ZrQH143K2HReKCpi2cKzCrDinrfDT8E2Qt7nrnRMLDCfmhjJHpY34v8XqFF64EbHSM5LzPdoagG97eiYP9RVkJ3ZYxcSsPdKXTxtX1K";



            // Each row holds a child index under the path, the expected checksum address, the
            // expected public key hex and the expected private key hex.
            string[,] ids = {
                { "0", "0xd210e22fe7af8Cc9FFbE72C54DCDBd82891e0756","0x034206761526a75abb9abe88806fa988d2361994311f18e503ddafdc02c282cae0","0x67220483449f0f0afb20517a4c908be8f35e5323c13a904316c48b672e6d9e0e" },
                { "7", "0xC4f9e1f57c506a2ecefbC81e961600Aec4bf915C","0x02af14a80e2f3f665be5ab42cdf3e832ccb9cceaff398c64abe288a136aaad2696","0x68eb6fbe6e06c482637c570f3434c5d2912fb2fd562285fdac98046dfd793650" },
                { "8", "0xAAC43Fd010D96De53Fa984a0fCf7619967B3B486","0x039ee5238722c9bf88c40048d8c7b93c28dbaf4e530d857d194545a9dfd3aeaaf3","0x1e27787c43e3ef5172e5b00835dd845eef87f81217aadb2a2e05c9eb9a694ba6" },
                { "9", "0x9167B9144A18bc71c7131b4302fd8aF7b4602E00","0x03886a49591aa90958a3392552f39442476a5a041f43bb5a676f52ae7505d6035e","0xb474f75e1c7e2807a2eb1f5123255243361c19acf8a0b1bf8a819303383a0793" },
                { "10", "0x105AdE2152EF3a815Da7befB089a00C69cDbE555","0x03f22de632e4078d89fb06c174b5aac73c6158e9b99f2cb5c3005c736ff12da80f","0xac752f002d7fa226752a84dd2fd1a7c419524dd90608ce6eb6ba19bbeda1fec7" },
                { "11", "0xEd65e15B4C1F740245c9b8bE0976b0b71ff82dfB","0x02aa844639f30459bc22592261feefd6ded3fbb331597c5001df770297aec179b9","0x6dccddb97f95ee8724653c4f77242ff818d285e70be9ba943118005a3c6ab451" },
                { "12", "0x24AE0b15959525DB2792a8C7da9dE75BF9bAe07c","0x02c70da49b8cd5f831107aaff14e77feb3a9d71782498ab3f600a482e75491d454","0xc2c54149fe10f3f482ea862efaa348e08ceecfcd00c3595622bac9d15e3aa456" },
                { "13", "0xC6A5b06167BBE1CD18241ac950Ba227A85E94af5","0x0369acf1841bcfc80b01899fa2eadba4802e5ded0db453f6ca0595200c42d69ddc","0x0dafdbe6d60a917e3e03517758dd279a8e5cf6f6f6591ea6a1d476104a51665f" }
            };


            // Ableitung
            byte[] seed = clWalletTools.MnemonicsToSeed(mnemonics, pass);
            if (seed.ToHex() != strEntropy) throw new MimevelException("wrong");

            ExtPubKey xpubkey;
            BitcoinExtKey xprvkey;
            // The empty path result is compared with the root vector strXprv0 before the real path
            // is checked.
            clWalletTools.SeedToExtendedKey(seed, "", out xpubkey, out xprvkey);
            if (xprvkey.ToString() != strXprv0) throw new MimevelException("wrong");

            clWalletTools.SeedToExtendedKey(seed, path, out xpubkey, out xprvkey);
            if (xpubkey.ToString(Network.Main) != strXpub) throw new MimevelException("wrong");
            if (xprvkey.ToString() != strXprv) throw new MimevelException("wrong");

            // Indices are passed as decimal strings, which KeyPath reads as single unhardened
            // steps. Public derivation from the xpub must therefore agree with private derivation
            // from the xprv.
            for (int i = 0; i <= 7; i++)
            {
                uint ix = uint.Parse(ids[i, 0]);
                string addr = ids[i, 1];
                string newpub = ids[i, 2];
                string newprv = ids[i, 3];

                string testpub = clWalletTools.ExtendedPubKeyToWalletPubKey(strXpub, ix.ToString());
                if (testpub != newpub) throw new MimevelException("wrong");

                if (clWalletTools.WalletPubKeyToAddress(testpub) != addr) throw new MimevelException("wrong");

                if (clWalletTools.ExtendedPrvKeyToWalletPrvKey(strXprv, ix.ToString()) != newprv) throw new MimevelException("wrong");
            }

            if (clWalletTools.DeriveMimevelWalletAddress(strXpub, "A00000000") != "0x9F4e238Be17Fb402FdaB3e3303709669f0a51Dbc") throw new MimevelException("wrong");
            if (clWalletTools.DeriveMimevelWalletAddress(strXpub, "A1234ABCD") != "0x7Bd72557Ca60DF83586d50D7854397810E86Ab7D") throw new MimevelException("wrong");


            // Random Mnemonics


            string strMnemon = clWalletTools.RandomMnemonics();
            // The round trip relies on every English BIP39 word being unique in its first four
            // letters.
            if (clWalletTools.BeautifyMnemonics(clWalletTools.ShortenMnemonics(strMnemon)) != strMnemon) throw new MimevelException("wrong");

            // check 50.000 of each number, tolerance 2%

            int intLength = 50000;
            // With 256·50000 random bytes, each byte value is expected 50000 times; the allowed
            // deviation is 2% of that, i.e. 1000 occurrences.
            double dblSigma = intLength * 0.02;

            byte[] aby = clWalletTools.GetEntropy(256 * intLength);

            int[] abyCount = new int[256];
            foreach (byte by in aby) abyCount[by]++;

            for (int i = 0; i < 256; i++) if (Math.Abs(abyCount[i] - intLength) > dblSigma) throw new MimevelException("Test failed, no even distribution");

        }

        /// <summary>
        /// Composes the ID-to-path mapping, public child derivation and address hashing, so no
        /// private key is needed.
        /// </summary>
        public static string DeriveMimevelWalletAddress(string xpub, string kvid)
        {
            return WalletPubKeyToAddress(ExtendedPubKeyToWalletPubKey(xpub, MimevelIDToPath(kvid)));
        }

        /// <summary>
        /// Maps a 9-character ID to a two-level unhardened path: the UTF-16 code of the first
        /// character, then the remaining eight hex digits as a 32-bit number. "A1234ABCD" gives
        /// 65/305441741 and "A00000000" gives 65/0. Any other length throws, and non-hex digits
        /// make uint.Parse throw.
        /// </summary>
        public static string MimevelIDToPath(string strkvid)
        {
            if (strkvid.Length != 9) throw new MimevelException("wrong id");

            uint id1 = strkvid[0];
            UInt32 id2 = uint.Parse(strkvid.Substring(1, 8), NumberStyles.HexNumber);
            return id1.ToString() + "/" + id2.ToString();
        }

        #region Derivation
        /// <summary>
        /// The phrase is first expanded by BeautifyMnemonics, so four-letter prefixes and '+' or
        /// '.' separators are accepted. The BIP39 seed is then derived with the given passphrase;
        /// RunTest passes null.
        /// </summary>
        public static byte[] MnemonicsToSeed(string strMnemonics, string pass)
        {
            return new Mnemonic(BeautifyMnemonics(strMnemonics), NBitcoin.Wordlist.English).DeriveSeed(pass);
        }
        /// <summary>
        /// Builds the seed, derives along strPath and serializes the public extended key for the
        /// Bitcoin main network.
        /// </summary>
        public static string MnemonicsToExtendedPubKey(string strMnemonics, string strPassword, string strPath)
        {
            ExtPubKey xpub;
            BitcoinExtKey xprv;
            clWalletTools.SeedToExtendedKey(clWalletTools.MnemonicsToSeed(strMnemonics, strPassword), strPath, out xpub, out xprv);
            return xpub.ToString(Network.Main);
        }
        /// <summary>
        /// Same derivation as above, but returns the private extended key serialized by
        /// GetWif(Network.Main) inside SeedToExtendedKey.
        /// </summary>
        public static string MnemonicsToExtendedPrvKey(string strMnemonics, string strPassword, string strPath)
        {
            ExtPubKey xpub;
            BitcoinExtKey xprv;
            clWalletTools.SeedToExtendedKey(clWalletTools.MnemonicsToSeed(strMnemonics, strPassword), strPath, out xpub, out xprv);
            return xprv.ToString();
        }
        #endregion

        #region Mnemonics
        /// <summary>
        /// Splits on space, '+' and '.', dropping empty tokens, and replaces each token with the
        /// first English word starting with it. For example, "bles+clea" becomes "bless clean". An
        /// unmatched token throws from FindMnemonic.
        /// </summary>
        public static string BeautifyMnemonics(string strShortMnemonics)
        {
            string[] strMnemonicEntries = strShortMnemonics.Split(new char[] { ' ', '+', '.' }, StringSplitOptions.RemoveEmptyEntries);
            for (int i = 0; i <= strMnemonicEntries.GetUpperBound(0); i++)
            {
                strMnemonicEntries[i] = FindMnemonic(strMnemonicEntries[i]);
            }
            return string.Join(" ", strMnemonicEntries);
        }
        /// <summary>
        /// Reduces each word to four characters. Two-letter words gain "++", three-letter words
        /// gain "+", and longer words keep their first four letters, so "bless" becomes "bles". The
        /// padding uses a separator character, so BeautifyMnemonics drops it on expansion.
        /// </summary>
        public static string ShortenMnemonics(string strMnemonics)
        {
            string[] strMnemonicEntries = strMnemonics.Split(new char[] { ' ', '+', '.' }, StringSplitOptions.RemoveEmptyEntries);
            for (int i = 0; i <= strMnemonicEntries.GetUpperBound(0); i++)
            {
                switch (strMnemonicEntries[i].Length)
                {
                    case 2:
                        strMnemonicEntries[i] += "++";
                        break;
                    case 3:
                        strMnemonicEntries[i] += "+";
                        break;
                    default:
                        strMnemonicEntries[i] = strMnemonicEntries[i].Substring(0, 4);
                        break;
                }
            }
            return string.Join(" ", strMnemonicEntries);
        }
        /// <summary>
        /// Linear scan over the word list for the first entry starting with the lowercased input.
        /// Because the list is alphabetical, a full word that is also a prefix of a later one
        /// ("act" versus "action") resolves to itself.
        /// </summary>
        private static string FindMnemonic(string strmnemonic)
        {
            NBitcoin.Wordlist wl = NBitcoin.Wordlist.English;
            for (int i = 0; i < wl.WordCount; i++)
            {
                if (wl.GetWordAtIndex(i).StartsWith(strmnemonic.ToLower()))
                {
                    return wl.GetWordAtIndex(i);
                }
            }
            throw new MimevelException("mnemonic not found");
        }
        /// <summary>
        /// 32 bytes of entropy are 256 bits, which BIP39 encodes as a 24-word phrase.
        /// </summary>
        public static string RandomMnemonics()
        {
            return new Mnemonic(NBitcoin.Wordlist.English, clWalletTools.GetEntropy(32)).ToString();
        }

        #endregion

        #region secrets

        public static byte[] GetEntropy(int nCount)
        {
            return NBitcoin.RandomUtils.GetBytes(nCount);
        }


        /// <summary>
        /// The seed goes to ExtKey as hex and is derived along path. Neuter strips the private part
        /// to give the matching public extended key, and GetWif serializes the private one for the
        /// main network.
        /// </summary>
        public static void SeedToExtendedKey(byte[] seed, string path, out ExtPubKey xpub, out BitcoinExtKey xprv)
        {
            ExtKey exkey = new ExtKey(seed.ToHex());
            exkey = exkey.Derive(new KeyPath(path));
            xpub = exkey.Neuter();
            xprv = exkey.GetWif(Network.Main);
        }

        /// <summary>
        /// Parses a main-network xpub and derives path publicly, so only unhardened steps can be
        /// used. Returns the compressed public key as 0x-prefixed hex, matching the rows in
        /// RunTest.
        /// </summary>
        public static string ExtendedPubKeyToWalletPubKey(string xpub, string path)
        {
            PubKey wpub = ExtPubKey.Parse(xpub, Network.Main).Derive(new KeyPath(path)).PubKey;
            return "0x" + wpub.ToHex();
        }

        /// <summary>
        /// Private counterpart of the method above; it returns the raw private scalar bytes as
        /// 0x-prefixed hex.
        /// </summary>
        public static string ExtendedPrvKeyToWalletPrvKey(string xprv, string path)
        {
            ExtKey wprv = new BitcoinExtKey(xprv, Network.Main).ExtKey.Derive(new KeyPath(path));

            byte[] aby = wprv.PrivateKey.ToBytes();

            return "0x" + aby.ToHex();
        }

        /// <summary>
        /// Nethereum's Account computes the address from the private key hex.
        /// </summary>
        public static string WalletPrvKeyToAddress(string prv)
        {
            Account wallet = new Account(prv);
            return wallet.Address;
        }

        /// <summary>
        /// Decompresses the key and drops the leading format byte, leaving 64 bytes of X and Y.
        /// Those are hashed with Keccak-256, and the last 20 of the 32 hash bytes become the
        /// address, written in EIP-55 mixed case.
        /// </summary>
        public static string WalletPubKeyToAddress(string pub)
        {
            EthECKey k = new EthECKey(pub.HexToByteArray(), false);
            byte[] pubuncompressed = k.GetPubKey(false);
            byte[] pubnopref = new byte[pubuncompressed.Length - 1];

            Array.Copy(pubuncompressed, 1, pubnopref, 0, pubnopref.Length);

            Sha3Keccack s3 = new Sha3Keccack();
            byte[] addrraw = s3.CalculateHash(pubnopref);

            // 32 − 12 = 20 bytes remain, the length of an address.
            byte[] addrfin = new byte[addrraw.Length - 12];
            Array.Copy(addrraw, 12, addrfin, 0, addrraw.Length - 12);

            AddressUtil u = new AddressUtil();
            return u.ConvertToChecksumAddress(addrfin.ToHex());
        }
        #endregion

        #region Addresses
        public static string GetWellformedAddress(string strAddress)
        {
            AddressUtil u = new AddressUtil();
            return u.ConvertToChecksumAddress(strAddress);
        }
        public static bool CheckAddressformat(string strAddress)
        {
            // The pattern has no anchors, so it only requires "0x" followed by 40 hex digits
            // somewhere in the string; letter case is not checked.
            return !string.IsNullOrEmpty(strAddress) && Regex.IsMatch(strAddress, "0x[A-Fa-f0-9]{40}");
        }
        public static bool CheckWellformedAddressformat(string strAddress)
        {
            // Also requires the exact EIP-55 spelling, so an all-lowercase address passes
            // CheckAddressformat but fails here unless its checksum calls for no capitals.
            return CheckAddressformat(strAddress) && GetWellformedAddress(strAddress) == strAddress;
        }
        #endregion

        #region tick
        /// <summary>
        /// The downloaded JSON goes straight to the clChainStats constructor, so a malformed
        /// response throws during parsing.
        /// </summary>
        public static clChainStats GetChainStats()
        {
            return new clChainStats(HttpDownload("https://ether.mimevel.example/stats"));
        }

        #endregion

        #region HTTP Client
        public static string HttpDownload(string strURL)
        {
            return HttpRequest(HttpMethod.Get, strURL, null);
        }
        public static string HttpPost(string strURL, string strData)
        {
            return HttpRequest(HttpMethod.Post, strURL, strData);
        }
        /// <summary>
        /// GET and POST are dispatched to the shared request helper of the common library; any
        /// other method returns an empty string.
        /// </summary>
        public static string HttpRequest(HttpMethod strMethod, string strURL, string strData = null)
        {
            int retry = 5;
            try
            {
                retry--;
                if (strMethod == HttpMethod.Get) return mimevel.common.Globals.WebRequestCreatorSite.FetchString(strURL, "GET");
                if (strMethod == HttpMethod.Post) return mimevel.common.Globals.WebRequestCreatorSite.PostString(strURL, strData, "POST");
            }
            catch 
            { 
                if ( retry == 0 ) throw;
                Thread.Sleep(200);
            }
            return "";
        }
        #endregion

        #region Trackers
        /// <summary>
        /// URLs dedicated to the token like https://etherscan.io/address/[ADDRESS]
        /// </summary>
        public static string GetTransTrackerUrl(string strChainName, string strContractAddress)
        {
            // Null input or an unknown chain gives null rather than an exception. The chain's
            // TransTrackerUrl is a format string whose {0} receives the value.
            if (strContractAddress == null || strChainName == null) return null;
            clChain c = clChain.GetChainByNameOrCurrencySymbol(strChainName);
            if (c == null)  return null;
            return string.Format(c.TransTrackerUrl, strContractAddress);
        }
        public static string GetTransTrackerUrl(string strTransID)
        {
            if (strTransID == null) return null;
            // Splits on ':' or '_' into at most three parts, the first being the chain and the
            // second the transaction hash, so "ETH:0xabc_1" yields "ETH" and "0xabc". An ID with
            // no separator has only one part, and sp[1] then throws.
            string[] sp = strTransID.Split(new char[] { ':', '_' }, 3);
            return clWalletTools.GetTransTrackerUrl(sp[0], sp[1]);
        }
        public static void OpenTransTracker(string strTransID)
        {
            string url = GetTransTrackerUrl(strTransID);
            if (url == null) return;
            OpenUrlDesktop(url);
        }
        public static string GetAddressTrackerUrl(string strChainName, string strContractAddress)
        {
            if (strContractAddress == null || strChainName == null) return null;
            clChain c = clChain.GetChainByNameOrCurrencySymbol(strChainName);
            if (c == null) return null;
            return string.Format(c.AddressTrackerUrl, strContractAddress);
        }
        public static string GetAddressTrackerUrl(string strContractAddress)
        {
            if (strContractAddress == null) return null;
            // Same "chain:value" convention as the transaction variant; the part after the second
            // separator is ignored.
            string[] sp = strContractAddress.Split(new char[] { ':', '_' }, 3);
            return clWalletTools.GetAddressTrackerUrl(sp[0], sp[1]);
        }
        public static void OpenAddressTracker(string strContractAddress)
        {
            string url = GetAddressTrackerUrl(strContractAddress);
            if (url == null) return;
            OpenUrlDesktop(url);
        }
        public static string GetTokenTrackerUrl(string strChainName, string strContractAddress)
        {
            if (strContractAddress == null || strChainName == null) return null ;
            clChain c = clChain.GetChainByNameOrCurrencySymbol(strChainName);
            if (c == null) return null;
            return string.Format(c.TokenTrackerUrl, strContractAddress);
        }
        public static string GetTokenTrackerUrl(string strContractAddress)
        {
            if (strContractAddress == null) return null;
            string[] sp = strContractAddress.Split(new char[] { ':', '_' }, 3);
            return GetTokenTrackerUrl(sp[0], sp[1]);
        }
        /// <summary>
        /// Unlike the other Open methods, this one reports whether a URL was found and opened.
        /// </summary>
        public static bool OpenTokenTracker(string strContractAddress)
        {
            string url = GetTokenTrackerUrl(strContractAddress);
            if (url == null) return false;
            OpenUrlDesktop(url);
            return true;
        }
        /// <summary>
        /// UseShellExecute hands the URL to the operating system, which opens it with the default
        /// handler, usually the browser.
        /// </summary>
        private static void OpenUrlDesktop(string url)
        {
            var processStartInfo = new ProcessStartInfo
            {
                FileName = url,
                UseShellExecute = true
            };
            Process.Start(processStartInfo);
        }
        #endregion
        

        /// <summary>
        /// Blocks the calling thread until the task ends; a faulted task surfaces as an
        /// AggregateException from Wait.
        /// </summary>
        public static T CallHelper<T>(Task<T> asynccall)
        {
            asynccall.Wait();
            return asynccall.Result;
        }
    }
}
