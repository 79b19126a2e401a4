/*
 * xUnit tests that pin the wallet helpers to one fixed key. They check that the key and address
 * derive as expected, and that message and transaction signatures recover to that address. They
 * also check that a wallet survives its readable text, that a PGP message opens only with its
 * passphrase, and that a token sale action keeps its subtype through XML. Each test builds its own
 * objects from the constants, so they share no state and run in any order.
 */
using System;
using System.IO;
using System.Numerics;
using System.Text;
using System.Xml.Serialization;
using mimevel.common.Exceptions;
using mimevel.crypto;
using Nethereum.Hex.HexTypes;
using Nethereum.RPC.Eth.DTOs;
using Nethereum.Signer;
using Nethereum.Util;
using Xunit;

namespace mimevel.crypto.Tests
{
    public class WalletTests
    {
        // First key and address below m/44'/60'/0'/0 of the library's own test mnemonic.
        private const string Xprv = "xprvA1Tm6fXuEmL27wgQYDqmHGBPUnf91LaeZRH8bckygTAoXGkdZhDpDj9JUbaUFvcBhGrEgKPEuTMMXzP6VLKTY4MBYJq9S2qvZBtYjcuxu5f";
        private const string Key = "0x67220483449f0f0afb20517a4c908be8f35e5323c13a904316c48b672e6d9e0e";
        private const string Address = "0xd210e22fe7af8Cc9FFbE72C54DCDBd82891e0756";

        [Fact]
        public void DerivesAddressFromKnownKey()
        {
            // Assert.Equal is case-sensitive, so the derived key must come back in exactly this
            // lowercase, 0x-prefixed form.
            Assert.Equal(Key, clWalletTools.ExtendedPrvKeyToWalletPrvKey(Xprv, "0"));
            // The address is compared with its mixed letter case, so both helpers must return that
            // same casing.
            Assert.Equal(Address, clWalletTools.WalletPrvKeyToAddress(Key));
            Assert.Equal(Address, new clWalletOffline(Key, "sepolia").Address);
        }

        [Fact]
        public void SignedMessageVerifiesAgainstTheWallet()
        {
            var wallet = new clWalletOffline(Key, "sepolia");
            byte[] hash = new Sha3Keccack().CalculateHash(Encoding.UTF8.GetBytes("Zeichnung 42"));

            // The message is hashed with Keccak-256 first, and the signature is made over that
            // 32-byte hash.
            EthECDSASignature signature = wallet.CreateSignature(hash, null);

            Assert.Equal(Address, EthECKey.RecoverFromSignature(signature, hash).GetPublicAddress());
            byte[] otherHash = new Sha3Keccack().CalculateHash(Encoding.UTF8.GetBytes("Zeichnung 43"));
            // Recovering against another hash gives a different address, which shows the signature
            // is bound to its hash.
            Assert.NotEqual(Address, EthECKey.RecoverFromSignature(signature, otherHash).GetPublicAddress());
        }

        [Fact]
        public void SignedTransactionComesFromTheWalletOnItsChain()
        {
            var wallet = new clWalletOffline(Key, "sepolia");
            // Nonce, gas and gas price are all set explicitly, so the signed bytes depend only on
            // these values and the key.
            var trans = new TransactionInput
            {
                From = wallet.Address, To = "0x105AdE2152EF3a815Da7befB089a00C69cDbE555", Value = new HexBigInteger(1000),
                Gas = new HexBigInteger(21000), GasPrice = new HexBigInteger(1000000000), Nonce = new HexBigInteger(3),
                ChainId = new HexBigInteger(wallet.Chain.EthereumChainId.Value)
            };

            string raw = wallet.SignTransaction(trans);

            // The case is ignored here because recovery may return the address in another letter
            // case.
            Assert.Equal(Address, TransactionVerificationAndRecovery.GetSenderAddress(raw), ignoreCase: true);
            // The cast requires a legacy transaction that carries a chain id; any other
            // transaction kind throws here.
            var signed = (Nethereum.Model.LegacyTransactionChainId)Nethereum.Model.TransactionFactory.CreateTransaction(raw);
            // 11155111 is the id clChain lists for sepolia, the chain the wallet was made for.
            Assert.Equal(new BigInteger(11155111), signed.GetChainIdAsBigInteger());
        }

        [Fact]
        public void WalletTextReadsBackToTheSameWallet()
        {
            var wallet = new clWalletOffline(Key, "sepolia");

            clWallet read = clWallet.FromReadableText(wallet.ToReadableText(), "sepolia");

            Assert.Equal(Address, read.Address);
            // Text that holds only an address, with no key, is refused with a MimevelException.
            Assert.Throws<MimevelException>(() => clWallet.FromReadableText("Adresse " + Address, "sepolia"));
        }

        [Fact]
        public void PgpMessageOpensOnlyWithItsKey()
        {
            string blob = clPGP.EncryptString("geheim: 0x6722", "schluessel-1");

            Assert.StartsWith("-----BEGIN PGP MESSAGE-----", blob);
            Assert.Equal("geheim: 0x6722", clPGP.DecryptString(blob, "schluessel-1"));
            // Only some exception is required, since a wrong passphrase may fail at different
            // points of decryption.
            Assert.ThrowsAny<Exception>(() => clPGP.DecryptString(blob, "schluessel-2"));
        }

        [Fact]
        public void ActionKeepsItsTypeThroughXml()
        {
            // The serializer is built for the base type, so reading back the derived action works
            // only if XmlSerializer knows that subtype.
            var serializer = new XmlSerializer(typeof(clTokenSaleAction));
            var writer = new StringWriter();
            serializer.Serialize(writer, clTokenSaleTransactionAction.CreateIssue(new[] { "1" }, new[] { Address }, new[] { 2.5m }));

            var read = (clTokenSaleTransactionAction)serializer.Deserialize(new StringReader(writer.ToString()));

            Assert.Equal(enTokenSaleActionType.IssueTokens, read.Action);
            Assert.Equal(2.5m, read.Values[0]);
        }
    }
}
