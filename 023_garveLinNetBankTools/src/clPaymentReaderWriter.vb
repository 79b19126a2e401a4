Imports System.IO
Imports mimevel.common

''' <summary>
''' Writes the data of a bank statement to a file.
''' Note: Some of the methods of this class contain German text where 
''' neccessary because they are exclusive to German anyhow.
''' </summary>
Public MustInherit Class clPaymentReaderWriter
    Inherits clStdFileReaderWriter


    ''' <summary>
    ''' The payment file to be read from or writen to a file
    ''' </summary>
    Public Data As clPaymentFile

    ''' <summary>
    ''' Checks if a file has a certain format
    ''' </summary>
    ''' <param name="oStream">Use this stream to check if the file is of a certain type</param>
    ''' <returns>True, if the file is of this format</returns>
    Public MustOverride Function IsFileOfType(oStream As IO.Stream) As Boolean


    Protected Sub New()
        Data = New clPaymentFile
    End Sub

    Protected Sub New(ByVal oData As clPaymentFile)
        ' The caller's list is sorted in place.
        oData.Transactions.Sort(Function(x, y) x.Name.CompareTo1(y.Name))
        Data = oData
    End Sub


    ''' <summary>
    ''' Default encoding is windows-1252
    ''' </summary>
    Public Overrides Function GetDefaultEncoding() As String
        GetDefaultEncoding = "windows-1252"
    End Function

    Public Overrides Function GetFileTypeName() As String
        Dim oName As String
        Dim oTempName As String = [GetType]().Name
        If oTempName.StartsWith("clPayment") Then
            ' 9 is the length of "clPayment", so "clPaymentCsv" gives "Csv".
            oName = oTempName.Substring(9)
        Else
            oName = "Unbekannt"
        End If
        Return oName

    End Function

    ''' <summary>
    ''' Parses a stream which contains any supported bank statement file.
    ''' </summary>
    ''' <param name="oStream">A stream with an bank statement file</param>
    ''' <returns>An object of the matching 'clPaymentReaderWriter' or 'Nothing/Null'</returns>
    Public Shared Function ParsePaymentFile(ByVal oStream As IO.Stream) As clPaymentReaderWriter

        Dim oCache As IO.MemoryStream
        oCache = New IO.MemoryStream(65536)
        oStream.CopyTo(oCache)

        ' The input is read once, from its current position to the end; keeping the bytes lets
        ' every candidate get a fresh stream starting at zero.
        Dim oContentCopy As Byte() = oCache.ToArray()

        For Each oPaymentReader In System.Reflection.Assembly.GetExecutingAssembly().GetTypes()
            If oPaymentReader.IsSubclassOf(GetType(clPaymentReaderWriter)) Then
                ' Each subclass is created without arguments, so it needs a parameterless
                ' constructor.
                Dim oPaymentReaderWriter As clPaymentReaderWriter = oPaymentReader.InvokeMember("New", Reflection.BindingFlags.CreateInstance, Nothing, Nothing, Nothing)
                ' The check and the read each get their own stream, because the check may move the
                ' position.
                If (oPaymentReaderWriter.IsFileOfType(New MemoryStream(oContentCopy))) Then
                    If oPaymentReaderWriter.ReadFile(New MemoryStream(oContentCopy)) Then
                        Return oPaymentReaderWriter
                    Else
                        ' The first type whose check matches decides; if its read fails, no other
                        ' type is tried.
                        Return Nothing
                    End If
                End If
            End If
        Next

        Return Nothing

    End Function


End Class
