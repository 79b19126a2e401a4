Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Org.BouncyCastle.Asn1
Imports Org.BouncyCastle.Asn1.X509
Imports Org.BouncyCastle.Asn1.Pkcs


''' <summary>
''' Kryptobibo für mimevel
''' </summary>
''' <remarks></remarks>
Public Module mdCrypto

#Region "Hash-Lib"

    Public Function CreateHash(Optional strInText As String = "") As String
        Return CreateHash(Encoding.GetEncoding("iso-8859-1").GetBytes(strInText))
    End Function

    Public Function CreateHash(Input As Byte()) As String

        Return BitConverter.ToString(MD5.Create().ComputeHash(Input)).Replace("-", String.Empty)

    End Function

    Public Function CreateHash(Input As Stream) As String

        Return BitConverter.ToString(MD5.Create().ComputeHash(Input)).Replace("-", String.Empty)

    End Function

    Public Function CreateHashSHA256(Optional strInText As String = "") As String
        Return CreateHashSHA256(Encoding.GetEncoding("iso-8859-1").GetBytes(strInText))
    End Function

    Public Function CreateHashSHA256(Input As Byte()) As String

        Return BitConverter.ToString(SHA256.Create().ComputeHash(Input)).Replace("-", String.Empty)

    End Function

    Public Function CreateHashSHA256(Input As Stream) As String

        Return BitConverter.ToString(SHA256.Create().ComputeHash(Input)).Replace("-", String.Empty)

    End Function

    Public Function CreateHashHMACSHA256(strKey As String, strClearText As String) As String

        Using hmac As HMACSHA256 = New HMACSHA256(Encoding.UTF8.GetBytes(strKey))
            Return Convert.ToBase64String(hmac.ComputeHash(Encoding.UTF8.GetBytes(strClearText)))
        End Using

    End Function

    Public Function CreateHashHMACSHA256(strKey As String, arrData As Byte()) As String

        Using hmac As HMACSHA256 = New HMACSHA256(Encoding.UTF8.GetBytes(strKey))
            Return Convert.ToBase64String(hmac.ComputeHash(arrData))
        End Using

    End Function

    Public Function VerifyHashHMACSHA256(arrKey As Byte(), arrData As Byte(), arrSignature As Byte(), nTruncatedMacLength As Integer) As Boolean
        Using oHMAC As HMACSHA512 = New HMACSHA512(arrKey)
            Dim arrExpectedSignatureHashResult As Byte() = oHMAC.ComputeHash(arrData)

            Dim arrExpectedSignature As Byte() = New Byte(nTruncatedMacLength - 1) {}
            Array.Copy(arrExpectedSignatureHashResult, arrExpectedSignature, nTruncatedMacLength)
            If arrSignature Is Nothing OrElse arrSignature.Length < arrExpectedSignature.Length Then
                Return False
            End If
            Dim nDiff As Integer = 0
            For i = 0 To arrExpectedSignature.Length - 1
                nDiff = nDiff Or (arrExpectedSignature(i) Xor arrSignature(i))
            Next
            If nDiff <> 0 Then
                Return False
            End If
        End Using

        Return True

    End Function

#End Region

#Region "Encryption-Lib"

    ''' <summary>
    ''' public-
    ''' Verschlüsselt mit einem symmetrischen Cipher(Schlüssel)
    ''' Verwendet RC2 mit Salt
    ''' </summary>
    ''' <param name="clearText">Klartext der zu verschlüsseln ist</param>
    ''' <param name="Password">Passwort, welches als Hash eines jeden Blocks</param>
    ''' <returns>Base64 verschlüsselten clearText </returns>
    Public Function EncryptSymmetric(clearText As String, Password As String) As String
        Return EncryptSymmetric(RC2.Create(), clearText, Encoding.UTF8.GetBytes(Password))
    End Function

    ''' <summary>
    ''' public
    ''' Verschlüsselt mit einem symmetrischen Cipher(Schlüssel)
    ''' Verwendet RC2 mit Salt
    ''' </summary>
    ''' <param name="clearText">Klartext der zu verschlüsseln ist</param>
    ''' <param name="Password">Passwort</param>
    ''' <returns>Base64 verschlüsselten clearText </returns>
    Public Function EncryptSymmetric(clearText As String, Password As Byte()) As String
        Return EncryptSymmetric(RC2.Create(), clearText, Password)
    End Function

    ''' <summary>
    ''' public-
    ''' Verschlüsselt mit einem symmetrischen Cipher(Schlüssel)
    ''' Verwendet AES mit Salt
    ''' </summary>
    ''' <param name="clearText">Klartext der zu verschlüsseln ist</param>
    ''' <param name="Password">Passwort, welches als Hash eines jeden Blocks</param>
    ''' <returns>Base64 verschlüsselten clearText </returns>
    Public Function EncryptSymmetricAes(clearText As String, Password As String) As String
        Return EncryptSymmetric(Aes.Create(), clearText, Encoding.UTF8.GetBytes(Password))
    End Function

    ''' <summary>
    ''' public
    ''' Verschlüsselt mit einem symmetrischen Cipher(Schlüssel)
    ''' Verwendet AES mit Salt
    ''' </summary>
    ''' <param name="clearText">Klartext der zu verschlüsseln ist</param>
    ''' <param name="Password">Passwort</param>
    ''' <returns>Base64 verschlüsselten clearText </returns>
    Public Function EncryptSymmetricAes(clearText As String, Password As Byte()) As String
        Return EncryptSymmetric(Aes.Create(), clearText, Password)
    End Function

    ''' <summary>
    ''' Verschlüsselt mit einem symmetrischen Cipher(Schlüssel)
    ''' Verwendet den übergebenen Algorithmus mit Salt
    ''' </summary>
    ''' <param name="alg">den auszuführenden Algorithmus übergeben</param>
    ''' <param name="clearText">Klartext der zu verschlüsseln ist</param>
    ''' <param name="Password">Passwort, welches als Hash eines jeden Blocks</param>
    ''' <returns></returns>
    Private Function EncryptSymmetric(alg As SymmetricAlgorithm, clearText As String, Password As Byte()) As String
        Dim clearBytes As Byte() = System.Text.Encoding.Unicode.GetBytes(clearText)
        Dim pdb = New Rfc2898DeriveBytes(Password, Salt, 1000, HashAlgorithmName.SHA1)

        Return Convert.ToBase64String(EncryptSymmetric(alg, clearBytes, pdb.GetBytes(16), pdb.GetBytes(alg.IV.Length)))
    End Function

    ''' <summary>
    ''' Verschlüsselt mit Hilfe von AES bytearray-kompatibel
    ''' </summary>
    ''' <param name="clearData">clear Data als byte array</param>
    ''' <param name="Key">Das Encryption Key (32 Bytes)</param>
    ''' <param name="IV">Der Initialization Vector (16 Bytes)</param>
    ''' <returns>Daten, byte array verschlüsselt </returns>
    Private Function EncryptSymmetricAes256(clearData As Byte(), Key As Byte(), IV As Byte()) As Byte()
        Return EncryptSymmetric(Aes.Create(), clearData, Key, IV)

    End Function

    ''' <summary>
    ''' Verschlüsselt mit Hilfe des mitgegebenen Algorithmus bytearray-kompatibel
    ''' </summary>
    ''' <param name="oAlgorithm">Der gewünschte symmetrische Algoritmus</param>
    ''' <param name="clearData">clear Data als byte array</param>
    ''' <param name="Key">Das Encryption Key (32 Bytes)</param>
    ''' <param name="IV">Der Initialization Vector (16 Bytes)</param>
    ''' <returns>Daten, byte array verschlüsselt </returns>
    Private Function EncryptSymmetric(oAlgorithm As SymmetricAlgorithm, clearData As Byte(), Key As Byte(), IV As Byte()) As Byte()
        Dim encrypted = New MemoryStream()

        oAlgorithm.Key = Key
        oAlgorithm.IV = IV

        Dim cryptStream = New CryptoStream(encrypted, oAlgorithm.CreateEncryptor(), CryptoStreamMode.Write) ' mit cryptostream decorator wird Encryptor in Stream geschoben
        cryptStream.Write(clearData, 0, clearData.Length) ' clear wird in eigentlichen Stream geschoben === verschlüsselt
        cryptStream.Close()

        Return encrypted.ToArray()

    End Function

    ''' <summary>
    ''' public-
    ''' Entschlüsselt einen Cipher Text mit Hilfe eines Passworts. Wenn das Passwort 
    ''' falsch oder nicht korrekt ist, wird trotzdem ein Entschlüsselungsergebnis
    ''' zurückgegeben.
    ''' </summary>
    ''' <param name="cipherText">Base64 verschlüsselter String</param>
    ''' <param name="Password">Passwort, welches als Hash eines jeden Blocks dient.</param>
    ''' <returns>Entschlüsselter Text</returns>
    Public Function DecryptSymmetric(cipherText As String, Password As String) As String
        Return DecryptSymmetric(RC2.Create(), cipherText, Password)
    End Function

    ''' <summary>
    ''' public
    ''' Entschlüsselt einen Cipher Text mit Hilfe eines Passworts. Wenn das Passwort
    ''' falsch oder nicht korrekt ist, wird trotzdem ein Entschlüsselungsergebnis
    ''' zurückgegeben.
    ''' </summary>
    ''' <param name="cipherText">Base64 verschlüsselter String</param>
    ''' <param name="Password">Passwort, welches als Hash eines jeden Blocks dient.</param>
    ''' <returns>Entschlüsselter Text</returns>
    Public Function DecryptSymmetric(cipherText As String, Password As Byte()) As String
        Return DecryptSymmetric(RC2.Create(), cipherText, Password)
    End Function

    ''' <summary>
    ''' public-
    ''' Entschlüsselt einen Cipher Text mit Hilfe eines Passworts. Wenn das Passwort
    ''' falsch oder nicht korrekt ist, wird trotzdem ein Entschlüsselungsergebnis
    ''' zurückgegeben.
    ''' </summary>
    ''' <param name="cipherText">Base64 verschlüsselter String</param>
    ''' <param name="Password">Passwort, welches als Hash eines jeden Blocks dient.</param>
    ''' <returns>Entschlüsselter Text</returns>
    Public Function DecryptSymmetricAes(cipherText As String, Password As String) As String
        Return DecryptSymmetric(Aes.Create(), cipherText, Password)
    End Function

    ''' <summary>
    ''' public
    ''' Entschlüsselt einen Cipher Text mit Hilfe eines Passworts. Wenn das Passwort
    ''' falsch oder nicht korrekt ist, wird trotzdem ein Entschlüsselungsergebnis
    ''' zurückgegeben.
    ''' </summary>
    ''' <param name="cipherText">Base64 verschlüsselter String</param>
    ''' <param name="Password">Passwort, welches als Hash eines jeden Blocks dient.</param>
    ''' <returns>Entschlüsselter Text</returns>
    Public Function DecryptSymmetricAes(cipherText As String, Password As Byte()) As String
        Return DecryptSymmetric(Aes.Create(), cipherText, Password)
    End Function

    ''' <summary>
    ''' Entschlüsselt einen Cipher Text mit Hilfe eines Passworts. Wenn das Passwort
    ''' falsch oder nicht korrekt ist, wird trotzdem ein Entschlüsselungsergebnis
    ''' zurückgegeben.
    ''' </summary>
    ''' <param name="alg">symmetrischen Algorithmus wählen!</param>
    ''' <param name="cipherText">Base64 verschlüsselter String</param>
    ''' <param name="Password">Passwort, welches als Hash eines jeden Blocks dient.</param>
    ''' <returns>Entschlüsselter Text</returns>
    Private Function DecryptSymmetric(alg As SymmetricAlgorithm, cipherText As String, Password As String) As String
        Return DecryptSymmetric(alg, cipherText, Encoding.UTF8.GetBytes(Password))
    End Function

    ''' <summary>
    ''' Entschlüsselt einen Cipher Text mit Hilfe eines Passworts. Wenn das Passwort
    ''' falsch oder nicht korrekt ist, wird trotzdem ein Entschlüsselungsergebnis
    ''' zurückgegeben.
    ''' </summary>
    ''' <param name="alg">symmetrischen Algorithmus wählen!</param>
    ''' <param name="cipherText">Base64 verschlüsselter String</param>
    ''' <param name="Password">Passwort, welches als Hash eines jeden Blocks dient.</param>
    ''' <returns>Entschlüsselter Text</returns>
    Private Function DecryptSymmetric(alg As SymmetricAlgorithm, cipherText As String, Password As Byte()) As String
        Dim cipherBytes As Byte() = Convert.FromBase64String(cipherText)
        Dim pwdb = New Rfc2898DeriveBytes(Password, Salt(), 1000, HashAlgorithmName.SHA1)
        Dim clearBytes As Byte() = DecryptSymmetric(alg, cipherBytes, pwdb.GetBytes(16), pwdb.GetBytes(alg.IV.Length))

        Return Encoding.Unicode.GetString(clearBytes)

    End Function

    ''' <summary>
    ''' Entschlüsselt mit Hilfe von AES bytearray-kompatibel
    ''' </summary>
    ''' <param name="cipherData">cipher data als byte array</param>
    ''' <param name="Key">Das Encryption Key (32 Bytes)</param>
    ''' <param name="IV">Der Initialization Vector (16 Bytes)</param>
    ''' <returns>Daten, byte array entschlüsselt </returns>
    Private Function DecryptSymmetricAes(cipherData As Byte(), Key As Byte(), IV As Byte()) As Byte()
        Return DecryptSymmetric(Aes.Create(), cipherData, Key, IV)
    End Function

    ''' <summary>
    ''' Entschlüsselt mit Hilfe des mitgegebenen Algorithmus bytearray-kompatibel
    ''' </summary>
    ''' <param name="alg">Der gewünschte symmetrischer Algoritmus</param>
    ''' <param name="cipherData">clear Data als byte array</param>
    ''' <param name="Key">Das Encryption Key (32 Bytes)</param>
    ''' <param name="IV">Der Initialization Vector (16 Bytes)</param>
    ''' <returns>Daten, byte array entschlüsselt </returns>
    Private Function DecryptSymmetric(alg As SymmetricAlgorithm, cipherData As Byte(), Key As Byte(), IV As Byte()) As Byte()
        Dim clearData As Byte()

        Try
            Dim encrypted = New MemoryStream()

            alg.Key = Key
            alg.IV = IV

            Dim cryptStream = New CryptoStream(encrypted, alg.CreateDecryptor(), CryptoStreamMode.Write) ' mit cryptostream decorator wird Encryptor in Stream geschoben
            cryptStream.Write(cipherData, 0, cipherData.Length) ' clear wird in eigentlichen Stream geschoben === verschlüsselt
            cryptStream.Close()
            clearData = encrypted.ToArray
        Catch ex As CryptographicException
            ' Bei falschem Passwort beschwert sich das Framework (.Net) ...
            If ex.Message = "Die Zeichenabstände sind ungültig und können nicht entfernt werden." OrElse ex.HResult = -2146233296 Then
                Throw New CryptographicException("Die Daten konnten mit dem angegebenen Key nicht entschlüsselt werden.", ex)
            Else
                Throw
            End If
        End Try

        Return clearData

    End Function

    ''' <summary>
    ''' Hilfsmethode, liefert das Salt
    ''' </summary>
    ''' <returns></returns>
    Private Function Salt() As Byte()

        Return {&H0, &H1, &H2, &H3, &H4, &H5, &H6, &H7}  ' placeholder salt

    End Function


    ''' <summary>
    ''' Konvertiert einen OpenSSL-PEM-String in ein RSACryptoServiceProvider Public-Key Object
    ''' </summary>
    ''' <param name="pemstr">Der OpenSSL PEM String</param>
    ''' <returns>RSACryptoServiceProvider Public-Key Object</returns>
    Function DecodePEMKey(pemstr As String) As System.Security.Cryptography.RSACryptoServiceProvider

        Dim x509key As Byte() = DecodeOpenSSLPublicKey(pemstr)

        If x509key IsNot Nothing Then
            ' From: https://stackoverflow.com/questions/19436280/how-to-decode-pubkey-file-using-c
            Return DecodeX509PublicKey(x509key)
        Else
            Throw New mimevel.common.Exceptions.MimevelException("Public Key nicht ladbar")
        End If
    End Function

    ''' <summary>
    ''' DecodeOpenSSLPublicKey reads an OpenSSL-PEM text-format as in the file 'public_key.pem', 
    ''' removes the boundary markers and decodes the Base64 to the x509key bytes
    ''' </summary>
    ''' <param name="instr">ein string, das BLOCK markierte Base64 stream als text enthält in dieser Form: 
    ''' -----BEGIN PUBLIC KEY-----\n
    ''' XXX\n
    ''' -----END PUBLIC KEY-----\n
    ''' </param>
    ''' <returns>null oder das x509key als byte array</returns>
    Function DecodeOpenSSLPublicKey(instr As String) As Byte()

        ' remove pem boundary markers
        ' --------------------------------
        Dim sPublicKeyPEMContent As String = instr.Trim()
        If Not sPublicKeyPEMContent.StartsWith("-----BEGIN PUBLIC KEY-----") OrElse Not sPublicKeyPEMContent.EndsWith("-----END PUBLIC KEY-----") Then
            Return Nothing
        End If
        Dim sb As StringBuilder = New StringBuilder(sPublicKeyPEMContent)

        sb.Replace("-----BEGIN PUBLIC KEY-----", "")
        sb.Replace("-----END PUBLIC KEY-----", "")

        ' base64 to byte[]
        Dim x509key As Byte()
        Dim s As String = sb.ToString.Trim()
        Try
            x509key = Convert.FromBase64String(s)
        Catch e As FormatException
            Return Nothing
        End Try

        ' return
        Return x509key

    End Function

    '''<summary>
    ''' Erzeugt auf Basis eines x509key arrays ein RSACryptoServiceProvider
    '''</summary>
    '''<param name="x509key">ganz simpel das korrekt formatierte x509key als byte array</param>
    '''<returns>RSACryptoServiceProvider Objekt</returns>
    Function DecodeX509PublicKey(x509key As Byte()) As RSACryptoServiceProvider

        ' encoded OID sequence for  PKCS #1 rsaEncryption szOID_RSA_RSA = "1.2.840.113549.1.1.1"
        Dim SeqOID As Byte() = {&H30, &HD, &H6, &H9, &H2A, &H86, &H48, &H86, &HF7, &HD, &H1, &H1, &H1, &H5, &H0}
        Dim seq = New Byte(14) {}

        ' ---------  Set up stream to read the asn.1 encoded SubjectPublicKeyInfo blob  ------
        Dim mem = New MemoryStream(x509key)
        Dim binr = New BinaryReader(mem)    ' wrap Memory Stream with BinaryReader for easy reading
        Dim twobytes As UInt16 = 0

        Try

            twobytes = binr.ReadUInt16()
            If twobytes = &H8130 Then
                ' data read as little endian order (actual data order for Sequence is 30 81)
                binr.ReadByte()    ' advance 1 byte 
            ElseIf twobytes = &H8230 Then
                binr.ReadInt16()    ' advance 2 bytes
            Else
                Return Nothing
            End If

            seq = binr.ReadBytes(15) ' read the Sequence OID
            If Not CompareBytearrays(seq, SeqOID) Then    ' make sure Sequence for OID is correct
                Return Nothing
            End If

            twobytes = binr.ReadUInt16()
            If twobytes = &H8103 Then ' data read as little endian order (actual data order for Bit String is 03 81)
                binr.ReadByte() ' advance 1 byte 
            ElseIf twobytes = &H8203 Then
                binr.ReadInt16()    ' advance 2 bytes
            Else
                Return Nothing
            End If

            If binr.ReadByte() <> &H0 Then    ' expect null byte next
                Return Nothing
            End If

            twobytes = binr.ReadUInt16()
            If twobytes = &H8130 Then ' data read as little endian order (actual data order for Sequence is 30 81)
                binr.ReadByte() ' advance 1 byte 
            ElseIf twobytes = &H8230 Then
                binr.ReadInt16()    ' advance 2 bytes
            Else
                Return Nothing
            End If

            twobytes = binr.ReadUInt16()
            Dim lowbyte As Byte = &H0
            Dim highbyte As Byte = &H0

            If twobytes = &H8102 Then    ' data read as little endian order (actual data order for Integer is 02 81)
                lowbyte = binr.ReadByte() ' read next bytes which is bytes in modulus
            ElseIf twobytes = &H8202 Then
                highbyte = binr.ReadByte() ' advance 2 bytes
                lowbyte = binr.ReadByte()
            Else
                Return Nothing
            End If
            ' ------  all data read (except key bytes)   --------

            Dim modsize As Integer = BitConverter.ToInt32(New Byte() {lowbyte, highbyte, 0, 0}, 0)

            Dim firstbyte As Byte = binr.ReadByte()
            binr.BaseStream.Seek(-1, SeekOrigin.Current)

            If firstbyte = &H0 Then
                binr.ReadByte() ' skip null byte
                modsize -= 1   ' remove high order zero byte
            End If

            ' ------- read the modulus ----------------------------------------
            Dim modulus As Byte() = binr.ReadBytes(modsize)

            If binr.ReadByte() <> &H2 Then    ' expect an Integer for the exponent data
                Return Nothing
            End If
            Dim expbytes As Integer = binr.ReadByte() ' should only need one byte for actual exponent data (for all useful values)

            Dim exponent As Byte() = binr.ReadBytes(expbytes)

            ' ------- create RSACryptoServiceProvider instance and initialize with public key -----
            Dim Prov As RSACryptoServiceProvider = New RSACryptoServiceProvider()
            Dim RSAKeyInfo As RSAParameters = New RSAParameters()

            RSAKeyInfo.Modulus = modulus
            RSAKeyInfo.Exponent = exponent
            Prov.ImportParameters(RSAKeyInfo)
            
            Return Prov
        Catch
            Return Nothing
        Finally
            binr.Close()
        End Try

    End Function

    ''' <summary>
    ''' Erzeugt aus RSAParameters eines public keys ein x509key byte array
    ''' </summary>
    ''' <param name="rsaPublicKey">für einen public key rsa</param>
    ''' <returns>ganz simpel das korrekt formatierte x509key als byte array</returns>
    Function EncodeX509PublicKey(rsaPublicKey As RSAParameters) As Byte()
        Dim order = New SubjectPublicKeyInfo(
            New AlgorithmIdentifier(PkcsObjectIdentifiers.RsaEncryption, DerNull.Instance),
                New RsaPublicKeyStructure(
                    New Org.BouncyCastle.Math.BigInteger(1, rsaPublicKey.Modulus),
                    New Org.BouncyCastle.Math.BigInteger(1, rsaPublicKey.Exponent)
                ).ToAsn1Object()
            )

        Return order.GetDerEncoded()

    End Function

    Private Function CompareBytearrays(a As Byte(), b As Byte()) As Boolean

        If a.Length <> b.Length Then
            Return False
        End If
        Dim i As Integer = 0
        For Each c As Byte In a
            If c <> b(i) Then
                Return False
            End If
            i += 1
        Next
        Return True

    End Function

#End Region


End Module
