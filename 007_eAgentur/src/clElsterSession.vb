' Validates and uploads data sets through the Eric, EricVorgang and EricZertifikat wrappers, using
' an account configuration chosen once at construction. Each public call first fetches the
' required library zips through AutoUpdateOtherFile. It then creates an Eric instance rooted in
' the executing assembly's folder and loads the data into an EricVorgang. Next it writes the
' certificate bytes to elster.pfx in that folder and opens it with the decrypted PIN. Bearbeite or
' Validiere then runs, and its return code becomes the Status text of a clElsterResponse. Finally
' blocks dispose the process object, call Beende on Eric and delete the certificate file, so the
' certificate only exists on disk during a call.
Imports ICSharpCode.SharpZipLib
Imports System.IO
Imports System.Reflection
Imports mimevel.ericclient


Public Class clElsterSession
    Inherits clManagedClass

    ''' <summary>
    ''' Set by the constructor and shared by every call. It supplies both the certificate bytes and
    ''' the encrypted PIN.
    ''' </summary>
    Private moConfig As clElsterAccountConfiguration

    ''' <summary>
    ''' Status is the text from HoleFehlerText for the library's return code. A non-empty Status is
    ''' logged as an error or status entry.
    ''' </summary>
    Public Class clElsterResponse
        Public Property Status As String = ""
        Public Property UploadResponse As String = ""
        Public Property ValidateResponse As String = ""

        Public Overrides Function ToString() As String
            Return $"Status:{Status} - UploadResponse:{UploadResponse} - ValidateResponse:{ValidateResponse}"
        End Function

    End Class

    Public Sub New(oDataBlock As clDataBlock, riIssuer As clRowIdentifier)
        MyBase.New(oDataBlock)

        ' A missing setting is reported through ShowError before any parsing is attempted.
        If IsEmpty(Settings.DBProps.ElsterAccountConfiguration.Value) Then
            ShowError(New ArgumentException("ElsterAccountConfiguration"), _T("", Nothing), True)
        End If

        Dim arrIssuerList As clElsterIssuerAccountConfiguration() = clElsterAccountConfiguration.FromXML(Settings.DBProps.ElsterAccountConfiguration.Value).IssuerAccounts
        If arrIssuerList IsNot Nothing Then
            For Each oIssuerAccount As clElsterIssuerAccountConfiguration In arrIssuerList
                ' riIssuer must not be Nothing because Key is read. Unlike GetConfiguration, the
                ' loop does not stop, so the last matching entry wins. Without a match, the
                ' top-level account below is used.
                If oIssuerAccount.IssuerId = riIssuer.Key Then
                    moConfig = oIssuerAccount.Account
                End If
            Next
        End If
        If moConfig Is Nothing Then
            moConfig = clElsterAccountConfiguration.FromXML(Settings.DBProps.ElsterAccountConfiguration.Value)
        End If
    End Sub

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)

        moConfig = clElsterAccountConfiguration.FromXML(Settings.DBProps.ElsterAccountConfiguration.Value)
    End Sub

    Public Function UploadFile(ByVal strPath As String, strDatenart As String, strPDFFileName As String) As clElsterResponse

        Dim oResponse As New clElsterResponse
        ' Prüfe ob das File existiert
        strPath = CheckFilePath(strPath)

        Dim strCertFile = String.Empty

        ' Prüfe Vorhandenseit der Dll
        Dim strRoot As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location).TrimEnd("\"c)
        ' Fetches the shared base package and the package for this data type before Eric loads.
        CheckEricAssemblies(strDatenart)
        Dim oEric As Eric = Nothing
        Dim oVorgang As EricVorgang = Nothing
        Dim oZertifikat As EricZertifikat = Nothing
        Try

            ' Erstelle eine Zertifikat Datei
            strCertFile = CreateCertFileFromSettings(strRoot)

            oEric = New Eric(strRoot, strRoot, True)
            oVorgang = New EricVorgang(oEric)

            ' The PIN is decrypted only here, just when the certificate is opened.
            oZertifikat = New EricZertifikat(oEric, moConfig.DecryptedElsterPin, strCertFile)
            LogInfo("clElsterSession", oZertifikat.HoleEigenschaften(), Nothing)

            oVorgang.LeseDatensatz(strPath)
            ' Both response properties are passed ByRef, so Visual Basic copies the strings
            ' written by Bearbeite back into them after the call.
            oResponse.Status = oEric.HoleFehlerText(oVorgang.Bearbeite(strDatenart, oZertifikat, oResponse.ValidateResponse, oResponse.UploadResponse, True, Nothing, False, strPDFFileName))

            LogInfo("clElsterSession:ValidateResponse", oResponse.ValidateResponse, Nothing)
            LogInfo("clElsterSession:UploadResponse", oResponse.UploadResponse, Nothing)

            If IsNotEmpty(oResponse.Status) Then
                LogInfo("clElsterSession:Validate:Error", oResponse.Status, Nothing)
            End If
        Catch ex As Exception
            ' The bare Throw keeps the original stack trace, and the Finally block still runs.
            Throw
        Finally
            If oVorgang IsNot Nothing Then
                ' The process object is disposed before Beende ends the Eric instance it was
                ' created from.
                oVorgang.Dispose()
            End If
            If oEric IsNot Nothing Then
                oEric.Beende()
            End If
            Try
                ' Delete failures are swallowed so they cannot replace the upload result or an
                ' exception already in flight.
                If IsNotEmpty(strCertFile) Then IO.File.Delete(strCertFile)
            Catch ex As Exception
                SilentlyIgnoreException(ex)
            End Try
        End Try

        Return oResponse
    End Function

    Public Function ValidateXML(ByVal strXML As String,
        strDatenArt As String) As clElsterResponse

        Dim oResponse As New clElsterResponse

        ' Prüfe Vorhandenseit der Dll
        Dim strRoot As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location).TrimEnd("\"c)
        CheckEricAssemblies(strDatenArt)

        Dim oEric As Eric = Nothing
        Dim oVorgang As EricVorgang = Nothing

        Try

            oEric = New Eric(strRoot, strRoot, True)
            oVorgang = New EricVorgang(oEric)

            ' Reads the data from an XML string, whereas ValidateFile reads it from a checked file
            ' path.
            oVorgang.LeseXML(strXML)
            ValidateEric(oVorgang, strDatenArt, oResponse, oEric)

        Catch ex As Exception
            Throw
        Finally
            FinalizeValidation(oVorgang, oEric)
        End Try

        Return oResponse
    End Function

    Public Function ValidateFile(ByVal strPath As String, strDatenArt As String) As clElsterResponse

        Dim oResponse As New clElsterResponse

        ' Prüfe Vorhandenseit der Dll
        Dim strRoot As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location).TrimEnd("\"c)
        CheckEricAssemblies(strDatenArt)

        ' Prüfe ob das File existiert
        strPath = CheckFilePath(strPath)

        Dim oEric As Eric = Nothing
        Dim oVorgang As EricVorgang = Nothing
        Try

            oEric = New Eric(strRoot, strRoot, True)
            oVorgang = New EricVorgang(oEric)

            oVorgang.LeseDatensatz(strPath)
            ValidateEric(oVorgang, strDatenArt, oResponse, oEric)

        Catch ex As Exception
            Throw
        Finally
            FinalizeValidation(oVorgang, oEric)
        End Try

        Return oResponse
    End Function

    ''' <summary>
    ''' Opens the certificate, runs Validiere and logs the outcome. Its own Finally disposes
    ''' oVorgang, ends oEric and deletes the certificate file.
    ''' </summary>
    Private Sub ValidateEric(oVorgang As EricVorgang, strDatenArt As String, ByRef oResponse As clElsterResponse, oEric As Eric)

        ' Prüfe Vorhandenseit der Dll
        Dim strRoot As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location).TrimEnd("\"c)

        Dim oZertifikat As EricZertifikat = Nothing
        Dim strCertFile As String = Nothing
        Try

            ' Erstelle eine Zertifikat Datei
            strCertFile = CreateCertFileFromSettings(strRoot)

            oZertifikat = New EricZertifikat(oEric, moConfig.DecryptedElsterPin, strCertFile)
            ' Validiere fills ValidateResponse through ByRef, and its return code becomes the
            ' Status text.
            oResponse.Status = oEric.HoleFehlerText(oVorgang.Validiere(oZertifikat, strDatenArt, oResponse.ValidateResponse))

            LogInfo("clElsterSession:ValidateResponse", oResponse.ValidateResponse, Nothing)

            If IsNotEmpty(oResponse.Status) Then
                LogInfo("clElsterSession:Validate:Status", oResponse.Status, Nothing)
            End If
        Catch ex As Exception
            Throw
        Finally
            If oVorgang IsNot Nothing Then
                oVorgang.Dispose()
            End If
            If oEric IsNot Nothing Then
                oEric.Beende()
            End If
            Try
                If IsNotEmpty(strCertFile) Then IO.File.Delete(strCertFile)
            Catch ex As Exception
                SilentlyIgnoreException(ex)
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' The null checks let this run when construction failed before one or both objects existed.
    ''' </summary>
    Private Sub FinalizeValidation(ByRef oVorgang As EricVorgang, ByRef oEric As Eric)

        If oVorgang IsNot Nothing Then
            oVorgang.Dispose()
        End If

        If oEric IsNot Nothing Then
            oEric.Beende()
        End If

    End Sub

    Private Function CheckFilePath(strFilePath As String) As String
        strFilePath = FixPath(strFilePath)
        If Not File.Exists(strFilePath) Then
            Throw New mimevel.common.Exceptions.MimevelException(_TF("Die Datei {0} existiert nicht.", strFilePath))
        End If

        Return strFilePath
    End Function

    Private Function CreateCertFileFromSettings(strDirectory As String) As String
        ' A fixed file name inside strDirectory. WriteAllBytes overwrites any file already there.
        Dim strFilePath As String = strDirectory & "/" & "elster.pfx"
        File.WriteAllBytes(strFilePath, moConfig.CertFileBytes)

        Return strFilePath
    End Function

    Private Sub CheckEricAssemblies(strDatenArt As String)
        AutoUpdateOtherFile("eric_base.zip", False, True)

        ' Adds the "check" prefix unless it is already present, so "UStVA" fetches
        ' "checkUStVA.zip" and "checkUStVA" stays unchanged.
        Dim strTempDatenart = If(strDatenArt.StartsWith("check"), "", "check") & strDatenArt

        AutoUpdateOtherFile(strTempDatenart & ".zip", False, True)

    End Sub

End Class
