' Handles one HTTP request. It parses the URL, then either records a 301 redirect, serves a GET
' from clUrl.GetData, or hands a POST body to clUrl.SetData and answers with a fixed OK JSON. Any
' exception during parsing or processing leaves status 500 without content. The public fields hold
' the finished response for the caller to write out.
Imports System.Net
Imports eAgentur
Imports Newtonsoft.Json

Public Class clWebContext
    Public Url As clUrl
    Public Method As String
    Public RedirectPath As String
    Public ResponseStatusCode As Integer
    Public ResponseContent As Byte()
    Public ResponseHeader As New WebHeaderCollection
    Public ResponseEncoding As Text.Encoding = Text.Encoding.UTF8
    Public ResponseContentType As String

    Sub New(Datablock As clDataBlock, sMethod As String, sUrl As String, sBody As IO.Stream)
        Try
            Url = New clUrl(Datablock, sUrl)
            Method = sMethod
            If mdTools.IsNotEmpty(Url.Redirect) Then
                ' A redirect wins over the method, so nothing is read or written for such
                ' requests.
                ResponseStatusCode = 301
                RedirectPath = Url.Redirect
            Else
                ' Methods other than GET and POST leave the status at 0 and no content.
                Select Case sMethod
                    Case "GET"
                        ResponseHeader.Add("Cache-Control", "no-cache")
                        ResponseHeader.Add("Pragma", "no-cache")
                        ResponseStatusCode = 200
                        ResponseContentType = Url.MimeType
                        ' Images and woff fonts are marked as binary by clearing the encoding.
                        If ResponseContentType.StartsWith("image/") OrElse ResponseContentType.EndsWith("woff") Then ResponseEncoding = Nothing
                        ResponseContent = Url.GetData(ResponseEncoding)

                    Case "POST"
                        Url.SetData(sBody)
                        ResponseStatusCode = 200
                        ResponseContentType = Url.MimeType
                        ResponseContent = ResponseEncoding.GetBytes("{""Result"":""OK""}")
                End Select
            End If
        Catch ex As Exception
            ResponseStatusCode = 500
        End Try
    End Sub

End Class
