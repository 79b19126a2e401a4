''' <summary>
''' Combo box filter item: the control is created once, and its Tag carries the list name plus an
''' optional list filter. The selected key is stored per Name in the user settings. GetCondition
''' produces no condition when nothing is selected. Otherwise it produces either an equality test on
''' FilterField or a parsed SubQuery template with the key filled in. GetControl must be called
''' first, since the other members cast mControl directly.
''' </summary>
Public Class clMultiRowControlFilterItemComboBox
    Inherits clMultiRowControlFilterItem

    Private mbUseForAddNew As Boolean

    Public Property List As String
    Public Property ListFilter As String
    Public Property SubQuery As String

    Public Overrides ReadOnly Property NeedsLabel As Boolean
        Get
            Return mdTools.IsNotEmpty(Text)
        End Get
    End Property

    Public Overrides Property UseForAddNew As Boolean
        Get
            ' A SubQuery makes the item unusable for add-new, since its condition is not a plain
            ' field value.
            Return mbUseForAddNew AndAlso mdTools.IsEmpty(SubQuery)
        End Get
        Set(value As Boolean)
            mbUseForAddNew = value
        End Set
    End Property

    Public Overrides Function GetControl() As Control

        If mControl Is Nothing Then
            mControl = New ucCustomFormComboBox
            DirectCast(mControl, ucCustomFormComboBox).UnselectEnabled = True
            ' The Tag is List, followed by "|listfilter," and a filter part when ListFilter is
            ' set. If ListFilter starts with "listfilter," (case-insensitive), its text after
            ' those 11 characters is used; otherwise List itself is used. For example, List
            ' "Status" with ListFilter "listfilter,Active" gives "Status|listfilter,Active", and
            ' with ListFilter "x" gives "Status|listfilter,Status".
            mControl.Tag = List & If(mdTools.IsNotEmpty(ListFilter), "|listfilter," & If(ListFilter.StartsWithCI("listfilter,"), ListFilter.Substring(11), List), "")
            ' Widens the control to one and a half times its default width, rounded to an integer,
            ' and keeps its height.
            mControl.Size = New Size(CInt(mControl.Width * 1.5), mControl.Height)
            AddHandler DirectCast(mControl, ucCustomFormComboBox).SelectedIndexChanged, AddressOf NotifyChange
        End If
        Return mControl

    End Function
    Public Overrides Function GetControlValue() As Object

        Return DirectCast(mControl, ucCustomFormComboBox).SelectedKey

    End Function
    Public Overrides Sub SetControlValue(strValue As String)

        If Not mdTools.IsEmpty(strValue) Then
            DirectCast(mControl, ucCustomFormComboBox).SelectedKey = strValue
        End If

    End Sub
    Friend Overrides Sub SetUserValueToControl()

        If mdTools.IsNotEmpty(Name) Then
            DirectCast(mControl, ucCustomFormComboBox).SelectedKey = mdGlobals.User(MultiRowControlFilterPrefix & Name)
        End If

    End Sub
    Friend Overrides Sub SetUserValue()

        If mdTools.IsNotEmpty(Name) Then
            mdGlobals.User(MultiRowControlFilterPrefix & Name) = mdTypes.MakeText(GetControlValue())
        End If

    End Sub
    Public Overrides Function GetCondition() As ISQL

        Dim oCondition As ISQL
        ' With no selected key the result is Nothing, so callers must accept a missing condition
        ' for this item.
        If mdTools.IsEmpty(DirectCast(mControl, ucCustomFormComboBox).SelectedKey) Then
            oCondition = Nothing
        ElseIf mdTools.IsEmpty(SubQuery) Then
            oCondition = New clSQLQueryNew.clCondition(mdGlobals.FieldMap(FilterField), New clRowData.clFieldData(FilterField, DirectCast(mControl, ucCustomFormComboBox).SelectedKey), mdPublicEnums.enClause_Operator.Clause_Equals)
        Else
            ' SubQuery acts as a template. Every "@Value" is replaced by the selected key with
            ' single quotes doubled, and the result is prefixed with FilterField and a comma
            ' before parsing. For example, the key O'Neil is inserted as O''Neil.
            Dim strWhere As String = FilterField & "," & SubQuery.Replace("@Value", DirectCast(mControl, ucCustomFormComboBox).SelectedKey.Replace("'", "''"))
            oCondition = New clSQLQueryNew.clConditionComplex(clDataEngine.ParseWhereClause(mdGlobals.SessionInfo.DataBlock, strWhere, Nothing, Nothing))
        End If
        Return oCondition

    End Function

End Class
