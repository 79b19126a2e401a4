' Maps rows of the interface relation table (TableID C7) to properties, binding each column
' through its FieldID. A relation links a local record, given as table, ID and owner, to an
' external system named by interface, partner and an optional external ID. The shared functions
' query that table. SetRelation finds or creates a relation and saves it. GetRelation and
' GetRelationForExtId look one up from the local or the external side, and
' GetImportedRelationWithExtId returns one already imported. Each IAPIClient overload only passes
' on the client's InterfaceName and PartnerName.
#If Not EXCLUDE_MIMEVEL_ENTITIES Then

Imports mimevel.interfaces
Imports mimevel.common.Exceptions


<TableID("C7")>
Public Class clInterfaceRelation
    Inherits clRowObjectsBase
    Implements IInterfaceRelation

    <FieldID("C7800")>
    Public Property TargetID() As String Implements IInterfaceRelation.targetID
    <FieldID("C7801")>
    Public Property TargetTable() As String Implements IInterfaceRelation.targetTable
    <FieldID("C7802")>
    Public Property TargetOwner() As String Implements IInterfaceRelation.targetOwner
    <FieldID("C7803")>
    Public Property [Interface]() As String Implements IInterfaceRelation.Interface
    <FieldID("C7804")>
    Public Property InterfacePartner() As String Implements IInterfaceRelation.InterfacePartner
    ''' <summary>
    ''' The external system's identifier; SetRelation and the lookups below treat an empty ExtID and
    ''' a NULL one alike.
    ''' </summary>
    <FieldID("C7912")>
    Public Property ExtID() As String Implements IInterfaceRelation.ExtID
    <FieldID("C7805")>
    Public Property SubmittedId() As String Implements IInterfaceRelation.SubmittedId
    <FieldID("C7806")>
    Public Property Submitted() As Date? Implements IInterfaceRelation.submitted
    <FieldID("C7807")>
    Public Property Imported() As Date? Implements IInterfaceRelation.imported

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub

    ''' <summary>
    ''' Loads the row named by the identifier from the data block and fills the properties from it.
    ''' </summary>
    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRI As clRowIdentifier)
        MyBase.New(oDataBlock)
        FillObject(oDataBlock.QueryRow(oRI, False))
    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRow As clRowData)
        MyBase.new(oDataBlock)
        FillObject(oRow)
    End Sub

    ''' <summary>
    ''' Groups the three target columns into one identifier. Setting Nothing clears all three, and
    ''' the getter builds a new identifier on each read, even when the fields are empty.
    ''' </summary>
    Public Property Target() As clRowIdentifier
        Get
            Return New clRowIdentifier(TargetID, TargetOwner, TargetTable)
        End Get
        Set(value As clRowIdentifier)
            If value Is Nothing Then
                TargetID = Nothing
                TargetTable = Nothing
                TargetOwner = Nothing
            Else
                TargetID = value.Key
                TargetTable = value.TableID
                TargetOwner = value.Owner
            End If
        End Set
    End Property

    Public Shared Function SetRelation(ByVal oDataBlock As clDataBlock, ByVal oId As clRowIdentifier, oAPIClient As IAPIClient, Optional strExtID As String = Nothing) As clInterfaceRelation

        Return SetRelation(oDataBlock, oId, oAPIClient.InterfaceName, oAPIClient.PartnerName, strExtID)
    End Function
    ''' <summary>
    ''' Finds or creates the relation for target, interface and partner. A row matches when its
    ''' ExtID is empty, null or equal to strExtID. A non-empty ExtID may not be replaced by a
    ''' different non-empty one; that throws MimevelException.
    ''' </summary>
    Public Shared Function SetRelation(ByVal oDataBlock As clDataBlock, ByVal oId As clRowIdentifier, strInterface As String, strInterfacePartner As String, Optional strExtID As String = Nothing) As clInterfaceRelation

        ' A missing or invalid target returns Nothing without touching the database.
        If oId Is Nothing OrElse IsValidIdentifier(oId) = False Then
            Return Nothing
        End If

        Dim oQ As New clSQLQueryNew(xtbl.IR.Table, enSqlFlags.None)
        oQ.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oId, xtbl.IR.TargetID, xtbl.IR.TargetOwner, xtbl.IR.TargetTable))
        oQ.Where.AddSimplePart(xtbl.IR.Interface, strInterface)
        oQ.Where.AddSimplePart(xtbl.IR.InterfacePartner, strInterfacePartner)
        ' The OR group matches a row that has no ExtID yet, as well as one that already carries
        ' strExtID. Rows with a different non-empty ExtID are left out.
        Dim oFilter As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
        oFilter.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull(xtbl.IR.ExtID))
        oFilter.AddSimplePart(xtbl.IR.ExtID, strExtID)
        oQ.Where.Parts.Add(oFilter)
        Dim oRow As clRowData = oQ.GetFirstRowData(oDataBlock)
        Dim oReturnVal As clInterfaceRelation
        If oRow Is Nothing Then
            oReturnVal = New clInterfaceRelation(oDataBlock)
            oReturnVal.Target = oId
            oReturnVal.Interface = strInterface
            oReturnVal.InterfacePartner = strInterfacePartner
            ' A new row gets an ExtID only when one is given; otherwise the field stays unset.
            If IsNotEmpty(strExtID) Then
                oReturnVal.ExtID = strExtID
            End If
            oReturnVal.Save()
        Else
            oReturnVal = New clInterfaceRelation(oDataBlock, oRow)
            If IsNotEmpty(strExtID) AndAlso IsNotEmpty(oReturnVal.ExtID) AndAlso oReturnVal.ExtID <> strExtID Then
                Throw New MimevelException(_TF("Die ExtId darf nicht von {0} nach {1} geändert werden.", {oReturnVal.ExtID, strExtID}))
            End If
            ' A matched row's ExtID is empty or already equal, so this line either fills an empty
            ' ExtID or rewrites the same value. When strExtID is empty, that empty value is
            ' written. The row is saved in every case.
            oReturnVal.ExtID = strExtID
            oReturnVal.Save()
        End If

        Return oReturnVal
    End Function

    Public Shared Function GetRelation(ByVal oDataBlock As clDataBlock, ByVal oId As clRowIdentifier, oAPIClient As IAPIClient) As clInterfaceRelation
        Return GetRelation(oDataBlock, oId, oAPIClient.InterfaceName, oAPIClient.PartnerName)
    End Function
    ''' <summary>
    ''' Works in two passes. The first looks for a relation for the target that has an ExtID; if
    ''' there is none, the second takes any relation for the target. Example: with row A (no ExtID)
    ''' and row B (ExtID set) for the same target, B is returned; with only A, A is returned.
    ''' </summary>
    Public Shared Function GetRelation(ByVal oDataBlock As clDataBlock, ByVal oId As clRowIdentifier, strInterface As String, strInterfacePartner As String) As clInterfaceRelation
        Dim oQ As clSQLQueryNew
        Dim oRow As clRowData

        If oId Is Nothing OrElse IsValidIdentifier(oId) = False Then
            Return Nothing
        End If
        'Zuerst versuchen, eine Relation zu finden, die auch eine ExtID hat (die kann ja am ehesten verwendet werden)
        oQ = New clSQLQueryNew(xtbl.IR.Table, enSqlFlags.None)
        oQ.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oId, xtbl.IR.TargetID, xtbl.IR.TargetOwner, xtbl.IR.TargetTable))
        oQ.Where.AddSimplePart(xtbl.IR.Interface, strInterface)
        oQ.Where.AddSimplePart(xtbl.IR.InterfacePartner, strInterfacePartner)
        oQ.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty(xtbl.IR.ExtID))
        oRow = oQ.GetFirstRowData(oDataBlock)
        If oRow IsNot Nothing Then
            Return New clInterfaceRelation(oDataBlock, oRow)
        End If
        'keine gefunden? Dann den ersten kommends Ergebbnis verwenden
        oQ.Where.Parts.Clear()
        oQ.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oId, xtbl.IR.TargetID, xtbl.IR.TargetOwner, xtbl.IR.TargetTable))
        oQ.Where.AddSimplePart(xtbl.IR.Interface, strInterface)
        oQ.Where.AddSimplePart(xtbl.IR.InterfacePartner, strInterfacePartner)
        oRow = oQ.GetFirstRowData(oDataBlock)
        If oRow IsNot Nothing Then
            Return New clInterfaceRelation(oDataBlock, oRow)
        End If
        Return Nothing
    End Function

    Public Shared Function GetRelationForExtId(ByVal oDataBlock As clDataBlock, strExtId As String, oAPIClient As IAPIClient, strTargetTable As String) As clInterfaceRelation
        Return GetRelationForExtId(oDataBlock, strExtId, oAPIClient.InterfaceName, oAPIClient.PartnerName, strTargetTable)
    End Function
    ''' <summary>
    ''' Looks up from the external side: ExtID, interface, partner and target table must all match.
    ''' An empty ExtID returns Nothing at once, and the query lists every table field explicitly.
    ''' </summary>
    Public Shared Function GetRelationForExtId(ByVal oDataBlock As clDataBlock, strExtId As String, strInterface As String, strInterfacePartner As String, strTargetTable As String) As clInterfaceRelation
        Dim oQ As clSQLQueryNew
        Dim oRow As clRowData

        If IsEmpty(strExtId) Then Return Nothing

        oQ = New clSQLQueryNew(xtbl.IR.Table, enSqlFlags.None)

        oQ.Fields.AddRange(xtbl.IR.Table.Fields)
        oQ.Where.AddSimplePart(xtbl.IR.ExtID, strExtId)
        oQ.Where.AddSimplePart(xtbl.IR.Interface, strInterface)
        oQ.Where.AddSimplePart(xtbl.IR.TargetTable, strTargetTable)
        oQ.Where.AddSimplePart(xtbl.IR.InterfacePartner, strInterfacePartner)

        oRow = oQ.GetFirstRowData(oDataBlock)

        If oRow IsNot Nothing Then
            Return New clInterfaceRelation(oDataBlock, oRow)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first relation for the target whose ExtID is neither NULL nor empty and whose
    ''' Imported date is set, or Nothing.
    ''' </summary>
    Public Shared Function GetImportedRelationWithExtId(ByVal oDataBlock As clDataBlock, riTarget As clRowIdentifier, strInterface As String, strInterfacePartner As String) As clInterfaceRelation
        Dim oQ As New clSQLQueryNew(xtbl.IR.Table, enSqlFlags.None)
        oQ.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(riTarget, xtbl.IR.TargetID, xtbl.IR.TargetOwner, xtbl.IR.TargetTable))
        oQ.Where.AddSimplePart(xtbl.IR.Interface, strInterface)
        oQ.Where.AddSimplePart(xtbl.IR.InterfacePartner, strInterfacePartner)

        ' The two ExtID conditions together exclude both NULL and the empty string, because in SQL
        ' a not-equal test alone does not match NULL.
        oQ.Where.AddSimplePart(xtbl.IR.ExtID, Nothing, (enClause_Operator.Clause_IS Or enClause_Operator.Modifier_NOT))
        oQ.Where.AddSimplePart(xtbl.IR.ExtID, "", enClause_Operator.Clause_NotEqual)
        oQ.Where.AddSimplePart(xtbl.IR.Imported, Nothing, (enClause_Operator.Clause_IS Or enClause_Operator.Modifier_NOT))
        Dim oRow As clRowData = oQ.GetFirstRowData(oDataBlock)
        If oRow IsNot Nothing Then
            Return New clInterfaceRelation(oDataBlock, oRow)
        End If
        Return Nothing
    End Function

End Class
#End If
