' Hosts a TinyMCE editor inside a WebBrowser control and exposes its HTML as a custom form
' control. OnLoad navigates the browser to the internal protocol address, and Navigating cancels
' every other target. DocumentCompleted clears the pending flag and calls ReloadEditedDocument,
' which hands Data to the active editor. If no editor instance exists yet, it retries once through
' BeginInvoke. Reading Html pumps messages for up to two seconds while navigation is pending and
' then asks TinyMCE for its content. The getter therefore returns the live editor text.
Imports System.ComponentModel
Imports eAgentur.WebbrowserInterop

Partial Public Class ucCustomFormHtmlEditBox
    Implements ICustomFormControl

    Friend Const cstrEmptyHtml = "<!DOCTYPE html><html charset=""utf-8""><head>" _
        & "<meta http-equiv=""X-UA-Compatible"" content=""IE=9"" />" _
        & "<META HTTP-EQUIV=""charset"" content=""utf-8"" />" _
        & " <META HTTP-EQUIV=""Content-Type"" content""text/html; charset=utf-8"" /></head>" _
        & "<body>Neues Html Dokument</body></html>"
    ''' <summary>
    ''' Raised by RaiseEventChanged whenever a key press is counted as an edit.
    ''' </summary>
    Public Event HtmlTextChanged(eventSender As Object, eventArgs As EventArgs)


    ''' <summary>
    ''' Starts True so reads made before the first navigation finishes will wait. Each
    ''' NavigateToeAgenturProtocol sets it again, and Navigated or DocumentCompleted clears it.
    ''' </summary>
    Private isNavigationPendig As Boolean = True
    ''' <summary>
    ''' Ensures that at most one deferred ReloadEditedDocument retry sits in the message queue.
    ''' </summary>
    Private invokeReloadPending As Boolean = False
    Public Sub New()

        moExtension = New clCustomFormControlExtension(Me)

        ' Dieser Aufruf ist für den Designer erforderlich.
        WebbrowserInterop.MHTFileProvider.Init()

        InitializeComponent()

        Initialized = True

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    End Sub


    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)

        ' Navigating only once the control is loaded starts the chain that ends in
        ' DocumentCompleted and the first ReloadEditedDocument.
        NavigateToeAgenturProtocol()

    End Sub

#Region "Document Load and Save"
    Protected Function GetWebbrowser1DocumentText() As String
        GetWebbrowser1DocumentText = ""
        ' Application.DoEvents lets the browser events that clear isNavigationPendig run on this
        ' UI thread. After the two-second deadline the read goes ahead anyway.
        Dim dt = Date.Now.AddSeconds(2)
        While isNavigationPendig AndAlso dt > Date.Now
            Application.DoEvents()
        End While

        ' If TinyMCE is not available the result stays the empty string; TryCast gives Nothing for
        ' a non-string result.
        If IsTinyMceInitialized() Then
            GetWebbrowser1DocumentText = TryCast(EvalWebBrowserScript("tinyMCE.activeEditor.getContent();"), String)
        End If
    End Function
    Public Sub NavigateToeAgenturProtocol()
        WebbrowserInterop.MHTFileProvider.Init()
        isNavigationPendig = True
        WebBrowser1.Url = New Uri("ixberen://inproc/document/", UriKind.Absolute)


    End Sub

    Public Function EvalWebBrowserScript(name As String, ByVal ParamArray args() As Object) As Object
        ' Calls the DOM window's eval by late binding and returns its raw result, including
        ' DBNull.
        Return CallByName(WebBrowser1.Document.Window.DomWindow, "eval", CallType.Method, name, args)
    End Function

    Public Sub ReloadEditedDocument()
        If IsTinyMceInitialized() Then
            ' A DBNull result is treated as no active editor yet. The retry runs while the flag is
            ' still set, so it cannot queue another one, and the flag is cleared only afterwards.
            If Not IsDBNull(EvalWebBrowserScript("tinyMCE.activeEditor")) Then
                EvalWebBrowserScript("tinyMCE.activeEditor.setContent", Me.Data)
            Else
                If Not invokeReloadPending Then
                    invokeReloadPending = True
                    BeginInvoke(Sub()
                                    ReloadEditedDocument()
                                    invokeReloadPending = False
                                End Sub)


                End If
            End If
        End If

    End Sub

    Public Function IsTinyMceInitialized() As Boolean
        IsTinyMceInitialized = False
        ' Without a document and body the page has not loaded, so eval cannot be reached.
        If WebBrowser1.Document Is Nothing OrElse WebBrowser1.Document.Body Is Nothing Then Return False

        ' Asks the window's IDispatch for the dispatch id of eval without raising errors. A
        ' non-positive id means the script call below would fail, so the check stops here.
        Dim famh = TryCast(WebBrowser1.Document.Window.DomWindow, garveLin.Net.Tools.COMInterfaces.IDispatch_Nothrow)

        Dim dispid(0) As Integer
        famh.GetIDsOfNames(Guid.Empty, New String() {"eval"}, 1, 0, dispid)
        If dispid(0) <= 0 Then Return False

        ' Only true once the page has defined the global tinyMCE object.
        Return MakeBool(EvalWebBrowserScript("typeof tinyMCE != 'undefined'"))
    End Function

    Public Sub Webbrowser1DocumentCompleted(sender As Object, e As WebBrowserDocumentCompletedEventArgs) Handles WebBrowser1.DocumentCompleted
        isNavigationPendig = False
        ReloadEditedDocument()
    End Sub

    Public Sub Webbrowser1Navigating(sender As Object, e As WebBrowserNavigatingEventArgs) Handles WebBrowser1.Navigating
        ' Allows about:, blank, empty, the internal protocol and javascript: URLs. Every other
        ' target is cancelled, so links clicked in the editor never replace the page.
        If e.Url.AbsolutePath.StartsWith("about:") OrElse e.Url.AbsolutePath = "blank" OrElse e.Url.AbsolutePath = "empty" _
            OrElse eAgenturProtocoll.IsEagenturProtocol(e.Url.AbsoluteUri) OrElse e.Url.AbsoluteUri.StartsWith("javascript:") Then ' Sonst kommt beim Laden des Editors "Sie sind im Begriff, auf externen Inhalt zu zu greifen"

            e.Cancel = False
        Else
            e.Cancel = True
        End If
    End Sub

    Public Sub Webbrowser1Navigated(sender As Object, e As WebBrowserNavigatedEventArgs) Handles WebBrowser1.Navigated
        ' Whichever of Navigated or DocumentCompleted fires first ends the wait in
        ' GetWebbrowser1DocumentText.
        isNavigationPendig = False

    End Sub

    Private Function GetHtmlDoc() As Object
        If WebBrowser1.Document Is Nothing Then Return Nothing
        Return WebBrowser1.Document.DomDocument
    End Function

    Sub setHtmlToSelection(selection As Object, html As String)

        Dim range = CallByName(selection, "createRange", CallType.Method)
        ' For a range that is not a text range, its content is deleted and a fresh range is taken
        ' from the selection before pasting. Errors in any step are swallowed, so a failed insert
        ' changes nothing and reports nothing.
        If TypeOf range IsNot WebbrowserInterop.MSHTMLComInterfaces.IHTMLTxtRange Then

            Try
                CallByName(range, "execCommand", CallType.Method, "delete")
                range = CallByName(selection, "createRange", CallType.Method)
            Catch ex As Exception
                SilentlyIgnoreException(ex)
            End Try

        End If

        Try
            CallByName(range, "pasteHTML", CallType.Method, html)
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try
    End Sub

    Private Sub WebBrowser1_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles WebBrowser1.PreviewKeyDown
        ' Ctrl+A runs selectAll on the document. Ctrl+S saves through the frame designer's
        ' DataExplorer, or else through the nearest ucDataExplorer ancestor found from the form.
        If e.KeyCode = Keys.A AndAlso e.Control Then
            CallByName(GetHtmlDoc, "execCommand", CallType.Method, "selectAll")
            Exit Sub
        ElseIf e.KeyCode = Keys.S AndAlso e.Control Then
            If TypeOf ParentForm.ParentForm Is frmFrameBerichtsdesigner Then
                DirectCast(ParentForm.ParentForm, frmFrameBerichtsdesigner).DataExplorer.Save(True, Nothing)
            ElseIf FindAncestor(Of ucDataExplorer)(FindForm, 100) IsNot Nothing Then
                FindAncestor(Of ucDataExplorer)(FindForm, 100).Save(True, Nothing)
            End If
        ElseIf e.KeyCode >= 31 Then
            RaiseEventChanged(Me, EventArgs.Empty)
        End If

    End Sub
#End Region


    Public Event Changed(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
    ''' <summary>
    ''' Raises HtmlTextChanged and passes a fixed code to RaiseChanged.
    ''' </summary>
    Public Sub RaiseEventChanged(eventSender As Object, eventArgs As EventArgs)
        RaiseEvent HtmlTextChanged(Me, eventArgs)
        RaiseChanged(Me, "90800")
    End Sub

    Public Sub InsertText(html As String)
        ' Reads the document's current selection and replaces it with the given HTML.
        Dim selection = CallByName(GetHtmlDoc, "selection", CallType.Get)
        setHtmlToSelection(selection, html)
    End Sub

    Public Function GetHtmlDocumentText() As String
        Return GetWebbrowser1DocumentText()
    End Function
#Region "ICustomFormControl Interface"
    Public ReadOnly Property Extension() As clCustomFormControlExtension Implements ICustomFormControl.Extension
        Get
            Return moExtension
        End Get
    End Property

    Private moExtension As clCustomFormControlExtension

    Private mstrHtmlText As String

    Public Property Html As String
        Get
            ' Each read refreshes the cached field from the editor and may block for up to two
            ' seconds.
            mstrHtmlText = GetWebbrowser1DocumentText()
            Return mstrHtmlText
        End Get
        Set(value As String)
            ' The head settings are normalised by fixHtmlHeadSettings before the editor is
            ' reloaded.
            mstrHtmlText = ucHtmlEditor.fixHtmlHeadSettings(value)
            ReloadEditedDocument()
        End Set
    End Property

    Public Property Data As Object Implements ICustomFormControl.Data
        Get
            Return Html
        End Get
        Set(value As Object)
            Html = MakeText(value)
        End Set
    End Property


    Public ReadOnly Property TypeName As String Implements ICustomFormControl.TypeName
        Get
            Return "HtmlEditBox"
        End Get
    End Property

    Public Property ControlName As String Implements ICustomFormControl.ControlName
        Get
            Return Extension.Name
        End Get
        Set(value As String)
            Extension.Name = value
        End Set
    End Property

    Public Sub SetFocus() Implements ICustomFormControl.SetFocus
        Me.Select()
    End Sub

#End Region


    Private Sub cwc()
        ReloadEditedDocument()
        invokeReloadPending = False
    End Sub
End Class
