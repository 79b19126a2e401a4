''' <summary>
''' Wraps one ucMasterDetail control as a data-pane window, configured entirely from the constructor
''' arguments. The where and active clauses pass through mdDeEncode.Decode first. The custom form is
''' initialized immediately unless lazy form loading is requested. Save is forwarded to the control
''' through ICustomFormRelatedSavable. A read-only mode given at construction locks ReadOnly, so
''' later assignments are ignored.
''' </summary>
Public Class frmMasterDetail
  Inherits frmDataPaneForm
  Implements ICustomFormRelatedSavable


  Private mctrMasterDetail As ucMasterDetail
  Private mbLazyInitMasterDetailControl As Boolean = False

  Public Sub New(ctrDataExplorer As ucDataExplorer, strCaption As String, strCustomForm As String, strTableID As String,
                 strListFields As String, strSortFields As String, strWhereClause As String, strLinkTableID As String,
                 strConstantValues As String, bShowWholeTable As Boolean, bReadOnlyMode As Boolean, bAllowAddNew As Boolean,
                 bAllowDelete As Boolean, lMode As ucMasterDetail.enMasterDetailMode, bEnableLazyFormLoading As Boolean,
                 nMaxRows As Integer, strActiveClause As String, nQueryLimit As Integer, arrFilterOptions As clMultiRowControlFilterItem(),
                 ColumnConfig As String, ColumnsName As String)

    MyBase.New(ctrDataExplorer)

    Text = strCaption
    Me.Name = TypeName(Me)
    Me.MinimumSize = New Size(100, 100)
    Me.Initialized = True

    mctrMasterDetail = New ucMasterDetail(DataBlock)
    SuspendLayout()
    ' The control is loaded into the window before any of its properties are assigned.
    mctrMasterDetail.LoadAsSubControl(Me, True)
    ResumeLayout(True)

    mctrMasterDetail.CustomForm = strCustomForm
    mctrMasterDetail.TableID = strTableID
    mctrMasterDetail.LinkTableID = strLinkTableID
    mctrMasterDetail.ListFields = strListFields
    mctrMasterDetail.SortFields = strSortFields
    mctrMasterDetail.ActiveClause = mdDeEncode.Decode(strActiveClause)
    mctrMasterDetail.WhereClause = mdDeEncode.Decode(strWhereClause)
    mctrMasterDetail.QueryLimit = nQueryLimit
    mctrMasterDetail.ConstantValues = strConstantValues
    mctrMasterDetail.ShowWholeTable = bShowWholeTable
    mctrMasterDetail.AllowAddnew = bAllowAddNew
    mctrMasterDetail.AllowDelete = bAllowDelete
    ' When true, the ReadOnly setter ignores every later change; when false, ReadOnly and
    ' ReadOnlyMode change together.
    mbInitializedReadOnly = bReadOnlyMode 'daf geht beides nicht, readonly ist der master und soll alles disablen. readonlymode kann geändert werden und soll übergeben werden
    mctrMasterDetail.ReadOnlyMode = bReadOnlyMode
    mctrMasterDetail.Mode = lMode
    mctrMasterDetail.MaxRows = nMaxRows
    ' AllowAddnew/AllowDelete and these initialized copies are all set from the same two
    ' arguments.
    mctrMasterDetail.InitializedAllowAddNew = bAllowAddNew
    mctrMasterDetail.InitializedAllowDelete = bAllowDelete
    mctrMasterDetail.FilterOptions = arrFilterOptions
    mctrMasterDetail.ColumnConfig = ColumnConfig
    mctrMasterDetail.ColumnsName = ColumnsName
    ' With lazy form loading, InitCF is not called anywhere in this class.
    If Not bEnableLazyFormLoading Then
      mctrMasterDetail.InitCF()
    End If
    RegisterEvents(mctrMasterDetail)

  End Sub

  ''' <summary>
  ''' Declared Overloads rather than Overrides, so it is reached through a frmMasterDetail or
  ''' ICustomFormRelatedSavable reference; a call through a frmDataPaneForm reference runs the base
  ''' Save.
  ''' </summary>
  Public Overloads Sub Save(Optional oSaveSession As clDataBlock.clSaveSession = Nothing) Implements ICustomFormRelatedSavable.Save
    mctrMasterDetail.Save(oSaveSession)
  End Sub

  Friend ReadOnly Property CustomForm As String
    Get
      Return mctrMasterDetail.CustomForm
    End Get
  End Property

  Public ReadOnly Property MasterDetail As ucMasterDetail
    Get
      Return mctrMasterDetail
    End Get
  End Property

  Public Overrides Property [ReadOnly] As Boolean
    Get
      Return MyBase.ReadOnly
    End Get
    Set(value As Boolean)
      ' Example: built with bReadOnlyMode True, setting ReadOnly to False leaves both flags
      ' unchanged.
      If Not mbInitializedReadOnly Then
        MyBase.ReadOnly = value
        mctrMasterDetail.ReadOnlyMode = value
      End If
    End Set
  End Property
End Class
