Imports System.IO

''' <summary>
''' gemeinsame Hilfsfunktionen
''' </summary>
Public Module mdCommonTools

#Region "DateisystemFunktionen"

    ''' <summary>
    ''' WriteBinaryFile writes content to file denoted by filename
    ''' </summary>
    ''' <param name="strFileName"></param>
    ''' <param name="strContent"></param>
    ''' <remarks></remarks>
    Public Sub WriteBinaryFile(strFileName As String, strContent As String)

        WriteBinaryFile(strFileName, System.Text.Encoding.UTF8.GetBytes(strContent))

    End Sub

    ''' <summary>
    ''' WriteBinaryFile writes content to file denoted by filename
    ''' </summary>
    ''' <param name="strFileName"></param>
    ''' <param name="arrContentBytes"></param>
    ''' <remarks></remarks>
    Public Sub WriteBinaryFile(strFileName As String, arrContentBytes As Byte())

        System.IO.File.WriteAllBytes(strFileName, arrContentBytes)

    End Sub

    ''' <summary>
    ''' WriteBinaryFile writes content to file denoted by filename
    ''' </summary>
    ''' <param name="strFileName">Filename to be written to</param>
    ''' <param name="oStream">Stream to be written to file</param>
    ''' <remarks></remarks>
    Public Sub WriteBinaryFile(strFileName As String, oStream As System.IO.Stream)

        Dim fs As New FileStream(strFileName, FileMode.Create)

        CopyStream(oStream, fs)
        fs.Close()

    End Sub

    ''' <summary>
    ''' copies input stream to output stream without rewinding
    ''' </summary>
    ''' <param name="oInputStream"></param>
    ''' <param name="oOutputStream"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CopyStream(oInputStream As System.IO.Stream, oOutputStream As System.IO.Stream) As Long

        Dim lngCount As Long = 0
        Dim arrBuffer(8192 - 1) As Byte
        Dim intRead As Integer = 0

        ' stream in 8 kB chuncks
        Do
            intRead = oInputStream.Read(arrBuffer, 0, arrBuffer.Length)
            lngCount += intRead
            oOutputStream.Write(arrBuffer, 0, intRead)
        Loop While intRead > 0

        Return lngCount

    End Function

#End Region

#Region "String-Funktionen"

    '''<summary>
    ''' Enfernt alle Zeichen die nicht im String strAllowedChars vorkommen
    '''</summary>
    '''<param name="str">zu bearbeitender String</param>
    '''<param name="strAllowedChars">String welche Zeichen stehen bleiben sollen</param>
    Public Function EliminateChars(str As String, strAllowedChars As String) As String
        Dim strResult As String = ""

        For Each Z As Char In str
            If strAllowedChars.Contains(Z) Then
                strResult &= Z
            End If
        Next Z

        EliminateChars = strResult

    End Function

    '''<summary>
    ''' Return empty string if val is nothing or is blank; otherwise trimmed value
    '''</summary>
    '''<param name="val">String value to be cleaned</param>
    Public Function Clean(val As String) As String
        If String.IsNullOrEmpty(val) Then
            Return String.Empty
        Else
            Return val.Trim()
        End If
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function IsEmpty(strText As String) As Boolean
        Return String.IsNullOrEmpty(strText)
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function IsNotEmpty(strIn As String) As Boolean
        Return Not String.IsNullOrEmpty(strIn)
    End Function

#End Region

    Public Sub StartProcessOnFile(strFile As String)
        Dim Datei As New System.Diagnostics.ProcessStartInfo() With {
            .FileName = strFile,
            .UseShellExecute = True
        }
        Process.Start(Datei)
    End Sub

End Module
