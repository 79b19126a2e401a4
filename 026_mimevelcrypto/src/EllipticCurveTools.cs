/*
 * Generates an elliptic-curve key pair on a named SEC curve and returns both halves as PEM text,
 * with the private half optionally password-encrypted. CreateCurve gets the domain parameters from
 * CreateCurveDomain and seeds a generator with a fresh SecureRandom. It then passes each key to
 * GetAsPem, which writes it into an in-memory string.
 */
using Nethereum.Util;
using Org.BouncyCastle.Asn1.Sec;
using Org.BouncyCastle.Asn1.X9;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Agreement;
using Org.BouncyCastle.Crypto.Digests;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Macs;
using Org.BouncyCastle.Crypto.Modes;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Crypto.Signers;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.OpenSsl;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.Utilities;
using System.IO;
using System.Net.NetworkInformation;

namespace mimevel.crypto
{
    public class EllipticCurveTools
    {
        private static ECDomainParameters CreateCurveDomain(string curveName)
        {
            // The name is looked up in the SEC registry, for example "secp256k1"; the curve, base
            // point, order and cofactor are copied into the domain parameters the key generator
            // needs.
            X9ECParameters x = SecNamedCurves.GetByName(curveName);
            return new ECDomainParameters(x.Curve, x.G, x.N, x.H);
        }

        public static (string priv, string pub) CreateCurve(string curveName, int keySize, string password)
        {
            var domainParams = CreateCurveDomain(curveName);
            var generator = new ECKeyPairGenerator();
            var keyGenParams = new ECKeyGenerationParameters(domainParams, new SecureRandom());
            generator.Init(keyGenParams);
            var keyPair = generator.GenerateKeyPair();

            return (
                GetAsPem(keyPair.Private, password),
                GetAsPem(keyPair.Public));
        }

        private static string GetAsPem(AsymmetricKeyParameter asyncKeyParam, string? password = null)
        {
            var textWriter = new StringWriter();
            var pemWriter = new PemWriter(textWriter);

                // A null or empty password writes the key unencrypted. Otherwise the PEM block is
                // encrypted with Triple-DES in CBC mode under the password, using a random IV
                // drawn from a new SecureRandom.
                if (string.IsNullOrEmpty(password))
                {
                    pemWriter.WriteObject(asyncKeyParam);
                }
                else
                {
                    pemWriter.WriteObject(asyncKeyParam, "DES-EDE3-CBC", password.ToCharArray(), new SecureRandom());
                }
                pemWriter.Writer.Flush();
                pemWriter.Writer.Close();
            return textWriter.ToString();
        }

    }
}
