''' <summary>
''' HTML editing of the custom forms (ucCustomFormHtmlEditBox).
''' </summary>
Public Class ucHtmlEditor

    Private Const cstrHeadSettings As String = "<meta http-equiv=""X-UA-Compatible"" content=""IE=9"" />"

    ''' <summary>
    ''' Gives the document the head that the edit box needs: an empty text becomes the empty
    ''' document, and a head without the compatibility setting gets it.
    ''' </summary>
    Public Shared Function fixHtmlHeadSettings(strHtml As String) As String
        If String.IsNullOrWhiteSpace(strHtml) Then Return ucCustomFormHtmlEditBox.cstrEmptyHtml
        If strHtml.IndexOf("X-UA-Compatible", StringComparison.OrdinalIgnoreCase) >= 0 Then Return strHtml
        Dim nHead As Integer = strHtml.IndexOf("<head", StringComparison.OrdinalIgnoreCase)
        If nHead >= 0 Then
            Dim nHeadEnd As Integer = strHtml.IndexOf(">"c, nHead)
            Return strHtml.Insert(nHeadEnd + 1, cstrHeadSettings)
        End If
        Dim nHtml As Integer = strHtml.IndexOf("<html", StringComparison.OrdinalIgnoreCase)
        Dim nInsert As Integer = If(nHtml >= 0, strHtml.IndexOf(">"c, nHtml) + 1, 0)
        Return strHtml.Insert(nInsert, "<head>" & cstrHeadSettings & "</head>")
    End Function
End Class
