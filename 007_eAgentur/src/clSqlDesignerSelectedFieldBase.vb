' Holds the state shared by every field chosen in the SQL designer: sort direction and priority,
' aggregate function, group-by flag, custom label and column display settings. Concrete subclasses
' build the SQL, the XML and the UI control. They call the protected helpers to handle the common
' part: LoadBaseFromXml and AddBasePropertiesToXml for saved designer state, and
' AddBaseColumnConfiguration and ApplyBaseColumnConfiguration for column attributes. Changes that
' other objects react to are announced through events. Picking a free sort priority is left to
' whoever listens to RequestNextFreeSortPriority.
Imports System.Xml.Linq

Public MustInherit Class clSqlDesignerSelectedFieldBase

    ''' <summary>
    ''' Members are stored in XML by name and parsed back by name, so renaming one makes saved
    ''' designs unreadable; ASC and DESC also match the SQL keywords.
    ''' </summary>
    Public Enum SortStatus
        NONE
        ASC
        DESC
    End Enum

    ''' <summary>
    ''' The member name itself becomes the SQL function in WrapSelectedAggregationFunction, so SUM
    ''' produces SUM(...). Names must stay valid SQL aggregates and match previously saved XML.
    ''' </summary>
    Public Enum AggregateFunktion
        NONE
        COUNT
        AVG
        SUM
        MIN
        MAX
    End Enum

    'Variables for saving into XML
    Friend Const SAVE_SORT = "Sort"
    ''' <summary>
    ''' These element names are shared by LoadBaseFromXml and AddBasePropertiesToXml; changing one
    ''' breaks reading of earlier saved values.
    ''' </summary>
    Friend Const SAVE_IN_COLLECTION = "IsInCollection"
    Friend Const SAVE_SORTPRIORITY = "SortPriority"
    Friend Const SAVE_GROUP_BY = "GroupBy"
    Friend Const SAVE_AGGREGATE = "Aggregate"
    Friend Const SAVE_COLUMN_NAME = "ColumnName"

    Public Event AggregationFunctionChanged()
    ''' <summary>
    ''' GroupByStateChanged fires only when group-by is switched on, while the UI variant fires on
    ''' every change.
    ''' </summary>
    Public Event GroupByStateChanged(sender As clSqlDesignerSelectedFieldBase, e As EventArgs)
    'zweites GroupByStateChanged, da es sonst Probleme mit MVVM gibt
    Public Event GroupByStateChangedUI(sender As clSqlDesignerSelectedFieldBase, e As EventArgs)
    ''' <summary>
    ''' Passes the field itself so the listener can assign the priority through SetSortPriority.
    ''' </summary>
    Public Event RequestNextFreeSortPriority(sender As clSqlDesignerSelectedFieldBase)
    Public Event VisibleInColumnStatusChanged()
    Public Event CustomizedColumnNameChanged()

    ''' <summary>
    ''' The setter raises VisibleInColumnStatusChanged on every assignment, even when the value does
    ''' not change.
    ''' </summary>
    Friend Property VisibleInColumn As Boolean
        Get
            Return bColumnVisible
        End Get
        Set
            bColumnVisible = Value
            RaiseEvent VisibleInColumnStatusChanged()
        End Set
    End Property

    Protected eSortStatus As SortStatus = SortStatus.NONE
    Protected eAggreagateFunction As AggregateFunktion = AggregateFunktion.NONE

    Protected strCustomizedColumnName As String = ""
    Protected sortPriority As Integer = 0
    Protected bIsGroupBy As Boolean = False

    Private mstrColumnFormat As String = ""
    Private columnWidth As Integer = 100
    Private bColumnVisible As Boolean = True

    Friend MustOverride Sub LoadFromXml(xmlSelectedField As XElement)
    Friend MustOverride Function GetSql() As String
    Friend MustOverride Function GetAsXml() As XElement
    Friend MustOverride Function CreateControl(mbShowSqlName As Boolean) As ISqlSelectedField
    Friend MustOverride Function GetSqlName(withTableAlias As Boolean) As String
    Friend MustOverride Function GetColumnName() As String
    Friend MustOverride Function GetColumnConfiguration(Optional force As Boolean = False) As XElement
    Friend MustOverride Sub ApplyColumnConfiguration(ColumnConfiguration As XElement)

    ''' <summary>
    ''' FriendlyName and Format are written only when non-empty, while Width and Visible are always
    ''' written. A missing FriendlyName therefore means no custom label when the configuration is
    ''' applied again. Returns the same element for chaining.
    ''' </summary>
    Protected Function AddBaseColumnConfiguration(columnConf As XElement) As XElement
        columnConf.SetAttributeValue("Name", GetColumnName())
        If Not String.IsNullOrEmpty(GetCustomizedColumnName()) Then
            columnConf.SetAttributeValue("FriendlyName", GetCustomizedColumnName())
        End If
        If Not String.IsNullOrEmpty(mstrColumnFormat) Then
            columnConf.SetAttributeValue("Format", mstrColumnFormat)
        End If
        columnConf.SetAttributeValue("Width", columnWidth)
        columnConf.SetAttributeValue("Visible", bColumnVisible)
        Return columnConf
    End Function

    Protected Sub ApplyBaseColumnConfiguration(ColumnConfiguration As XElement)

        'Customize Columnname (Label)
        If ColumnConfiguration.Attribute("FriendlyName") Is Nothing Then
            ' A configuration without FriendlyName clears any custom label.
            SetCustomizedColumnName("")
            RaiseEvent CustomizedColumnNameChanged()
        ElseIf GetColumnName() <> ColumnConfiguration.Attribute("FriendlyName").Value Then
            SetCustomizedColumnName(ColumnConfiguration.Attribute("FriendlyName").Value)
            RaiseEvent CustomizedColumnNameChanged()
        End If

        'Set Column Format
        If Not ColumnConfiguration.Attribute("Format") Is Nothing Then
            ' Without a Format attribute the previous format is kept, unlike the label.
            mstrColumnFormat = ColumnConfiguration.Attribute("Format").Value
        End If

        'Set Cloumn Width
        If Not ColumnConfiguration.Attribute("Width") Is Nothing Then
            ' Integer.Parse throws if the stored width is not a whole number.
            columnWidth = Integer.Parse(ColumnConfiguration.Attribute("Width").Value)
        End If

        'Set Column Visible
        If Not ColumnConfiguration.Attribute("Visible") Is Nothing Then
            ' Goes through the property so listeners are notified; Boolean.Parse accepts the
            ' "true"/"false" text that SetAttributeValue writes for a Boolean.
            Me.VisibleInColumn = Boolean.Parse(ColumnConfiguration.Attribute("Visible").Value)
        End If
    End Sub

    Friend Sub SetAggregateFunction(aFunction As AggregateFunktion)
        eAggreagateFunction = aFunction
        RaiseEvent AggregationFunctionChanged()
    End Sub

    Friend Function GetAggregateFunction() As AggregateFunktion
        Return eAggreagateFunction
    End Function

    Friend Sub SetSortStatus(sortStatus As SortStatus)
        eSortStatus = sortStatus
    End Sub

    Friend Function GetSortStatus() As SortStatus
        Return eSortStatus
    End Function

    Friend Sub SetSortPriority(sortPriority As Integer)
        Me.sortPriority = sortPriority
    End Sub

    ''' <summary>
    ''' Sets nothing itself; if no handler is attached the priority stays as it was.
    ''' </summary>
    Friend Sub SetNextFreeSortPriority()
        RaiseEvent RequestNextFreeSortPriority(Me)
    End Sub
    Friend Function GetSortPriority() As Integer
        Return sortPriority
    End Function

    Friend Function IsGroupBy() As Boolean
        Return bIsGroupBy
    End Function

    ''' <summary>
    ''' Switching group-by off therefore reaches only GroupByStateChangedUI listeners.
    ''' </summary>
    Friend Sub SetGroupByStatus(groupByStatus As Boolean)
        bIsGroupBy = groupByStatus
        If groupByStatus Then
            RaiseEvent GroupByStateChanged(Me, Nothing)
        End If
        RaiseEvent GroupByStateChangedUI(Me, Nothing)
    End Sub

    Friend Function GetCustomizedColumnName() As String
        Return strCustomizedColumnName
    End Function

    Friend Sub SetCustomizedColumnName(strCustomizedColumnName As String)
        Me.strCustomizedColumnName = strCustomizedColumnName
    End Sub

    Friend Function GetSelectedAggregateFunctionAsSql() As String
        ' Returns the member name, for example "AVG"; with no aggregate it returns "NONE", which
        ' is also what gets saved.
        Return [Enum].GetName(eAggreagateFunction.GetType, eAggreagateFunction)
    End Function

    Friend Function GetAggregateFunctionAsEnum(strAggregateFunction As String) As AggregateFunktion
        If mdTools.IsEmpty(strAggregateFunction) Then
            Return AggregateFunktion.NONE
        End If
        ' Enum.Parse is case-sensitive by default and throws on a name that is not a member.
        Return CType([Enum].Parse(GetType(AggregateFunktion), strAggregateFunction), AggregateFunktion)
    End Function

    Friend Function GetSelectedSortStatusAsSql() As String
        Return [Enum].GetName(eSortStatus.GetType, eSortStatus)
    End Function
    Friend Function GetSortStatusAsEnum(strSortStatus As String) As SortStatus
        If mdTools.IsEmpty(strSortStatus) Then
            Return SortStatus.NONE
        End If
        Return CType([Enum].Parse(GetType(SortStatus), strSortStatus), SortStatus)
    End Function

    Protected Function WrapSelectedAggregationFunction(strSql As String) As String
        ' With no aggregate the expression passes through unchanged; otherwise COUNT and "t.Id"
        ' give "COUNT(t.Id)".
        If eAggreagateFunction = AggregateFunktion.NONE Then
            Return strSql
        End If
        WrapSelectedAggregationFunction = GetSelectedAggregateFunctionAsSql() & "(" & strSql & ")"
    End Function

    Protected Sub LoadBaseFromXml(xBase As XElement)
        ' ColumnName must exist, because .Value on a missing element throws. The other elements
        ' use ?. so a missing one passes Nothing on instead of failing here.
        strCustomizedColumnName = xBase.Element(SAVE_COLUMN_NAME).Value
        eAggreagateFunction = Me.GetAggregateFunctionAsEnum(xBase.Element(SAVE_AGGREGATE)?.Value)
        eSortStatus = Me.GetSortStatusAsEnum(xBase.Element(SAVE_SORT)?.Value)
        ' A missing SortPriority element means priority 0.
        If xBase.Element(SAVE_SORTPRIORITY) Is Nothing Then
            sortPriority = 0
        Else
            sortPriority = Integer.Parse(xBase.Element(SAVE_SORTPRIORITY).Value)
        End If
        bIsGroupBy = mdTypes.MakeBool(xBase.Element(SAVE_GROUP_BY)?.Value)
    End Sub

    Protected Function AddBasePropertiesToXml(xElement As XElement) As XElement
        ' Element order does not matter, since LoadBaseFromXml looks each one up by name; enums
        ' are stored as names so the parse helpers can read them back.
        xElement.Add(New XElement(SAVE_AGGREGATE, GetSelectedAggregateFunctionAsSql()))
        xElement.Add(New XElement(SAVE_GROUP_BY, bIsGroupBy))
        xElement.Add(New XElement(SAVE_SORTPRIORITY, sortPriority))
        xElement.Add(New XElement(SAVE_SORT, GetSelectedSortStatusAsSql()))
        xElement.Add(New XElement(SAVE_COLUMN_NAME, strCustomizedColumnName))
        Return xElement
    End Function

End Class
