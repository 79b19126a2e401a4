' Declares attribute types that mark properties and classes with data for grid columns, and
' interfaces for grid rows that carry a Checked flag. ColumnStyleAttribute holds the column
' settings; the other attributes carry no data and act only as markers.
Imports System.ComponentModel

Partial Public Module mdColumnStyle

#Region "Attributes"
	<AttributeUsage(AttributeTargets.Property)>
	Public Class ColumnStyleAttribute
		Inherits Attribute
		'Fields for DataGrid columns
		Public Property Tags As String
		Public Property FieldID As String
		Public Property FriendlyName As String
		Public Property Format As String
		Public Property SwapImage As String
		''' <summary>
		''' Default -1 matches the constructor's default for nWidth, so a width left out either way
		''' stays -1.
		''' </summary>
		Public Property Width As Integer = -1
		Public Property Frozen As Boolean = False
		Public Property DropDownWidth As Integer = -1
		Public Property AdditionalParameters As String
		Public Property Base As Object
		Public Property PropertyName As String
		Public Property DataType As Object
		Public Property CanWrite As Boolean = True
		''' <summary>
		''' Integer.MaxValue puts an attribute without an explicit Position after every set value
		''' when positions are sorted ascending.
		''' </summary>
		Public Property Position As Integer = Integer.MaxValue
		Public Property ColumnName As String
		Public Property AutoStyle As Boolean = True
		Public Property EnableCellOnClick As Boolean = False
		Public Property FireOnDoubleClick As Boolean = True
		Public Property Hyperlink As Boolean
		Public Property Action As Boolean = False

		Public Sub New()
			'Parameterlos
		End Sub

		''' <summary>
		''' Sets only four properties; the rest keep their initializers and can be given as named
		''' arguments where the attribute is applied.
		''' </summary>
		Sub New(
			Optional ByVal strFriendlyName As String = "",
			Optional ByVal strFormat As String = "",
			Optional ByVal nWidth As Integer = -1,
			Optional ByVal strAdditionalTag As String = "")

			FriendlyName = strFriendlyName
			Format = strFormat
			Width = nWidth
			AdditionalParameters = strAdditionalTag
		End Sub
	End Class

	<AttributeUsage(AttributeTargets.Property)>
	Public Class NoColumn
		Inherits Attribute
	End Class

	<AttributeUsage(AttributeTargets.Property)>
	Public Class SearchableAttribute
		Inherits Attribute
	End Class

	<AttributeUsage(AttributeTargets.Class)>
	Public Class OptInAttribute
		Inherits Attribute
	End Class


	''' <summary>
	''' An entry of a grid list that can be ticked in its check column.
	''' </summary>
	Public Interface ICheckableRow
		Property Checked As Boolean
	End Interface

	Public Interface ICheckableNotifyRow
		Inherits ICheckableRow
		Inherits INotifyPropertyChanged
		Sub SetCheckedWithoutEvent(bChecked As Boolean)
	End Interface
#End Region
End Module
