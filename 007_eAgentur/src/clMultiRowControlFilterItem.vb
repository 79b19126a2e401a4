' Defines the base type for one filter entry of a multi-row control. Subclasses create the input
' control, move values between the control and the user value, and build an ISQL condition from
' it. Value changes are reported to listeners through FilterItemChange, always with the item
' itself as sender.
Imports mimevel.common.mdTypes
Imports mimevel.common

Public MustInherit Class clMultiRowControlFilterItem
  Public Const MultiRowControlFilterPrefix = "MultiRowControlFilter_"

  Public MustOverride ReadOnly Property NeedsLabel As Boolean
  Public MustOverride Function GetControl() As Control
  Public Delegate Sub FilterItemChangeEventHandler(sender As clMultiRowControlFilterItem)
  Public Event FilterItemChange As FilterItemChangeEventHandler
  Public Property Name As String
  Public Property Text As String
  Public Property FilterField As String
  Public Overridable Property UseForAddNew As Boolean

  Public MustOverride Function GetControlValue() As Object
  Public MustOverride Sub SetControlValue(strValue As String)
  Public MustOverride Function GetCondition() As ISQL

  Protected mControl As Control


  ''' <summary>
  ''' This overload matches the EventHandler signature, so it can be attached directly to a
  ''' control's change events.
  ''' </summary>
  Protected Sub NotifyChange(sender As Object, e As EventArgs)
    RaiseEvent FilterItemChange(Me)
  End Sub

  Protected Sub NotifyChange(sender As Object)
    RaiseEvent FilterItemChange(Me)
  End Sub

  Friend MustOverride Sub SetUserValueToControl()
  Friend MustOverride Sub SetUserValue()

End Class
