' Hosts a data pane that is built from a stored custom form definition and bound to one selected
' row. Setting ParentID picks or creates that row and fills the control. The first Fill runs
' InitCF, which reads the tab definition named by Config and loads a ucDataPane as an anchored
' child. Save hands off to the pane, then reloads a row that was only prepared for adding. Field
' changes in the pane are re-raised as this control's own changes.
Imports eAgentur
Namespace Global.garveLin
Public Class ucTabDefControl
    Inherits ucManagedControl


    Private moExtension As New clCustomFormControlExtension(Me)
    Private oTable As mdFieldmap.TableMap.Entry

    Private _Config As String = ""
    Public Property Config() As String
        Get
            Return _Config
        End Get
        Set(ByVal value As String)
            _Config = value
        End Set
    End Property

    Private _TableID As String = ""
    Public Property TableID() As String
        Get
            Return _TableID
        End Get
        Set(ByVal value As String)
            _TableID = value
        End Set
    End Property

    Private moCurrentDatablock As clDataBlock

    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property CurrentDatablock As clDataBlock
        Get
            ' Resolved lazily, first from InternalGetDataBlock; if that gives nothing, a new block
            ' is requested from the data engine and kept for later calls.
            If moCurrentDatablock Is Nothing Then
                moCurrentDatablock = InternalGetDataBlock
            End If
            If moCurrentDatablock Is Nothing Then
                moCurrentDatablock = DataBlock.GetDataEngine.GetNewDataBlock("ucTabDefControl:CurrentDataBlock")
            End If
            Return moCurrentDatablock
        End Get
        Set(value As clDataBlock)
            moCurrentDatablock = value
        End Set
    End Property

    Friend WithEvents moDataPaneForm As ucDataPane

    Private mbCFLoaded As Boolean = False


    Public Sub New()
        MyBase.New()
        Initialized = True
    End Sub

    Public Sub New(ByVal DataBlock As clDataBlock)
        MyBase.New(DataBlock)
        Initialized = True
    End Sub


    Private mDictVerwendung As New Generic.Dictionary(Of String, Integer)
    Public SelectedRow As clRowData = Nothing

    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return SelectedRow Is Nothing OrElse SelectedRow.Identifier.IsEmpty
        End Get
    End Property

    Public Property ParentID As clRowIdentifier
        Get
            Return SelectedRow?.Identifier
        End Get
        Set(value As clRowIdentifier)
            ' An empty identifier means a new record: a row with an autocounter is created for the
            ' identifier's table and owner and stored in the current block.
            If value.IsEmpty Then
                SelectedRow = DataBlock.GetNewRowWithAutocounter(value.Table, value.Owner)
                CurrentDatablock.Rows(xtbl.AD.Table) = SelectedRow
            Else
                Dim dr As clRowData = Nothing
                ' A row already in the block is reused only while it is still prepared for adding;
                ' any other status falls through to a forced load through GetRow(value, True).
                If CurrentDatablock.IsRow(value) Then
                    dr = CurrentDatablock.GetRow(value)
                    If dr.Status <> clRowData.enRowStatus.enPreparedForAdding Then
                        dr = Nothing
                    End If
                End If
                If dr Is Nothing Then dr = CurrentDatablock.GetRow(value, True) 'Force loading if already prepared for adding. in this case we want to extend it more
                SelectedRow = dr
            End If

            ' Runs after both branches, so fields and lists reflect the newly chosen row, and the
            ' usage dictionary is reset for it.
            Fill(clDataBlock.enFillMode.enFillFieldsAndLists, SelectedRow)
            mDictVerwendung.Clear()
        End Set
    End Property

    Public Sub InitCF()

        ' Fill calls InitCF only while this flag is false, so setting it first keeps later fills
        ' from rebuilding the pane.
        mbCFLoaded = True
        SuspendLayout()

        Dim oExplorer As New ucDataExplorer(CurrentDatablock, TryCast(FindForm(), frmDataExplorerForm))

        ' Config names the stored custom form; its XML is deserialized as a TabDefinition, and
        ' only the first entry of its first level is used.
        Dim oTabDef As ucDataExplorer.TabDefinition = CType(ucDataExplorer.Configuration.GetSerializerFull(GetType(ucDataExplorer.TabDefinition)).Deserialize(New IO.StringReader(mdCustomForm.GetCustomForm(CurrentDatablock, Config).XML)), ucDataExplorer.TabDefinition)
        Dim oDef As ucDataExplorer.TabLevel = oTabDef.RealLevels(0)(0)
        oDef.Name = "ucTabDefControl"

        moDataPaneForm = New ucDataPane(oDef, CurrentDatablock, oExplorer)
        With moDataPaneForm
            .Location = New Point(0, 0)
            .TabIndex = 0

            .Visible = True
        End With

        moDataPaneForm.LoadAsSubControl(Me, False)
        moDataPaneForm.ShowHeader = False

        ' Size follows the client area but never drops below the pane's minimum; for example, a
        ' 300x200 client with a 400x150 minimum gives 400x200, and the four-side anchor then
        ' tracks later resizes.
        moDataPaneForm.SetBounds(0, 0, Max(moDataPaneForm.MinimumSize.Width, ClientSize.Width), Max(moDataPaneForm.MinimumSize.Height, ClientSize.Height))
        moDataPaneForm.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right

        ResumeLayout(False)
        PerformLayout()

    End Sub

    Public Overloads Sub Fill(nMode As clDataBlock.enFillMode, oIdentifier As clRowIdentifier, Optional oControlData As Generic.Dictionary(Of String, Object) = Nothing)

        ' moDataPaneForm exists only after InitCF, so the first Fill builds it before filling.
        If Not mbCFLoaded Then
            InitCF()
        End If

        moDataPaneForm.Fill(oIdentifier, True)

    End Sub

    Public Overloads Sub [Save](Optional bIgnoreCurrentDataBlockData As Boolean = False, Optional oSaveSession As clDataBlock.clSaveSession = Nothing)
        moDataPaneForm.Save(bIgnoreCurrentDataBlockData, oSaveSession)

        ' After the pane saves, a row still marked as prepared for adding is fetched again from
        ' the block with both flags set, and it replaces SelectedRow.
        If SelectedRow.Status = clRowData.enRowStatus.enPreparedForAdding Then
            SelectedRow = CurrentDatablock.GetRow(SelectedRow, True, True)
        End If

    End Sub

    Private Sub moDataPaneForm_EA_Changed(Sender As Object, e As clRowData.clFieldData) Handles moDataPaneForm.EA_Changed
        ' Passes the pane's field data through unchanged, with this control as the sender.
        RaiseChanged(Me, e)
    End Sub

End Class

End Namespace
