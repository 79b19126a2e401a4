''' <summary>
''' Shows one level of data pages as a dialog. The level comes either from a named custom form
''' definition or from a single page descriptor. ShowAndFill remembers the row identifier, fills the
''' pane and shows the dialog modal or modeless. Closing with OK saves the pane against that
''' remembered row through Save, which calls DataBlock.SaveForms. moDataPaneForm is used only after
''' InitializeComponent has run.
''' </summary>
Public Class frmDataPaneDialog

    Private moPageDescriptor As ucDataExplorer.TabLevel
    Private moFillBase As clRowIdentifier
    Private moDE As ucDataExplorer

    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal strFormName As String, ByVal nLevel As Integer, ByVal strWindowTitle As String)
        MyBase.New(oDataBlock, True)

        Me.Initialized = True

        moDE = New ucDataExplorer(oDataBlock, Nothing)

        ' Deserializes the XML of the custom form strFormName, then takes the first TabLevel of
        ' level nLevel.
        Dim tbToBeAnalyzed As ucDataExplorer.TabDefinition = ucDataExplorer.Configuration.GetSerializerFull(GetType(ucDataExplorer.TabDefinition)).Deserialize(New IO.StringReader(GetCustomForm(oDataBlock, strFormName).XML))
        moPageDescriptor = tbToBeAnalyzed.RealLevels(nLevel)(0)

        ' Coalesce gives NewRecordToolTip as the level name and keeps the old Name as the
        ' fallback.
        moPageDescriptor.Name = Coalesce(moPageDescriptor.NewRecordToolTip, moPageDescriptor.Name)

        SetTitle(_T(strWindowTitle, Nothing))
        Me.ClientSize = New System.Drawing.Size(Me.Width, Math.Max(Me.Height, 50))
        Me.InitializeComponent(True)
        ' The client area takes the pane's minimum size, and 60 is then added to the height for
        ' the OK/Cancel row. For example, a minimum of 400×300 gives a height of 360 plus the
        ' frame.
        Me.ClientSize = moDataPaneForm.MinimumSize
        Me.Height += 60
    End Sub

    ''' <summary>
    ''' Shows the one page oPage, e.g. a master-detail list; bShowOKCancel adds OK and Cancel.
    ''' </summary>
    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal strWindowTitle As String, ByVal oPage As ucDataExplorer.clPageList.clPageDescriptor, ByVal bShowOKCancel As Boolean)
        MyBase.New(oDataBlock, True)

        Me.Initialized = True
        moDE = New ucDataExplorer(oDataBlock, Nothing)
        ' The single page is wrapped in a new TabLevel, using its name and caption.
        moPageDescriptor = New ucDataExplorer.TabLevel With {.Name = oPage.Name, .Header = oPage.Caption}
        moPageDescriptor.Pages.Add(oPage)

        SetTitle(_T(strWindowTitle, Nothing))
        Me.ClientSize = New System.Drawing.Size(Me.Width, Math.Max(Me.Height, 50))
        Me.InitializeComponent(bShowOKCancel)
        Me.ClientSize = moDataPaneForm.MinimumSize
        ' The extra 60 is added only when the buttons are shown.
        Me.Height += If(bShowOKCancel, 60, 0)
    End Sub

    Public Function ShowAndFill(Optional oRI As clRowIdentifier = Nothing, Optional bModal As Boolean = False, Optional oControlData As Dictionary(Of String, Object) = Nothing, Optional ParentWindow As Form = Nothing) As DialogResult

        moFillBase = oRI

        Me.moDataPaneForm.Fill(oRI, True, False)

        If bModal Then
            ' A modeless show returns OK at once, so that result does not tell how the dialog
            ' later closed.
            Return ShowDialogWithPos(ParentWindow)
        Else
            Me.ShowWithPos(ParentWindow)
            Return DialogResult.OK
        End If
    End Function

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        MyBase.OnFormClosing(e)

        ' Saving runs only after an OK close, and after the base closing handler.
        If Me.DialogResult = DialogResult.OK Then
            Me.Save(New clDataBlock.clSaveSession(moFillBase))
        End If

    End Sub

    Public Overrides Sub Save(Optional ByVal oSaveSession As clDataBlock.clSaveSession = Nothing)

        Me.DataBlock.SaveForms({moDataPaneForm}, moFillBase, Nothing, False, oSaveSession)

    End Sub
End Class
