' Builds a reporting document through an overridable CreateVerfahren, checks it against an
' embedded XSD set, signs the serialized bytes with a key from a PEM file, and moves the files
' over SFTP. SubmitRequest drives the usual path: it builds and validates the document, serializes
' it, signs those same bytes, writes both to a local path and then uploads them. The account
' fields set by the constructor feed file naming, signing and the SFTP login, so they must be in
' place before any of those calls. DownloadResponses and ListElmaSFTPDirectory use the same login
' to read the server's folders, and TraceInfo receives progress messages throughout.
Option Explicit On
Option Strict Off

Imports System.Xml.Linq
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.OpenSsl
Imports Org.BouncyCastle.Security
Imports System.Xml
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Net
Imports Renci.SshNet
Imports Renci.SshNet.Sftp
Namespace Global.eAgentur.Meldewesen

Public Class clELMA

    ''' <summary>
    ''' Last document built by CreateRequestDocument; ToByteArray serializes whatever this holds
    ''' after rebuilding it.
    ''' </summary>
    Private requestEnvelope As XDocument = Nothing

    ''' <summary>
    ''' Starts True and is overwritten by each CreateRequestDocument call, so ToByteArray repeats
    ''' the strictness chosen by the last explicit call.
    ''' </summary>
    Dim mbFailOnValidationError As Boolean = True

    ''' <summary>
    ''' Schema-instance namespace shared with derived builders for xsi attributes.
    ''' </summary>
    Protected Shared xsi As XNamespace = XNamespace.Get("http://www.w3.org/2001/XMLSchema-instance")

    ''' <summary>
    ''' Host chosen by OpenSFTP unless one of the test flags is set, in which case the next constant
    ''' is used.
    ''' </summary>
    Const ELMA_SFTP_HOST = "elma5p.bfinv.de"
    Const ELMA_SFTP_HOST_TEST = "elma5c.bfinv.de"
    Const ELMA_results_folder_name = "download"
    Protected mnElmaVersion As Integer
    Protected mstrFachverfahrenstyp As String
    Protected mstrELMADL_BZStNr As String
    Protected mstrELMADL_AccountID As String
    Protected mstrELMADL_PemFile As Byte()
    Protected mstrELMADL_PemFilePassword As String
    Protected mbUseELMA5_TestSystem As Boolean = False
    Protected mbUseELMA5_UseNewLogin As Boolean = False
    Protected moSocks5Info As clSocks5Config = Nothing
    Protected mstrXSDRootNamespace As String
    Protected mstrXSDResourcePath As String
    Protected mstrDateiID As String
    ''' <summary>
    ''' Default run label; the constructor replaces it for the four listed procedure types and for
    ''' versions other than 1, but keeps it for version 1 production runs.
    ''' </summary>
    Protected mstrVerarbeitungslauf As String = "PRODUKTIONSLAUF"
    Protected mbUseElmaHeaders As Boolean = False

    Const cstrUploadDir = "/upload"
    Const cstrDownloadDir = "/download"

    ''' <summary>
    ''' Shared switch checked by OpenSFTP alongside the per-call flag; when True, every connection
    ''' from any instance goes to the test host.
    ''' </summary>
    Private Shared mbUseElma5Testystem As Boolean = False

    ''' <summary>
    ''' Receives (source, message, detail) progress lines; the default does nothing, so tracing
    ''' stays silent until a caller assigns a handler.
    ''' </summary>
    Public Shared TraceInfo As Action(Of String, String, String) = Sub(a0, a1, a2)
                                                                   End Sub

    ''' <summary>
    ''' The public entry fixes version 1 and validates the account data; derived classes use the
    ''' protected constructor to choose another version or skip the checks.
    ''' </summary>
    Sub New(strFachverfahrenstyp As String, bTestfile As Boolean, strELMADL_AccountID As String, strELMADL_BZStNr As String, oELMADL_PemFile As Byte(), strELMADL_PemFilePassword As String, bUseNewElma5Login As Boolean, strDateiID As String, strXSDRootNamespace As String, strXSDResourcePath As String, bUseELMA5_TestSystem As Boolean, oSocks5Info As clSocks5Config, Optional bUseElmaHeaders As Boolean = False)
        Me.New(1, strFachverfahrenstyp, bTestfile, strELMADL_AccountID, strELMADL_BZStNr, oELMADL_PemFile, strELMADL_PemFilePassword, bUseNewElma5Login, strDateiID, strXSDRootNamespace, strXSDResourcePath, bUseELMA5_TestSystem, True, oSocks5Info, bUseElmaHeaders)

    End Sub

    Protected Sub New(ElmaVersion As Integer, strFachverfahrenstyp As String, bTestfile As Boolean, strELMADL_AccountID As String, strELMADL_BZStNr As String, oELMADL_PemFile As Byte(), strELMADL_PemFilePassword As String, bUseNewElma5Login As Boolean, strDateiID As String, strXSDRootNamespace As String, strXSDResourcePath As String, bUseELMA5_TestSystem As Boolean, bCheckAccount As Boolean, oSocks5Info As clSocks5Config, Optional bUseElmaHeaders As Boolean = False)
        mnElmaVersion = ElmaVersion
        mstrFachverfahrenstyp = strFachverfahrenstyp
        mbUseElmaHeaders = bUseElmaHeaders

        ' Without the check, the account, key, password, login and proxy fields stay unset, so
        ' naming, signing and SFTP calls depend on a derived class filling them.
        If bCheckAccount Then
            ' Normalized to trimmed upper case before both checks and before it is stored;
            ' CreateFileName lowers it again for version 1 names.
            strELMADL_BZStNr = Trim(strELMADL_BZStNr).ToUpper
            ' Variante 1 und 2 (BZSt-Nummer)
            If Not strELMADL_BZStNr.ToUpper.StartsWith("BZ") And Not strELMADL_BZStNr.StartsWith("BX") Then
                Throw New mimevel.common.Exceptions.MimevelException("BZStNr beginnen mit BZ oder BX")
            End If

            ' Together with the prefix check above, a value passes only if it starts with BZ or
            ' BX; for example "BZ123456789" (two letters, nine digits) is accepted, while a
            ' 13-digit number already fails the prefix test.
            MustMatch(strELMADL_BZStNr.ToUpper, "((BZ|BX|FB|FZ|RX|GX|AX|BG|SX|MX|WX|JX|UX|BN|NM|NX|ZX|KB|KX)[0-9]{9})|([0-9]{13})", "Die BZStNnummer " & strELMADL_BZStNr & "entspricht nicht dem erwarteteten Format ((BZ|BX|FB|FZ|RX|GX|AX|BG|SX|MX|WX|JX|UX|BN|NM|NX|ZX|KB|KX)[0-9]{9})|([0-9]{13})")
            ' MustMatch trims and anchors the pattern, so exactly ten digits such as "1234567890"
            ' pass; the untrimmed value is what gets stored.
            MustMatch(strELMADL_AccountID, "\d{10}", "AccountID besteht aus 10 numerischen Zeichen")

            mstrELMADL_AccountID = strELMADL_AccountID
            mstrELMADL_BZStNr = strELMADL_BZStNr
            mstrELMADL_PemFile = oELMADL_PemFile
            mstrELMADL_PemFilePassword = strELMADL_PemFilePassword
            mbUseELMA5_UseNewLogin = bUseNewElma5Login
            moSocks5Info = oSocks5Info
        End If

        mstrXSDResourcePath = strXSDResourcePath

        mbUseELMA5_TestSystem = bUseELMA5_TestSystem


        ' Run label choice: types cs, dc, fc and fs use TEST or PROD, version 1 uses TESTLAUF or
        ' keeps PRODUKTIONSLAUF, and any other version uses TEST or PRODUKTION.
        If strFachverfahrenstyp = "cs" OrElse strFachverfahrenstyp = "dc" OrElse strFachverfahrenstyp = "fc" OrElse strFachverfahrenstyp = "fs" Then
            If bTestfile Then
                mstrVerarbeitungslauf = "TEST"
            Else
                mstrVerarbeitungslauf = "PROD"
            End If
        Else
            If ElmaVersion = 1 Then
                If bTestfile Then
                    mstrVerarbeitungslauf = "TESTLAUF"
                End If
            Else
                If bTestfile Then
                    mstrVerarbeitungslauf = "TEST"
                Else
                    mstrVerarbeitungslauf = "PRODUKTION"
                End If
            End If

        End If

        mstrDateiID = strDateiID

    End Sub

    ''' <summary>
    ''' Order matters: the local files are written before the upload, and if either write fails an
    ''' ELMAException is thrown and nothing is sent.
    ''' </summary>
    Public Sub SubmitRequest(exportPath As String)
        CreateRequestDocument(mbFailOnValidationError)

        ' ToByteArray rebuilds and revalidates the document, so the signed and uploaded bytes come
        ' from that second build.
        Dim ByteArray = ToByteArray()
        Dim Signature = SignBytes(ByteArray)
        Dim strFilename = CreateFileName()

        ' Tracks which file was being written, so the error message names either the data file or
        ' the .sig file.
        Dim tmpFile = exportPath
        Try
            File.WriteAllBytes(exportPath, ByteArray)
            tmpFile = exportPath & ".sig"
            File.WriteAllBytes(exportPath & ".sig", Signature)
        Catch ex As Exception
            Throw New ELMAException("Fehler beim Schreiben der Datei " & tmpFile & ": " & ex.Message & vbCrLf & vbCrLf & "Die Datei wird NICHT hochgeladen")
        End Try
        ' The uploaded data is the exact array that was signed and written locally, so server
        ' copy, local copy and signature match.
        Upload(ByteArray, Signature, strFilename, False)

    End Sub


    ''' <summary>
    ''' Signs arbitrary bytes and uploads them under the given name without building or validating a
    ''' document; bTestSystem receives the instance's test-system flag.
    ''' </summary>
    Public Sub UploadFile(data As Byte(), strFilename As String, Optional ByRef bTestSystem As Boolean = False)
        Dim Signature = SignBytes(data)

        Upload(data, Signature, strFilename, bTestSystem)
    End Sub


    Public Overridable Function GetXSDRootNamespace() As String
        Return mstrXSDRootNamespace
    End Function


    Public Overridable Function GetXSDRessourcePath() As String
        Return mstrXSDResourcePath
    End Function

    ''' <summary>
    ''' Replaces requestEnvelope on every call. Validation errors throw only when the flag is True;
    ''' otherwise the invalid document is returned, and the errors are only traced and dumped by
    ''' ValidateXmlAccordingXSD.
    ''' </summary>
    Public Function CreateRequestDocument(bFailOnValidationError As Boolean) As XDocument
        mbFailOnValidationError = bFailOnValidationError
        requestEnvelope = CreateVerfahren()

        Dim lstErr = ValidateXmlAccordingXSD(requestEnvelope, GetXSDRootNamespace, GetXSDRessourcePath)
        If lstErr.Count > 0 Then
            If bFailOnValidationError Then
                Throw New ELMAException("Fehler beim Prüfen des zu übertragenden Dokuments: " & String.Join(vbCrLf, lstErr))
            End If
        End If

        Return requestEnvelope
    End Function

    ''' <summary>
    ''' The base version has no document to build; derived classes override this to produce the XML
    ''' for their procedure type.
    ''' </summary>
    Protected Overridable Function CreateVerfahren() As XDocument
        Throw New ELMAException("unbekanntes verfahren " & mstrFachverfahrenstyp)
    End Function


    Public Function ToByteArray() As Byte()
        CreateRequestDocument(mbFailOnValidationError)
        Return GetBytesFromXMLDocument(requestEnvelope)
    End Function

    Public Sub SignFile(inputFilePath As String, SignedFile As String)
        Dim ByteArray() As Byte = System.IO.File.ReadAllBytes(inputFilePath)
        SignFile(ByteArray, SignedFile)
    End Sub

    Public Sub SignFile(data As Byte(), SignedFile As String)
        Dim Signature(-1) As Byte
        Signature = SignBytes(data)
        File.WriteAllBytes(SignedFile, Signature)
    End Sub

    ''' <summary>
    ''' The PEM file is parsed again on every call. An EC key picks the digest from the curve's
    ''' field size, so a 256-bit curve gives SHA256withECDSA and a 384-bit curve SHA384withECDSA;
    ''' any other key type is signed with RSA-PSS over SHA-256.
    ''' </summary>
    Public Function SignBytes(data As Byte()) As Byte()
        ' for elliptic cuve signatures see http://en.wikipedia.org/wiki/ECDSA

        Dim Certificate As AsymmetricCipherKeyPair = New PemReader(New StreamReader(New MemoryStream(mstrELMADL_PemFile)), New PEMPasswordProvider(mstrELMADL_PemFilePassword)).ReadObject()

        Dim sig As ISigner = Nothing

        If TypeOf Certificate.Public Is ECPublicKeyParameters Then
            Dim bits = CType(Certificate.Public(), ECKeyParameters).Parameters.Curve.FieldSize

            sig = SignerUtilities.InitSigner(String.Format("SHA{0}withECDSA", bits), True, Certificate.Private, Nothing)
        Else
            sig = SignerUtilities.InitSigner("SHA256WITHRSAANDMGF1", True, Certificate.Private, Nothing)
        End If

        ' The whole array is fed in one block; the result is the raw signature bytes that go into
        ' the .sig file.
        sig.BlockUpdate(data, 0, data.Length)
        Return sig.GenerateSignature()

    End Function

    ''' <summary>
    ''' Returns Nothing when the key loads and the error text otherwise, so callers can test a key
    ''' and password without connecting.
    ''' </summary>
    Public Shared Function CheckSftpPemKey(strELMADL_PemFile As Byte(), strELMADL_PemFilePassword As String) As String
        Try
            GetPrivateKey(strELMADL_PemFile, strELMADL_PemFilePassword)
        Catch ex As Exception
            Return ex.Message
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Opens and at once closes a connection to test the credentials; any failure comes back as its
    ''' message, and Nothing means success. bTestSystem reports the shared test flag, not
    ''' bUseTestSystem.
    ''' </summary>
    Public Shared Function CheckSftpLogin(strBZStNr As String, strCertPemFile As Byte(), strPemFilePassword As String, bUseTestSystem As Boolean, strELMADL_AccountID As String, bUseElsterLogin As Boolean, oSocks5Info As clSocks5Config, Optional ByRef bTestSystem As Boolean = False) As String
        Try
            bTestSystem = mbUseElma5Testystem
            Using sftp = OpenSFTP(strBZStNr, strCertPemFile, strPemFilePassword, bUseTestSystem, strELMADL_AccountID, bUseElsterLogin, oSocks5Info)
                sftp.Disconnect()
            End Using
        Catch ex As Exception
            Return ex.Message
        End Try
        Return Nothing
    End Function

    ' write XDocument to bytearray
    Protected Shared Function GetBytesFromXMLDocument(doc As XDocument) As Byte()
        ' UTF-8 without byte order mark, indented, with CRLF line ends and the XML declaration
        ' kept; these settings decide the exact bytes that are signed.
        Dim ms As Stream = New MemoryStream
        Dim settings As New XmlWriterSettings
        settings.Encoding = New Text.UTF8Encoding(False)
        settings.Indent = True
        settings.NewLineChars = vbCrLf
        settings.OmitXmlDeclaration = False

        Dim writer As XmlWriter = XmlWriter.Create(ms, settings)
        doc.Save(writer)
        ' Closing flushes the writer into the stream; reading the array before this could return
        ' incomplete XML.
        writer.Close()

        Return CType(ms, MemoryStream).ToArray()
    End Function

    Public Shared Function ToIsoDateString(datum As Date) As String
        Return datum.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Shared Function ToIsoDateTimeString(datum As Date) As String
        ' ".0Z" is literal text appended after the seconds; no conversion to UTC is done here, and
        ' the date's clock time is printed as it is.
        Return datum.ToString("yyyy-MM-ddTHH:mm:ss.0Z", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Selects which server folder ListElmaSFTPDirectory reads: /download or /upload.
    ''' </summary>
    Public Enum enListElmaSFTPDir
        Download
        Upload
    End Enum

    Public ReadOnly Property ElmaVersion As Integer
        Get
            Return mnElmaVersion
        End Get
    End Property

    Public Function CreateFileName() As String
        Return CreateFileName("", "xml")
    End Function


    ''' <summary>
    ''' Version 1 builds "m5_type_bzstnr_account_dateiid+subtype.suffix" in lower case, e.g. type
    ''' cs, "BZ123456789", "1234567890", DateiID "ABC" and suffix xml give
    ''' "m5_cs_bz123456789_1234567890_abc.xml". Version 2 gives "cs.1234567890.abc.xml", leaving the
    ''' type as passed and dropping the BZSt number; any other version throws.
    ''' </summary>
    Protected Function CreateFileName(subType As String, suffix As String) As String
        If ElmaVersion = 1 Then
            Return String.Format("m5_{0}_{1}_{2}_{3}.{4}", mstrFachverfahrenstyp.ToLower, mstrELMADL_BZStNr.ToLower, mstrELMADL_AccountID.ToLower, (mstrDateiID & subType).ToLower, suffix)
        ElseIf ElmaVersion = 2 Then
            Return String.Format("{0}.{1}.{2}.{3}", mstrFachverfahrenstyp, mstrELMADL_AccountID.ToLower, (mstrDateiID & subType).ToLower, suffix)
        Else
            Throw New NotSupportedException()
        End If

    End Function

    ''' <summary>
    ''' Connects with the credentials and flags stored by the constructor.
    ''' </summary>
    Private Function OpenSFTP() As SftpClient
        Return OpenSFTP(mstrELMADL_BZStNr, mstrELMADL_PemFile, mstrELMADL_PemFilePassword, mbUseELMA5_TestSystem, mstrELMADL_AccountID, mbUseELMA5_UseNewLogin, moSocks5Info)
    End Function

    ''' <summary>
    ''' Loads the SSH key used for the SFTP login. Any failure, including a wrong password, is
    ''' rethrown as an ArgumentException carrying the original message.
    ''' </summary>
    Friend Shared Function GetPrivateKey(strELMADL_PemFile As Byte(), strELMADL_PemFilePassword As String) As PrivateKeyFile
        ' Prüfung, ob das Passwort lesbar ist.
        Try

            ' Problem "Invalid DEK-Info  invalid cipher name"
            Dim content As String = System.Text.Encoding.UTF8.GetString(strELMADL_PemFile)
            ' Rewrites each DEK-Info header so the hex salt is upper case, e.g. "DEK-Info:
            ' AES-128-CBC,ab12cd" becomes "DEK-Info: AES-128-CBC,AB12CD"; the cipher name is kept
            ' as found. Groups 1 and 2 are the named groups because ExplicitCapture leaves no
            ' unnamed ones.
            Dim converted As New Regex("DEK-Info: (?<cipherName>[A-Z0-9-]+),(?<salt>[a-fA-F0-9]+)", RegexOptions.ExplicitCapture Or RegexOptions.Multiline)
            content = converted.Replace(content, Function(x) "DEK-Info: " & x.Groups(1).Value & "," & x.Groups(2).Value.ToUpper())
            strELMADL_PemFile = System.Text.Encoding.UTF8.GetBytes(content)

            Return New PrivateKeyFile(New MemoryStream(strELMADL_PemFile), strELMADL_PemFilePassword)
        Catch ex As Exception
            Throw New ArgumentException("Falsches Passwort oder Fehler in der Zertifikatsdatei:" & vbCrLf & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns a connected client that the caller must dispose. The user name is "elster-" plus the
    ''' account ID for the newer login, otherwise the lowercased BZSt number; the test host is used
    ''' when either the shared flag or the passed flag is set, and port 22 is fixed.
    ''' </summary>
    Friend Shared Function OpenSFTP(strELMADL_BZStNr As String, strELMADL_PemFile As Byte(), strELMADL_PemFilePassword As String, bUseElma5TestSystem As Boolean, strELMADL_AccountID As String, bUseElsterLogin As Boolean, oSocks5Config As clSocks5Config) As SftpClient
        Dim keyfile = GetPrivateKey(strELMADL_PemFile, strELMADL_PemFilePassword)
        Dim strUsername As String

        If bUseElsterLogin Then
            strUsername = "elster-" & strELMADL_AccountID
        Else
            strUsername = strELMADL_BZStNr.ToLower
        End If

        Dim sftp As SftpClient = Nothing
        Dim auth = New PrivateKeyAuthenticationMethod(strUsername, keyfile)

        Dim connectionInfo As ConnectionInfo
        Dim strHost As String = ELMA_SFTP_HOST
        If mbUseElma5Testystem OrElse bUseElma5TestSystem Then
            strHost = ELMA_SFTP_HOST_TEST
        End If

        ' With a proxy config the connection goes through SOCKS5 using its host, port and
        ' credentials; otherwise it connects directly.
        If oSocks5Config IsNot Nothing Then
            connectionInfo = New ConnectionInfo(strHost, 22, strUsername, ProxyTypes.Socks5, oSocks5Config.Hostname, oSocks5Config.Port, oSocks5Config.Username, oSocks5Config.Password, {auth})
        Else
            connectionInfo = New ConnectionInfo(strHost, 22, strUsername, {auth})
        End If

        sftp = New SftpClient(connectionInfo)
        Try
            sftp.Connect()

        Catch ex As Exception
            ' An exact text match on the public-key rejection message turns it into a credential
            ' error; every other message is passed on unchanged as an ArgumentException.
            If ex.Message = "Permission denied (publickey)." Then
                Throw New ArgumentException("Fehler in der BZSt-Zugangskennung")
            Else
                Throw New ArgumentException(ex.Message)
            End If
        End Try

        Return sftp
    End Function

    ' If send or receive fails it throws an exception

    Protected Sub Upload(fileData As Byte(), sigData As Byte(), strFileName As String, Optional ByRef bTestSystem As Boolean = False)
        ' Read-only streams over the given arrays; the signature is sent first, then the data,
        ' each under a .tmp name that is renamed once complete.
        Dim ms As New MemoryStream(fileData, False)
        Dim mss As New MemoryStream(sigData, False)

        TraceInfo("clELMA.Upload", "opening sftp connection", Nothing)
        Using sftp = OpenSFTP()
            Try
                ' Reports the instance flag to the caller; the host actually used also depends on
                ' the shared flag checked in OpenSFTP.
                bTestSystem = mbUseELMA5_TestSystem

                sftp.ChangeDirectory(cstrUploadDir)


                TraceInfo("clELMA.Upload", "Upload " & strFileName & ".sig.tmp", Nothing)
                sftp.UploadFile(mss, strFileName & ".sig.tmp")
                sftp.ChangePermissions(strFileName & ".sig.tmp", 660)

                TraceInfo("clELMA.Upload", "Upload " & strFileName & ".tmp", Nothing)
                sftp.UploadFile(ms, strFileName & ".tmp")
                sftp.ChangePermissions(strFileName & ".tmp", 660)

                ' An older file with the final name is removed first so the rename does not
                ' collide with it; uploading the same name again replaces the earlier file.
                If sftp.Exists(strFileName & ".sig") Then
                    TraceInfo("clELMA.Upload", "deleting existing " & strFileName & ".sig before renaming", Nothing)
                    sftp.DeleteFile(strFileName & ".sig")
                End If

                TraceInfo("clELMA.Upload", "renaming " & strFileName & ".sig.tmp to " & strFileName & ".sig", Nothing)
                ' The signature reaches its final name before the data file does, so once the data
                ' file appears under its final name, its .sig is already there.
                sftp.RenameFile(strFileName & ".sig.tmp", strFileName & ".sig")
                If sftp.Exists(strFileName) Then
                    TraceInfo("clELMA.Upload", "deleting existing " & strFileName & " before renaming", Nothing)
                    sftp.DeleteFile(strFileName)
                End If

                TraceInfo("clELMA.Upload", "renaming " & strFileName & ".tmp to " & strFileName, Nothing)
                sftp.RenameFile(strFileName & ".tmp", strFileName)

                TraceInfo("clELMA.Upload", "directory listing of upload directory", Nothing)
                ' The listing is only traced, as a record of what the server holds after the
                ' upload.
                For Each oFile As SftpFile In sftp.ListDirectory(".")
                    TraceInfo("clELMA.Upload", oFile.Name, Nothing)
                Next


                sftp.Disconnect()
                TraceInfo("clELMA.Upload", "finished successfully", Nothing)
            Catch ex As Exception
                Trace.TraceError(ex.ToString)
                TraceInfo("EXCEPTION in clELMA.Upload", ex.ToString, Nothing)
                ' Every failure inside the session is traced and rethrown as ELMAException, with
                ' the original kept as the inner exception.
                Throw New ELMAException("Fehler beim Upload:" & ex.Message, ex)
            Finally
                ' make sure the sftp-connection is close. It remains open if one of the sftp commands above throws an exception.
                If sftp.IsConnected Then
                    Try
                        sftp.Disconnect()
                    Finally

                    End Try
                End If


            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Returns one line per entry: the full path plus the packed permission digits from
    ''' GetUnixAttributesString. Nothing is downloaded or deleted.
    ''' </summary>
    Public Function ListElmaSFTPDirectory(eDir As enListElmaSFTPDir) As List(Of String)
        TraceInfo("clELMA.ListElmaSFTPDirectory", "opening sftp connection", Nothing)
        Dim oLst As New List(Of String)

        Using sftp = OpenSFTP()
            Try

                ' Any value other than Download lists the upload folder.
                Dim strDir As String = If(eDir = enListElmaSFTPDir.Download, cstrDownloadDir, cstrUploadDir)
                TraceInfo("clELMA.ListElmaSFTPDirectory", "chdir " & strDir, Nothing)
                sftp.ChangeDirectory(strDir)


                For Each o As SftpFile In sftp.ListDirectory(".")
                    oLst.Add(o.FullName & " : " & GetUnixAttributesString(o.Attributes))
                Next
                sftp.Disconnect()
                TraceInfo("clELMA.DownloadResponses", "finished successfully", Nothing)
            Catch ex As Exception
                Trace.TraceError(ex.ToString)
                TraceInfo("EXCEPTION in clELMA.DownloadResponses", ex.ToString, Nothing)
                Throw New ELMAException("Fehler beim Download:" & ex.Message, ex)
            Finally
                ' make sure the sftp-connection is close. It remains open if one of the sftp commands above throws an exception.
                If sftp.IsConnected Then
                    Try
                        sftp.Disconnect()
                    Finally

                    End Try
                End If
            End Try
        End Using

        Return oLst
    End Function

    ''' <summary>
    ''' Downloads matching files from /download, returns their text and deletes each one from the
    ''' server after reading it. With bRealFileSystem False nothing is written locally, but FilePath
    ''' is still filled with the path the file would have had.
    ''' </summary>
    Public Function DownloadResponses(strVerfahren As String, exportPath As String, bRealFileSystem As Boolean, Optional lstTransmissions As List(Of String) = Nothing) As List(Of clElmaKiStAM.clContentsWithName)
        Dim oLst As New List(Of clElmaKiStAM.clContentsWithName)
        TraceInfo("clELMA.DownloadResponses", "opening sftp connection", Nothing)

        Using sftp = OpenSFTP()
            Try
                TraceInfo("clELMA.DownloadResponses", "chdir /download", Nothing)
                sftp.ChangeDirectory(cstrDownloadDir)

                Dim aFiles As New List(Of String)
                For Each o As SftpFile In sftp.ListDirectory(".")
                    TraceInfo("clELMA.DownloadResponses", o.Name & "    " & GetUnixAttributesString(o.Attributes), Nothing)
                    ' Names starting with a dot, such as "." and "..", are skipped.
                    If Not o.Name.StartsWith(".") Then
                        ' KISTA files are matched by "_KISTA." or "_KISTARM." anywhere in the
                        ' name; other procedures by the prefix "m5_" plus the lowercased procedure
                        ' name, matching CreateFileName's version 1 pattern.
                        If strVerfahren = "KISTA" Then
                            If Not o.Name.Contains("_KISTA.") AndAlso Not o.Name.Contains("_KISTARM.") Then
                                Continue For
                            End If
                        Else
                            If Not o.Name.StartsWith("m5_" & strVerfahren.ToLower) Then
                                Continue For
                            End If
                            ' Optional filter on the fifth underscore-separated part: its first
                            ' nine characters, uppercased, must be in lstTransmissions. For
                            ' "m5_cs_bz123456789_1234567890_abcdefghijk.xml" that part is
                            ' "abcdefghijk.xml" and the key is "ABCDEFGHI". Names with fewer
                            ' parts, or a fifth part of nine characters or fewer, are not filtered
                            ' out.
                            If lstTransmissions IsNot Nothing Then
                                Dim aParts = o.Name.Split({"_"c}, StringSplitOptions.RemoveEmptyEntries)
                                If aParts.Length > 4 Then
                                    Dim TSN = aParts(4)
                                    If TSN.Length > 9 Then
                                        TSN = TSN.Substring(0, 9).ToUpper
                                        If Not lstTransmissions.Contains(TSN) Then
                                            Continue For
                                        End If
                                    End If
                                End If
                            End If
                        End If


                        ' Re-checks the entry because the listing was taken before the loop began.
                        If sftp.Exists(o.Name) Then
                            Dim ms As New MemoryStream

                            TraceInfo("clELMA.DownloadResponses", "downloading " & o.Name, Nothing)
                            sftp.DownloadFile(o.Name, ms)

                            Dim ba = ms.ToArray
                            Try
                                If bRealFileSystem Then
                                    System.IO.File.WriteAllBytes(exportPath & System.IO.Path.DirectorySeparatorChar & o.Name, ba)
                                End If
                                ' Contents are decoded as UTF-8 whatever encoding the file
                                ' declares.
                                Dim strContents As String = System.Text.Encoding.UTF8.GetString(ba)
                                oLst.Add(New clElmaKiStAM.clContentsWithName With {.FileName = o.Name, .Contents = strContents, .FilePath = exportPath & System.IO.Path.DirectorySeparatorChar & o.Name})
                                TraceInfo("clELMA.DownloadResponses", "lösche Datei " & o.Name, Nothing)
                                ' Deletion comes only after the bytes are in the result list and,
                                ' when requested, on disk, so a failed local write leaves the file
                                ' on the server.
                                sftp.Delete(o.Name)
                            Catch ex As Exception
                                TraceInfo("clELMA.DownloadResponses", "downloading " & o.Name, Nothing)
                                Throw New ELMAException("Fehler beim herunterladen oder löschen der Datei " & o.Name & " nach " & exportPath & System.IO.Path.DirectorySeparatorChar & o.Name, ex)
                            End Try
                        End If
                    End If

                Next

                sftp.Disconnect()
                TraceInfo("clELMA.DownloadResponses", "finished successfully", Nothing)
                ' Returning inside the Try still runs the Finally block, which disconnects only if
                ' the session is still open.
                Return oLst
            Catch ex As Exception
                Trace.TraceError(ex.ToString)
                TraceInfo("EXCEPTION in clELMA.DownloadResponses", ex.ToString, Nothing)
                Throw New ELMAException("Fehler beim Download:" & ex.Message, ex)
            Finally
                ' make sure the sftp-connection is close. It remains open if one of the sftp commands above throws an exception.
                If sftp.IsConnected Then
                    Try
                        sftp.Disconnect()
                    Finally

                    End Try
                End If
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Each class gets one value from the flags read=1, write=2, execute=4, and the three values
    ''' are packed into nibbles and printed as hex. For example, owner read+write (3), group read
    ''' (1) and others none (0) give 0x310, printed as "310".
    ''' </summary>
    Private Shared Function GetUnixAttributesString(oAttr As SftpFileAttributes) As String
        Dim i1 = If(oAttr.OwnerCanExecute, 4, 0) Or If(oAttr.OwnerCanWrite, 2, 0) Or If(oAttr.OwnerCanRead, 1, 0)
        Dim i2 = If(oAttr.GroupCanExecute, 4, 0) Or If(oAttr.GroupCanWrite, 2, 0) Or If(oAttr.GroupCanRead, 1, 0)
        Dim i3 = If(oAttr.OthersCanExecute, 4, 0) Or If(oAttr.OthersCanWrite, 2, 0) Or If(oAttr.OthersCanRead, 1, 0)
        Return ((i1 << 8) Or (i2 << 4) Or i3).ToString("X")

    End Function

    ''' <summary>
    ''' Trims before matching and wraps the pattern in ^ and $; a mismatch throws ELMAException with
    ''' the given message.
    ''' </summary>
    Protected Shared Sub MustMatch(text As String, regexPattern As String, exceptionMessage As String)
        If Not Regex.IsMatch(Trim(text), "^" & regexPattern & "$") Then
            Throw New ELMAException(exceptionMessage)
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing for a null or empty value instead of an empty element; XContainer ignores
    ''' Nothing content, so the result can go straight into a parent element and the element is
    ''' simply left out.
    ''' </summary>
    Protected Shared Function CreateXElem(ns As XNamespace, elemName As String, value As Object)
        If value Is Nothing OrElse String.IsNullOrEmpty(value.ToString) Then
            Return Nothing
        Else
            Return New XElement(ns + elemName, value)
        End If
    End Function

    ''' <summary>
    ''' Throws when shorter than minLength (Nothing counts as empty) and cuts values longer than
    ''' maxLength, e.g. min 1 and max 5 turn "abcdefg" into "abcde". Values within range are
    ''' returned as passed, so Nothing comes back as Nothing when minLength is 0.
    ''' </summary>
    Protected Shared Function LimitLength(strFeldname As String, str As String, minLength As Integer, maxLength As Integer) As String
        Dim strVal As String = If(str, "")

        If strVal.Length < minLength Then
            Throw New mimevel.common.Exceptions.MimevelException("Die Länge des Feldes " & strFeldname & " muss zwischen " & minLength.ToString & " und " & maxLength.ToString & " liegen. Aktueller Wert:'" & strVal & "'")
        End If
        If strVal.Length > maxLength Then
            Return strVal.Substring(0, maxLength)
        Else
            Return str
        End If
    End Function

    ''' <summary>
    ''' Same check without a field name, so the error message leaves the name blank.
    ''' </summary>
    Protected Shared Function LimitLength(str As String, minLength As Integer, maxLength As Integer) As String
        Return LimitLength(Nothing, str, minLength, maxLength)
    End Function


    ''' <summary>
    ''' Returns the list of problems, which is empty when the document is valid. Schemas, including
    ''' their includes, are loaded through XSDResourceResolver.
    ''' </summary>
    Public Shared Function ValidateXmlAccordingXSD(xdoc As XDocument, strXsdRootNamespace As String, strRootXsdPath As String) As List(Of String)
        ' Create the XmlSchemaSet object.
        Dim sc As Xml.Schema.XmlSchemaSet = New Xml.Schema.XmlSchemaSet
        sc.XmlResolver = New XSDResourceResolver()

        Dim lstMessages As New List(Of String)
        ' A schema that is not embedded is reported as the check's message.
        Try
            sc.Add(strXsdRootNamespace, strRootXsdPath)
        Catch ex As XmlException
            lstMessages.Add(ex.Message)
            Return lstMessages
        End Try

        ' Set the validation settings.
        Xml.Schema.Extensions.Validate(xdoc, sc, New Xml.Schema.ValidationEventHandler(
            Sub(o, e)
                ' Collects every validation event rather than stopping at the first one.
                lstMessages.Add(e.Message & "(" & e.Exception.ToString & ")")
            End Sub))

        If lstMessages.Count > 0 Then
            TraceInfo("clELMA.ValidateXmlAccordingXSD: Fehler in XSD", lstMessages(0), Nothing)
            ' On any error the document is dumped to a randomly named .xml file in the temp
            ' folder, after the first message has been traced.
            File.WriteAllBytes(Path.GetTempPath() & System.IO.Path.DirectorySeparatorChar & Path.GetRandomFileName & ".xml", GetBytesFromXMLDocument(xdoc))
        End If

        Return lstMessages
    End Function


    ''' <summary>
    ''' Resolver given to the schema set so that schema URIs and their includes are read from the
    ''' assembly's embedded resources; URIs outside the resource: scheme are not loaded.
    ''' </summary>
    Class XSDResourceResolver
        Inherits XmlResolver

        Public Overrides WriteOnly Property Credentials As ICredentials
            Set(value As ICredentials)
                ' Any attempt to set credentials throws NotSupportedException.
                Throw New NotSupportedException("Net.ICredentials")
            End Set
        End Property

        Public Overloads Overrides Function GetEntity(absoluteUri As Uri, role As String, ofObjectToReturn As Type) As Object
            ' Only resource: URIs are served. The nine-character scheme prefix and any folder
            ' parts are dropped, so includes are looked up by file name alone under
            ' garveLin.Meldewesen. A missing resource is traced and returned as Nothing.
            If absoluteUri.AbsoluteUri.StartsWith("resource:") Then
                Dim str As String = System.IO.Path.GetFileName(absoluteUri.AbsoluteUri.Substring(9))

                Dim oStream As System.IO.Stream = Me.GetType().Assembly.GetManifestResourceStream("garveLin.Meldewesen." & str)
                If oStream Is Nothing Then
                    Trace.TraceWarning("xsd not found: " & absoluteUri.ToString())
                    TraceInfo("clELMA.ValidateXmlAccordingXSD: Fehler in XSD", "xsd not found: " & absoluteUri.ToString(), Nothing)
                End If
                Return oStream
            End If
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Hands the stored PEM password to the BouncyCastle reader when it meets an encrypted key.
    ''' </summary>
    Public Class PEMPasswordProvider : Implements IPasswordFinder

        Protected mstrPemFilePassword As String

        Public Sub New(PemFilepassword As String)
            mstrPemFilePassword = PemFilepassword
        End Sub

        Public Function GetPassword() As Char() Implements IPasswordFinder.GetPassword
            ' Returns a new character array on each call.
            Return mstrPemFilePassword.ToArray()
        End Function
    End Class

    ''' <summary>
    ''' Plain SOCKS5 proxy settings, passed as given to the SSH connection when an instance is
    ''' supplied to OpenSFTP.
    ''' </summary>
    Public Class clSocks5Config
        Public Hostname As String
        Public Port As Integer
        Public Username As String
        Public Password As String
    End Class

    ''' <summary>
    ''' Error type used for document, account-format, signing-file, upload and download failures;
    ''' the constructor's BZ/BX prefix check throws a different exception type.
    ''' </summary>
    Public Class ELMAException : Inherits Exception

        Public Sub New(exceptionMessage As String)
            MyBase.New(exceptionMessage)
        End Sub

        Public Sub New(exceptionMessage As String, innerException As Exception)
            MyBase.New(exceptionMessage, innerException)
        End Sub
    End Class

End Class
End Namespace
