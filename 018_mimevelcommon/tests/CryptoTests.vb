' Checks that the symmetric ciphers return the plain text, that a wrong password fails, and that
' an X25519 shared secret matches on both sides and works as an AES password.
Imports System.Security.Cryptography
Imports Xunit

Public Class CryptoTests
    <Fact>
    Public Sub SymmetricCiphersDecryptBackAndRefuseAWrongPassword()
        Dim strCipher = mdCrypto.EncryptSymmetricAes("Konto 4711 – geheim", "pw1")
        Assert.Equal("Konto 4711 – geheim", mdCrypto.DecryptSymmetricAes(strCipher, "pw1"))
        Assert.Equal("abc", mdCrypto.DecryptSymmetric(mdCrypto.EncryptSymmetric("abc", "pw1"), "pw1"))
        ' A wrong password raises a CryptographicException carrying this German message.
        Dim ex = Assert.Throws(Of CryptographicException)(Function() mdCrypto.DecryptSymmetricAes(strCipher, "pw2"))
        Assert.Equal("Die Daten konnten mit dem angegebenen Key nicht entschlüsselt werden.", ex.Message)
    End Sub

    <Fact>
    Public Sub X25519SharedSecretIsTheSameOnBothSidesAndDecryptsBack()
        Dim oA = EncryptionX25519.GetNewKeypair()
        Dim oB = EncryptionX25519.GetNewKeypair()
        Dim oContext = EncryptionX25519.GetNewKeypair()
        Dim strKeyA = EncryptionX25519.CalcSharedSecret(oA.Item1, oB.Item2, oContext.Item2)
        Assert.Equal(strKeyA, EncryptionX25519.CalcSharedSecret(oB.Item1, oA.Item2, oContext.Item2))
        ' Agreeing with a different public key gives a different secret.
        Assert.NotEqual(strKeyA, EncryptionX25519.CalcSharedSecret(oA.Item1, oContext.Item2, oContext.Item2))
        Assert.Equal("secret", mdCrypto.DecryptSymmetricAes(mdCrypto.EncryptSymmetricAes("secret", strKeyA), strKeyA))
    End Sub
End Class
