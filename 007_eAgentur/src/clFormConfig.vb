''' <summary>
''' Holds the XML layout configuration of one form, keyed by a name derived from the form. The
''' constructors either take an element directly or load the stored custom form under that name and
''' keep the first element of its parsed XML. GetConfig then looks up named descendants of that
''' element.
''' </summary>
Public Class clFormConfig

    Private mConfig As XElement = Nothing
    Public ConfigurationName As String = ""

    Public Sub New(oConfig As XElement, oFrm As clFormWrapper)
        SetConfigurationName(oFrm)
        mConfig = oConfig
    End Sub

    Public Sub New(Datablock As clDataBlock, oFrm As clFormWrapper)
        SetConfigurationName(oFrm)

        ' The name has to be set first, because GetCustomForm looks the stored XML up by it.
        Dim oXML As XDocument = XDocument.Parse(GetCustomForm(Datablock, ConfigurationName).XML)
        mConfig = oXML.Elements.First

    End Sub

    Public Sub New(Datablock As clDataBlock, strConfigName As String)
        ConfigurationName = strConfigName

        Dim oXML As XDocument = XDocument.Parse(GetCustomForm(Datablock, ConfigurationName).XML)
        mConfig = oXML.Elements.First
    End Sub

    ''' <summary>
    ''' Example: a form of type frmKunde gives "Config_Kunde". A custom form named "My_Form" gives
    ''' "Config_MyForm". A custom name that itself starts with "frm" also loses those three letters.
    ''' </summary>
    Public Sub SetConfigurationName(oFrm As clFormWrapper)
        ConfigurationName = CType(oFrm.Form, Object).GetType().Name
        If ConfigurationName = "frmCustomForm" Then
            'Bei eigenen Formularen hängt das Layout auch vom Namen des Formulars ab
            ConfigurationName = CType(CType(oFrm, frmCustomForm).CustomForm, Control).Name.Replace("_", "")
        End If

        If ConfigurationName = "frmCustomFormDialog" Then
            'Bei eigenen Formularen hängt das Layout auch vom Namen des Formulars ab
            ConfigurationName = CType(oFrm, frmCustomFormDialog).moCF.CustomFormName.Replace("_", "")
        End If

        If ConfigurationName = "frmCustomFormPreview" Then
            'Bei eigenen Formularen hängt das Layout auch vom Namen des Formulars ab
            Dim strTable = CType(oFrm, frmCustomFormPreview).DataPane.DataExplorer.ActiveTab.SelectedItem.Key.Replace("_", "")
            ConfigurationName = strTable
        End If

        If ConfigurationName.StartsWithCI("frm") Then
            ConfigurationName = ConfigurationName.Substring(3)
        End If

        ConfigurationName = "Config_" + ConfigurationName

    End Sub

    Public Function GetConfig(strName As String) As XElement
        Dim oRes As XElement

        Try
            ' When First throws, the error is logged with the requested name and Nothing is
            ' returned, so callers must check for Nothing.
            oRes = First(mConfig.Descendants(strName))
        Catch ex As Exception
            LogException($"clFormConfig.GetConfig(""{strName}"")", ex)
            Return Nothing
        End Try

        Return oRes
    End Function

    Public ReadOnly Property All As XElement
        Get
            Return mConfig
        End Get
    End Property

End Class
