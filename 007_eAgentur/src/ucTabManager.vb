Imports System.ComponentModel

''' <summary>
''' Step control of the wizards (frmWizard, frmNewData, query designer): MainControl holds one
''' ucTabManagerPanel per step, of which only the selected one shows, and a bar with the buttons
''' back, next and done. BeforeNavigate may cancel a step change (or throw to stop it);
''' Navigate follows every change, Done the finish button.
''' </summary>
<Designer(GetType(Design.ucTabManagerDesigner))>
Public Class ucTabManager
    Inherits UserControl

    Public Enum enTabDirection
        enPrev = -1
        enNone = 0
        enNext = 1
        enForward = enNext
    End Enum

    Public Enum enTabStyle
        enFirst
        enNormal
        enLast
    End Enum

    Public Event BeforeNavigate(nTabBefore As Integer, nTabAfter As Integer, Direction As enTabDirection, ByRef Cancel As Boolean)
    Public Event Navigate(nTabBefore As Integer, nTabAfter As Integer, Direction As enTabDirection)
    Public Event Done()

    Public ReadOnly MainControl As New Panel With {.Name = "MainControl", .Dock = DockStyle.Fill}
    Private ReadOnly pnlButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .AutoSize = True, .Padding = New Padding(4)}
    Private ReadOnly btnDone As New Button With {.Text = "Fertig", .AutoSize = True}
    Private ReadOnly btnNext As New Button With {.Text = "Weiter >", .AutoSize = True}
    Private ReadOnly btnPrev As New Button With {.Text = "< Zurück", .AutoSize = True}
    Private mnSelected As Integer = -1
    Private mbNextEnabled As Boolean = True
    Private mbShowSaveIcon As Boolean

    Public Sub New()
        pnlButtons.Controls.AddRange({btnDone, btnNext, btnPrev})
        Controls.Add(MainControl)
        Controls.Add(pnlButtons)
        AddHandler MainControl.ControlAdded, AddressOf MainControl_ControlAdded
        AddHandler MainControl.ControlRemoved, Sub(sender, e) If mnSelected >= MainControl.Controls.Count Then SetSelectedIndex(MainControl.Controls.Count - 1)
        AddHandler btnPrev.Click, Sub(sender, e) ShowPrevPanel()
        AddHandler btnNext.Click, Sub(sender, e) ShowNextPanel()
        AddHandler btnDone.Click, Sub(sender, e) RaiseEvent Done()
    End Sub

    Private Sub MainControl_ControlAdded(sender As Object, e As ControlEventArgs)
        e.Control.Dock = DockStyle.Fill
        e.Control.Visible = (MainControl.Controls.Count = 1)
        If mnSelected < 0 Then mnSelected = 0
        UpdateButtons()
    End Sub

    <Browsable(False)> Public ReadOnly Property PanelCount As Integer
        Get
            Return MainControl.Controls.Count
        End Get
    End Property

    Public Property NextButtonEnabled As Boolean
        Get
            Return mbNextEnabled
        End Get
        Set(value As Boolean)
            mbNextEnabled = value
            UpdateButtons()
        End Set
    End Property

    ''' <summary>Shows the save icon on the finish button (the wizard saves when it is done).</summary>
    Public Property ShowSaveIcon As Boolean
        Get
            Return mbShowSaveIcon
        End Get
        Set(value As Boolean)
            mbShowSaveIcon = value
            btnDone.Image = If(value AndAlso IconStore IsNot Nothing, IconStore.GetImage("save"), Nothing)
            btnDone.TextImageRelation = TextImageRelation.ImageBeforeText
        End Set
    End Property

    Public Function GetSelectedIndex() As Integer
        Return mnSelected
    End Function

    Public Function GetSelectedPanel() As ucTabManagerPanel
        If mnSelected < 0 OrElse mnSelected >= MainControl.Controls.Count Then Return Nothing
        Return TryCast(MainControl.Controls(mnSelected), ucTabManagerPanel)
    End Function

    ''' <summary>Selects a panel without the navigation events (designer and removal).</summary>
    Public Sub SetSelectedIndex(ByVal nIndex As Integer)
        mnSelected = Math.Min(Math.Max(nIndex, 0), MainControl.Controls.Count - 1)
        For i As Integer = 0 To MainControl.Controls.Count - 1
            MainControl.Controls(i).Visible = (i = mnSelected)
        Next
        UpdateButtons()
    End Sub

    Public Sub SetSelectedPanel(ByVal oPanel As ucTabManagerPanel)
        SetSelectedIndex(MainControl.Controls.IndexOf(oPanel))
    End Sub

    Public Sub ShowNextPanel()
        ShowPanel(mnSelected + 1)
    End Sub

    Public Sub ShowPrevPanel()
        ShowPanel(mnSelected - 1)
    End Sub

    ''' <summary>
    ''' Changes to the panel nIndex unless BeforeNavigate cancels or throws, then raises Navigate.
    ''' </summary>
    Public Sub ShowPanel(ByVal nIndex As Integer)
        If nIndex < 0 OrElse nIndex >= MainControl.Controls.Count Then Exit Sub
        Dim nBefore As Integer = mnSelected
        Dim nDirection As enTabDirection = If(nIndex > nBefore, enTabDirection.enNext, If(nIndex < nBefore, enTabDirection.enPrev, enTabDirection.enNone))
        Dim bCancel As Boolean = False
        Try
            RaiseEvent BeforeNavigate(nBefore, nIndex, nDirection, bCancel)
        Catch ex As mimevel.common.Exceptions.MimevelException
            ' A handler that throws refuses the step; it has shown its message already.
            bCancel = True
        End Try
        If bCancel Then Exit Sub
        SetSelectedIndex(nIndex)
        RaiseEvent Navigate(nBefore, nIndex, nDirection)
    End Sub

    Private Sub UpdateButtons()
        Dim oPanel As ucTabManagerPanel = GetSelectedPanel()
        Dim nStyle As enTabStyle = If(oPanel Is Nothing, enTabStyle.enNormal, oPanel.Style)
        Dim bLast As Boolean = nStyle = enTabStyle.enLast OrElse mnSelected >= MainControl.Controls.Count - 1
        btnPrev.Enabled = nStyle <> enTabStyle.enFirst AndAlso mnSelected > 0
        btnNext.Visible = Not bLast
        btnNext.Enabled = mbNextEnabled
        btnDone.Visible = bLast
    End Sub
End Class
