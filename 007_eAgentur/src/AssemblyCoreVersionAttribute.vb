''' <summary>
''' Defines the minimum version of the eAgenturNET Version that is required to run this assembly
''' </summary>
<AttributeUsage(AttributeTargets.Assembly, Inherited:=False)>
Public NotInheritable Class AssemblyCoreVersionAttribute
    Inherits Attribute

    Private _Version As String
    Public ReadOnly Property Version As String
        Get
            Return _Version
        End Get
    End Property

    Public Sub New(version As String)
        _Version = version
    End Sub
End Class
