''' <summary>
''' Eine Ereignisreferenz (Tabelle 7L) verbindet ein zentrales Ereignis (7K, clEvent_New) mit dem
''' Datensatz, zu dem es gehört (Ziel: 7L800 Tabelle, 7L801 ID, 7L802 Owner). Ein Ereignis kann
''' mehrere Referenzen haben; seine Dateien (7Q) hängen am Ereignis.
''' Aus einer hierarchischen Zeile (7L mit 7K und 7Q als Unterzeilen) wird das Ereignis ohne
''' weitere Abfrage gefüllt.
''' </summary>
Public Class clEventReference
    Inherits clRowObjectsBase

    ''' <summary>Welche Dateien des Ereignisses eine Abfrage mitliest.</summary>
    Public Enum enFilesSelect
        None
        All
        ActiveOnly
        ObsoleteOnly
    End Enum

#Region "Constructor"
    Public Sub New()
    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oIdentifier As clRowIdentifier)
        MyBase.New(oDataBlock, oIdentifier)
    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
    End Sub
#End Region

    <mdColumnStyle.NoColumn>
    Public Overrides ReadOnly Property TableID As String
        Get
            Return xtbl.ER.TableID
        End Get
    End Property

    ''' <summary>
    ''' Das Ereignis kommt aus der 7K-Unterzeile einer hierarchischen Zeile, sonst aus der Datenbank;
    ''' eine neue Referenz ohne Ereignis-ID bekommt ein neues Ereignis.
    ''' </summary>
    Public Overrides Sub AfterFill()
        MyBase.AfterFill()
        Dim oEventRow As clRowData = Row.SubRows.FirstOrDefault(Function(oTestRow) oTestRow.TableID = xtbl.EE.TableID)
        If oEventRow IsNot Nothing Then
            mEvent = New clEvent_New(DataBlock, oEventRow)
        ElseIf Not String.IsNullOrEmpty(EreignisID) Then
            mEvent = New clEvent_New(DataBlock, New clRowIdentifier(EreignisID, xtbl.EE.Table.DefaultOwner(), xtbl.EE.TableID))
        End If
    End Sub

#Region "Data columns"
    <FieldID(xtbl.ER.EventID)> <mdColumnStyle.NoColumn> Public Property EreignisID As String
    <FieldID(xtbl.ER.TargetTable)> <mdColumnStyle.NoColumn> Public Property TargetTable As String
    <FieldID(xtbl.ER.TargetID)> <mdColumnStyle.NoColumn> Public Property TargetID As String
    <FieldID(xtbl.ER.TargetOwner)> <mdColumnStyle.NoColumn> Public Property TargetOwner As String
    <FieldID(xtbl.ER.RecipientsCount)> <mdColumnStyle.NoColumn> Public Property RecipientsCount As Integer?
    <FieldID(xtbl.ER.Created)> Public Property Created As Date?
    <FieldID(xtbl.ER.CreatedBy)> Public Property CreatedBy As String
    <FieldID(xtbl.ER.Modified)> <mdColumnStyle.NoColumn> Public Property Modified As Date?
    <FieldID(xtbl.ER.ModifiedBy)> <mdColumnStyle.NoColumn> Public Property ModifiedBy As String
#End Region

#Region "Event"
    Private mEvent As clEvent_New

    <mdColumnStyle.NoColumn>
    Public Property [Event] As clEvent_New
        Get
            Return mEvent
        End Get
        Set(value As clEvent_New)
            mEvent = value
            EreignisID = If(value Is Nothing, Nothing, value.Key)
        End Set
    End Property

    Public ReadOnly Property StartDate As Date?
        Get
            Return mEvent?.DateBegin
        End Get
    End Property

    Public ReadOnly Property Subject As String
        Get
            Return mEvent?.Subject
        End Get
    End Property

    <mdColumnStyle.NoColumn>
    Public Property Target As clRowIdentifier
        Get
            If String.IsNullOrEmpty(TargetID) Then Return Nothing
            Return New clRowIdentifier(TargetID, TargetOwner, TargetTable)
        End Get
        Set(value As clRowIdentifier)
            TargetID = value?.Key
            TargetOwner = value?.Owner
            TargetTable = value?.TableID
        End Set
    End Property
#End Region

#Region "Save"
    ''' <summary>Speichert das Ereignis mit seinen Dateien und danach die Referenz.</summary>
    Public Function SaveAll(Optional strUserName As String = Nothing, Optional oSaveSession As clDataBlock.clSaveSession = Nothing) As String
        If mEvent IsNot Nothing Then
            mEvent.Save(strUserName, oSaveSession)
            mEvent.SaveFiles(strUserName, oSaveSession)
            EreignisID = mEvent.Key
        End If
        Return Save(strUserName, oSaveSession)
    End Function

    Public Function SaveAll(oDataBlock As clDataBlock) As String
        If mEvent IsNot Nothing Then
            mEvent.Save(oDataBlock)
            mEvent.SaveFiles(oDataBlock)
            EreignisID = mEvent.Key
        End If
        Return Save(oDataBlock)
    End Function

    <mdColumnStyle.NoColumn>
    Public ReadOnly Property CountFiles As Integer
        Get
            Return If(mEvent Is Nothing, 0, mEvent.FileCount)
        End Get
    End Property
#End Region

#Region "Factory"
    ''' <summary>
    ''' Neue Referenz mit neuem Ereignis. oTarget ist die Kennung (oder Zeile) des Ziels, nur die
    ''' Tabellen-ID eines noch nicht gespeicherten Ziels, oder Nothing für ein Ereignis ohne Ziel.
    ''' </summary>
    Public Shared Function CreateNewEventReferenceWithEvent(oDataBlock As clDataBlock, oTarget As Object) As clEventReference
        Dim oER As New clEventReference(oDataBlock, oDataBlock.GetNewRowWithAutocounter(xtbl.ER.Table))
        oER.Owner = xtbl.ER.Table.DefaultOwner()
        oER.Event = New clEvent_New(oDataBlock, oDataBlock.GetNewRowWithAutocounter(xtbl.EE.Table))
        oER.Event.Owner = xtbl.EE.Table.DefaultOwner()
        oER.Event.DateBegin = Now
        If TypeOf oTarget Is clRowIdentifier Then
            oER.Target = CType(oTarget, clRowIdentifier)
        ElseIf TypeOf oTarget Is String Then
            oER.TargetTable = CStr(oTarget)
        End If
        Return oER
    End Function
#End Region

#Region "Queries"
    ''' <summary>
    ''' Abfrage auf Referenzen (7L) mit ihrem Ereignis (7K) und, je nach eFiles, seinen Dateien (7Q),
    ''' für GetHierarchicalRowDataList. oTarget filtert auf das Ziel der Referenz, oSource auf die
    ''' Quelle des Ereignisses (z.B. die Kampagne, die es erzeugt hat).
    ''' </summary>
    Public Shared Function GetQueryForFill(Optional oTarget As clRowIdentifier = Nothing, Optional oSource As clRowIdentifier = Nothing,
                                           Optional eFiles As enFilesSelect = enFilesSelect.All) As clSQLQueryNew
        Dim oQuery As New clSQLQueryNew(xtbl.ER.Table)
        oQuery.Fields.AddRange(xtbl.ER.Table.Fields)
        oQuery.From.AddTable(xtbl.EE.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
        oQuery.Fields.AddRange(xtbl.EE.Table.Fields)
        If eFiles <> enFilesSelect.None Then
            oQuery.From.AddTable(xtbl.FI.Table, mdPublicEnums.JOIN_TYPE.LEFT_JOIN)
            oQuery.Fields.AddRange(xtbl.FI.Table.Fields)
            If eFiles = enFilesSelect.ActiveOnly Then
                oQuery.Where.AddSimplePart(xtbl.FI.Obsolete, False)
            ElseIf eFiles = enFilesSelect.ObsoleteOnly Then
                oQuery.Where.AddSimplePart(xtbl.FI.Obsolete, True)
            End If
        End If
        If oTarget IsNot Nothing Then
            oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oTarget, xtbl.ER.TargetID, xtbl.ER.TargetOwner, xtbl.ER.TargetTable))
        End If
        If oSource IsNot Nothing Then
            oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oSource, xtbl.EE.SourceID, xtbl.EE.SourceOwner, xtbl.EE.SourceTable))
        End If
        oQuery.Sort.Add(xtbl.ER.Table.KeyField.FieldID, Nothing)
        oQuery.Sort.Add(xtbl.EE.Table.KeyField.FieldID, Nothing)
        Return oQuery
    End Function

    ''' <summary>Referenzen eines Ziels; bIncludeChilds nimmt auch die Unterereignisse mit.</summary>
    Public Shared Function GetQueryForTarget(oDataBlock As clDataBlock, oTarget As clRowIdentifier, bIncludeChilds As Boolean,
                                             Optional eFiles As enFilesSelect = enFilesSelect.All) As clSQLQueryNew
        Return GetSQLForERs(oDataBlock, GetOrFilterForER(oDataBlock, {oTarget}), bIncludeChilds, "", eFiles)
    End Function

    ''' <summary>ODER-Filter auf die Ziele der Referenzen; leere Kennungen werden übergangen.</summary>
    Public Shared Function GetOrFilterForER(oDataBlock As clDataBlock, arrTargets As IEnumerable(Of clRowIdentifier)) As clSQLQueryNew.clFilter
        Dim oFilter As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
        If arrTargets Is Nothing Then Return oFilter
        For Each oTarget In arrTargets
            If oTarget Is Nothing OrElse String.IsNullOrEmpty(oTarget.Key) Then Continue For
            oFilter.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oTarget, xtbl.ER.TargetID, xtbl.ER.TargetOwner, xtbl.ER.TargetTable))
        Next
        Return oFilter
    End Function

    ''' <summary>
    ''' Referenzen zum Filter, oder zu Ereignissen mit dem übergeordneten Ereignis strParentEvent.
    ''' Ohne bIncludeChilds nur Ereignisse ohne übergeordnetes Ereignis.
    ''' </summary>
    Public Shared Function GetSQLForERs(oDataBlock As clDataBlock, oFilter As clSQLQueryNew.clFilter, bIncludeChilds As Boolean,
                                        strParentEvent As String, eFiles As enFilesSelect) As clSQLQueryNew
        Dim oQuery = GetQueryForFill(Nothing, Nothing, eFiles)
        Dim oWhere As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
        If oFilter IsNot Nothing AndAlso oFilter.Parts.Count > 0 Then
            If bIncludeChilds Then
                oWhere.Parts.Add(oFilter)
            Else
                oWhere.Parts.Add(New clSQLQueryNew.clFilter(oFilter, New clSQLQueryNew.clConditionEmptyOrNull(xtbl.EE.ParentID)))
            End If
        End If
        If Not String.IsNullOrEmpty(strParentEvent) Then
            oWhere.Parts.Add(New clSQLQueryNew.clCondition(xtbl.EE.ParentID, strParentEvent))
        End If
        oQuery.Where.Parts.Add(oWhere)
        Return oQuery
    End Function
#End Region

End Class
