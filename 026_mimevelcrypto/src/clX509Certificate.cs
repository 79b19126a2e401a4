/*
 * Creates a self-signed X.509 certificate from a new 4096-bit RSA key pair, a random positive
 * 128-bit serial and identical subject and issuer names built from the given fields. It is valid
 * from one day before creation to three years after and signed with SHA-256 RSA-PSS using MGF1.
 * GetCertificate returns the certificate PEM and the key PEM together. The remaining helpers
 * convert certificates and key pairs between objects and PEM text or files.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;


using Org.BouncyCastle.X509;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Utilities;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Asn1.Pkcs;
using Org.BouncyCastle.OpenSsl;



namespace mimevel.crypto
{
    public class clX509Certificate
    {
        public static KeyValuePair<string, string> GetCertificate(string commonName, string emailAddress, string organization, string location, string state, string country)
        {
            AsymmetricCipherKeyPair keyPair = GenerateKeyPair();
            X509Certificate cert = CreateCertificate(keyPair, commonName, emailAddress, organization, location, state, country);
            string certPem = GetPEMStringFromCertificate(cert);
            string keyPem = GetPEMStringFromKeyPair(keyPair);

            // Key is the certificate PEM and Value is the combined private-plus-public key PEM.
            return new KeyValuePair<string, string>(certPem, keyPem);
        }

        private static AsymmetricCipherKeyPair GenerateKeyPair()
        {
            var keyPairGen = new RsaKeyPairGenerator();
            keyPairGen.Init(new KeyGenerationParameters(new Org.BouncyCastle.Security.SecureRandom(), 4096));  // 2048 / 4096 / 8192
            return keyPairGen.GenerateKeyPair();
        }

        private static X509Certificate CreateCertificate(AsymmetricCipherKeyPair keyPair, string commonName, string email, string organization, string location, string state, string country)
        {
            var certGen = new X509V3CertificateGenerator();
            Org.BouncyCastle.Security.SecureRandom random = new Org.BouncyCastle.Security.SecureRandom();
            byte[] serialNumber = new byte[16];
            random.NextBytes(serialNumber);
            // BigInteger(byte[]) reads the bytes as big-endian two's complement, so clearing the
            // top bit keeps the serial non-negative.
            serialNumber[0] &= 0x7F;
            certGen.SetSerialNumber(new Org.BouncyCastle.Math.BigInteger(serialNumber));

            // Field values are inserted verbatim into the DN string, so a comma or equals sign
            // inside a value changes how X509Name parses it.
            X509Name cn = new X509Name($"CN={commonName},EMAILADDRESS={email},O={organization},L={location},ST={state},C={country}");
            certGen.SetIssuerDN(cn);

            // NotBefore is 24 hours before generation and NotAfter three years after it, both in
            // UTC.
            certGen.SetNotBefore(DateTime.UtcNow.AddDays(-1));
            certGen.SetNotAfter(DateTime.UtcNow.AddYears(3));
            certGen.SetSubjectDN(new X509Name($"CN={commonName},EMAILADDRESS={email},O={organization},L={location},ST={state},C={country}"));
            certGen.SetPublicKey(keyPair.Public);



            // "SHA256WITHRSAANDMGF1" selects RSASSA-PSS with SHA-256; the certificate is signed
            // with its own private key.
            var signatureFactory = new Asn1SignatureFactory("SHA256WITHRSAANDMGF1", keyPair.Private);  // SHA512WITHRSAANDMGF1 / SHA256WITHRSAANDMGF1
            return certGen.Generate(signatureFactory);
        }

        /// <summary>
        /// Creates the file at path, or overwrites an existing one, with the certificate PEM;
        /// disposing the StreamWriter flushes the text.
        /// </summary>
        public static void WriteCertificateToTempFile(X509Certificate oCert, string path)
        {
            using (StreamWriter sw = new StreamWriter(path))
            {
                PemWriter pem = new PemWriter(sw);
                pem.WriteObject(oCert);
            }
        }

        public static string GetPEMStringFromCertificate(X509Certificate certificate)
        {
            StringBuilder builder = new StringBuilder();
            using (StringWriter textWriter = new StringWriter(builder))
            {
                PemWriter pemWriter = new PemWriter(textWriter);
                {
                    pemWriter.WriteObject(certificate);
                    pemWriter.Writer.Flush();
                }
            }
            return builder.ToString();
        }

        public static X509Certificate GetCertificateFromPEMString(string pemString)
        {
            using (StringReader textReader = new StringReader(pemString))
            {
                PemReader pemReader = new PemReader(textReader);
                {
                    object pemObject = pemReader.ReadObject();
                    // The cast throws InvalidCastException if the first PEM object is not a
                    // certificate.
                    return (X509Certificate)pemObject;
                }
            }
        }

        public static string GetPEMStringFromKeyPair(AsymmetricCipherKeyPair keyPair)
        {
            StringBuilder builder = new StringBuilder();
            using (StringWriter textWriter = new StringWriter(builder))
            {
                PemWriter pemWriter = new PemWriter(textWriter);
                {
                    // The private key block is written first and the public key block after it,
                    // into one string.
                    pemWriter.WriteObject(keyPair.Private);
                    pemWriter.WriteObject(keyPair.Public);
                    pemWriter.Writer.Flush();
                }
            }
            return builder.ToString();
        }

        public static AsymmetricCipherKeyPair GetKeyPairFromPEMString(string pemString)
        {
            using (StringReader textReader = new StringReader(pemString))
            {
                PemReader pemReader = new PemReader(textReader);
                {
                    // Only the first PEM object is read. For output of GetPEMStringFromKeyPair
                    // that is the RSA private key block, which PemReader returns as a whole key
                    // pair, so the cast succeeds.
                    object pemObject = pemReader.ReadObject();
                    return (AsymmetricCipherKeyPair)pemObject;
                }
            }
        }
    }

}
