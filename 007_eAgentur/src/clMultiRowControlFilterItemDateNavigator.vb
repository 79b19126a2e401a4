''' <summary>
''' Date navigator filter item: it shows a term-based navigator and stores both its current term and
''' its FilterEnabled flag in the user settings under two keys per Name. The condition is a
''' starts-with comparison of FilterField against the term. GetControl has to run before the other
''' members, because they cast mControl without checking it.
''' </summary>
Public Class clMultiRowControlFilterItemDateNavigator
    Inherits clMultiRowControlFilterItem

    Public Overrides ReadOnly Property NeedsLabel As Boolean
        Get
            Return mdTools.IsNotEmpty(Text)
        End Get
    End Property

    Public Overrides Function GetControl() As Control

        If mControl Is Nothing Then
            mControl = New ucDateNavigator
            ' Starts at the navigator's minimum width.
            mControl.Width = mControl.MinimumSize.Width
            DirectCast(mControl, ucDateNavigator).RunsOnTerms = True
            DirectCast(mControl, ucDateNavigator).SlaveNavigator = Nothing
            DirectCast(mControl, ucDateNavigator).EnableInfinityButton = True
            ' The initial term is the current calculation term; a saved user value replaces it
            ' only when SetUserValueToControl runs.
            DirectCast(mControl, ucDateNavigator).CurrentTerm = mdGlobals.CurrentCalcTerm.Term
            DirectCast(mControl, ucDateNavigator).AllowIntervallChange = True
            DirectCast(mControl, ucDateNavigator).BackColor = SystemColors.Window
            AddHandler DirectCast(mControl, ucDateNavigator).Navigated, AddressOf NotifyChange
        End If
        Return mControl

    End Function
    Public Overrides Function GetControlValue() As Object

        Return DirectCast(mControl, ucDateNavigator).CurrentTerm

    End Function
    Public Overrides Sub SetControlValue(strValue As String)

        If Not mdTools.IsEmpty(strValue) Then
            DirectCast(mControl, ucDateNavigator).CurrentTerm = strValue
        End If

    End Sub
    Friend Overrides Sub SetUserValueToControl()

        If mdTools.IsNotEmpty(Name) Then
            DirectCast(mControl, ucDateNavigator).CurrentTerm = mdGlobals.User(MultiRowControlFilterPrefix & Name)
            ' The FilterEnabled flag is kept under the same key with the suffix "_Unlimited";
            ' SetUserValue writes exactly this pair.
            DirectCast(mControl, ucDateNavigator).FilterEnabled = mdTypes.MakeBool(mdGlobals.User(MultiRowControlFilterPrefix & Name & "_Unlimited"))
        End If

    End Sub
    Friend Overrides Sub SetUserValue()

        If mdTools.IsNotEmpty(Name) Then
            mdGlobals.User(MultiRowControlFilterPrefix & Name) = mdTypes.MakeText(GetControlValue())
            mdGlobals.User(MultiRowControlFilterPrefix & Name & "_Unlimited") = mdTypes.MakeText(DirectCast(mControl, ucDateNavigator).FilterEnabled)
        End If

    End Sub
    Public Overrides Function GetCondition() As ISQL

        Dim strTerm As String = String.Empty
        ' When FilterEnabled is off, strTerm stays empty and the condition is still returned, with
        ' an empty term instead of being dropped.
        If DirectCast(mControl, ucDateNavigator).FilterEnabled Then
            strTerm = DirectCast(mControl, ucDateNavigator).CurrentTerm
        End If
        Return New clSQLQueryNew.clCondition(mdGlobals.FieldMap(FilterField), New clRowData.clFieldData(FilterField, strTerm), mdPublicEnums.enClause_Operator.Clause_StartsWith)

    End Function

End Class
