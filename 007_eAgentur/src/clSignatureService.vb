Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Threading.Tasks

''' <summary>
''' Signs the files of a clSignDefinition: each file gets a signature file beside it (its name
''' plus ".sig") that holds the signature text in the form of the DB property
''' DMSSignatureTextFormat ([SignatureText] [Signer] [TimeStamp:G] [IP]) and the file's SHA-256.
''' </summary>
Public Class clSignatureService
    Private ReadOnly moDataBlock As clDataBlock

    Public Sub New(oDataBlock As clDataBlock)
        moDataBlock = oDataBlock
    End Sub

    ''' <summary>
    ''' One file to sign, with the text that its signature carries.
    ''' </summary>
    Public Class clSignatureDefinition
        Public Property FilePath As String
        Public Property SignatureText As String
    End Class

    ''' <summary>
    ''' Created is True when every file of the definition got its signature file.
    ''' </summary>
    Public Class clSignatureCreateResult
        Public Property Created As Boolean
        Public ReadOnly Property SignatureFiles As New List(Of String)
    End Class

    Public Async Function CreateSignatureAsync(oProgress As clProgressCallback, oDefinition As clSignDefinition) As Task(Of clSignatureCreateResult)
        Dim oResult As New clSignatureCreateResult
        For Each oFile As clSignatureDefinition In oDefinition.SignatureDefinitions
            If oProgress.UserTerminated Then Return oResult
            Dim strHash As String = Await Task.Run(Function() FileHash(oFile.FilePath))
            Dim strSignatureFile As String = oFile.FilePath & ".sig"
            File.WriteAllText(strSignatureFile, SignatureText(oFile.SignatureText) & vbCrLf & "SHA256: " & strHash)
            oResult.SignatureFiles.Add(strSignatureFile)
            oProgress.Increment(1, Path.GetFileName(oFile.FilePath))
        Next
        oResult.Created = oResult.SignatureFiles.Count = oDefinition.SignatureDefinitions.Length
        Return oResult
    End Function

    Private Shared Function FileHash(strFilePath As String) As String
        Using oSha As SHA256 = SHA256.Create(), oStream As FileStream = File.OpenRead(strFilePath)
            Return BitConverter.ToString(oSha.ComputeHash(oStream)).Replace("-", "")
        End Using
    End Function

    Private Function SignatureText(strText As String) As String
        Dim oIP As IPAddress = Dns.GetHostAddresses(Dns.GetHostName).FirstOrDefault(Function(a) a.AddressFamily = AddressFamily.InterNetwork)
        Return Settings.DBProps.DMSSignatureTextFormat.Value.
            Replace("[SignatureText]", If(strText, "")).
            Replace("[Signer]", If(mdGlobals.User?.FullName, "")).
            Replace("[TimeStamp:G]", Now.ToString("G")).
            Replace("[IP]", If(oIP?.ToString, ""))
    End Function
End Class
