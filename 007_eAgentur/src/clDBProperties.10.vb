' Provides the design-time helpers for clDBProperties settings. Generic enum converters turn a
' displayed string back into an enum value, and three concrete converters each expose a shared
' Instance. A modal property-grid editor opens the current E-Brief provider's account dialog.
' Marker attributes tag setting properties for synchronisation, deprecation, hiding or config
' management. Two interfaces describe how a setting reports its name, is initialised from a string
' or its default, and exposes its value as a string.
Option Strict On
Option Explicit On

Imports mimevel.common.Exceptions
Imports eAgentur.Net.BankTools
Imports System.Xml.Serialization
Imports eAgentur.Meldewesen
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Globalization
Imports System.Windows.Forms.Design


Partial Public Class clDBProperties

    Partial Friend Class clEnumPropertyConverter(Of T)
        Inherits PropertyConverter

        ''' <summary>
        ''' A string is compared with both the key text and the value text of each dict entry, so
        ''' either the enum name or its display text is accepted, and the first matching key is
        ''' returned. If nothing matches, First throws InvalidOperationException. Any non-string
        ''' input goes to the base converter.
        ''' </summary>
        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
            If TypeOf value Is String Then
                Dim strValue As String = value.ToString()
                Return dict.Where(Function(x) x.Key.ToString() = strValue OrElse x.Value.ToString() = strValue).Select(Function(x) x.Key).First()
            Else
                Return MyBase.ConvertFrom(context, culture, value)
            End If
        End Function
    End Class

    Friend Class clEnvironmentTypeConverter
        Inherits clEnumPropertyConverter(Of mdPublicEnums.enEnvironmentType)
        ''' <summary>
        ''' A single shared converter object that callers can reuse instead of creating one per
        ''' conversion.
        ''' </summary>
        Friend Shared Instance As New clEnvironmentTypeConverter
    End Class

    Friend Class clUploadLocalFileNotFoundBehaviourTypeConverter
        Inherits clEnumPropertyConverter(Of clSyncSystem.enUploadLocalFileNotFoundBehaviour)
        Friend Shared Instance As New clUploadLocalFileNotFoundBehaviourTypeConverter
    End Class

    Friend Class clSepaFormatTypeConverter
        Inherits clEnumPropertyConverter(Of clPaymentSEPA.enSepaFormat)
        Friend Shared Instance As New clSepaFormatTypeConverter
    End Class


#Region "clDB Tableproperty"
    ''' <summary>
    ''' Attribute um das Tabellenfeld anzugeben zu welchem die Konfiguration synchronisiert wird
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property)>
    Public Class WebSynchronizeAttribute
        Inherits Attribute
        ''' <summary>
        ''' This is True when the attribute is applied without an argument, because the constructor
        ''' parameter defaults to True.
        ''' </summary>
        Public ReadOnly Value As Boolean
        Public Sub New(Optional bValue As Boolean = True)
            Value = bValue
        End Sub
    End Class

    Public Class EBriefAccountEditor
        Inherits UITypeEditor

        Private editorService As IWindowsFormsEditorService = Nothing

        ''' <summary>
        ''' The editor service is fetched from the provider and kept in a field. The dialog opens
        ''' only when that service and clEBriefBase.Instance both exist; otherwise an error message
        ''' is shown. The incoming value is returned unchanged in every case, so the edited property
        ''' keeps its value and the dialog's work is not passed back through the result.
        ''' </summary>
        Public Overrides Function EditValue(context As ITypeDescriptorContext, provider As IServiceProvider, value As Object) As Object
            If provider IsNot Nothing Then
                editorService = DirectCast(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)
            End If
            If editorService IsNot Nothing AndAlso clEBriefBase.Instance IsNot Nothing Then
                Dim frmAccountConfig As Form = clEBriefBase.Instance.GetAccountConfigDialog()
                editorService.ShowDialog(frmAccountConfig)
            Else
                mdTools.ShowError(mdGlobals._T("Der Aktuelle E-Brief-Anbieter ist nicht konfigurierbar", Nothing))
            End If
            Return value
        End Function

        ''' <summary>
        ''' Modal style makes the property grid show a button that calls EditValue to open its
        ''' dialog.
        ''' </summary>
        Public Overrides Function GetEditStyle(context As ITypeDescriptorContext) As UITypeEditorEditStyle
            Return UITypeEditorEditStyle.Modal
        End Function

        Public Overrides Function GetPaintValueSupported(context As ITypeDescriptorContext) As Boolean
            Return False
        End Function
    End Class

    ''' <summary>Attribut welches eine Einstellung als veraltet markiert. Einstellungen mit diesem Attribut werden in der Konfigurationsverwaltung nicht gezeigt</summary>
    <AttributeUsage(AttributeTargets.Property)>
    Friend Class DeprecatedSetting
        Inherits Attribute
        ''' <summary>
        ''' Always returns True, so the attribute's presence alone marks the setting and this method
        ''' adds no condition.
        ''' </summary>
        Public Function IsDeprecated() As Boolean
            Return True
        End Function
    End Class

    ''' <summary>Attribut welches eine Einstellung als versteckt markiert. Einstellungen mit diesem Attribut werden in der Konfigurationsverwaltung nicht gezeigt</summary>
    <AttributeUsage(AttributeTargets.Property)>
    Friend Class HiddenSetting
        Inherits Attribute
    End Class

    ''' <summary>Attribut das zeigt, ob eine Einstellung in der Konfigurationsverwaltung mit configManagement READ übernommen und angezeigt wird</summary>
    <AttributeUsage(AttributeTargets.Property)>
    Friend Class ConfigmanagementSetting
        Inherits Attribute

        Public Function IsConfigManagementSetting() As Boolean
            Return True
        End Function
    End Class
#End Region

    ''' <summary>
    ''' Lets a setting report its name and be initialised either from a stored string or with its
    ''' default value.
    ''' </summary>
    Friend Interface IDBPropertyInit
        Function GetName() As String
        Sub Init(strValue As String)
        Sub InitWithDefault()
    End Interface

    Public Interface IPropertyStringValueAccessor
        Property StringValue As String
    End Interface
End Class
