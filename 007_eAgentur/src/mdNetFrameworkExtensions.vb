Imports System.IO
Imports System.Runtime.CompilerServices

Namespace Global.eAgentur.NetFrameworkExtensions

''' <summary>
''' Members of newer .NET versions that the code calls and .NET Framework 4.8 lacks, with the same
''' behaviour: String.Split with one separator, Stream.ReadExactly and Write(Byte()),
''' RSA.ExportPkcs8PrivateKeyPem, Dictionary.TryAdd and
''' GetValueOrDefault. In a namespace of its own (imported by the project), so that calls without a
''' receiver still find mdToolsPrivate.Split.
''' </summary>
Public Module mdNetFrameworkExtensions

    <Extension()>
    Public Function Split(ByVal str As String, ByVal cSeparator As Char, ByVal nCount As Integer, Optional ByVal eOptions As StringSplitOptions = StringSplitOptions.None) As String()
        Return str.Split(New Char() {cSeparator}, nCount, eOptions)
    End Function

    <Extension()>
    Public Function Split(ByVal str As String, ByVal cSeparator As Char, ByVal eOptions As StringSplitOptions) As String()
        Return str.Split(New Char() {cSeparator}, eOptions)
    End Function

    <Extension()>
    Public Function Split(ByVal str As String, ByVal strSeparator As String, ByVal eOptions As StringSplitOptions) As String()
        Return str.Split(New String() {strSeparator}, eOptions)
    End Function

    <Extension()>
    Public Function Split(ByVal str As String, ByVal strSeparator As String, ByVal nCount As Integer, Optional ByVal eOptions As StringSplitOptions = StringSplitOptions.None) As String()
        Return str.Split(New String() {strSeparator}, nCount, eOptions)
    End Function

    ''' <summary> Liest genau nCount Bytes; endet der Stream vorher, wird EndOfStreamException geworfen.
    ''' </summary>
    <Extension()>
    Public Sub ReadExactly(ByVal oStream As Stream, ByVal arrBuffer As Byte(), ByVal nOffset As Integer, ByVal nCount As Integer)
        While nCount > 0
            Dim nRead = oStream.Read(arrBuffer, nOffset, nCount)
            If nRead = 0 Then Throw New EndOfStreamException()
            nOffset += nRead
            nCount -= nRead
        End While
    End Sub

    <Extension()>
    Public Sub ReadExactly(ByVal oStream As Stream, ByVal arrBuffer As Byte())
        oStream.ReadExactly(arrBuffer, 0, arrBuffer.Length)
    End Sub

    ''' <summary> Stream.Write(ReadOnlySpan) neuerer .NET-Versionen: schreibt das ganze Array.</summary>
    <Extension()>
    Public Sub Write(ByVal oStream As Stream, ByVal arrBuffer As Byte())
        oStream.Write(arrBuffer, 0, arrBuffer.Length)
    End Sub

    ''' <summary> RSA.ExportPkcs8PrivateKeyPem neuerer .NET-Versionen: der private Schlüssel als PEM "PRIVATE KEY".</summary>
    <Extension()>
    Public Function ExportPkcs8PrivateKeyPem(ByVal oRsa As Security.Cryptography.RSA) As String
        Dim arrPkcs8 = Org.BouncyCastle.Pkcs.PrivateKeyInfoFactory.CreatePrivateKeyInfo(Org.BouncyCastle.Security.DotNetUtilities.GetRsaKeyPair(oRsa).Private).GetEncoded()
        Using oWriter As New StringWriter()
            Dim oPem As New Org.BouncyCastle.Utilities.IO.Pem.PemWriter(oWriter)
            oPem.WriteObject(New Org.BouncyCastle.Utilities.IO.Pem.PemObject("PRIVATE KEY", arrPkcs8))
            Return oWriter.ToString()
        End Using
    End Function

    ''' <summary> CollectionExtensions.Remove neuerer .NET-Versionen: entfernt oKey und liefert dessen Wert in oValue.</summary>
    <Extension()>
    Public Function Remove(Of TKey, TValue)(ByVal colDictionary As IDictionary(Of TKey, TValue), ByVal oKey As TKey, ByRef oValue As TValue) As Boolean
        Return colDictionary.TryGetValue(oKey, oValue) AndAlso colDictionary.Remove(oKey)
    End Function

    ''' <summary> Enumerable.Order neuerer .NET-Versionen: aufsteigend nach dem Element selbst.</summary>
    <Extension()>
    Public Function Order(Of T)(ByVal colSource As IEnumerable(Of T)) As IOrderedEnumerable(Of T)
        Return colSource.OrderBy(Function(x) x)
    End Function

    <Extension()>
    Public Function TryAdd(Of TKey, TValue)(ByVal dict As Dictionary(Of TKey, TValue), ByVal oKey As TKey, ByVal oValue As TValue) As Boolean
        If dict.ContainsKey(oKey) Then Return False
        dict.Add(oKey, oValue)
        Return True
    End Function

    <Extension()>
    Public Function GetValueOrDefault(Of TKey, TValue)(ByVal dict As IReadOnlyDictionary(Of TKey, TValue), ByVal oKey As TKey, Optional ByVal oDefault As TValue = Nothing) As TValue
        Dim oValue As TValue = Nothing
        Return If(dict.TryGetValue(oKey, oValue), oValue, oDefault)
    End Function

    ''' <summary>
    ''' RandomNumberGenerator.GetInt32 neuerer .NET-Versionen: eine kryptografisch zufällige Zahl von
    ''' nFromInclusive bis unter nToExclusive, gleich verteilt.
    ''' </summary>
    Public Function GetRandomInt32(ByVal nFromInclusive As Integer, ByVal nToExclusive As Integer) As Integer
        Dim nRange As Long = CLng(nToExclusive) - nFromInclusive
        Dim nLimit As Long = (&H100000000L \ nRange) * nRange
        Dim arrBytes(3) As Byte
        Using oRng = Security.Cryptography.RandomNumberGenerator.Create()
            Do
                oRng.GetBytes(arrBytes)
                Dim nValue As Long = BitConverter.ToUInt32(arrBytes, 0)
                If nValue < nLimit Then Return CInt(nFromInclusive + nValue Mod nRange)
            Loop
        End Using
    End Function

    ''' <summary> Enumerable.FirstOrDefault/LastOrDefault neuerer .NET-Versionen mit eigenem Vorgabewert.</summary>
    <Extension()>
    Public Function FirstOrDefault(Of T)(ByVal colSource As IEnumerable(Of T), ByVal oDefault As T) As T
        For Each oItem In colSource
            Return oItem
        Next
        Return oDefault
    End Function

    <Extension()>
    Public Function LastOrDefault(Of T)(ByVal colSource As IEnumerable(Of T), ByVal oDefault As T) As T
        Return If(colSource.Any(), colSource.Last(), oDefault)
    End Function

    ''' <summary> HttpClient.GetStringAsync mit CancellationToken neuerer .NET-Versionen; wirft bei einem Fehlerstatus.</summary>
    <Extension()>
    Public Async Function GetStringAsync(ByVal oClient As Global.System.Net.Http.HttpClient, ByVal strUri As String, ByVal oCancelToken As Threading.CancellationToken) As Task(Of String)
        Using oResponse = Await oClient.GetAsync(strUri, oCancelToken)
            oResponse.EnsureSuccessStatusCode()
            Return Await oResponse.Content.ReadAsStringAsync()
        End Using
    End Function

End Module

End Namespace
