' Base type for one condition in the SQL designer's WHERE list. It holds the condition's bracket
' level, negation flag and AND/OR combination operator, plus a link to a parent condition. Derived
' types build the SQL, XML and editing control, and call AddBasePropertiesToXml, LoadBaseFromXml
' and AddBasePropertiesToSql to handle this shared state. Setting a parent first marks that parent
' as having a child, which gives it AND if it had no operator. It then pulls this condition's
' bracket level down to at most one above the parent's level, and BracketLevelChanged fires
' whenever the level drops.
Imports System.Xml.Linq
Public MustInherit Class clSqlDesignerSelectedConditionBase

    ''' <summary>
    ''' XML element names; of these, only SAVE_BRACKET, SAVE_NEGATED and SAVE_COMBINATION are read
    ''' or written in this class.
    ''' </summary>
    Friend Const SAVE_WHERE = "Where"
    Friend Const SAVE_BRACKET = "Bracket"
    Friend Const SAVE_NEGATED = "Negated"
    Friend Const SAVE_INDEX_CONDITION_ELEMENT = "IndexConditionElement"
    Friend Const SAVE_INDEX_ADDITIONAL_FIELD_ELEMENT = "IndexAdditionalFieldElement"
    Friend Const SAVE_TEXT_ADDITIONAL_FIELD_ELEMENT = "TextAdditionalFieldElement"
    Friend Const SAVE_ADDITIONAL_FIELDS = "AdditionalFields"
    Friend Const SAVE_ADDITIONAL_FIELD = "AdditionalField"
    Friend Const SAVE_COMBINATION = "Combination"
    Friend Const SAVE_CONDITION = "Condition"
    Friend Const SAVE_CONDITION_VALUES = "ConditionValues"
    Friend Const SAVE_CONDITION_ORDER = "ConditionOrder"

    ''' <summary>
    ''' Nothing means no parent, and the bracket limits are then computed as if the parent level
    ''' were 0.
    ''' </summary>
    Private oParentCondition As clSqlDesignerSelectedConditionBase = Nothing
    Private bHasChild As Boolean = False
    ''' <summary>
    ''' Kept by SetBracketLevel in the range 0 to parent level + 1 for non-negative input;
    ''' LoadBaseFromXml assigns it without that limit.
    ''' </summary>
    Private bracketLevel As Integer = 0
    Private bIsNegated As Boolean = False

    Public Enum CombinationOperator
        NONE = 0
        [AND] = 1
        [OR] = 2
    End Enum
    Private combination As CombinationOperator = CombinationOperator.NONE

    Public Enum ValueType
        [STRING] = 0
        FIELDMAP_ENTRY = 1
        LOOKUP_ENTRY = 2
    End Enum

    Public Event BracketLevelChanged()

    Friend MustOverride Sub LoadFromXml(xmlSelectedWhere As XElement)

    Friend MustOverride Function GetSql() As String

    Friend MustOverride Function GetAsXml() As XElement

    Friend MustOverride Function CreateControl(mbShowSqlName As Boolean) As ISqlCondition

    Friend MustOverride Function IsValidCondition() As Boolean

    Friend Function HasChild() As Boolean
        Return bHasChild
    End Function

    Friend Sub SetHasChild(hasChild As Boolean)
        bHasChild = hasChild
        ' Only a NONE operator is changed, so an explicit OR or AND is kept. Once AND has been set
        ' here, a later SetHasChild(False) finds AND and leaves it.
        If combination = CombinationOperator.NONE Then
            If bHasChild Then
                SetCombinationOperator(CombinationOperator.AND)
            Else
                SetCombinationOperator(CombinationOperator.NONE)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The parent is marked first, and then AdjustBracketLevel reads the parent's level. Passing
    ''' Nothing clears the link but does not reset the old parent's child flag.
    ''' </summary>
    Friend Sub SetParentCondition(parentCondition As clSqlDesignerSelectedConditionBase)
        oParentCondition = parentCondition
        If Not parentCondition Is Nothing Then parentCondition.SetHasChild(True)
        AdjustBracketLevel()
    End Sub

    Friend Function GetParentCondition() As clSqlDesignerSelectedConditionBase
        Return oParentCondition
    End Function

    Friend Sub SetBracketLevel(bracketLevel As Integer)
        Dim oldBracketLevel As Integer = Me.bracketLevel
        Dim parentBracketLevel As Integer = 0

        If oParentCondition IsNot Nothing Then
            parentBracketLevel = oParentCondition.bracketLevel
        End If

        ' The Mod wraps the requested value into 0..parent+1. For example, with parent level 1,
        ' max is 3, so a request for 3 gives 0 and a request for 4 gives 1. A negative request
        ' stays negative, because VB Mod keeps the dividend's sign.
        Dim max As Integer = parentBracketLevel + 2
        Me.bracketLevel = bracketLevel Mod max

        ' The event fires only on a decrease, for example when a wrap from 2 gives 0.
        If oldBracketLevel > Me.bracketLevel Then
            RaiseEvent BracketLevelChanged()
        End If
    End Sub

    Friend Sub AdjustBracketLevel()
        Dim parentBracketLevel As Integer = 0

        If oParentCondition IsNot Nothing Then
            parentBracketLevel = oParentCondition.bracketLevel
        End If

        Dim max As Integer = parentBracketLevel + 1
        ' Example: parent level 0 and own level 2 lead to SetBracketLevel(1). That computes 1 Mod
        ' 2 = 1 and raises BracketLevelChanged, because 2 > 1.
        If max < bracketLevel Then SetBracketLevel(max)
    End Sub

    Friend Function GetBracketLevel() As Integer
        Return bracketLevel
    End Function

    Friend Sub SetNegationState(negationState As Boolean)
        bIsNegated = negationState
    End Sub

    Friend Function GetNegationState() As Boolean
        Return bIsNegated
    End Function

    Friend Sub SetCombinationOperator(combination As CombinationOperator)
        Me.combination = combination
    End Sub

    Friend Function GetCombinationOperator() As CombinationOperator
        Return combination
    End Function

    Protected Function GetValueTypeAsEnum(strValueType As String) As ValueType
        ' Enum.Parse is case-sensitive and throws ArgumentException for an unknown name.
        Return CType([Enum].Parse(GetType(ValueType), strValueType), ValueType)
    End Function

    Protected Function GetValueTypeAsSql(valueType As ValueType) As String
        ' Returns the enum member name, such as "FIELDMAP_ENTRY", and not an SQL fragment.
        Return [Enum].GetName(valueType.GetType, valueType)
    End Function

    Protected Function GetCombinationStatusAsEnum(strCombination As String) As CombinationOperator
        Return CType([Enum].Parse(GetType(CombinationOperator), strCombination), CombinationOperator)
    End Function

    Friend Function GetCombinationStatusAsSql() As String
        ' Yields "NONE", "AND" or "OR", the same names GetCombinationStatusAsEnum parses back when
        ' loading.
        Return [Enum].GetName(combination.GetType, combination)
    End Function

    Protected Function AddBasePropertiesToXml(xElement As XElement) As XElement
        xElement.Add(New XElement(SAVE_BRACKET, bracketLevel))
        xElement.Add(New XElement(SAVE_NEGATED, bIsNegated))
        xElement.Add(New XElement(SAVE_COMBINATION, GetCombinationStatusAsSql()))
        Return xElement
    End Function

    Protected Sub LoadBaseFromXml(xBase As XElement)
        ' A missing element makes .Value fail. The level is assigned directly, so no clamping is
        ' applied and no event is raised.
        bracketLevel = Integer.Parse(xBase.Element(SAVE_BRACKET).Value)
        bIsNegated = Boolean.Parse(xBase.Element(SAVE_NEGATED).Value)
        combination = GetCombinationStatusAsEnum(xBase.Element(SAVE_COMBINATION).Value)
    End Sub

    Protected Function AddBasePropertiesToSql(strSql As String) As String
        If GetNegationState() Then
            ' Example: "a = 1" becomes "NOT a = 1"; no brackets are added here.
            strSql = "NOT " & strSql
        End If
        Return strSql
    End Function

End Class
