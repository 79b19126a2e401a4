' Finds the form's ToolStripContainer, shows the follow-up reminder popup and handles picks made
' in it, and manages layout while the form is resized. ShowReminder passes the shared
' moWiedervorlageList to the instance returned by frmWiedervorlageReminder.GetInstance.
' SelectItemFromWiedervorlagePopUp sends a picked row back to mctrDataExplorer and to the docked
' list. The resize handlers keep moWiedervorlageDropdownButton lined up with the container.
Partial Public Class frmDataExplorerForm
    Inherits frmManagedForm
    Implements IMessageFilter

    Private Function GetMainContainer() As ToolStripContainer
        ' A set mctrMainContainer is returned first. The search below runs only when it is
        ' Nothing.
        If mctrMainContainer IsNot Nothing Then Return mctrMainContainer

        If mctrDataExplorer IsNot Nothing AndAlso mctrDataExplorer.Parent IsNot Nothing Then
            'bei Registerkarte außerhalb des Containers
            If TypeOf mctrDataExplorer.Parent.Parent Is ToolStripContainer Then
                Return DirectCast(mctrDataExplorer.Parent.Parent, ToolStripContainer)
            End If
            ' Otherwise climb upward from the grandparent, checking only each ancestor's direct
            ' children. The first ToolStripContainer found is returned, or Nothing once the root
            ' is passed.
            Dim parent As Control = mctrDataExplorer.Parent.Parent
            Do While parent IsNot Nothing
                For Each objChld As Control In parent.Controls
                    If TypeOf objChld Is ToolStripContainer Then
                        Return DirectCast(objChld, ToolStripContainer)
                    End If
                Next
                parent = parent.Parent
            Loop
        End If

        Return Nothing
    End Function

    Public Sub ShowReminder()
        ' IIf evaluates both arguments. If the menu action is registered, mbPopUpActivated
        ' decides; otherwise the stored database setting decides.
        If IIf(Actions.ContainsKey("mnuExtrasWiedervorlagePopUp"), mbPopUpActivated, Settings.DBProps.WiedervorlageErinnerungsPopUp.Value) Then
            Try
                ' The popup opens only if at least one AlarmDate lies before Date.Now shifted by
                ' ShiftDate with ReminderDueLeadTime.
                If mbWiedervorlageEnabled AndAlso moWiedervorlageList.Count > 0 AndAlso moWiedervorlageList.Where(Function(w As clWiedervorlage) w.AlarmDate < ShiftDate(Date.Now, MakeInt(Settings.DBProps.ReminderDueLeadTime.Value))).Any() Then
                    TraceDebug("Show WiedervorlagePopUp")
                    With frmWiedervorlageReminder.GetInstance(DataBlock)
                        If moWiedervorlageList.WiedervorlageForm Is Nothing Then
                            moWiedervorlageList.BeginAsynchronousRequery(False, Nothing)
                        End If
                        .List = moWiedervorlageList
                        ' If the list is empty, the dialog is closed instead of shown.
                        If .List.Count > 0 Then
                            If .Visible = False Then
                                .ShowWithPos(Me)
                            End If
                            .List = moWiedervorlageList
                        Else
                            .Close()
                        End If
                    End With
                End If

            Catch ex As Exception

                ' Errors are reported through ShowError and not rethrown.
                ShowError(ex, _T("Fehler beim Anzeigen des Wiedervorlageerinnerungsdialogs.", Nothing), True)

            End Try
        End If
    End Sub

    Public Sub SelectItemFromWiedervorlagePopUp(sender As Object, oId As clRowIdentifier, strWVId As String)
        ' Calls from any sender other than the reminder form are ignored.
        If (TypeOf sender Is frmWiedervorlageReminder) Then
            If oId IsNot Nothing Then
                mctrDataExplorer.SelectItem(oId, False)
            End If
            ' The cast assumes DockingControl is a ucWiedervorlageList.
            If mdRegistry.GetSetting("WiedervorlageVisible", False, "") Then
                DirectCast(Me.DataExplorer.DockingControl, ucWiedervorlageList).ShowState(strWVId)
            End If
        End If
    End Sub


    Private Sub InitializeComponent()
        Me.sbStatusbar = New eAgentur.mimevelStatusStrip()
        Me.sbStatusBar_Panel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.sbStatusBar_Panel4 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.SuspendLayout()
        '
        'sbStatusbar
        '
        Me.sbStatusbar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.sbStatusBar_Panel1, Me.sbStatusBar_Panel4})
        Me.sbStatusbar.Location = New System.Drawing.Point(0, 739)
        Me.sbStatusbar.Name = "StatusStrip1"
        Me.sbStatusbar.Size = New System.Drawing.Size(1008, 22)
        Me.sbStatusbar.TabIndex = 0
        Me.sbStatusbar.Text = "StatusStrip1"
        Me.sbStatusbar.SizingGrip = False
        '
        'frmDataExplorerForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1008, 761)
        Me.Controls.Add(Me.sbStatusbar)
        Me.Name = "frmDataExplorerForm"
        Me.ResumeLayout(False)
        Me.PerformLayout()
        '
        'sbStatusBar_Panel1
        '
        Me.sbStatusBar_Panel1.AutoSize = False
        Me.sbStatusBar_Panel1.Margin = New System.Windows.Forms.Padding(0)
        Me.sbStatusBar_Panel1.Name = "sbStatusBar_Panel1"
        Me.sbStatusBar_Panel1.Size = New System.Drawing.Size(450, 24)
        Me.sbStatusBar_Panel1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'sbStatusBar_Panel4
        '
        Me.sbStatusBar_Panel4.AutoSize = False
        Me.sbStatusBar_Panel4.Margin = New System.Windows.Forms.Padding(0)
        Me.sbStatusBar_Panel4.Name = "sbStatusBar_Panel4"
        Me.sbStatusBar_Panel4.Size = New System.Drawing.Size(543, 24)
        Me.sbStatusBar_Panel4.Spring = True
        Me.sbStatusBar_Panel4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ResumeLayout(True)
    End Sub

    Protected Overrides Sub ScaleControl(ByVal factor As System.Drawing.SizeF, specified As BoundsSpecified)
        MyBase.ScaleControl(factor, specified)
    End Sub

    ''' <summary>
    ''' Layout stays suspended for the whole drag and is resumed in ResizeEnd, so these two handlers
    ''' must stay paired.
    ''' </summary>
    Private Sub frmDataExplorerForm_ResizeBegin(sender As Object, e As EventArgs) Handles Me.ResizeBegin
        Me.SuspendLayout()
    End Sub

    Private Sub frmDataExplorerForm_ResizeEnd(sender As Object, e As EventArgs) Handles Me.ResizeEnd
        Me.ResumeLayout(True)
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)

    End Sub

    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        MyBase.OnSizeChanged(e)

    End Sub

    Private Sub tsContainer_Resize(sender As Object, e As EventArgs)
        Dim c As ToolStripContainer = DirectCast(sender, ToolStripContainer)
        For Each f As Control In c.TopToolStripPanel.Controls
            f.Width = Width
        Next

        If Me.moWiedervorlageDropdownButton Is Nothing = False Then
            ' Places the button just below the top panel, at the container's right edge minus a
            ' 4-unit margin.
            moWiedervorlageDropdownButton.Top = c.Top + c.TopToolStripPanel.Height
            moWiedervorlageDropdownButton.Left = c.Left + c.Width - moWiedervorlageDropdownButton.Width - GetAutoScaleRevertedX(4)
        End If
    End Sub

    Public Sub moWiedervorlageDropdownButton_DroppedDownChanged(sender As Object, e As EventArgs)
        If moWiedervorlageDropdownButton.ShouldDropDown = False Then
            moWiedervorlageList.CloseUi(False)
        End If
    End Sub


End Class
