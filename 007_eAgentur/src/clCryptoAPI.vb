Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports eAgentur.Net.Tools
Imports mimevel.common

Public Class clCryptoAPI

    Private Shared md5ByteBuffer(65535) As Byte

    ''' <summary>
    ''' Creates a hash value (SHA1) from a string in HEX format. (for compatibility reasons)
    ''' </summary>
    ''' <param name="strInText"></param>
    ''' <returns></returns>
    Public Shared Function CreateHash(Optional strInText As String = "") As String
        Return mdCrypto.CreateHash(strInText)
    End Function

    Public Shared Function CreateHash(Input As Byte()) As String
        Return mdCrypto.CreateHash(Input)
    End Function

    Public Shared Function CreateHash(Input As Stream) As String
        Return mdCrypto.CreateHash(Input)
    End Function

    ''' <summary>
    ''' Creates a hash value (SHA256) from a string in HEX format.
    ''' </summary>
    ''' <param name="strInText"></param>
    ''' <returns></returns>
    Public Shared Function CreateHashSHA256(Optional strInText As String = "") As String
        Return mdCrypto.CreateHashSHA256(strInText)
    End Function

    Public Shared Function CreateHashSHA256(Input As Byte()) As String
        Return mdCrypto.CreateHashSHA256(Input)
    End Function

    Public Shared Function CreateHashSHA256(Input As Stream) As String
        Return mdCrypto.CreateHashSHA256(Input)
    End Function

    ''' <summary>
    ''' creates a hash value (HMAC SHA256) from a string in HEX format.
    ''' </summary>
    ''' <param name="strKey"></param>
    ''' <param name="strClearText"></param>
    ''' <returns></returns>
    Public Shared Function CreateHashHMACSHA256(strKey As String, strClearText As String) As String
        Return mdCrypto.CreateHashHMACSHA256(strKey, strClearText)
    End Function

    Public Shared Function CreateHashHMACSHA256(strKey As String, arrData As Byte()) As String
        Return mdCrypto.CreateHashHMACSHA256(strKey, arrData)
    End Function

    ''' <summary>
    ''' Checks if a HMAC SHA256 hash matches to the provided data
    ''' </summary>
    ''' <param name="arrKey">The key to verify the signature with</param>
    ''' <param name="arrData">The signed data</param>
    ''' <param name="arrSignature">The signature to verify</param>
    ''' <param name="nTruncatedMacLength">Truncate hash to length. ( <![CDATA[ ≤ ]]> 0 = off)</param>
    Public Shared Function VerifyHashHMACSHA256(arrKey As Byte(), arrData As Byte(), arrSignature As Byte(), nTruncatedMacLength As Integer) As Boolean
        Return mdCrypto.VerifyHashHMACSHA256(arrKey, arrData, arrSignature, nTruncatedMacLength)
    End Function

    ''' <summary>
    ''' Symmteric encryption of the clear message.
    ''' </summary>
    ''' <param name="clearText">Text to be encrypted</param>
    ''' <param name="Password">The password used to encrypt the data</param>
    ''' <returns>base64-encoded cipher text incl. salt</returns>
    Public Shared Function EncryptSymmetric(clearText As String, Password As String) As String
        Return mdCrypto.EncryptSymmetric(clearText, Password)
    End Function

    Public Shared Function EncryptSymmetricAes(clearText As String, Password As String) As String
        Return mdCrypto.EncryptSymmetricAes(clearText, Password)
    End Function

    ''' <summary>
    ''' Symmteric encryption of the clear message (Aes).
    ''' </summary>
    ''' <param name="clearText">Text to be encrypted</param>
    ''' <param name="Password">Key</param>
    ''' <returns>base64-encoded cipher text incl. salt</returns>
    Public Shared Function EncryptSymmetricAes(clearText As String, Password() As Byte) As String
        Return mdCrypto.EncryptSymmetricAes(clearText, Password)
    End Function

    ''' <summary>
    ''' DecryptSymmetric
    ''' </summary>
    ''' <param name="cipherText">Must be base64-encoded with leading salt</param>
    ''' <param name="Password">Password string</param>
    ''' <returns></returns>
    Public Shared Function DecryptSymmetric(cipherText As String, Password As String) As String
        Return mdCrypto.DecryptSymmetric(cipherText, Password)
    End Function

    Public Shared Function DecryptSymmetricAes(cipherText As String, Password As String) As String
        Return mdCrypto.DecryptSymmetricAes(cipherText, Password)
    End Function

    ''' <summary>
    ''' DecryptSymmetricAes
    ''' </summary>
    ''' <param name="cipherText">Must be base64-encoded with leading salt</param>
    ''' <param name="Password">Key</param>
    ''' <returns></returns>
    Public Shared Function DecryptSymmetricAes(cipherText As String, Password() As Byte) As String
        Return mdCrypto.DecryptSymmetricAes(cipherText, Password)
    End Function

    ''' <summary>
    ''' Creates MD5 Hash
    ''' </summary>
    ''' <param name="arr"></param>
    ''' <returns></returns>
    Public Shared Function CreateMD5Hash(arr As IEnumerable(Of String)) As Integer
        Dim md5Hasher As MD5 = MD5.Create()

        SyncLock md5ByteBuffer
            'Erforderliche Puffergröße rechnen
            'Puffer je nach Bedarf vergrößern
            Dim nNeededBufferSize = arr.Max(Function(x) x.Length) * 2 + 2048


            If nNeededBufferSize > md5ByteBuffer.Length Then
                ReDim md5ByteBuffer(nNeededBufferSize)
            End If
            For Each strItem In arr
                Dim nProcessedBytes = 0
                Dim bCompleted = False
                System.Text.Encoding.UTF8.GetEncoder.Convert(strItem.ToCharArray, 0, strItem.Length, md5ByteBuffer, 0, md5ByteBuffer.Length, True, 0, nProcessedBytes, bCompleted)
                md5Hasher.TransformBlock(md5ByteBuffer, 0, nProcessedBytes, Nothing, Nothing)
            Next
        End SyncLock

        md5Hasher.TransformFinalBlock(md5ByteBuffer, 0, 0)

        Dim arr_Hash = md5Hasher.Hash
        Return (CInt(arr_Hash(0)) << 24 Or CInt(arr_Hash(1)) << 16 Or CInt(arr_Hash(2)) << 8 Or arr_Hash(3)) Xor (CInt(arr_Hash(4)) << 24 Or CInt(arr_Hash(5)) << 16 Or CInt(arr_Hash(6)) << 8 Or arr_Hash(7))
    End Function


    ''' <summary>
    ''' Decode PEM-String to RSA key
    ''' </summary>
    ''' <param name="pemstr"></param>
    ''' <returns></returns>
    Public Shared Function DecodePEMKey(pemstr As String) As RSACryptoServiceProvider
        Return mdCrypto.DecodePEMKey(pemstr)
    End Function

    ''' <summary>
    ''' Decodes Open SSL .pub file to byte array
    ''' </summary>
    ''' <param name="instr">such a .pub file</param>
    ''' <returns>X509 key</returns>
    Public Shared Function DecodeOpenSSLPublicKey(instr As String) As Byte()
        Return mdCrypto.DecodeOpenSSLPublicKey(instr)
    End Function

    ''' <summary>
    ''' decode X509 key to a RSACryptoServiceProvider
    ''' </summary>
    ''' <param name="x509key">Byte array with x509 key</param>
    ''' <returns>Asymmetric key</returns>
    Public Shared Function DecodeX509PublicKey(x509key As Byte()) As RSACryptoServiceProvider
        Return mdCrypto.DecodeX509PublicKey(x509key)
    End Function

    Public Shared Function EncodeX509PublicKey(oData As RSAParameters) As Byte()
        Return mdCrypto.EncodeX509PublicKey(oData)
    End Function

    Public Function EncryptedRequest(s As String) As String
        Return LicenseRequest(s)
    End Function

    Private Shared Function GetMasterKeyBytes() As Byte()
        Return Convert.FromBase64String(GetMasterKey())
    End Function

    Public Shared Function DecryptSavedPasswordAes(ByVal strEncryptedPwd As String) As String
        Return DecryptSymmetricAes(strEncryptedPwd, GetMasterKeyBytes())
    End Function

    Public Shared Function EncryptSavedPasswordAes(strPwd As String) As String
        Return EncryptSymmetricAes(strPwd, GetMasterKeyBytes())
    End Function

    Friend Shared Function DecryptSavedPasswordRC2(ByVal strEncryptedPwd As String) As String
        Return mdCrypto.DecryptSymmetric(strEncryptedPwd, GetMasterKeyBytes())
    End Function

    Friend Shared Function EncryptSavedPasswordRC2(strPwd As String) As String
        Return mdCrypto.EncryptSymmetric(strPwd, GetMasterKeyBytes())
    End Function

    Friend Class clCryptoKey
        Public Key As String

        Private Const nBlockSize As Integer = 64

        Public Sub New(strPublicKey As String)
            Key = strPublicKey
            DecodePEMKey(Key)
        End Sub

        Public Function Encrypt(strClear As String) As String

            Dim rsa As RSACryptoServiceProvider = DecodePEMKey(Key)
            Dim arrData() As Byte = System.Text.UTF8Encoding.UTF8.GetBytes(strClear)

            Dim output As New StringBuilder

            For nPos As Integer = 0 To arrData.GetUpperBound(0) Step nBlockSize

                Dim arrCipherData() As Byte

                ReDim arrCipherData(Min(nBlockSize, arrData.Length - nPos) - 1)

                Array.ConstrainedCopy(arrData, nPos, arrCipherData, 0, arrCipherData.Length)

                output.AppendLine(Convert.ToBase64String(rsa.Encrypt(arrCipherData, True)))
            Next
            Return output.ToString
        End Function

        Public Function CheckXML(strXML As String) As Boolean

            Try
                strXML = strXML.Replace(vbCrLf, vbLf)
                Dim arrLines() As String = strXML.Split(vbLf)

                Dim strFirstLine As String = arrLines(0)
                arrLines(0) = "<Signature>"

                Dim strToCheck As String = String.Join("", arrLines)

                Dim newHash As String = CreateHash(System.Text.Encoding.UTF8.GetBytes(strToCheck))
                Dim oldHash As String = strFirstLine.Split("""")(1)

                If Not newHash.Equals(oldHash) Then
                    Return False
                End If

                Dim DecryptedString() As Byte = RSADecryptionHelper.Decrypt(Convert.FromBase64String(strFirstLine.Split("""")(3)), Key)

                'Find byte array with Hashtext
                Dim nHashPos As Integer = Array.FindIndex(DecryptedString, Function(b) b = 0)
                Dim HashArr() As Byte = System.Text.Encoding.UTF8.GetBytes(newHash)
                If HashArr.GetUpperBound(0) + nHashPos > DecryptedString.GetUpperBound(0) Then
                    Return False
                End If
                For i As Integer = 0 To HashArr.GetUpperBound(0)
                    If DecryptedString(i + nHashPos + 1) <> HashArr(i) Then
                        Return False
                    End If
                Next
                Return True
            Catch ex As Exception
                Return False
            End Try

        End Function

    End Class

End Class
