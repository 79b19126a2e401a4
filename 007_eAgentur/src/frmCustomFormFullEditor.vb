''' <summary>
''' Page of the custom form frame that edits the whole XML (field 91001) of the selected custom
''' form. The other editor pages derive from it and edit a part of that XML (layout, code).
''' A change goes into the data block's row when the page is left, so the next page shows it, and
''' is written to the database on Save.
''' </summary>
Public Class frmCustomFormFullEditor
    Inherits frmDataPaneForm

    Protected Const FIELD_XML As String = "91001"

    Private mbPendingSave As Boolean
    Private mbLoading As Boolean

    ''' <summary>
    ''' a designer-capable ctor
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Initialized = True
    End Sub

    Public Sub New(ctrDataExplorer As ucDataExplorer)
        MyBase.New(ctrDataExplorer)
        InitializeComponent()
        ctrCodeMax.Language = EditorLanguage
        AddHandler ctrCodeMax.ctrCodeEditor.ModifiedChanged, AddressOf OnEditorChanged
        Initialized = True
    End Sub

    Protected Overridable ReadOnly Property EditorLanguage As String
        Get
            Return "XML"
        End Get
    End Property

    ''' <summary>The part of the custom form that this page edits.</summary>
    Protected Overridable Function GetEditorText(oForm As clCustomForm) As String
        Return oForm.Xml
    End Function

    Protected Overridable Sub SetEditorText(oForm As clCustomForm, strText As String)
        oForm.Xml = strText
    End Sub

    ''' <summary>
    ''' Row of the custom form: the filled one, or the explorer's selection for an editor that a
    ''' page holds inside it (frmCustomFormWebFormCodeEditor).
    ''' </summary>
    Protected ReadOnly Property FormIdentifier As clRowIdentifier
        Get
            Return If(FillBase, mctrDataExplorer?.ActiveTab?.SelectedItem)
        End Get
    End Property

    ''' <summary>The custom form of the filled row, with the XML the data block holds now.</summary>
    Protected Function GetCurrentForm() As clCustomForm
        If FormIdentifier Is Nothing Then Return Nothing
        Dim oForm As New clCustomForm()
        oForm.Xml = DataBlock.GetRow(FormIdentifier, False).FieldData(FIELD_XML, Nothing).ValueString
        oForm.RowIdentifier = FormIdentifier
        Return oForm
    End Function

    Public Overrides Sub Fill(nMode As clDataBlock.enFillMode, oIdentifier As clRowIdentifier)
        MyBase.Fill(nMode, oIdentifier)
        mbPendingSave = False
        EnterPane()
    End Sub

    Public Overrides Sub EnterPane()
        Dim oForm As clCustomForm = GetCurrentForm()
        If oForm Is Nothing Then Return
        mbLoading = True
        Try
            ShowForm(oForm)
            ctrCodeMax.Modified = False
        Finally
            mbLoading = False
        End Try
    End Sub

    ''' <summary>Shows the form's part; pages with other controls override it.</summary>
    Protected Overridable Sub ShowForm(oForm As clCustomForm)
        ctrCodeMax.Text = GetEditorText(oForm)
    End Sub

    Public Overrides Sub LeavePane()
        If FormIdentifier Is Nothing OrElse Not IsModified() Then Return
        Dim oForm As clCustomForm = GetCurrentForm()
        TakeForm(oForm)
        DataBlock.GetRow(FormIdentifier, False).SetFieldDataFromUser(mdGlobals.FieldMap(FIELD_XML), oForm.Xml)
        ctrCodeMax.Modified = False
        mbPendingSave = True
    End Sub

    Protected Overridable Function IsModified() As Boolean
        Return ctrCodeMax.Modified
    End Function

    Protected Overridable Sub TakeForm(oForm As clCustomForm)
        SetEditorText(oForm, ctrCodeMax.Text)
    End Sub

    ''' <summary>
    ''' Writes the XML that the data block holds for the form; the record is read again first so
    ''' that the change is compared with the stored text.
    ''' </summary>
    Public Overrides Sub Save(Optional oSaveSession As clDataBlock.clSaveSession = Nothing)
        LeavePane()
        If Not mbPendingSave Then Return
        Dim strXml As String = DataBlock.GetRow(FormIdentifier, False).FieldData(FIELD_XML, Nothing).ValueString
        DataBlock.SaveForms(New Control() {}, FormIdentifier, {New clRowData.clFieldData(mdGlobals.FieldMap(FIELD_XML), strXml)}, True, oSaveSession)
        mbPendingSave = False
    End Sub

    ''' <summary>Replaces the form's XML by the shipped default form of that name.</summary>
    Public Sub RestoreDefault(strName As String)
        ctrCodeMax.Text = mdCustomForm.GetDefaultForm(strName)
        ctrCodeMax.Modified = True
        RaiseChanged(Me, New clRowData.clFieldData(mdGlobals.FieldMap(FIELD_XML), ctrCodeMax.Text))
    End Sub

    Protected Sub OnEditorChanged(sender As Object, e As EventArgs)
        If Not mbLoading AndAlso ctrCodeMax.Modified Then RaiseChanged(Me, New clRowData.clFieldData(mdGlobals.FieldMap(FIELD_XML), Nothing))
    End Sub
End Class
