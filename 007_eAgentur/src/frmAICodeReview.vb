' Shows the outcome of an AI code check. ShowAndFill takes a dictionary holding either a fix-code
' response under "AICheckResult" or a code-review response under "AIReview". It uses that response
' to fill the summary box, the code editor and a details grid, then opens the form modal or
' modeless. Grid rows come from two nested row classes whose ColumnStyle attributes set the column
' captions. Clicking a link cell opens the address in the browser, and clicking any other cell
' moves the editor to the line held in the row's first column. The accept and discard buttons show
' a message, set the dialog result and close the form.
Imports mimevel.apiclient.mimevelLlm.llm.tools
Imports eAgentur.Datenbank.clDataBlock
Imports mimevel.apiclient.mimevelLlm

Public Class frmAICodeReview
    Inherits frmManagedForm

    ''' <summary>
    ''' The main purpose of having two constructors is to allow the form to be used in both designer-time and runtime scenarios
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Initialized = True

    End Sub

    ''' <summary>
    ''' This is the only constructor that hands a data block and True to the base form and loads the
    ''' info icon.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock)

        MyBase.New(oDataBlock, True)

        ' This call is required by the designer.
        InitializeComponent()

        imgInfo.Image = IconStore.GetImage("Info", 16, clIconStore.enIconState.NormalIcon)

        ' Add any initialization after the InitializeComponent() call.
        Me.Initialized = True

    End Sub

    Public Overridable Function ShowAndFill(Optional bModal As Boolean = False, Optional oControlData As Dictionary(Of String, Object) = Nothing, Optional ParentWindow As Form = Nothing) As DialogResult

        ' The controls are filled before the form is shown, so it appears with its content already
        ' in place.
        FillFromDictionary(oControlData)

        If bModal Then
            Return ShowDialogWithPos(ParentWindow)
        Else
            ' In modeless mode there is no user choice yet, so OK is returned at once whatever the
            ' user later does.
            ShowWithPos(ParentWindow)
            Return DialogResult.OK
        End If

    End Function


    ''' <summary>
    ''' The keys are checked in order, so if both are present only "AICheckResult" is used. If
    ''' neither is present, the grid binding is left as it was, but the column formatting below
    ''' still runs.
    ''' </summary>
    Private Sub FillFromDictionary(oDictionary As Dictionary(Of String, Object))

        ' Prüfen, ob das Dictionary den Schlüssel "AICheckResult" enthält.
        If oDictionary.ContainsKey("AICheckResult") Then

            Dim codeFixesResponse As llm.tools.fixcode.Response = CType(oDictionary("AICheckResult"), mimevel.apiclient.mimevelLlm.llm.tools.fixcode.Response)

            ' An empty list is bound even when the response is Nothing, so the grid then shows no
            ' rows.
            Dim testReview As New clBindingListView(Of clTesttestCheck)
            If codeFixesResponse IsNot Nothing Then
                Dim kommentar As String = Nothing
                For Each fix As models.Fix In codeFixesResponse.fixes
                    ' The comments are joined with no separator. kommentar starts as Nothing,
                    ' which VB string concatenation treats as empty, so fixes with comments "a"
                    ' and "b" give "ab".
                    kommentar += fix.comment
                Next

                txtSummary.Text = kommentar
                UcCodeMax1.Text = codeFixesResponse.code
                ' A fix response always gives exactly one grid row, holding the remarks,
                ' suggestions and link of the whole response.
                Dim testCheck As New clTesttestCheck
                testCheck.Remarks = codeFixesResponse.remarks
                testCheck.Suggestions = codeFixesResponse.suggestions
                testCheck.Link = codeFixesResponse.link
                testReview.Add(testCheck)
            End If
            dgvDetails.DataSource = testReview


        ElseIf oDictionary.ContainsKey("AIReview") Then
            Dim codeReviewResults As llm.tools.codereview.Response = CType(oDictionary("AIReview"), mimevel.apiclient.mimevelLlm.llm.tools.codereview.Response)

            ' Ergebnisse anzeigen
            Dim testReview As New clBindingListView(Of clTesttestReview)
            If codeReviewResults IsNot Nothing Then
                txtSummary.Text = codeReviewResults.summary
                UcCodeMax1.Text = codeReviewResults.updated_code
                If codeReviewResults.issues IsNot Nothing Then
                    For Each issue As models.CodeIssue In codeReviewResults.issues
                        Dim oReview As New clTesttestReview
                        ' The line number is stored as text for display. The cell click handler
                        ' reads it back from column 0 to jump to that line.
                        oReview.Line = issue.line.ToString
                        oReview.Type = issue.type
                        oReview.Description = issue.description
                        oReview.Recommendation = issue.recommendation
                        oReview.Link = issue.resource
                        testReview.Add(oReview)
                    Next
                End If
            End If
            dgvDetails.DataSource = testReview
        End If
        ' This runs after DataSource is set, so it formats whichever columns that binding
        ' produced. Wrapping combined with resizable rows lets long descriptions show in full.
        dgvDetails.AutoSize = False
        For i As Integer = 0 To dgvDetails.Columns.Count - 1
            dgvDetails.Columns(i).AutoSizeMode = DataGridViewAutoSizeColumnMode.DisplayedCells
            dgvDetails.Columns(i).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            dgvDetails.Columns(i).DefaultCellStyle.WrapMode = DataGridViewTriState.True
        Next
        dgvDetails.AllowUserToResizeRows = True
    End Sub

    ''' <summary>
    ''' Row type for review issues. Each property becomes one grid column, captioned by its
    ''' ColumnStyle attribute.
    ''' </summary>
    Public Class clTesttestReview

        <mdColumnStyle.ColumnStyle("Zeile", "", -1, "")>
        Public Property Line As String
        <mdColumnStyle.ColumnStyle("Typ", "", -1, "")>
        Public Property Type As String
        <mdColumnStyle.ColumnStyle("Beschreibung", "", -1, "")>
        Public Property Description As String
        <mdColumnStyle.ColumnStyle("Empfehlung", "", -1, "")>
        Public Property Recommendation As String
        <mdColumnStyle.ColumnStyle(FriendlyName:="Link", Hyperlink:=True, AdditionalParameters:="hyperlink,2")>
        Public Property Link As String

    End Class
    ''' <summary>
    ''' Row type for the single summary row of a fix response.
    ''' </summary>
    Public Class clTesttestCheck

        <mdColumnStyle.ColumnStyle("Remarks", "", -1, "")>
        Public Property Remarks As String
        <mdColumnStyle.ColumnStyle("Suggestions", "", -1, "")>
        Public Property Suggestions As String

        <mdColumnStyle.ColumnStyle("Link", "", -1, "", Hyperlink:=True, AdditionalParameters:="hyperlink,2")>
        Public Property Link As String


    End Class
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
    End Sub

    Private Sub dgvDetails_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvDetails.CellContentClick
        ' DataGridView reports header clicks with an index of -1, and they are ignored here.
        If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then
            Dim selectedCell As DataGridViewCell = dgvDetails.Rows(e.RowIndex).Cells(e.ColumnIndex)

            If TypeOf selectedCell Is DataGridViewLinkCell Then
                Dim url As String = selectedCell.Value.ToString()

                ' Only absolute http or https addresses are opened. A relative path or a file URI,
                ' for example, reaches the "Ungültige URL" message instead.
                If Uri.IsWellFormedUriString(url, UriKind.Absolute) AndAlso
                   (url.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse url.StartsWith("https://", StringComparison.OrdinalIgnoreCase)) Then
                    Try
                        ' Startet die Standard-Webbrowser-Anwendung mit der URL
                        Process.Start(New ProcessStartInfo With {
                             .UseShellExecute = True,
                             .FileName = url
                        })
                    Catch ex As Exception
                        mdTools.ShowText("Fehler", "Fehler beim Öffnen des Links: " & ex.Message)
                    End Try
                Else
                    mdTools.ShowText("Fehler", "Ungültige URL: " & url)
                End If
            Else
                ' Any non-link cell selects the line named by the first cell of the clicked row,
                ' whichever column was clicked.
                UcCodeMax1.SelectLine(mdTypes.MakeInt(dgvDetails.Rows(e.RowIndex).Cells(0).Value), -1, -1)


            End If
        End If
    End Sub

    ''' <summary>
    ''' This and btnuebernehmen_Click have no Handles clause. Unlike btnAccept_Click,
    ''' btnuebernehmen_Click closes without setting DialogResult.
    ''' </summary>
    Public Sub btnVerwerfen_Click()
        ShowInfo(mdGlobals._T("", Nothing), mdGlobals._T("", Nothing), Nothing, Nothing, Nothing)
    End Sub

    Public Sub btnuebernehmen_Click()
        ShowInfo(mdGlobals._T("", Nothing), mdGlobals._TF("Änderungen wurden übernommen", New Object() {}), Nothing, Nothing, Nothing)
        Me.Close()

    End Sub

    Private Sub frmSummary_Enter(sender As Object, e As EventArgs) Handles frmSummary.Enter

    End Sub

    Private Sub frmResults_Enter(sender As Object, e As EventArgs) Handles frmResults.Enter

    End Sub

    Private Sub btnAccept_Click(sender As Object, e As EventArgs) Handles btnAccept.Click
        ShowInfo(mdGlobals._T("", Nothing), mdGlobals._TF("Änderungen wurden übernommen", New Object() {}), Nothing, Nothing, Nothing)
        ' OK for accept and No for discard let a caller of the modal ShowAndFill tell the two
        ' outcomes apart.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnDiscard_Click(sender As Object, e As EventArgs) Handles btnDiscard.Click
        ShowInfo(mdGlobals._T("", Nothing), mdGlobals._T("", Nothing), Nothing, Nothing, Nothing)
        Me.DialogResult = DialogResult.No
        Me.Close()
    End Sub

    Private Sub lblInfo_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub imgInfo_Paint(sender As Object, e As PaintEventArgs) Handles imgInfo.Paint

    End Sub

    Private Sub Label1_Click(sender As Object, e As EventArgs) Handles Label1.Click

    End Sub

    Private Sub frmDetails_Enter(sender As Object, e As EventArgs) Handles frmDetails.Enter

    End Sub
End Class
