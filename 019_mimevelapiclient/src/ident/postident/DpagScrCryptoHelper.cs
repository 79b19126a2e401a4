using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Xml.Serialization;
using mimevel.common;

namespace mimevel.apiclient.ident.postident;

#pragma warning disable SYSLIB0023, CA1416


/// <summary>
/// This helper class does the mathematics needed for the RSA encryption which secures the JSON payloadInfo string.
/// </summary>
internal class DpagScrCryptoHelper
{
    /* ---------------------------------------------------------------------------------------------------------------------------- */
    // public fields / properties - contain data
    /* ---------------------------------------------------------------------------------------------------------------------------- */
    #region Public Fields/Properties

    /* start section project_private */

    /* end section project_private */
    // none
    /* ---------------------------------------------------------------------------------------------------------------------------- */
    // project group definitions - TYPES, CONSTANTS, ENUMS
    /* ---------------------------------------------------------------------------------------------------------------------------- */
    // none
    /* ---------------------------------------------------------------------------------------------------------------------------- */
    // public shared fields
    /* ---------------------------------------------------------------------------------------------------------------------------- */
    // none
    /* ---------------------------------------------------------------------------------------------------------------------------- */
    // public fields
    /* ---------------------------------------------------------------------------------------------------------------------------- */

    /* start section project_private */

    /* end section project_private */
    private static string gmStrPublicKeyBase64;
    private static string gmStrPublicKey;
    private static string gmStrPrivateKey;

    // DataPassword 
    // DataPassword Property
    private string DataPassword { get; set; }

    #endregion



    /* ---------------------------------------------------------------------------------------------------------------------------- */
    // constructor / destructor
    /* ---------------------------------------------------------------------------------------------------------------------------- */
    #region Constructor/Destructor

    /* start section project_private */

    /* end section project_private */
    internal DpagScrCryptoHelper(string strDataPassword)
    {
        /* start section project_private */

        /* end section project_private */

        /* start section method */
        DataPassword = strDataPassword;

        if (mdCommonTools.IsEmpty(gmStrPublicKeyBase64) || mdCommonTools.IsEmpty(gmStrPrivateKey))
        {
            GenerateNewPublicPrivateKeyPair();
        }

        /* end section method */
    }
    #endregion



    /* ---------------------------------------------------------------------------------------------------------------------------- */
    // public properties
    /* ---------------------------------------------------------------------------------------------------------------------------- */
    #region Public Properties

    /* start section project_private */

    /* end section project_private */
    internal string PublicKeyBase64 { get { return gmStrPublicKeyBase64; } }

    #endregion

    /* ---------------------------------------------------------------------------------------------------------------------------- */
    // public shared methods
    /* ---------------------------------------------------------------------------------------------------------------------------- */
    // None.

    /* ---------------------------------------------------------------------------------------------------------------------------- */
    // public methods
    /* ---------------------------------------------------------------------------------------------------------------------------- */
    #region Public Methods

    /* start section project_private */

    /* end section project_private */
    internal string CalcHMacBase64()
    {
        /* start section method */
        return mdCrypto.CreateHashHMACSHA256(DataPassword, Convert.FromBase64String(gmStrPublicKeyBase64));

        /* end section method */
    }
    #endregion

    #region Private Methods

    /* start section project_private */

    /* end section project_private */

    private void GenerateNewPublicPrivateKeyPair()
    {
        /* start section method */
        RSACryptoServiceProvider csp = new RSACryptoServiceProvider(4096);

        RSAParameters privkey = csp.ExportParameters(true);
        RSAParameters pubKey = csp.ExportParameters(false);
        gmStrPublicKey = GetKey(pubKey);
        gmStrPrivateKey = GetKey(privkey);

        byte[] x509Encoded = mdCrypto.EncodeX509PublicKey(pubKey);
        gmStrPublicKeyBase64 = Convert.ToBase64String(x509Encoded);

        /* end section method */
    }

    private string GetKey(RSAParameters oKey)
    {
        /* start section method */
        StringWriter sw = new StringWriter();
        XmlSerializer xs = new XmlSerializer(typeof(RSAParameters));
        xs.Serialize(sw, oKey);
        String strKey = sw.ToString();

        return Convert.ToBase64String(Encoding.UTF8.GetBytes(strKey));

        /* end section method */
    }

    /// <summary>
    /// This method receives a encrypted JWE (JSON Web Encryption) string, decrypts and validates it using the RSA
    /// private key and returns the plaintext as a JSON string. The difficult part about this is to decode the string 
    /// as described in https://tools.ietf.org/html/rfc7516#section-3.1 
    /// </summary>
    /// <param name="strEncryptedData">JWE encrypted string</param>
    /// <returns>decrypted plaintext</returns>
    /// <exception cref="APIClientException"></exception>
    internal string DecryptData(string strEncryptedData)
    {
        #region _ 1. Split into 5 parts

        /* start section method */
        // Split into 5 parts
        var parts = strEncryptedData.Split('.');

        var encodedHeader = parts[0];
        var encryptedKey = parts[1];
        var initVector = parts[2];
        var encCipher = parts[3];
        var hashToVerify = parts[4];

        #endregion

        #region _ 2. Validates the JOSE header

        /* start section method */
        // Validates the JOSE header
        var jweHeader = Encoding.UTF8.GetString(FromBase64UrlPart(encodedHeader));

        if (jweHeader != "{\"enc\":\"A256CBC-HS512\",\"alg\":\"RSA1_5\"}" && jweHeader != "{\"enc\":\"A256CBC-HS512\",\"alg\":\"RSA-OAEP-256\"}")
        {
            throw new APIClientException("JWE parser: unexpected header");
        }

        byte[] encryptedSymKey = FromBase64UrlPart(encryptedKey);
        byte[] binInitVector = FromBase64UrlPart(initVector);
        byte[] cipherText = FromBase64UrlPart(encCipher);
        byte[] authenticationTag = FromBase64UrlPart(hashToVerify);

        #endregion

        #region _ 3. Decrypts the JWE key

        /* start section method */

        // Decrypts the JWE key
        var jweHeaderBinary = Encoding.UTF8.GetBytes(Convert.ToBase64String(Encoding.UTF8.GetBytes(jweHeader)).TrimEnd('='));

        byte[] symKey = null;
        string strPrivkey = Encoding.UTF8.GetString(Convert.FromBase64String(gmStrPrivateKey));

        if (jweHeader == "{\"enc\":\"A256CBC-HS512\",\"alg\":\"RSA1_5\"}")
        {
            RSACryptoServiceProvider csp = new RSACryptoServiceProvider();
            csp.FromXmlString(strPrivkey);
            symKey = csp.Decrypt(encryptedSymKey, false);

        }
        else if (jweHeader == "{\"enc\":\"A256CBC-HS512\",\"alg\":\"RSA-OAEP-256\"}")
        {
            RSA rsa;
            rsa = RSA.Create();
            rsa.FromXmlString(strPrivkey);
            symKey = rsa.Decrypt(encryptedSymKey, RSAEncryptionPadding.OaepSHA256);
        }
        byte[] actualSymKey = new byte[32];
        Array.Copy(symKey, 0, actualSymKey, 0, 32);


        #endregion

        #region _4. Verifies hashToVerify using symKey

        /* start section method */
        // Verifies hashToVerify using symKey, length is hard-coded to 32 for SHA512
        var shlColumn = BitConverter.GetBytes(mdCommonTypes.MakeLong(jweHeaderBinary.Length * 8));
        byte[] AAD = new byte[jweHeaderBinary.Length + binInitVector.Length + cipherText.Length + shlColumn.Length + 1];

        Array.Copy(jweHeaderBinary, 0, AAD, 0, jweHeaderBinary.Length);

        Array.Copy(binInitVector, 0, AAD, jweHeaderBinary.Length, binInitVector.Length);

        Array.Copy(cipherText, 0, AAD, jweHeaderBinary.Length + binInitVector.Length, cipherText.Length);

        Array.Copy(shlColumn, 0, AAD, jweHeaderBinary.Length + binInitVector.Length + cipherText.Length, shlColumn.Length);

        mdCrypto.VerifyHashHMACSHA256(actualSymKey, AAD, authenticationTag, 32);


        #endregion

        #region _4.1. The actual cipher is calculated in this piece of code bellow. The final return value are the decrypted bytes from the JWE string.

        /* start section method */

        var aKey = new byte[32];
        var iv = binInitVector;

        Array.Copy(symKey, 32, aKey, 0, 32);

        using (Aes aesAlg = Aes.Create())
        {
            aesAlg.BlockSize = 128;
            aesAlg.KeySize = 256;

            aesAlg.Key = aKey;
            aesAlg.IV = iv;

            ICryptoTransform decryptor = aesAlg.CreateDecryptor();

            byte[] result = decryptor.TransformFinalBlock(cipherText, 0, cipherText.Length);

            string decrypted = Encoding.UTF8.GetString(result);

            return decrypted;
        }

        #endregion

        /* end section method */
    }

    private byte[] FromBase64UrlPart(string strPart)
    {
        /* start section method */
        strPart = strPart.Replace("_", "/").Replace("-", "+");

        // re-add padding to make Convert.FromBase64String work.
        var mod4 = strPart.Length % 4;
        if (mod4 == 2)
        {
            strPart += "==";
        }
        else if (mod4 == 3)
        {
            strPart += "=";
        }

        return Convert.FromBase64String(strPart);

        /* end section method */
    }
    #endregion
}
