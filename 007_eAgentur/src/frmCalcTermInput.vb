''' <summary>
''' Shows a modal dialog in which the user picks a calculation period, either a date or an interval
''' type such as daily, weekly or monthly, and returns it as a clCalcTerms. The shared ShowInputBox
''' and ShowInputWithAbortResult overloads each create a new dialog instance, build a starting term
''' and pass it to ShowInputBox_Int. That method loads the term into Navigator and the interval
''' radio buttons, shows the dialog, and copies Navigator.CurrentTerm back into the term only if OK
''' was clicked. The radio buttons and Navigator are kept in step in both directions: a checked
''' button sets Navigator.Intervall, and each navigation re-checks the button whose Tag matches the
''' new term type.
''' </summary>
Public Class frmCalcTermInput


    ''' <summary>
    ''' Only cmdOk_Click sets this to OK; ShowInputBox_Int resets it to Cancel first, so closing the
    ''' window any other way counts as cancel.
    ''' </summary>
    Private mnResult As Microsoft.VisualBasic.MsgBoxResult

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        TranslateControl(Me)

        Text = _T("se18040&Zeitraum wählen", Nothing)

        ' The three-quarterly interval is offered only when Software is enDalmeRia.
        If Software <> enSoftware.enDalmeRia Then
            IntervallThreeQuarterly.Visible = False
        End If


    End Sub


    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Initialized = True

    End Sub

    Public ReadOnly Property Result As Microsoft.VisualBasic.MsgBoxResult
        Get
            Return mnResult
        End Get
    End Property

    ''' <summary>
    ''' A Date becomes a daily term for that day; the string and enum overloads below build the term
    ''' from the text or from the type at Date.Now.
    ''' </summary>
    Public Overloads Shared Function ShowInputBox(dDate As Date, bAllowIntervalChange As Boolean) As clCalcTerms
        Dim fNewDlg As New frmCalcTermInput
        Return fNewDlg.ShowInputBox_Int(New clCalcTerms(clCalcTerms.enCalcTermTypes.enDaily, dDate, 0), bAllowIntervalChange, False)
    End Function

    Public Overloads Shared Function ShowInputBox(oTerm As clCalcTerms, bAllowIntervalChange As Boolean) As clCalcTerms
        Dim fNewDlg As New frmCalcTermInput
        Return fNewDlg.ShowInputBox_Int(oTerm, bAllowIntervalChange, False)
    End Function

    Public Overloads Shared Function ShowInputBox(strTerm As String, bAllowIntervalChange As Boolean) As clCalcTerms
        Dim fNewDlg As New frmCalcTermInput
        Return fNewDlg.ShowInputBox_Int(New clCalcTerms(strTerm, 0), bAllowIntervalChange, False)
    End Function

    Public Overloads Shared Function ShowInputBox(oTermType As clCalcTerms.enCalcTermTypes, bAllowIntervalChange As Boolean) As clCalcTerms
        Dim fNewDlg As New frmCalcTermInput
        Return fNewDlg.ShowInputBox_Int(New clCalcTerms(oTermType, Date.Now, 0), bAllowIntervalChange, False)
    End Function

    ''' <summary>
    ''' Same as the ShowInputBox overloads, except that Nothing is returned when the dialog result
    ''' is not OK.
    ''' </summary>
    Public Overloads Shared Function ShowInputWithAbortResult(dDate As Date, bAllowIntervalChange As Boolean) As clCalcTerms
        Dim fNewDlg As New frmCalcTermInput
        Return fNewDlg.ShowInputBox_Int(New clCalcTerms(clCalcTerms.enCalcTermTypes.enDaily, dDate, 0), bAllowIntervalChange, True)
    End Function

    Public Overloads Shared Function ShowInputWithAbortResult(oTerm As clCalcTerms, bAllowIntervalChange As Boolean) As clCalcTerms
        Dim fNewDlg As New frmCalcTermInput
        Return fNewDlg.ShowInputBox_Int(oTerm, bAllowIntervalChange, True)
    End Function

    Public Overloads Shared Function ShowInputWithAbortResult(strTerm As String, bAllowIntervalChange As Boolean) As clCalcTerms
        Dim fNewDlg As New frmCalcTermInput
        Return fNewDlg.ShowInputBox_Int(New clCalcTerms(strTerm, 0), bAllowIntervalChange, True)
    End Function

    Public Overloads Shared Function ShowInputWithAbortResult(oTermType As clCalcTerms.enCalcTermTypes, bAllowIntervalChange As Boolean) As clCalcTerms
        Dim fNewDlg As New frmCalcTermInput
        Return fNewDlg.ShowInputBox_Int(New clCalcTerms(oTermType, Date.Now, 0), bAllowIntervalChange, True)
    End Function

    Private Function ShowInputBox_Int(oTerm As clCalcTerms, bAllowIntervalChange As Boolean, bWithDialogResult As Boolean) As clCalcTerms
        mnResult = vbCancel
        UpdateCalcTerm(oTerm, bAllowIntervalChange)
        Dim oDlgResult = ShowDialogWithPos(CType(Nothing, Form))
        ' Without the abort flag a cancelled dialog still returns oTerm, unchanged, so the caller
        ' cannot tell cancel from OK.
        If bWithDialogResult AndAlso oDlgResult <> DialogResult.OK Then
            Return Nothing
        End If
        If mnResult = MsgBoxResult.Ok Then
            ' Writes the chosen term into the same object that is returned, so the overloads
            ' taking a clCalcTerms change the caller's own instance.
            oTerm.SetByTerm(Navigator.CurrentTerm, True)
        End If
        Return oTerm
    End Function

    Friend Sub UpdateCalcTerm(oTerm As clCalcTerms, bAllowIntervalChange As Boolean)
        Navigator.AllowIntervallChange = bAllowIntervalChange
        Navigator.AllowDirectEdit = True
        Navigator.CurrentTerm = oTerm.Term
        UpdateIntervall(oTerm)
        ' The group is disabled in addition to the Navigator flag, so the radio buttons cannot
        ' change the interval either.
        If Not bAllowIntervalChange Then GroupIntervall.Enabled = False
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Select Case keyData
            Case Keys.Add
                ' Numpad plus and minus jump to the dates held in the Tag of the next and previous
                ' buttons; the key is consumed even when a Tag holds no Date.
                If TypeOf Navigator.cmdNext.Tag Is Date Then
                    Navigator.CurrentDate = CDate(Navigator.cmdNext.Tag)
                End If
                Return True

            Case Keys.Subtract
                If TypeOf Navigator.cmdPrev.Tag Is Date Then
                    Navigator.CurrentDate = CDate(Navigator.cmdPrev.Tag)
                End If
                Return True

        End Select

        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Friend Sub UpdateIntervall(oTerm As clCalcTerms)
        For Each oButton As RadioButton In GroupIntervall.Controls.OfType(Of RadioButton)
            ' Each radio button's Tag holds the integer value of its term type; if no Tag matches,
            ' the checked button stays as it was.
            If CInt(oButton.Tag) = oTerm.TermType Then
                oButton.Checked = True
            End If
        Next
    End Sub

    Private Sub Intervall_CheckedChanged(sender As Object, e As EventArgs) Handles IntervallWeekly.CheckedChanged, IntervallDaily.CheckedChanged,
        Intervall2Weekly.CheckedChanged, Intervall4Weekly.CheckedChanged, IntervallMonthly.CheckedChanged, IntervallQuarterly.CheckedChanged,
        IntervallHalfyearly.CheckedChanged, IntervallYearly.CheckedChanged, IntervallThreeQuarterly.CheckedChanged, IntervallHalfmonthly.CheckedChanged

        ' CheckedChanged also fires on the button being unchecked, so only the newly checked one
        ' is handled.
        If DirectCast(sender, RadioButton).Checked Then
            ' The date is captured before the interval changes and assigned again afterwards, so
            ' the selected date is kept under the new interval.
            Dim dCurr = Navigator.CurrentDate
            Navigator.Intervall = CType(CInt(DirectCast(sender, Control).Tag), clCalcTerms.enCalcTermTypes)
            Navigator.CurrentDate = dCurr
        End If
    End Sub

    Private Sub cmdOk_Click(sender As Object, e As EventArgs) Handles cmdOk.Click
        mnResult = vbOK
        Close()
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        mnResult = vbCancel
        Close()
    End Sub

    Private Sub Navigator_Navigated(sender As Object) Handles Navigator.Navigated
        ' Checking the matching button raises Intervall_CheckedChanged, which sets
        ' Navigator.Intervall to the same type again.
        UpdateIntervall(New clCalcTerms(Navigator.CurrentTerm, 0))
    End Sub
End Class
