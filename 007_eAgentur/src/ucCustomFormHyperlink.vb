' Wraps a LinkLabel as a custom form control whose Data and Caption both read and write the link
' text; writes to Data are converted through mdTypes.MakeText. Its name is kept in a
' clCustomFormControlExtension and exposed through ControlName. IsEmpty reports an empty text, so
' fill code can tell whether the link already has a value.
#If TARGET_DB <> "" Then
Imports mimevel
Imports mimevel.common.csharp
Imports System.ComponentModel
Imports System.Windows.Forms

Public Class ucCustomFormHyperlink
	Inherits LinkLabel
	Implements ICustomFormControl

	Public ToolTipText As String
	Private moExtension As New clCustomFormControlExtension(Me)

	Public ReadOnly Property Extension() As clCustomFormControlExtension Implements ICustomFormControl.Extension
		Get
			Return moExtension
		End Get
	End Property


	Public Property Data() As Object Implements ICustomFormControl.Data
		Get
			Return Text
		End Get
		Set(ByVal Value As Object)
			Text = mdTypes.MakeText(Value)
		End Set
	End Property

	'wird benötigt um im Befüllungsprozess herauszufinden ob man in ein Control noch schreiben darf
	Public ReadOnly Property IsEmpty As Boolean
		Get
			Return String.IsNullOrEmpty(Text)
		End Get
	End Property

	Public Property Caption() As String
		Get
			Return Me.Text
		End Get
		Set(ByVal Value As String)
			' Unlike Data, Caption assigns the string unchanged.
			Me.Text = Value
		End Set
	End Property

	Public ReadOnly Property TypeName As String Implements ICustomFormControl.TypeName
		Get
			Return "Hyperlink"
		End Get
	End Property

	'wo erfolgt die konkretisierung, was der eigentliche Name bzw. Typ des Controls ist

	Public Property ControlName As String Implements ICustomFormControl.ControlName
		Get
			Return Extension.Name
		End Get
		Set(value As String)
			Extension.Name = value
		End Set
	End Property

	Public Overloads Sub SetFocus() Implements ICustomFormControl.SetFocus
		Me.Select()
	End Sub
End Class
#End If
