Imports Org.BouncyCastle.Crypto.Agreement
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.Security

''' <summary>
''' X25519 key agreement. Keys are Base64 text of their 32 bytes; a shared secret is derived from
''' the Diffie-Hellman result and a context key, so both sides of an exchange get the same key.
''' </summary>
Public Class EncryptionX25519

    Private Shared ReadOnly moRandom As New SecureRandom()

    Public Shared Function CreateRandomPrivateKey() As String
        Return Convert.ToBase64String(New X25519PrivateKeyParameters(moRandom).GetEncoded())
    End Function

    ''' <summary>
    ''' New key pair: Item1 the private key, Item2 the public key.
    ''' </summary>
    Public Shared Function GetNewKeypair() As (String, String)
        Dim oPrivate As New X25519PrivateKeyParameters(moRandom)
        Return (Convert.ToBase64String(oPrivate.GetEncoded()), Convert.ToBase64String(oPrivate.GeneratePublicKey().GetEncoded()))
    End Function

    ''' <summary>
    ''' SHA-256 of the agreement of strPrivateKey with strPublicKey, followed by strContextPublicKey,
    ''' as Base64. CalcSharedSecret(a, B, C) equals CalcSharedSecret(b, A, C).
    ''' </summary>
    Public Shared Function CalcSharedSecret(strPrivateKey As String, strPublicKey As String, strContextPublicKey As String) As String
        Dim oAgreement As New X25519Agreement()
        oAgreement.Init(New X25519PrivateKeyParameters(Convert.FromBase64String(strPrivateKey), 0))
        Dim arrSecret(oAgreement.AgreementSize - 1) As Byte
        oAgreement.CalculateAgreement(New X25519PublicKeyParameters(Convert.FromBase64String(strPublicKey), 0), arrSecret, 0)
        Dim arrContext = Convert.FromBase64String(strContextPublicKey)
        Using oSha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
            Return Convert.ToBase64String(oSha.ComputeHash(arrSecret.Concat(arrContext).ToArray()))
        End Using
    End Function

End Class
