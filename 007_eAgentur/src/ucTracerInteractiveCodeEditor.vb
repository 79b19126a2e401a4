''' <summary>
''' Console page of the tracer: VB.NET or C# code (a class inheriting BaseTraceScript, marked
''' 'VB.NET or //C#) is compiled through the script manager and its RunAsync runs on a worker
''' thread, with the tracer, this editor and a cancellation token handed in. The result or the
''' error goes to the output window. F5 runs, Esc cancels, Ctrl+T opens and Ctrl+W closes a page.
''' </summary>
Public Class ucTracerInteractiveCodeEditor
    Inherits UserControl
    Implements IQueryAnalyzerWindow

    ''' <summary>
    ''' Raised only from this control: QueryFired in RunCode before compiling, NewWindow and
    ''' CloseWindow from ProcessCmdKey. Those keys are consumed either way, so without a handler in
    ''' the host Ctrl+T and Ctrl+W do nothing.
    ''' </summary>
    Public Event QueryFired(ByVal strSQL As String)
    Public Event NewWindow()
    Public Event CloseWindow()

    Private ReadOnly DataBlock As clDataBlock
    ''' <summary>
    ''' Starts in VB.NET mode; SetCodeText switches Language to C# when the text carries the C#
    ''' marker.
    ''' </summary>
    Private WithEvents ctrCodeEditor As New ucCodeMax With {.Dock = DockStyle.Fill, .Language = "VB.NET"}
    Private ReadOnly txtOutput As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .WordWrap = False, .Font = New Font(FontFamily.GenericMonospace, 9)}
    Private WithEvents btnRun As New Button With {.Text = "Ausführen (F5)", .AutoSize = True}
    ''' <summary>
    ''' Enabled only from the start of a run in RunCode until the posted callback that ends it;
    ''' btnRun is toggled the opposite way.
    ''' </summary>
    Private WithEvents btnCancel As New Button With {.Text = "Abbrechen (Esc)", .AutoSize = True, .Enabled = False}
    ''' <summary>
    ''' A new source is created for each run and handed to the script as "cancellationtoken". Cancel
    ''' only signals it, so a script that never checks the token runs to its end.
    ''' </summary>
    Private moCancellation As Threading.CancellationTokenSource
    Private moRunning As Task

    Public Sub New(oDataBlock As clDataBlock)
        DataBlock = oDataBlock
        btnRun.Text = _T(btnRun.Text)
        btnCancel.Text = _T(btnCancel.Text)
        Dim pnlButtons As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
        pnlButtons.Controls.AddRange({btnRun, btnCancel})
        Dim splitter As New SplitContainer With {.Dock = DockStyle.Fill, .Orientation = Orientation.Horizontal}
        splitter.Panel1.Controls.Add(ctrCodeEditor)
        splitter.Panel2.Controls.Add(txtOutput)
        ' The splitter is added before the button panel, so docking gives the panel the top strip
        ' first and the splitter fills what is left.
        Controls.Add(splitter)
        Controls.Add(pnlButtons)
    End Sub

    Public Function IsRunning() As Boolean
        Return moRunning IsNot Nothing AndAlso Not moRunning.IsCompleted
    End Function

    Public Sub SetCodeText(strText As String)
        ctrCodeEditor.Data = strText
        ctrCodeEditor.Language = If(clScriptManager.GetLanguageBySource(strText) = enLanguage.CSharp, "C#", "VB.NET")
    End Sub

    Public Sub ClearResultsOutputWindow()
        txtOutput.Clear()
    End Sub

    Private Sub WriteOutput(strText As String)
        txtOutput.AppendText(strText & vbCrLf)
    End Sub

    Private Sub btnRun_Click(sender As Object, e As EventArgs) Handles btnRun.Click
        RunCode()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        moCancellation?.Cancel()
    End Sub

    ''' <summary>
    ''' The code text is handed to the tracer (QueryFired) for its list of recent entries first;
    ''' a compile error ends the run before anything starts.
    ''' </summary>
    Public Sub RunCode()
        ' One run at a time: F5 or a click during a run is ignored, not queued.
        If IsRunning() Then Exit Sub
        Dim strCode As String = MakeText(ctrCodeEditor.Data)
        If IsEmpty(strCode) Then Exit Sub
        RaiseEvent QueryFired(strCode)
        Dim oScript As mdBaseScripts.BaseScript
        Try
            ' Compile errors arrive as exceptions; their message goes to the output and the
            ' buttons stay unchanged, since no run was started.
            oScript = ScriptManager.GetScriptInstance(DataBlock, strCode, "Tracer")
        Catch ex As Exception
            WriteOutput(ex.Message)
            Exit Sub
        End Try
        If oScript Is Nothing Then
            WriteOutput(_T("Das Skript enthält keine ausführbare Klasse."))
            Exit Sub
        End If
        moCancellation = New Threading.CancellationTokenSource
        ' The script reaches the host form, this editor and the cancellation source under these
        ' keys; FindForm gives Nothing if the editor is not on a form.
        oScript.AddObject("tracer", FindForm())
        oScript.AddObject("codeeditor", Me)
        oScript.AddObject("cancellationtoken", moCancellation)
        btnRun.Enabled = False
        btnCancel.Enabled = True
        ' Captured here on the UI thread, because inside Task.Run the current context is a
        ' different one; Post uses it to get back to the controls.
        Dim oUI = Threading.SynchronizationContext.Current
        Dim dtStart As Date = Now
        moRunning = Task.Run(Sub()
                                 Dim strResult As String
                                 Try
                                     ' Any exception becomes its full ToString, stack trace
                                     ' included, instead of escaping the worker.
                                     strResult = MakeText(oScript.Run("RunAsync"))
                                 Catch ex As Exception
                                     strResult = ex.ToString
                                 End Try
                                 oUI.Post(Sub(a0)
                                              ' The page may have been closed while the script
                                              ' ran; then nothing is written.
                                              If IsDisposed Then Exit Sub
                                              WriteOutput(strResult)
                                              WriteOutput(_TF("Laufzeit: {0:0.000} s", (Now - dtStart).TotalSeconds))
                                              btnRun.Enabled = True
                                              btnCancel.Enabled = False
                                          End Sub, Nothing)
                             End Sub)
    End Sub

    ''' <summary>
    ''' Handled keys return True so the code editor never sees them. Ctrl+Shift+T opens a page like
    ''' Ctrl+T, and every other key goes to the base class.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Select Case keyData
            Case Keys.F5
                RunCode()
            Case Keys.Escape
                moCancellation?.Cancel()
            Case Keys.Control Or Keys.T, Keys.Control Or Keys.Shift Or Keys.T
                RaiseEvent NewWindow()
            Case Keys.Control Or Keys.W
                RaiseEvent CloseWindow()
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
        Return True
    End Function

    Public Function GetDefinition() As XElement Implements IQueryAnalyzerWindow.GetDefinition
        Return New XElement("Code", MakeText(ctrCodeEditor.Data))
    End Function

    ''' <summary>
    ''' Reads the first Code child of def; SetCodeText detects the language again, so a saved C#
    ''' page comes back with C# highlighting.
    ''' </summary>
    Public Sub SetDefinition(def As XElement) Implements IQueryAnalyzerWindow.SetDefinition
        SetCodeText(def.Elements("Code").Value)
    End Sub

End Class
