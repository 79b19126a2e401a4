''' <summary>
''' Checkbox filter item: it lazily builds a checkbox and stores its checked state in the user
''' settings under MultiRowControlFilterPrefix plus Name. It also turns that state into a query
''' condition. GetControl must run before the value, user-setting and condition methods, because
''' they cast mControl without a null check. When ConditionCheck or ConditionUnCheck is set, the
''' matching state parses that text as a where clause instead of comparing FilterField to a boolean.
''' Such an item is then no longer offered for add-new.
''' </summary>
Public Class clMultiRowControlFilterItemCheckBox
    Inherits clMultiRowControlFilterItem

    Private mbUseForAddNew As Boolean

    Public Property ConditionCheck As String
    Public Property ConditionUnCheck As String
    Public Property Checked As Boolean

    Public Overrides ReadOnly Property NeedsLabel As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Property UseForAddNew As Boolean
        Get
            ' Offered for add-new only when both custom conditions are empty, so the item maps to
            ' a plain boolean on FilterField. For example, setting only ConditionCheck already
            ' makes this return False.
            Return mbUseForAddNew AndAlso mdTools.IsEmpty(ConditionCheck) AndAlso mdTools.IsEmpty(ConditionUnCheck)
        End Get
        Set(value As Boolean)
            mbUseForAddNew = value
        End Set
    End Property

    Public Overrides Function GetControl() As Control

        If mControl Is Nothing Then
            mControl = New ucCustomFormCheckBox
            ' The width fits the caption text, measured in the control's font, plus a 20 pixel
            ' allowance.
            mControl.Width = TextRenderer.MeasureText(Text, mControl.Font).Width + 20
            mControl.Text = Text
            DirectCast(mControl, ucCustomFormCheckBox).Checked = Checked
            AddHandler DirectCast(mControl, ucCustomFormCheckBox).CheckedChanged, AddressOf NotifyChange
        End If
        Return mControl

    End Function
    Public Overrides Function GetControlValue() As Object

        Return DirectCast(mControl, ucCustomFormCheckBox).Checked

    End Function
    Public Overrides Sub SetControlValue(strValue As String)

        ' An empty string leaves the current checked state unchanged rather than unchecking the
        ' box.
        If Not mdTools.IsEmpty(strValue) Then
            DirectCast(mControl, ucCustomFormCheckBox).Checked = mdTypes.MakeBool(strValue)
        End If

    End Sub
    Friend Overrides Sub SetUserValueToControl()

        If mdTools.IsNotEmpty(Name) Then
            ' Reads the same key that SetUserValue writes, so saved and restored state stay paired
            ' per Name.
            DirectCast(mControl, ucCustomFormCheckBox).Checked = mdTypes.MakeBool(mdGlobals.User(MultiRowControlFilterPrefix & Name))
        End If

    End Sub
    Friend Overrides Sub SetUserValue()

        If mdTools.IsNotEmpty(Name) Then
            mdGlobals.User(MultiRowControlFilterPrefix & Name) = mdTypes.MakeText(GetControlValue())
        End If

    End Sub
    Public Overrides Function GetCondition() As ISQL

        Dim oCondition As ISQL
        ' There are four outcomes. Checked or unchecked each gives either FilterField equal to
        ' True or False, or the parsed custom clause when that state's condition text is set.
        If DirectCast(mControl, ucCustomFormCheckBox).Checked Then
            If mdTools.IsEmpty(ConditionCheck) Then
                oCondition = New clSQLQueryNew.clCondition(FilterField, True)
            Else
                oCondition = New clSQLQueryNew.clConditionComplex(clDataEngine.ParseWhereClause(mdGlobals.SessionInfo.DataBlock, ConditionCheck, Nothing, Nothing))
            End If
        ElseIf mdTools.IsEmpty(ConditionUnCheck) Then
            oCondition = New clSQLQueryNew.clCondition(FilterField, False)
        Else
            oCondition = New clSQLQueryNew.clConditionComplex(clDataEngine.ParseWhereClause(mdGlobals.SessionInfo.DataBlock, ConditionUnCheck, Nothing, Nothing))
        End If
        Return oCondition

    End Function

End Class
