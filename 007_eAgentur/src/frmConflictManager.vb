''' <summary>
''' Löst Zusammenführungskonflikte nacheinander: zeigt je Konflikt beide Stände in ucRecordMerge und
''' schreibt mit "Übernehmen" das gewählte Ergebnis (clMergeConflict.SolveConflict). Ohne
''' bAllowCancel muss jeder Konflikt entschieden werden.
''' </summary>
Public Class frmConflictManager

    Private mlstConflicts As List(Of clMergeConflict)
    Private mnIndex As Integer

    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
    End Sub

    Public Sub Init(lstConflicts As List(Of clMergeConflict), bAllowCancel As Boolean, strTitle As String, strMessage As String)
        mlstConflicts = lstConflicts
        Text = If(IsNotEmpty(strTitle), strTitle, _T("Konflikte"))
        lblMessage.Text = strMessage
        btnCancel.Visible = bAllowCancel
        ControlBox = bAllowCancel
        mdLocalizer.TranslateControl(Me)
        ShowConflict(0)
    End Sub

    Private Sub ShowConflict(nIndex As Integer)
        mnIndex = nIndex
        If mnIndex >= mlstConflicts.Count Then
            DialogResult = DialogResult.OK
            Close()
            Return
        End If
        lblCount.Text = _TF("Konflikt {0} von {1}", mnIndex + 1, mlstConflicts.Count)
        RecordMerge.ShowConflict(mlstConflicts(mnIndex))
    End Sub

    ''' <summary> Mit "Für alle übernehmen" gilt die gewählte Seite auch für die übrigen Konflikte.
    ''' </summary>
    Private Sub btnSolve_Click(sender As Object, e As EventArgs) Handles btnSolve.Click
        Do
            Try
                mlstConflicts(mnIndex).SolveConflict(RecordMerge.GetResult())
            Catch ex As Exception
                ShowError(ex)
                Return
            End Try
            ShowConflict(mnIndex + 1)
        Loop While chkUseForAll.Checked AndAlso mnIndex < mlstConflicts.Count
    End Sub

End Class
