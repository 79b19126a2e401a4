Imports System.Text

''' <summary>
''' Hexdump von Binärdaten für Debuggeranzeigen: je Zeile 16 Bytes als Hex und als Zeichen.
''' </summary>
Public NotInheritable Class clHexDump

    ''' <summary>Die ersten nMaxBytes Bytes als Hexdump; "..." zeigt an, dass weitere folgen.</summary>
    Public Shared Function ToHex(arrData As Byte(), nMaxBytes As Integer) As String
        Dim nCount = Math.Min(arrData.Length, nMaxBytes)
        Dim sb As New StringBuilder
        For nLine = 0 To nCount - 1 Step 16
            Dim nLen = Math.Min(16, nCount - nLine)
            sb.Append(nLine.ToString("X4")).Append("  ")
            sb.Append(BitConverter.ToString(arrData, nLine, nLen).Replace("-", " ").PadRight(48))
            sb.Append("  ")
            For i = nLine To nLine + nLen - 1
                sb.Append(If(arrData(i) >= 32 AndAlso arrData(i) < 127, ChrW(arrData(i)), "."c))
            Next
            sb.AppendLine()
        Next
        If arrData.Length > nCount Then sb.Append("...")
        Return sb.ToString()
    End Function
End Class
