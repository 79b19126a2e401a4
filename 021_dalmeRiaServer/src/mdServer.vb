Imports System.Net
Imports eAgentur

''' <summary>
''' Start of the dalmeRia server: it boots as the program does (settings, database, the licence
''' check of the dalmeRia start, session) and then answers each request on
''' http://127.0.0.1:port/ (switch /port=, else 8080) through clWebContext.
''' </summary>
Public Module mdServer

    <STAThread>
    Sub Main()
        Software = mdFieldmap.enSoftware.enDalmeRia
        ExeName = "eAgentur"
        SoftwareName = "dalmeRia"
        VersionSettingName = "FE_Version_NET"
        StartupProgress = New clProgressCallback(1)
        Call New clServerBoot().Boot()
    End Sub

    Class clServerBoot
        Inherits clSystemBoot

        Public Overrides Sub LoadMainForm(DataBlock As clDataBlock)
            frmSplash.HideSplash()
            Dim strPort As String = Nothing
            If Not CommandLine.Switches.TryGetValue("port", strPort) Then strPort = "8080"
            Dim oListener As New HttpListener
            oListener.Prefixes.Add("http://127.0.0.1:" & strPort & "/")
            oListener.Start()
            Serve(DataBlock, oListener)
        End Sub
    End Class

    ''' <summary>Answers the requests of the started listener, one after the other, until it stops.</summary>
    Sub Serve(DataBlock As clDataBlock, oListener As HttpListener)
        mdGlobals.Navigation.Add(New clJSONPage With {.Url = "/Home/Page/", .Name = "Start"})
        mdGlobals.Navigation.Add(New clJSONPage With {.Url = "/Reporting/Page/", .Name = "Meldungen"})
        Do While oListener.IsListening
            Dim oContext = oListener.GetContext()
            Dim oWeb As New clWebContext(DataBlock, oContext.Request.HttpMethod, oContext.Request.RawUrl, oContext.Request.InputStream)
            With oContext.Response
                .StatusCode = oWeb.ResponseStatusCode
                .Headers.Add(oWeb.ResponseHeader)
                If oWeb.RedirectPath IsNot Nothing Then .RedirectLocation = oWeb.RedirectPath
                If oWeb.ResponseContentType IsNot Nothing Then .ContentType = oWeb.ResponseContentType & If(oWeb.ResponseEncoding Is Nothing, "", "; charset=" & oWeb.ResponseEncoding.WebName)
                If oWeb.ResponseContent IsNot Nothing Then .OutputStream.Write(oWeb.ResponseContent, 0, oWeb.ResponseContent.Length)
                .Close()
            End With
        Loop
    End Sub

End Module
