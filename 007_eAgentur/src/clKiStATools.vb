' Converts between byte arrays and hex strings by setting one representation on a clBLOB and
' reading the other back. Both hex-to-binary helpers return Nothing when the blob yields no binary
' data.
Imports mimevel.crypto
Imports mimevel.common.Exceptions

Public Class clKiStATools
    Public Shared Function ByteToHex(arr() As Byte) As String
        Return New clBLOB With {.BinaryData = arr}.HexString
    End Function

    Friend Shared Function HexToMemoryStream(hex As String) As IO.MemoryStream
        Dim oBlob As New clBLOB
        oBlob.HexString = hex

        ' Missing binary data is passed on as Nothing rather than wrapped, so callers must check
        ' before use.
        If oBlob.BinaryData Is Nothing Then
            Return Nothing
        Else
            Return New IO.MemoryStream(oBlob.BinaryData)
        End If
    End Function

    Friend Shared Function HexToByteArray(hex As String) As Byte()
        Dim oBlob As New clBLOB
        oBlob.HexString = hex

        If oBlob.BinaryData Is Nothing Then
            Return Nothing
        Else
            Return oBlob.BinaryData
        End If
    End Function
End Class
