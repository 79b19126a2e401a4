' Presents a field map entry as a PropertyInfo, so that an extra field can be bound like a
' property. GetValue and SetValue find the row through GetRow and then read or write the field in
' that row. Objects that yield no row read as Nothing, and writes to them are ignored. The
' metadata members return empty arrays, Nothing or False, because no real property or accessor
' exists behind this field.
Imports System.Globalization
Imports System.Reflection

''' <summary>
''' Ein Feld der Feldmap (Zusatzfelder xx5xx), das keine Eigenschaft der Klasse ist, als Eigenschaft:
''' gelesen und geschrieben wird es in der Zeile des Objekts (clRowObjectsBase.Row) oder in der Zeile selbst
''' (clMasterDetailRow). So kann es in Grids und Spaltenkonfigurationen wie eine Eigenschaft gebunden werden.
''' </summary>
Public Class clRowDataGetterPropertyInfo
    Inherits PropertyInfo

    Private ReadOnly moField As mdFieldmap.FieldMap.Entry

    Public Sub New(ByVal oField As mdFieldmap.FieldMap.Entry)
        moField = oField
    End Sub

    Public ReadOnly Property Field As mdFieldmap.FieldMap.Entry
        Get
            Return moField
        End Get
    End Property

    ''' <summary>
    ''' clRowObjectsBase is tested first, and its Row is returned even when it is Nothing. Any
    ''' object other than a clRowData also yields Nothing.
    ''' </summary>
    Private Shared Function GetRow(ByVal component As Object) As clRowData
        If TypeOf component Is clRowObjectsBase Then Return DirectCast(component, clRowObjectsBase).Row
        Return TryCast(component, clRowData)
    End Function

    Public Overrides ReadOnly Property Name As String
        Get
            ' Falls back to FieldID when RealFieldName is empty, so a field without a real name is
            ' bound under its id.
            Return If(String.IsNullOrEmpty(moField.RealFieldName), moField.FieldID, moField.RealFieldName)
        End Get
    End Property

    Public Overrides ReadOnly Property PropertyType As Type
        Get
            Return moField.DotNetType
        End Get
    End Property

    ''' <summary>
    ''' Both the declaring type and the reflected type report clRowData, even when the bound object
    ''' is a clRowObjectsBase.
    ''' </summary>
    Public Overrides ReadOnly Property DeclaringType As Type
        Get
            Return GetType(clRowData)
        End Get
    End Property

    Public Overrides ReadOnly Property ReflectedType As Type
        Get
            Return GetType(clRowData)
        End Get
    End Property

    Public Overrides ReadOnly Property Attributes As PropertyAttributes
        Get
            Return PropertyAttributes.None
        End Get
    End Property

    Public Overrides ReadOnly Property CanRead As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property CanWrite As Boolean
        Get
            ' Calculated fields are read-only here. SetValue does not test CanWrite itself, so
            ' binding code must honour this flag.
            Return Not moField.IsCalculatedField
        End Get
    End Property

    Public Overrides Function GetValue(obj As Object, invokeAttr As BindingFlags, binder As Binder, index() As Object, culture As CultureInfo) As Object
        Dim oRow As clRowData = GetRow(obj)
        If oRow Is Nothing Then Return Nothing
        ' The value is read through the entry itself, not through its name.
        Return oRow.FieldData(moField).Value
    End Function

    Public Overrides Sub SetValue(obj As Object, value As Object, invokeAttr As BindingFlags, binder As Binder, index() As Object, culture As CultureInfo)
        Dim oRow As clRowData = GetRow(obj)
        If oRow IsNot Nothing Then oRow.SetFieldData(moField, value)
    End Sub

    Public Overrides Function GetIndexParameters() As ParameterInfo()
        Return New ParameterInfo() {}
    End Function

    Public Overrides Function GetAccessors(nonPublic As Boolean) As MethodInfo()
        Return New MethodInfo() {}
    End Function

    ''' <summary>
    ''' There are no accessor methods. Callers that need the getter get Nothing here and must use
    ''' GetValue instead.
    ''' </summary>
    Public Overrides Function GetGetMethod(nonPublic As Boolean) As MethodInfo
        Return Nothing
    End Function

    Public Overrides Function GetSetMethod(nonPublic As Boolean) As MethodInfo
        Return Nothing
    End Function

    Public Overrides Function GetCustomAttributes(inherit As Boolean) As Object()
        Return New Object() {}
    End Function

    Public Overrides Function GetCustomAttributes(attributeType As Type, inherit As Boolean) As Object()
        Return New Object() {}
    End Function

    Public Overrides Function IsDefined(attributeType As Type, inherit As Boolean) As Boolean
        Return False
    End Function
End Class
