''' <summary>
''' The web server settings (DB property WebServerSettings): one row per parameter of each
''' category and server name. Values show decrypted; on OK each is set again through its
''' setting, so password parameters are stored encrypted. A row with a new category or name adds
''' that setting.
''' </summary>
Public Class frmWebServerKonfigurationDialog
    Inherits frmManagedForm

    Private ReadOnly moSettings As clSettings.clWebSettings

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock, False)
        InitializeComponent()
        Initialized = True
        Text = _T("WebServer Einstellungen")
        moSettings = New clSettings.clWebSettings(Settings.DBProps.WebServerSettings.StringValue)
        If moSettings.colWebSettings Is Nothing Then moSettings.colWebSettings = New List(Of clSettings.clWebSetting)
        For Each oSetting In moSettings.colWebSettings
            oSetting.AddMissingParams()
            For Each oParam In oSetting.colSettings
                gridSettings.Rows.Add(oSetting.Category, oSetting.Name, oParam.Key, oSetting.GetSetting(oParam.Key))
            Next
        Next
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        For Each oRow As DataGridViewRow In gridSettings.Rows
            If oRow.IsNewRow OrElse IsEmpty(oRow.Cells(colKey.Index).Value) Then Continue For
            Dim strCategory As String = MakeText(oRow.Cells(colCategory.Index).Value)
            Dim strName As String = MakeText(oRow.Cells(colName.Index).Value)
            Dim oSetting = moSettings.colWebSettings.FirstOrDefault(Function(s) s.Category = strCategory AndAlso s.Name = strName)
            If oSetting Is Nothing Then
                oSetting = New clSettings.clWebSetting(strCategory) With {.Name = strName}
                moSettings.colWebSettings.Add(oSetting)
            End If
            oSetting.SetSetting(MakeText(oRow.Cells(colKey.Index).Value), MakeText(oRow.Cells(colValue.Index).Value))
        Next
        Settings.DBProps.WebServerSettings.Value = moSettings.GetXml()
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
