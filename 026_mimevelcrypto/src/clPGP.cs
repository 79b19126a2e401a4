/*
 * Turns text into an ASCII-armored OpenPGP message locked with a passphrase, and reads such
 * messages back either with the passphrase or with an armored secret key ring. Both decrypt paths
 * go through Decrypt. Decrypt parses the armor and hands each encrypted packet to a
 * caller-supplied opener. It unwraps an optional compression layer and returns the literal data as
 * UTF-8 text.
 */
using System.IO;
using System.Text;
using Org.BouncyCastle.Bcpg;
using Org.BouncyCastle.Bcpg.OpenPgp;
using Org.BouncyCastle.Security;
using mimevel.common.Exceptions;

namespace mimevel.crypto
{
    /// <summary>
    /// OpenPGP messages as ASCII-armored text: encrypted with a passphrase (AES-256, with an
    /// integrity check), and decrypted with the passphrase or with an armored secret key.
    /// </summary>
    public static class clPGP
    {
        public static string EncryptString(string data, string key)
        {
            byte[] plain = Encoding.UTF8.GetBytes(data);
            // The armor footer is written only when the armored stream is disposed, so the bytes
            // are taken after the using block; MemoryStream.ToArray still works if that disposal
            // closed it.
            var output = new MemoryStream();
            using (var armored = new ArmoredOutputStream(output))
            {
                // true adds the integrity packet that Decrypt checks with Verify; SecureRandom
                // supplies the session key and salt.
                var generator = new PgpEncryptedDataGenerator(SymmetricKeyAlgorithmTag.Aes256, true, new SecureRandom());
                generator.AddMethod(key.ToCharArray(), HashAlgorithmTag.Sha256);
                // Opening with a buffer writes the data in partial-length chunks, so the total
                // size need not be known first.
                using (var encrypted = generator.Open(armored, new byte[1 << 16]))
                using (var literal = new PgpLiteralDataGenerator().Open(encrypted, PgpLiteralData.Binary, PgpLiteralData.Console, plain.Length, DateTime.UtcNow))
                {
                    literal.Write(plain, 0, plain.Length);
                }
            }
            return Encoding.ASCII.GetString(output.ToArray());
        }

        public static string DecryptString(string blob, string key)
        {
            // Packets that are not passphrase-encrypted give null, and Decrypt skips them.
            return Decrypt(blob, encrypted => (encrypted as PgpPbeEncryptedData)?.GetDataStream(key.ToCharArray()));
        }

        /// <summary>
        /// Decrypts a message to a public key with the armored secret key and its passphrase.
        /// </summary>
        public static string DecryptStringByPrivateKey(string data, string privateKey, string pass)
        {
            // GetDecoderStream takes armored or binary key rings alike; the bundle is read once,
            // before any packet is tried.
            var secretKeys = new PgpSecretKeyRingBundle(PgpUtilities.GetDecoderStream(new MemoryStream(Encoding.ASCII.GetBytes(privateKey))));
            return Decrypt(data, encrypted =>
            {
                var publicKeyData = encrypted as PgpPublicKeyEncryptedData;
                // Packets for recipients whose key id is not in the bundle give null and are
                // skipped.
                var secretKey = publicKeyData == null ? null : secretKeys.GetSecretKey(publicKeyData.KeyId);
                return secretKey == null ? null : publicKeyData.GetDataStream(secretKey.ExtractPrivateKey(pass.ToCharArray()));
            });
        }

        private static string Decrypt(string armored, Func<PgpEncryptedData, Stream> open)
        {
            var factory = new PgpObjectFactory(PgpUtilities.GetDecoderStream(new MemoryStream(Encoding.ASCII.GetBytes(armored))));
            // An armored message may begin with a marker packet, so a second object is read when
            // the first is not the encrypted data list.
            var list = factory.NextPgpObject() as PgpEncryptedDataList ?? factory.NextPgpObject() as PgpEncryptedDataList;
            if (list == null) throw new MimevelException("no PGP message");
            // The first packet that opens wins. For a message to two recipients where only the
            // second key is present, the first yields null and the second decrypts.
            foreach (PgpEncryptedData encrypted in list.GetEncryptedDataObjects())
            {
                Stream clear = open(encrypted);
                if (clear == null) continue;
                var message = new PgpObjectFactory(clear).NextPgpObject();
                // Only one compression layer is removed; EncryptString writes none, but other
                // senders may.
                if (message is PgpCompressedData compressed) message = new PgpObjectFactory(compressed.GetDataStream()).NextPgpObject();
                string text;
                using (var reader = new StreamReader(((PgpLiteralData)message).GetInputStream(), Encoding.UTF8))
                    text = reader.ReadToEnd();
                // Verify runs after the whole plaintext is read, because the integrity check
                // covers all of it; an altered message throws instead of returning text.
                if (encrypted.IsIntegrityProtected() && !encrypted.Verify()) throw new MimevelException("PGP message was altered");
                return text;
            }
            throw new MimevelException("no key for this PGP message");
        }
    }
}
