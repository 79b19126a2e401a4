/*
 * Decrypts one RSA block with a key read from PEM text, using BouncyCastle.
 */
using System.Security.Cryptography;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Encodings;
using Org.BouncyCastle.Crypto.Engines;
using Org.BouncyCastle.OpenSsl;

namespace garveLin.Net.Tools
{
    public class RSADecryptionHelper
    {
        public static byte[] Decrypt(byte[] data, string cert)
        {
            var keyParams = (AsymmetricKeyParameter) new PemReader(new System.IO.StringReader(cert)).ReadObject();

            // Unwraps the PKCS#1 encoder to its raw engine, so any padding bytes stay in the
            // returned block.
            var rsa = (RsaEngine) new Pkcs1Encoding(new RsaEngine()).GetUnderlyingCipher();

            // Passing false selects decryption, and data must fit in one key-sized block.
            rsa.Init(false, keyParams);

            return rsa.ProcessBlock(data, 0, data.Length);
        }
    }
}
