' Shows the follow-up items (clWiedervorlage) of the current record of a clWiedervorlageList as a
' paged stack of ucWiedervorlageEasyView boxes, in a FlowLayoutPanel hosted inside the tool strip.
' List events and parent resizes both go through one shared debouncer, which clears the cached
' page size and rebuilds the view from a fresh copy of the list. The previous and next buttons
' only change the page index and rebuild from the copy already held. When a box fires an action or
' closes, it is disposed and the list is requeried, and the RequeryFinished event starts the cycle
' again.
Imports mimevel
Imports mimevel.res
Imports TXTextControl
Imports System.Text.Json.Serialization
Imports mimevel.interfaces
Imports mimevel.common.csharp.clJsonTools
Imports mimevel.apiclient
Imports System.ComponentModel
Imports eAgentur.Net.Tools

Public Class ucWiedervorlageToolbarList
  Inherits ucToolStrip

  ''' <summary>
  ''' Declared WithEvents so that List_ListChanged can handle its CurrentRecordChanged and
  ''' RequeryFinished events through a Handles clause.
  ''' </summary>
  Private WithEvents List As clWiedervorlageList
  ''' <summary>
  ''' Record whose items were last copied into mlstCurrentItems; comparing against it decides
  ''' whether a reload goes back to the first page.
  ''' </summary>
  Private mriCurrentRecord As clRowIdentifier
  ''' <summary>
  ''' Copy of all items for the current record, closed ones included; it is refilled only when
  ''' UpdateList is called with True.
  ''' </summary>
  Private mlstCurrentItems As New clBindingListView(Of clWiedervorlage)
  Private mnCurrentPage As Integer = 0
  ''' <summary>
  ''' Set by DisposeControl so that box callbacks stop requerying the list.
  ''' </summary>
  Private mbDisposing As Boolean = False
  ''' <summary>
  ''' Kept so that the SizeChanged handler can be removed from the old parent once the control is
  ''' moved.
  ''' </summary>
  Private moLastParent As Control = Nothing
  ''' <summary>
  ''' Nothing when everything fits on one page; UpdatepageLabel then does nothing.
  ''' </summary>
  Private moPageLabel As Label = Nothing
  ''' <summary>
  ''' Cached page size; any value of 1 or below makes ItemsPerPage measure again.
  ''' </summary>
  Private mnItemsperPage As Integer
  ''' <summary>
  ''' Sets the cached page size back to 0 first, so the rebuild measures again against the new panel
  ''' height; then it reloads the items.
  ''' </summary>
  Private ReadOnly moUpdateDebouncer As New clDebouncer(250, Sub()

                                                                                  mnItemsperPage = 0
                                                                                  UpdateList(True)
                                                                                End Sub)

  ''' <summary>
  ''' Only values above 1 are cached, so a result of 1 is measured again on each read. Example: a
  ''' maximum height of 400 and a sample box of 90 give Floor(4.44) = 4; a maximum height of 50
  ''' gives 0, which is raised to 1.
  ''' </summary>
  Private ReadOnly Property ItemsPerPage As Integer
    Get
      If mnItemsperPage > 1 Then
        Return mnItemsperPage
      End If

      If Panel Is Nothing Then
        mnItemsperPage = 1
      Else

        If mlstCurrentItems.Any() Then
          ' Builds a full-width sample from the first item and adds it to TempPanel, which is
          ' never hosted in the strip, so it gets a real height without being shown.
          Dim easyView As New ucWiedervorlageEasyView(DataBlock, mlstCurrentItems(0), True)

          TempPanel.Controls.Add(easyView)

          mnItemsperPage = mdTypes.MakeInt(Math.Floor(Panel.MaximumSize.Height / easyView.Height))

          mnItemsperPage = Math.Max(mnItemsperPage, 1)
        Else
          mnItemsperPage = 1
        End If
      End If


      Return mnItemsperPage

    End Get
  End Property


  Public WithEvents Panel As New FlowLayoutPanel
  Private WithEvents TempPanel As New FlowLayoutPanel
  Public DataBlock As clDataBlock

  ''' <summary>
  ''' Calls List_ListChanged right away, so the first build is already queued while the panel is
  ''' being set up. The minimum width equals the maximum width, so the AutoSize panel keeps a fixed
  ''' width and grows only in height.
  ''' </summary>
  Public Sub New(oDataBlock As clDataBlock, oList As clWiedervorlageList)

    DataBlock = oDataBlock
    List = oList

    List_ListChanged()

    Panel.Dock = DockStyle.Fill
    Panel.AutoSize = True

    Panel.MaximumSize = GetAutoScaled(New Size(202, 100))
    Panel.MinimumSize = New Size(Panel.MaximumSize.Width, 0)
    Panel.Margin = New Padding(0)
    Panel.Padding = New Padding(0)
    Panel.BackColor = Color.Transparent
    Panel.AutoScroll = False


    BackColor = SystemColors.Window

    MinimumSize = GetAutoScaled(New Size(204, 100))

    Items.Insert(0, New ToolStripControlHost(Panel) With {.Padding = Padding.Empty, .Margin = Padding.Empty})

  End Sub

  ''' <summary>
  ''' Moves the SizeChanged subscription from the old parent to the new one and applies the new
  ''' parent's size at once.
  ''' </summary>
  Protected Overrides Sub OnParentChanged(e As EventArgs)
    MyBase.OnParentChanged(e)

    If moLastParent IsNot Nothing Then
      RemoveHandler moLastParent.SizeChanged, AddressOf ParentResized
      moLastParent = Nothing
    End If
    If Parent IsNot Nothing Then
      'update to current parent size to handle the case where the container is made smaller before parent change
      moLastParent = Parent
      ParentResized(Me, EventArgs.Empty)

      AddHandler moLastParent.SizeChanged, AddressOf ParentResized
    End If

  End Sub

  Private Sub ParentResized(sender As Object, e As EventArgs)
    If Parent IsNot Nothing Then
      ' The height limit is the parent height minus 20 scaled pixels. Example: a parent 600 pixels
      ' high at 100% scaling gives 580, which ItemsPerPage then divides by the height of one box.
      Panel.MaximumSize = New Size(GetAutoScaledX(202) + SystemInformation.VerticalScrollBarWidth, Parent.Height - GetAutoScaledY(20))
    End If

    ' Looks for a dropdown ancestor of the sender, searching up to 100 levels. If there is one and
    ' it is not meant to drop down, the rebuild is skipped.
    Dim oDropDown = FindAncestor(Of ucWiedervorlageSeitenleisteDropdownlist)(sender, 100)

    If oDropDown Is Nothing OrElse oDropDown.ShouldDropDown Then
      moUpdateDebouncer.Start()
    End If
  End Sub

  ''' <summary>
  ''' Empties the panel, then selects each additional target row in the form active in the main
  ''' window's data explorer, so the dialog raised by the list finds those rows selected. Layout
  ''' stays suspended throughout, even if something throws.
  ''' </summary>
  Public Sub ShowActionDialog(oProcess As clProcess, oProcessState As clProcessState, oLock As clSessionInfo.clLockAction)

    Try
      SuspendLayout()
      ClearItems()

      For Each oRiTarget In oProcessState.AdditionalTargets
        Dim oActiveSimpleForm = frmMain.GetInstance().DataExplorer.ActiveTab.ActiveDataPane.ActiveTab.ChildForm

        Select Case True

          ' A master-detail form is changed only if it shows the target's table and already has
          ' that row.
          Case TypeOf oActiveSimpleForm Is frmMasterDetail AndAlso DirectCast(oActiveSimpleForm, frmMasterDetail).MasterDetail.TableID = oRiTarget.TableID

            If DirectCast(oActiveSimpleForm, frmMasterDetail).MasterDetail.Rows.ContainsKey(oRiTarget) Then
              DirectCast(oActiveSimpleForm, frmMasterDetail).MasterDetail.SelectRow(oRiTarget)
            End If

          Case TypeOf oActiveSimpleForm Is frmVertragEreignisse AndAlso oRiTarget.TableID.IsAnyOf("72", "71", "70", "7A")
            DirectCast(oActiveSimpleForm, frmVertragEreignisse).SelectRow(oRiTarget)
        End Select

      Next

      List.RaiseShowActionDialog(Me, oProcess, oProcessState, oLock)
    Finally
      ResumeLayout()
    End Try
  End Sub

  ''' <summary>
  ''' Unhooks and disposes the box that fired, ignoring any error. It then requeries the list, and
  ''' its RequeryFinished event rebuilds the view, unless the control is being disposed.
  ''' </summary>
  Public Sub SimpleForm_ActionFired(oSender As ucWiedervorlageEasyView)

    Try
      RemoveHandler oSender.ActionFired, AddressOf SimpleForm_ActionFired

      oSender.Dispose()
    Catch ex As Exception
      mdLogger.SilentlyIgnoreException(ex)
    End Try

    If Not mbDisposing Then
      List.Requery(True)
    End If
  End Sub


  Public Sub SimpleForm_Closed(oSender As ucWiedervorlageEasyView)

    Try
      RemoveHandler oSender.Closed, AddressOf SimpleForm_Closed
      oSender.Dispose()
    Catch ex As Exception
      mdLogger.SilentlyIgnoreException(ex)
    End Try
    If Not mbDisposing Then
      List.Requery(True)
    End If

  End Sub
  Private Sub btnPrev_Click(oSender As Object, e As EventArgs)

    If mnCurrentPage > 0 Then
      mnCurrentPage -= 1
      UpdateList(False)
    End If
  End Sub
  Private Sub btnNext_Click(oSender As Object, e As EventArgs)
    ' Moves forward only when the next page holds an open item. Example: 7 open items, 3 per page,
    ' page index 1: (1+1)*3 = 6 < 7, so page index 2 shows the seventh item.
    If ((mnCurrentPage + 1) * ItemsPerPage) < mlstCurrentItems.Where(Function(oItem As clWiedervorlage) As Boolean
                                                                       Return Not oItem.Closed
                                                                     End Function).ToList.Count Then
      mnCurrentPage += 1
      UpdateList(False)
    End If
  End Sub


  ''' <summary>
  ''' The page count is the number of open items divided by the page size, rounded up: 7 items at 3
  ''' per page gives 2 + 1 = 3. It reads the field directly, so ItemsPerPage must already have been
  ''' evaluated.
  ''' </summary>
  Private Sub UpdatepageLabel()
    If moPageLabel IsNot Nothing Then
      moPageLabel.Text = _TF("Seite {0} von {1}", mnCurrentPage + 1, (mlstCurrentItems.Where(Function(oItem As clWiedervorlage) As Boolean
                                                                                               Return Not oItem.Closed
                                                                                             End Function).ToList.Count \ mnItemsperPage + If(mlstCurrentItems.Where(Function(oItem As clWiedervorlage) As Boolean
                                                                                                                                                                        Return Not oItem.Closed
                                                                                                                                                                      End Function).ToList.Count Mod mnItemsperPage > 0, 1, 0)))
    End If
  End Sub

  Private Sub ClearItems()

    ' Walks backwards because disposing a control also removes it from its parent's collection,
    ' which would shift the indices of a forward loop.
    For nIDX As Integer = Panel.Controls.Count - 1 To 0 Step -1
      Panel.Controls(nIDX).Dispose()
    Next

    Panel.Controls.Clear()
  End Sub

  ''' <summary>
  ''' Marshals onto the UI thread and only restarts the debouncer; the actual rebuild happens later,
  ''' in the debouncer's action.
  ''' </summary>
  Private Sub List_ListChanged() Handles List.CurrentRecordChanged, List.RequeryFinished
    InvokeIfRequired(Sub()
                       If Not bUpdating Then

                         bUpdating = True

                         moUpdateDebouncer.Start()

                         bUpdating = False
                       End If
                     End Sub)

  End Sub

  Private bUpdating As Boolean = False
  ''' <summary>
  ''' With True, takes a new copy of the list's items and goes back to the first page if the record
  ''' changed; with False, only redraws the current page.
  ''' </summary>
  Private Sub UpdateList(bResetPageCount As Boolean)
    If List.WiedervorlageForm IsNot Nothing Then
      ' Do not update the list when the user currently uses the popup-form
      Visible = True
      Exit Sub
    End If

    If bResetPageCount Then
      Try
        ' Errors from the comparison are swallowed, and the page index is kept.
        If List.CurrentRecord Is Nothing OrElse Not List.CurrentRecord.Equals(mriCurrentRecord) Then
          mnCurrentPage = 0
        End If
      Catch ex As Exception
        SilentlyIgnoreException(ex)
      End Try

      mlstCurrentItems.Clear()
      mlstCurrentItems.AddRange(List.GetListCurrentRecord)
      mriCurrentRecord = List.CurrentRecord
    End If

    If Items.Count = 0 AndAlso Visible = False Then
      Return
    End If

    Dim oPicture = New ucMimevelPictureBox()
    oPicture.Image = res.Instances.Image("wait")
    oPicture.WaitOnLoad = True
    oPicture.SizeMode = PictureBoxSizeMode.Zoom
    oPicture.Size = New Size(50, 50)
    oPicture.Visible = True

    Try
      SuspendLayout()

      ' Painting is switched off while the panel is cleared, turned on briefly so the wait picture
      ' is drawn once, then switched off again while the boxes are built.
      SetRedrawEnabled(Me, False)
      ClearItems()

      Panel.Controls.Add(oPicture)

      SetRedrawEnabled(Me, True)
      Invalidate()
      Update()

      SetRedrawEnabled(Me, False)


      Dim bFullWidth As Boolean = False
      ' Boxes are drawn full width when a page holds at most 4 boxes or there are at most 4 open
      ' items.
      If ItemsPerPage <= 4 OrElse mlstCurrentItems.Where(Function(oItem As clWiedervorlage) As Boolean
                                                           Return Not oItem.Closed
                                                         End Function).Count <= 4 Then

        bFullWidth = True

      End If

      Dim nIDX As Integer
      ' The navigation controls are added only when the open items do not fit on one page.
      If ItemsPerPage < mlstCurrentItems.Where(Function(oItem As clWiedervorlage) As Boolean
                                                 Return Not oItem.Closed
                                               End Function).ToList.Count Then

        Dim btnPrev As New ucCustomFormButton
        btnPrev.Size = New Size(40, 25)
        btnPrev.Image = IconStore.GetImage("arrow_left", 16, clIconStore.enIconState.NormalIcon)
        btnPrev.Visible = True
        Panel.Controls.Add(btnPrev)

        moPageLabel = New Label
        moPageLabel.TextAlign = ContentAlignment.MiddleCenter
        moPageLabel.Size = New Size(100, 25)
        Panel.Controls.Add(moPageLabel)

        Dim btnNext As New ucCustomFormButton
        btnNext.Size = New Size(40, 25)
        btnNext.Image = IconStore.GetImage("arrow_right", 16, clIconStore.enIconState.NormalIcon)
        btnNext.Visible = True
        Panel.Controls.Add(btnNext)

        AddHandler btnPrev.Click, AddressOf btnPrev_Click
        AddHandler btnNext.Click, AddressOf btnNext_Click

      Else
        moPageLabel = Nothing
      End If

      UpdatepageLabel()

      nIDX = 0
      Dim lstVisible As List(Of clWiedervorlage) = New List(Of clWiedervorlage)(mlstCurrentItems.Where(Function(oWV As clWiedervorlage) As Boolean
                                                                                                         Return Not oWV.Closed
                                                                                                       End Function).Select(Function(oWV As clWiedervorlage) As clWiedervorlage
                                                                                                                              Return oWV
                                                                                                                            End Function))

      ' If items were closed and the page index now lies past the end, it drops to page 0, since
      ' nIDX is still 0 here. Example: 4 open items, 3 per page, page index 2: 4 <= 6, so page 0
      ' is shown.
      If mnCurrentPage > 0 AndAlso lstVisible.Count <= mnCurrentPage * ItemsPerPage Then
        mnCurrentPage = nIDX \ ItemsPerPage
      End If

      ' Counts over the items before the page, builds boxes for the page's slice, and stops at the
      ' first item past it. Example: page index 1 at 3 per page builds the items at indices 3 to
      ' 5.
      For Each oWV In lstVisible

        If oWV.Closed Then
          Continue For
        End If
        If nIDX < mnCurrentPage * ItemsPerPage Then
          nIDX += 1
          Continue For
        End If
        If nIDX >= ((mnCurrentPage + 1) * ItemsPerPage) Then
          nIDX += 1
          Exit For
        End If
        nIDX += 1

        Dim boxWV As New ucWiedervorlageEasyView(DataBlock, oWV, bFullWidth)

        Panel.Controls.Add(boxWV)

        AddHandler boxWV.ActionFired, AddressOf SimpleForm_ActionFired
        AddHandler boxWV.Closed, AddressOf SimpleForm_Closed
        AddHandler boxWV.OpenActionDialog, AddressOf ShowActionDialog
      Next


      ' The strip hides itself when the page produced no boxes and shows itself again once there
      ' are boxes.
      If Panel.Controls.OfType(Of ucWiedervorlageEasyView)().Count = 0 Then
        If Visible Then
          Hide()
        End If
      Else
        If Not Visible Then
          Show()
        End If
      End If
      Panel.Height = Height


    Catch ex As Exception
      ShowError(ex, _T("ucWiedervorlageToolbarList.UpdateList", Nothing), True)
    Finally

      ' Runs on both success and error, so the wait picture is always removed and layout and
      ' painting are always turned back on.
      Panel.Controls.Remove(oPicture)
      oPicture.Dispose()

      ResumeLayout()
      SetRedrawEnabled(Me, True)
      Invalidate(True)
      Refresh()
    End Try

  End Sub


  ''' <summary>
  ''' Sets the flag before closing the popup, so that callbacks set off by closing it do not requery
  ''' the list.
  ''' </summary>
  Public Sub DisposeControl()
    mbDisposing = True
    If List.WiedervorlageForm IsNot Nothing Then
      List.WiedervorlageForm.RaiseDialogClose()
    End If
  End Sub

  ''' <summary>
  ''' Draws a 1-pixel light gray line down the panel's left edge.
  ''' </summary>
  Private Sub Panel_Paint(sender As Object, e As PaintEventArgs) Handles Panel.Paint
    Dim oPen = New Pen(Color.LightGray, 1)
    e.Graphics.DrawLine(oPen, New Point(0, 0), New Point(0, Panel.Height))
  End Sub
End Class
