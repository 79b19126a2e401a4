''' <summary>
''' Shows a pop-up grid of due Wiedervorlage entries in which the user can close one, postpone one
''' or all of them, reassign one, or double-click an entry to open its target in the owning data
''' explorer. Assigning List first records the checkboxes and selected option of the explorer's
''' docked ucWiedervorlageList. It then clears both checkboxes, selects optDone_3, and loads the
''' entries into an internal binding view that gridWVs displays. Closing the form writes the
''' recorded state back and starts an asynchronous requery. Each edit handler builds a
''' clWiedervorlage from the selected grid row, changes it, requeries List and assigns List to
''' itself, so the setter reloads the grid.
''' </summary>
Public Class frmWiedervorlageReminder

	Inherits frmManagedForm

	''' <summary>
	''' moList is the source collection. moInternalList is the copy bound to the grid, and it is
	''' also the lock object for the List setter.
	''' </summary>
	Private WithEvents moList As clWiedervorlageList
	Private moInternalList As New clBindingListView(Of clWiedervorlage)

	Private oDataBlock As clDataBlock = Nothing

	''' <summary>
	''' These two flags and oCheckedFilterButton are written by the List setter and put back on the
	''' docked list control by Me_Close.
	''' </summary>
	Private bchbCurrentDataChecked As Boolean = False
	Private bchbAllUsersChecked As Boolean = False

	''' <summary>
	''' Stays Nothing when the owner is not a data explorer or none of the four options is checked,
	''' and in that case Me_Close leaves the options unchanged.
	''' </summary>
	Private oCheckedFilterButton As ucWiedervorlageList.WVFilterOption = Nothing

    Public Property List() As clWiedervorlageList
        Get
            Return moList
        End Get
        Set(ByVal value As clWiedervorlageList)
			' The lock keeps two assignments from interleaving their reload and rebind of the
			' grid.
			SyncLock moInternalList
				Try
					moList = value
                    If OwnerForm IsNot Nothing AndAlso TypeOf OwnerForm Is frmDataExplorerForm Then

                        With DirectCast(OwnerForm, frmDataExplorerForm)
                            If TypeOf .mctrDataExplorer.DockingControl Is ucWiedervorlageList Then
                                ' The four checks run in order, so if more than one option
                                ' reported Checked, the last match (optDone_3) would be the one
                                ' recorded.
                                If DirectCast(.mctrDataExplorer.DockingControl, ucWiedervorlageList).optDone_0.Checked Then
                                    oCheckedFilterButton = DirectCast(DirectCast(OwnerForm, frmDataExplorerForm).mctrDataExplorer.DockingControl, ucWiedervorlageList).optDone_0
                                End If
                                If DirectCast(.mctrDataExplorer.DockingControl, ucWiedervorlageList).optDone_1.Checked Then
                                    oCheckedFilterButton = DirectCast(DirectCast(OwnerForm, frmDataExplorerForm).mctrDataExplorer.DockingControl, ucWiedervorlageList).optDone_1
                                End If
                                If DirectCast(.mctrDataExplorer.DockingControl, ucWiedervorlageList).optDone_2.Checked Then
                                    oCheckedFilterButton = DirectCast(DirectCast(OwnerForm, frmDataExplorerForm).mctrDataExplorer.DockingControl, ucWiedervorlageList).optDone_2
                                End If
                                If DirectCast(.mctrDataExplorer.DockingControl, ucWiedervorlageList).optDone_3.Checked Then
                                    oCheckedFilterButton = DirectCast(DirectCast(OwnerForm, frmDataExplorerForm).mctrDataExplorer.DockingControl, ucWiedervorlageList).optDone_3
                                End If


                                bchbCurrentDataChecked = DirectCast(DirectCast(OwnerForm, frmDataExplorerForm).mctrDataExplorer.DockingControl, ucWiedervorlageList).chkOnlyCurrent.Checked

                                bchbAllUsersChecked = DirectCast(DirectCast(OwnerForm, frmDataExplorerForm).mctrDataExplorer.DockingControl, ucWiedervorlageList).chkShowAllUsers.Checked

                                ' The docked control is changed only after its state has been read
                                ' into the fields above.
                                DirectCast(.mctrDataExplorer.DockingControl, ucWiedervorlageList).chkOnlyCurrent.Checked = False

                                DirectCast(.mctrDataExplorer.DockingControl, ucWiedervorlageList).chkShowAllUsers.Checked = False

                                DirectCast(.mctrDataExplorer.DockingControl, ucWiedervorlageList).optDone_3.Checked = True
                            End If
                        End With
                    End If
                    ' The view is refilled from moList, and the grid's DataSource is set to it
                    ' again so the grid shows the new content.
                    moInternalList.LoadWithArray(moList)

					gridWVs.DataSource = moInternalList

				Catch ex As Exception
					' Exceptions are logged, not raised, so moList may already hold the new value
					' while the grid still shows the old entries.
					LogException("ucWiedervorlageList.set_List", ex)
				End Try
			End SyncLock
		End Set
	End Property

	''' <summary>
	''' InitializeComponent must run before Init, because Init indexes gridWVs.Columns 0 to 7
	''' created there. Headers are translated afterwards.
	''' </summary>
	Public Sub New(DataBlock As clDataBlock)
		MyBase.New(DataBlock)
		
		Me.oDataBlock = DataBlock

		InitializeComponent()
		Init()
		Initialized = True
		For Each col As DataGridViewColumn In gridWVs.Columns
			col.HeaderText = _T(col.HeaderText)
		Next

	End Sub

	''' <summary>
	''' DataBlock is passed as the constructor argument. The reminder-date combo and the user search
	''' list are refilled from DataBlock on every call, not only when the form is created.
	''' </summary>
	Public Shared Function GetInstance(Optional ByVal DataBlock As clDataBlock = Nothing) As frmWiedervorlageReminder

		GetInstance = GetSingletonFormInstance(GetType(frmWiedervorlageReminder), New Object() {DataBlock}, False)

		DataBlock.FillControlList(GetInstance.cbReminderDate, Nothing)
		DataBlock.FillControlList(GetInstance.searchUser, Nothing)

	End Function

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        TranslateControl(Me)
        SetTitle(_T(""))
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' Sub-items of the custom windowless controls are painted after the base paint has run.
        ucCustomFormWindowlessControlBase.PaintSubItems(Me, e)
    End Sub

    Private Sub Init()
		Try
			' Each column's Tag is the key under which its width is stored. The loop below reads
			' the stored width from "ListView_Settings" and falls back to the current designer
			' width.
			gridWVs.Columns(0).Tag = "_Icon"
			gridWVs.Columns(1).Tag = Str2Key("78805") '"clWiedervorlage.AlarmDate"
			gridWVs.Columns(2).Tag = Str2Key("78801") '"clWiedervorlage.ScheduleDate"
			gridWVs.Columns(3).Tag = Str2Key("B0890") '"clWiedervorlage.TargetID"
			gridWVs.Columns(4).Tag = Str2Key("78807") '"clWiedervorlage.Name"
			gridWVs.Columns(5).Tag = Str2Key("78803") '"clWiedervorlage.ReasonForList"
			gridWVs.Columns(6).Tag = Str2Key("78804") '"clWiedervorlage.Creator"
			gridWVs.Columns(7).Tag = Str2Key("78814") '"clWiedervorlage.Assigned"
			For i As Integer = 0 To 7
				gridWVs.Columns(i).Width = GetSetting("colWidth" & gridWVs.Columns(i).Tag.ToString, gridWVs.Columns(i).Width, "ListView_Settings", 20)
			Next

			' moList is still Nothing during construction; the List setter later binds the grid to
			' moInternalList instead.
			gridWVs.DataSource = moList


            Dim aColor As Color = PrimaryColor.GetHeaderBackColor()
            ' A colour with partial alpha is rebuilt from its RGB parts only, because a WinForms
            ' form rejects a transparent BackColor.
            If aColor.A <> 255 Then
                aColor = Color.FromArgb(aColor.R, aColor.G, aColor.B)
            End If

            Me.BackColor = aColor
            txtBez.BackColor = aColor
            txtReason.BackColor = aColor


        Catch ex As Exception
            ' Any setup error is swallowed, so the form can open with default widths and colours.
            SilentlyIgnoreException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The requery below runs only when moList.WiedervorlageForm is Nothing.
    ''' </summary>
    Private Sub Me_Close() Handles MyClass.Closing
        If OwnerForm IsNot Nothing AndAlso TypeOf OwnerForm Is frmDataExplorerForm Then
            With DirectCast(OwnerForm, frmDataExplorerForm)
                If TypeOf .mctrDataExplorer.DockingControl Is ucWiedervorlageList Then
                    DirectCast(.mctrDataExplorer.DockingControl, ucWiedervorlageList).chkOnlyCurrent.Checked = bchbCurrentDataChecked
                    DirectCast(.mctrDataExplorer.DockingControl, ucWiedervorlageList).chkShowAllUsers.Checked = bchbAllUsersChecked

                    If oCheckedFilterButton IsNot Nothing Then
                        oCheckedFilterButton.Checked = True
                    End If
                    If moList.WiedervorlageForm Is Nothing Then
                        moList.BeginAsynchronousRequery()
                    End If
                End If
            End With

        End If
    End Sub


    Private Sub cmdCloseWV_Click(sender As Object, e As EventArgs) Handles cmdCloseWV.Click
        Dim oWV As clWiedervorlage
        Dim sActionID As String
        ' With no row selected, the handler does nothing.
        If gridWVs.SelectedIdentifier IsNot Nothing Then  'sowohl als auch nicht handhabbar
            ' While List has a WiedervorlageForm, edits are refused with a message.
            If List.WiedervorlageForm IsNot Nothing Then

                ShowInfo(_T(""), _T(""))
                Return
            End If
            oWV = New clWiedervorlage(DataBlock, DataBlock.GetRow(gridWVs.SelectedIdentifier))


            Dim initState As New clProcessStep(DataBlock, oWV.ZUID)
            ' Entries whose current step belongs to the case-management process are not closed
            ' here.
            If initState.ProcessID = Settings.DBProps.CaseManagementProcessID.Value Then
                ShowInfo(_T(""), _T(""))
                Return
            End If
            sActionID = ""
            ' Takes the first possible action that leads to a terminating step. If there is none,
            ' ClosedAction is saved as an empty string.
            For Each action As clProcessAction In initState.PossibleActions
                If clProcessStep.IsTerminateStep(action.TargetProcessStepID, DataBlock) Then
                    sActionID = action.ID
                    Exit For
                End If
            Next

            oWV.ClosedUser = User.UserID
            oWV.ClosedDate = Date.Now
            oWV.ClosedAction = sActionID
            oWV.Save(DataBlock)

            List.Requery()
            ' Assigning List to itself reruns the setter, which reloads moInternalList and rebinds
            ' the grid.
            List = List
		End If


    End Sub

    Private Sub cmdRemindLater_Click(sender As Object, e As EventArgs) Handles cmdRemindLater.Click
        Dim oWV As clWiedervorlage
        Dim oRem As clRowData = cbReminderDate.SelectedItem
        If gridWVs.SelectedIdentifier IsNot Nothing Then  'sowohl als auch nicht handhabbar
            If List.WiedervorlageForm IsNot Nothing Then

                ShowInfo(_T(""), _T(""))
                Return
            End If
            oWV = New clWiedervorlage(DataBlock, DataBlock.GetRow(gridWVs.SelectedIdentifier))

            ' The new alarm is now plus the selected item's key in minutes plus the lead time in
            ' days. For example, key 30 with lead time 2 gives now + 30 minutes + 2 days.
            Dim newAlarm As DateTime = Date.Now
            newAlarm = newAlarm.AddMinutes(MakeInt(oRem.Key))
            oWV.AlarmDate = newAlarm.AddDays(Settings.DBProps.ReminderDueLeadTime.Value)
            oWV.Save(DataBlock)

            List.Requery()
            List = List
        End If
        ' This check runs even when no row was selected, so an empty list closes the form.
        If List.Count = 0 Then
            Me.Close()
        End If
    End Sub

    Private Sub cmdRemindAllLater_Click(sender As Object, e As EventArgs) Handles cmdRemindAllLater.Click
        Dim oWV As clWiedervorlage
        Dim oRem As clRowData = cbReminderDate.SelectedItem
        If gridWVs.SelectedIdentifier IsNot Nothing Then  'sowohl als auch nicht handhabbar
            If List.WiedervorlageForm IsNot Nothing Then
                ShowInfo(_T(""), _T(""))
                Return
            End If


            ' Every grid row is postponed, not only the selected one; the selection only enables
            ' the action. Each row's bound item supplies its identifier, and its new alarm is
            ' computed from Date.Now at that moment.
            For Each row As DataGridViewRow In gridWVs.Rows
                Dim value As clRowIdentifier = DirectCast(row.DataBoundItem, clRowObjectsBase).Identifier
                oWV = New clWiedervorlage(DataBlock, DataBlock.GetRow(value))
                Dim newAlarm As DateTime = Date.Now
                newAlarm = newAlarm.AddMinutes(MakeInt(oRem.Key))
                oWV.AlarmDate = newAlarm.AddDays(Settings.DBProps.ReminderDueLeadTime.Value)
                oWV.Save(DataBlock)

            Next

            List.Requery()
            List = List
        End If
        If List.Count = 0 Then
            Me.Close()
        End If
    End Sub

    Private Sub cmdChangeUser_Click(sender As Object, e As EventArgs) Handles cmdChangeUser.Click
        Dim oWV As clWiedervorlage

        If gridWVs.SelectedIdentifier IsNot Nothing Then  'sowohl als auch nicht handhabbar
            If List.WiedervorlageForm IsNot Nothing Then


                ShowInfo(_T(""), _T(""))
                Return
            End If


            ' Reassignment requires a user chosen in searchUser; otherwise a message is shown and
            ' nothing changes.
            If searchUser.SelectedKey IsNot Nothing Then
                oWV = New clWiedervorlage(DataBlock, DataBlock.GetRow(gridWVs.SelectedIdentifier))
                ' ChangeAssignedUser is called without a Save call in this handler.
                oWV.ChangeAssignedUser(searchUser.SelectedKey)

                List.Requery()
                List = List
            Else

                ShowInfo(_T(""), _T(""))
            End If
        End If

    End Sub
    ''' <summary>
    ''' With a selection, the detail area shows the target ID with the formatted colName cell, the
    ''' reason, and the icon of the target table with ",48" appended to it. Without a selection, the
    ''' area is cleared.
    ''' </summary>
    Private Sub gridWV_SelectedIndexChanged(sender As Object, e As EventArgs) Handles gridWVs.SelectionChanged
        If gridWVs.SelectedIdentifier IsNot Nothing Then  'sowohl als auch nicht handhabbar
            Dim oWV = New clWiedervorlage(DataBlock, DataBlock.GetRow(gridWVs.SelectedIdentifier))

            txtBez.Text = oWV.TargetID & " | " & gridWVs.SelectedRow.Cells("colName").FormattedValue.ToString()
            txtReason.Text = oWV.ReasonForList

            Dim oTableEntry As mdFieldmap.TableMap.Entry = TableMap.Item(oWV.TargetTable)
            UcCustomFormPictureBox1.Picture = oTableEntry.Icon & ",48"
        Else
            txtBez.Text = ""
            txtReason.Text = ""

            UcCustomFormPictureBox1.Picture = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Acts only when the owner is a data explorer and a row is selected. The owner is then brought
    ''' to the front.
    ''' </summary>
    Private Sub griWV_CellDoubleClick(sender As Object, e As EventArgs) Handles gridWVs.CellDoubleClick

        If OwnerForm IsNot Nothing AndAlso TypeOf OwnerForm Is frmDataExplorerForm AndAlso gridWVs.SelectedIdentifier IsNot Nothing Then

            Dim oWV As New clWiedervorlage(DataBlock, DataBlock.GetRow(gridWVs.SelectedIdentifier))
            Dim TargetID As New clRowIdentifier(oWV.TargetID, oWV.TargetOwner, oWV.TargetTable)
            ' For table ID "7R", the identifier is replaced by the Target of the clCase with that
            ' key, so the explorer selects that target instead of the row itself.
            If TargetID.TableID = "7R" Then TargetID = New clCase(DataBlock, TargetID.Key).Target
            With DirectCast(OwnerForm, frmDataExplorerForm)
                .SelectItemFromWiedervorlagePopUp(Me, TargetID, oWV.Key)
                .BringToFront()
            End With
        End If
    End Sub



End Class
