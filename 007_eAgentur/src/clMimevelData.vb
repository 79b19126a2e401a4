' Turns an XML request into a tree of data-bound elements (rows, templates, lists) and supplies
' the row and list data behind them. Parse walks the XML depth-first. It builds each element
' against its parent and records rows and lists in a clResult keyed by element id. Batch numbers
' on the XML split one request into several passes: elements of earlier passes are reloaded from
' the session cache by path, and later passes are queued as cloned batch requests. Element data is
' loaded lazily from the parent row's data when Data is first read, so reading a child may load
' its ancestors first. clList also builds list SQL from list names, reports, filters, context rows
' and user rights, and turns the reader's schema into field and style lists.
Imports System.Collections.Generic
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports System.Diagnostics
Imports System.Diagnostics.CodeAnalysis
Imports eAgentur.mdGlobals
Imports mimevel.common.Exceptions

Public Class clMimevelData

    ''' <summary>
    ''' Entry point. The root row takes its context and row identifier from the request and uses the
    ''' request id as its path, so every element path begins with that id. Because Clone keeps
    ''' RequestId, follow-up batch requests produce the same paths and can find elements cached by
    ''' earlier batches. XElement.Parse throws on malformed XmlData.
    ''' </summary>
    Public Shared Function Parse(oDataBlock As clDataBlock, oBatchRequest As clBatchRequest) As clResult
        Dim oRoot As New clRow(oDataBlock, oBatchRequest.Context, oBatchRequest.RequestId, oBatchRequest.GetRowIdentifier())
        Dim oXElement As XElement = XElement.Parse(oBatchRequest.XmlData)
        Return Parse(oDataBlock, New clResult(oRoot) With {
            .BatchRequest = oBatchRequest
        }, oXElement, oRoot, 0)
    End Function

    ''' <summary>
    ''' Recursive step. It fills the given oResult in place and returns it. parentBatchId is passed
    ''' down so that children inherit the batch of their parent.
    ''' </summary>
    Private Shared Function Parse(oDataBlock As clDataBlock, oResult As clResult, oXRoot As XElement, oParentElement As clElement, parentBatchId As Integer) As clResult
        ' Direct children are processed by kind: all rows first, then lists, then templates,
        ' whatever their order in the XML. Each row's subtree is finished before the next kind
        ' starts. So sibling rows and their descendants are already in oResult.Rows when lists and
        ' templates, which receive that dictionary, are constructed.
        For Each strNodeName In {clRow.PATH_NODE_NAME, clList.PATH_NODE_NAME, clTemplate.PATH_NODE_NAME}
            For Each oXElement As XElement In oXRoot.Elements(strNodeName)
                ParseSingleElement(oDataBlock, oResult, oXElement, oParentElement, parentBatchId)
            Next
        Next

        Return oResult
    End Function

    Private Shared Sub ParseSingleElement(oDataBlock As clDataBlock, oResult As clResult, oXElement As XElement, oParentElement As clElement, parentBatchId As Integer)
        Dim strElementName As String = oXElement.Name.ToString
        Dim batchId As Integer = -1
        ' TryParse writes 0 when the attribute is missing or not a number, so the -1 above does
        ' not survive this line. The result is then raised to the parent's batch. Example with
        ' parent batch 2: batch='1' gives 2, no attribute gives 2, batch='3' gives 3.
        Integer.TryParse(oXElement.Attribute("batch")?.Value, batchId)
        If batchId < parentBatchId Then batchId = parentBatchId

        ' A request with BatchId -1 builds the whole tree in one pass. BatchId defaults to 0, so
        ' requests left at the default still take the batch path. bOldBatchId is true when the
        ' element belongs to a later batch than the one being served. bCurrentBatchId is true when
        ' the element belongs to exactly this batch or batching is off.
        Dim bBatchRequest As Boolean = oResult.BatchRequest.BatchId > -1
        Dim bOldBatchId As Boolean = bBatchRequest AndAlso oResult.BatchRequest.BatchId < batchId
        Dim bCurrentBatchId As Boolean = Not bBatchRequest OrElse oResult.BatchRequest.BatchId = batchId

        Dim oNewElement As clElement = Nothing
        ' The path is the parent's path plus this element's id attribute, for example
        ' '<requestId>/order/items', and it is the cache key shared across batch passes. A node
        ' without an id attribute throws here.
        Dim strPath As String = $"{oParentElement.Path}/{oXElement.Attribute("id").Value}"

        ' There are three outcomes; example with request batch 1. An element of batch 1 is built
        ' and recursed into. An element of batch 2 only queues a 'batch 2' follow-up request, so
        ' its whole subtree is skipped in this pass. An element of batch 0 is taken from the cache
        ' under its path and only its children are visited, so batch-1 elements nested below it
        ' can attach to it.
        If bCurrentBatchId Then
            If String.Compare(strElementName, clRow.PATH_NODE_NAME) = 0 Then
                oNewElement = New clRow(oDataBlock, oXElement, oParentElement, oResult.Rows, strPath)
                ' AddOrSet replaces an earlier entry with the same id, so the dictionary keeps the
                ' last element parsed for each id. Templates go into the same Rows dictionary as
                ' rows.
                oResult.Rows.AddOrSet(oNewElement.Id, oNewElement)

            ElseIf String.Compare(strElementName, clTemplate.PATH_NODE_NAME) = 0 Then
                oNewElement = New clTemplate(oDataBlock, oXElement, oParentElement, oResult.Rows, strPath)
                oResult.Rows.AddOrSet(oNewElement.Id, oNewElement)

            ElseIf String.Compare(strElementName, clList.PATH_NODE_NAME) = 0 Then
                oNewElement = New clList(oDataBlock, oXElement, oParentElement, oResult.Rows, strPath)
                oResult.Lists.AddOrSet(oNewElement.Id, oNewElement)
            End If

            ' Only elements that have a table are cached, keyed by their path with their table id.
            ' This lets a later batch pass reuse them as parents.
            If bBatchRequest AndAlso oNewElement IsNot Nothing AndAlso oNewElement.Table IsNot Nothing Then
                SessionInfo.Cache.AddCacheEntry(strPath, {oNewElement.Table.TableID}, oNewElement, False, -1)
            End If

            ' Children are parsed with the new element as their parent and this element's
            ' effective batch as their lowest batch.
            Parse(oDataBlock, oResult, oXElement, oNewElement, batchId)
        ElseIf bOldBatchId Then
            oResult.AddBatchKey(SessionInfo.SessionID, batchId)
        ElseIf bBatchRequest Then
            ' The cached entry is cast to clElement. Children constructed under it may read its
            ' Data, which can trigger that element's own lazy query.
            Parse(oDataBlock, oResult, oXElement, CType(SessionInfo.Cache.GetCacheEntry(strPath, 0), clElement), batchId)
        End If
    End Sub

    ''' <summary>
    ''' Outcome of one Parse call: rows and templates by id, lists by id, follow-up batch requests
    ''' under 'batch N' keys and property requests. It also holds the request being served and the
    ''' root row. SetRootIdentifier lets the same parsed tree be evaluated again for another root
    ''' row without parsing the XML again.
    ''' </summary>
    Public Class clResult
        Public Rows As New Dictionary(Of String, clRow)
        Public Lists As New Dictionary(Of String, clList)
        Public Batches As New Dictionary(Of String, clBatchRequest)
        Public Properties As New Dictionary(Of String, clPropertyRequest)

        Public BatchRequest As clBatchRequest

        Public ReadOnly Root As clRow

        Public Sub New(oRoot As clRow)
            Root = oRoot
        End Sub

        ''' <summary>
        ''' Queues at most one follow-up request per later batch id: the key 'batch 3' is added
        ''' once, however many elements carry batch 3. The clone keeps the identifier, XML, context
        ''' and request id and only changes BatchId, so running it parses the same XML and yields
        ''' the same paths. Batch ids that are not above the current one are ignored.
        ''' </summary>
        Friend Sub AddBatchKey(strSessionID As String, batchId As Integer)
            Dim strKey As String = $"batch {batchId}"
            If BatchRequest.BatchId < batchId AndAlso Not Batches.ContainsKey(strKey) Then
                Dim oNewRequest = BatchRequest.Clone()
                oNewRequest.BatchId = batchId
                Batches.AddOrSet(strKey, oNewRequest)
            End If
        End Sub

        ''' <summary>
        ''' Rebinds the parsed tree to another root row. Root takes the new identifier first. Then
        ''' the cached data of every row, list and property request is dropped, so each is queried
        ''' again against the new root on its next Data read.
        ''' </summary>
        Friend Sub SetRootIdentifier(oIdentifier As clRowIdentifier)
            Root.SetData(oIdentifier)

            ' Only when the first entry of Rows has the key 'root' does it receive the root's
            ' table.
            If Not oIdentifier Is Nothing AndAlso Rows.Count > 0 AndAlso Rows.First.Key = "root" Then
                Rows.First.Value.moTable = Root.moTable
            End If

            For Each oRow In Rows
                ' For rows on the root's table, SetData also rewrites moTable and mstrId, and
                ' those values stay after the second Clear. The row data itself is discarded and
                ' reloaded on the next Data read.
                oRow.Value.Clear()
                If oRow.Value.Table.TableID = Root.Table.TableID Then
                    oRow.Value.SetData(oIdentifier)
                    oRow.Value.Clear()
                End If
            Next

            For Each kvpList In Lists
                kvpList.Value.Clear()
            Next

            For Each kvpBatchRequest In Batches
                kvpBatchRequest.Value.SetRowIdentifier(oIdentifier)
            Next

            ' Clear sets the property request's target to Nothing, so it must come before
            ' SetRowIdentifier. In the other order the request would have no target and its Data
            ' would return Nothing.
            For Each kvpPropertyRequest In Properties
                kvpPropertyRequest.Value.Clear()
                kvpPropertyRequest.Value.SetRowIdentifier(oIdentifier)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' One parse request: the XML, the identifier of the row it applies to, the context rows, a
    ''' batch number and a request id that becomes the root path. RequestId defaults to the root id
    ''' of the current Activity, which is Nothing when no activity is running. Timestamp is the Unix
    ''' time in seconds at construction.
    ''' </summary>
    Public Class clBatchRequest
        Inherits clRow.clIdentifier
        Public Property BatchId As Int32 = 0
        Public Property Dak As String
        Friend ReadOnly Property XmlData As String
        Public Property Context As clContext
        Public Property RequestId As String = Activity.Current?.RootId
        Public Property Timestamp As Int64 = New DateTimeOffset(DateTime.UtcNow).ToUnixTimeSeconds()

        Public Sub New(oRowIdentifier As clRowIdentifier, strXmlData As String)
            MyBase.New(oRowIdentifier)

            _XmlData = strXmlData
        End Sub

        Public Sub New(strXmlData As String)
            _XmlData = strXmlData
        End Sub

        ''' <summary>
        ''' Entity is assigned after construction, so it overrides the entity that the base
        ''' constructor derived from the identifier's table. Timestamp and Alias are not copied, so
        ''' the clone gets its own creation time. Context is a reference assignment, so both
        ''' requests share one context dictionary.
        ''' </summary>
        Public Function Clone() As clBatchRequest
            Return New clBatchRequest(GetRowIdentifier(), XmlData) With {
                .Dak = Dak,
                .Entity = Entity,
                .BatchId = BatchId,
                .Context = Context,
                .RequestId = RequestId
            }
        End Function
    End Class

    ''' <summary>
    ''' Maps a context name to the identifier of a row that lists and templates use to narrow or
    ''' join their data. In clList.GetData the name is either the list's id or an entity key.
    ''' </summary>
    Public Class clContext
        Inherits Dictionary(Of String, clContextIdentifier)
    End Class

    ''' <summary>
    ''' Row identifier plus access key, used as a context value. The parameterless constructor
    ''' leaves Entity, Id and Owner empty, so GetRowIdentifier returns Nothing until all three are
    ''' set.
    ''' </summary>
    Public Class clContextIdentifier
        Inherits clRow.clIdentifier
        Public Property Dak As String

        Public Sub New()
        End Sub

        Public Sub New(oRowIdentifier As clRowIdentifier)
            MyBase.New(oRowIdentifier)
        End Sub
    End Class

    ''' <summary>
    ''' Common base of rows, templates, lists and property requests. It holds the table, id, path,
    ''' parent, data block and the SQL pieces read from one XML node: extra fields with values, sort
    ''' and filter. The short constructor serves root and property elements and sets only data
    ''' block, context and path. The XML constructor sets everything else but never sets Context.
    ''' </summary>
    Public Class clElement

        ''' <summary>
        ''' Friend so that clRow.SetData and clResult.SetRootIdentifier can rewrite table and id
        ''' after construction.
        ''' </summary>
        Friend moTable As TableMap.Entry
        Friend mstrId As String

        Public ReadOnly Property Id As String
            Get
                Return mstrId
            End Get
        End Property

        Public ReadOnly Property Table As TableMap.Entry
            Get
                Return moTable
            End Get
        End Property

        Public ReadOnly Property [Alias] As String

        Public Property Sort As clSQLQueryNew.clSortList
        Public Property Where As clSQLQueryNew.clFilter

        Friend ReadOnly Property Parent As clElement
        Friend ReadOnly Property Context As clContext
        Friend ReadOnly Property Path As String
        Friend ReadOnly Property XElement As XElement
        Friend ReadOnly Property AdditionalFields As List(Of FieldMap.Entry)
        Friend ReadOnly Property AdditionalFieldsValues As List(Of Object)
        Friend ReadOnly Property DataBlock As clDataBlock
        ''' <summary>
        ''' This is the result's own row dictionary, not a copy, so rows added after this element
        ''' was built are visible to its later GetData calls.
        ''' </summary>
        Friend ReadOnly Property FetchedRows As Dictionary(Of String, clRow)

        Friend Sub New(oDataBlock As clDataBlock, oContext As clContext, strPath As String)
            _Context = oContext
            _Path = strPath
            _DataBlock = oDataBlock
        End Sub

        ''' <summary>
        ''' Reads the node's attributes in order: id (required), entity for the table, the field
        ''' child nodes, then sort, filter and dom.
        ''' </summary>
        Friend Sub New(oDataBlock As clDataBlock, oXElement As XElement, oParentRow As clElement, oFetchedRows As Dictionary(Of String, clRow), strPath As String)
            _DataBlock = oDataBlock
            _FetchedRows = oFetchedRows
            _XElement = oXElement
            _Parent = oParentRow
            mstrId = oXElement.Attribute("id").Value
            _Path = strPath
            moTable = mdGlobals.TableMap.FindTable(oXElement.Attribute("entity")?.Value)
            ' The alias is looked up from the element id, not from an attribute.
            _Alias = mdGlobals.TableMap.FindAlias(Id)
            _AdditionalFields = New List(Of FieldMap.Entry)
            _AdditionalFieldsValues = New List(Of Object)
            ' AdditionalFields and AdditionalFieldsValues are filled together, so index i in one
            ' list belongs to index i in the other. clTemplate.GetData relies on this pairing.
            For Each oXFieldElement As XElement In oXElement.Elements(clField.PATH_NODE_NAME)
                Dim oField As New clField(oXFieldElement, FetchedRows, Table)
                AdditionalFields.Add(oField.Field)
                AdditionalFieldsValues.Add(oField.Value)
            Next

            If oXElement.Attribute("sort") IsNot Nothing Then
                Sort = New clSQLQueryNew.clSortList()
                ' Sort names may be separated by commas, semicolons or spaces, and empty pieces
                ' are dropped. For example 'a, b;c' yields the entries a, b and c in that order.
                For Each strSortPart In oXElement.Attribute("sort").Value.Split({","c, ";"c, " "c}, StringSplitOptions.RemoveEmptyEntries)
                    Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(strSortPart, Nothing, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))
                Next
            End If

            If oXElement.Attribute("filter") IsNot Nothing Then
                Where = New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND)
                ' The raw filter text becomes one complex condition, ANDed with any condition that
                ' dom adds below.
                Where.Parts.Add(New clSQLQueryNew.clConditionComplex(oXElement.Attribute("filter").Value))
            End If

            If oXElement.Attribute("dom") IsNot Nothing Then
                If Where Is Nothing Then
                    Where = New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND)
                End If

                ' The dom clause is compiled against a new, separate data block that holds only
                ' the parent's row, so the clause can refer to the parent. Only a parent of
                ' exactly type clRow, not clTemplate, contributes its row. Reading its Data here
                ' runs the parent's query during parsing.
                Dim oDataBlockParent = SessionInfo.DataBlock.DataEngine.GetNewDataBlock("clMimevelData.clElement", False)
                If oParentRow.GetType() Is GetType(clRow) Then oDataBlockParent.Rows.Add(oParentRow.Table, CType(oParentRow, clRow).Data?.Row)

                Where.Parts.Add(New clSQLQueryNew.clConditionWhereClause(oDataBlockParent, oXElement.Attribute("dom").Value))
            End If
        End Sub

        Public Overridable Sub Parse(oResult As clResult, oDataBlock As clDataBlock)
            Return
        End Sub

    End Class

    ''' <summary>
    ''' Turns one field child node into a FieldMap entry and an optional value. Known field ids come
    ''' from the field map. Any other id, and any node with a param attribute, becomes a string
    ''' field whose real name is the id in brackets. The shared members build and read key
    ''' placeholders of the form prefix + '[rowId][fieldId]'.
    ''' </summary>
    Public Class clField
        Public Const MIMEVEL_DATA_FIELD_PLACEHOLDER_PREFIX As String = "[mimevelForeignKey]"

        Public ReadOnly Field As FieldMap.Entry
        Public ReadOnly Value As Object

        Public Class clFieldPlaceholder
            Public ReadOnly Property TargetEntity As String
            Public ReadOnly Property TargetField As String

            Public Sub New(strTargetEntity As String, strTargetField As String)
                TargetEntity = strTargetEntity
                TargetField = strTargetField
            End Sub
        End Class

        Public Shared ReadOnly PATH_NODE_NAME As String = "Mimevel.Field"

        Public Sub New(oXElement As XElement, oFetchedRows As Dictionary(Of String, clRow), oTable As TableMap.Entry)
            ' A param attribute skips the lookup, so a parameterised field always gets a fresh
            ' entry instead of a mapped one.
            If oXElement.Attribute("param") Is Nothing Then
                Field = mdGlobals.FieldMap.FieldLookup(oXElement.Attribute("id").Value)
            End If
            If Field Is Nothing Then
                ' Fallback entry for an unknown id. Id 'xyz' gets real name '[xyz]', field id
                ' 'xyz', string type and the element's table, which may be Nothing.
                Field = New FieldMap.Entry() With {
                    .Table = oTable,
                    .RealFieldName = $"[{oXElement.Attribute("id").Value}]",
                    .FieldID = oXElement.Attribute("id").Value,
                    .FieldType = mdFieldmap.enFieldType.enString
                }
            End If
            If oXElement.Attribute("title") IsNot Nothing Then Field.FriendlyName = oXElement.Attribute("title")?.Value

            If oXElement.Attribute("param") IsNot Nothing Then
                Field.Parameters = oXElement.Attribute("param")?.Value
                Field.ForceCalculation = True
            End If

            If oXElement.Attribute("value") IsNot Nothing Then
                Dim oVal As Object = oXElement.Attribute("value").Value

                ' A value of exactly six characters that starts with '@' is read as a field
                ' reference, so '@12345' looks up field '12345'. If the field is unknown, the
                ' literal string is kept.
                If oVal.GetType() Is GetType(String) AndAlso CType(oVal, String).StartsWith("@"c) AndAlso CType(oVal, String).Length = 6 Then
                    Dim oFieldContext = mdGlobals.FieldMap.FieldLookup(CType(oVal, String).Substring(1))

                    If Not oFieldContext Is Nothing Then
                        Dim strContextRowAlias = oXElement.Attribute("context")?.Value
                        ' Without a context attribute, the first fetched row whose table entity
                        ' matches the field's table is used. With one, only the row stored under
                        ' that element id is used. If no row matches, the literal '@...' text
                        ' stays as the value. If the matching row has no Data, the value becomes
                        ' Nothing.
                        If strContextRowAlias Is Nothing Then
                            For Each oRow In oFetchedRows.Values
                                If oRow.Table.Entity = oFieldContext.Table.Entity Then
                                    oVal = oRow.Data?.Row(oFieldContext)
                                    Exit For
                                End If
                            Next
                        Else
                            Dim resultContextRow As clRow = Nothing

                            If oFetchedRows.TryGetValue(strContextRowAlias, resultContextRow) Then
                                oVal = resultContextRow.Data?.Row(oFieldContext)
                            End If
                        End If

                    End If
                End If

                Value = oVal
            End If

            ' A table is filled in only when the entry has none. An entity attribute does not
            ' change the table of a field that already has one.
            If Field.Table Is Nothing AndAlso oXElement.Attribute("entity") IsNot Nothing Then
                Field.Table = mdGlobals.TableMap.FindTable(oXElement.Attribute("entity").Value)
            End If
        End Sub

        ''' <summary>
        ''' Example: row id 'r1' and field 'F1' give the prefix followed by '[r1][F1]'.
        ''' clRow.JoinRows writes such strings instead of the key 'new' of rows that have not been
        ''' saved.
        ''' </summary>
        Public Shared Function GetFieldPlaceholder(strRowId As String, strTargetField As String) As String
            Return $"{MIMEVEL_DATA_FIELD_PLACEHOLDER_PREFIX}[{strRowId}][{strTargetField}]"
        End Function

        ''' <summary>
        ''' Checks only the prefix. The rest of the string is checked by
        ''' TryParseFieldPlaceholderValue.
        ''' </summary>
        Public Shared Function IsFieldPlaceholderValue(oValue As Object) As Boolean
            Return oValue IsNot Nothing AndAlso oValue.GetType() Is GetType(String) AndAlso CType(oValue, String).StartsWith(MIMEVEL_DATA_FIELD_PLACEHOLDER_PREFIX)
        End Function

        Public Shared Function TryParseFieldPlaceholderValue(strValue As String, ByRef oParsedValue As clFieldPlaceholder) As Boolean
            Try
                Dim intPrefixLength = MIMEVEL_DATA_FIELD_PLACEHOLDER_PREFIX.Length()

                ' Skips the prefix and its opening bracket, drops the closing bracket, then splits
                ' on ']['. Trace for prefix + '[r1][F1]': the string is prefix length plus 8
                ' characters long, so the substring is 8 - 2 = 6 characters, 'r1][F1'. That splits
                ' into 'r1' and 'F1'. Strings that are too short or lack '][' throw, and the catch
                ' turns that into False with Nothing.
                Dim parts = strValue.Substring(intPrefixLength + 1, strValue.Length - intPrefixLength - 2).Split({"]["}, StringSplitOptions.None)

                oParsedValue = New clFieldPlaceholder(parts(0), parts(1))
                Return True
            Catch
                oParsedValue = Nothing
                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' A single-row element. If the parent row is known only by identifier, Data is that row
    ''' itself; otherwise Data is the RowIndex-th row of a query on this element's table, linked to
    ''' the parent row. The nested classes describe the data sent out for a row, field metadata, and
    ''' the row identifier with its 'currentuser' and 'default' shortcuts. The shared helpers join
    ''' two rows and create and check row access keys.
    ''' </summary>
    Public Class clRow
        Inherits clElement

        ''' <summary>
        ''' Result of a row element: the row, its access key, 'template' or 'row' as Type, and the
        ''' Unix time in seconds when this object was created.
        ''' </summary>
        Public Class clData
            Inherits clRow.clIdentifier
            <Required>
            Public Property Row As clRowData
            Public Property Dak As String
            Public Property Type As String
            Public ReadOnly Property Timestamp As Int64 = New DateTimeOffset(DateTime.UtcNow).ToUnixTimeSeconds()

            Public Sub New()
            End Sub

            Public Sub New(oRowIdentifier As clRowIdentifier)
                MyBase.New(oRowIdentifier)
            End Sub
        End Class

        ''' <summary>
        ''' Field metadata shape; Required marks Id, Title and Type for DataAnnotations validation.
        ''' </summary>
        Public Class clField
            <Required>
            Public Property Id As String
            <Required>
            Public Property Title As String
            <Required>
            Public Property Type As UInt32
            Public Property Entity As String
            Public Property Format As String
            Public Property Key As Boolean?
            Public Property Owner As Boolean?
            Public Property Group As String
            Public Property I18n As clMetaI18N

        End Class

        Public Class clMetaI18N
            <Required>
            Public Property Context As String
            <Required>
            Public Property Group As String
        End Class

        ''' <summary>
        ''' Entity, owner and key of a row as plain strings, with two shortcuts in the setters.
        ''' GetRowIdentifier turns them back into a clRowIdentifier and returns Nothing if any of
        ''' the three is empty.
        ''' </summary>
        Public Class clIdentifier
            Private mstrId As String
            Private mstrOwner As String

            Public Property [Alias] As String
            <Required>
            Public Property Entity As String
            <Required>
            Public Property Id As String
                Get
                    Return mstrId
                End Get
                Set(value As String)
                    ' The exact, case-sensitive text 'currentuser' is replaced by the session
                    ' user's id. 'CurrentUser' is stored unchanged.
                    If String.Compare(value, "currentuser") = 0 Then
                        mstrId = SessionInfo.User.UserID
                    Else
                        mstrId = value
                    End If
                End Set
            End Property
            <Required>
            Public Property Owner As String
                Get
                    Return mstrOwner
                End Get
                Set(value As String)
                    ' 'default' is resolved through the table named by the current Entity. So
                    ' Entity must already name a known table when Owner is set to 'default';
                    ' SetRowIdentifier keeps that order.
                    If String.Compare(value, "default") = 0 Then
                        mstrOwner = mdGlobals.TableMap.FindTable(Entity).GetDefaultOwner(value)
                    Else
                        mstrOwner = value
                    End If
                End Set
            End Property

            Public Sub New()
            End Sub

            Public Sub New(oRowIdentifier As clRowIdentifier)
                SetRowIdentifier(oRowIdentifier)
            End Sub

            Public Function GetRowIdentifier() As clRowIdentifier
                If String.IsNullOrEmpty(Id) OrElse String.IsNullOrEmpty(Owner) OrElse String.IsNullOrEmpty(Entity) Then
                    Return Nothing
                End If

                Return New clRowIdentifier(Id, Owner, mdGlobals.TableMap.FindTable(Entity))
            End Function

            Public Sub SetRowIdentifier(oRowIdentifier As clRowIdentifier)
                ' Falls back to the table id when the table has no entity name. The assignments
                ' run in the order Entity, Owner, Id, which the Owner setter needs.
                Entity = If(oRowIdentifier.Table.Entity IsNot Nothing, oRowIdentifier.Table.Entity, oRowIdentifier.Table.TableID)
                Owner = oRowIdentifier.Owner
                Id = oRowIdentifier.Key
            End Sub
        End Class

        Private moData As clData
        Public ReadOnly Property Fields As List(Of String)
        Public ReadOnly Property RowIndex As Integer
        Public ReadOnly Property Join As String
        Public Shared ReadOnly PATH_NODE_NAME As String = "Mimevel.DataRow"

        ''' <summary>
        ''' Loaded on first read and kept until Clear or SetData. A load that returns Nothing is not
        ''' cached, so the next read tries again.
        ''' </summary>
        Public ReadOnly Property Data As clData
            Get
                If Not moData Is Nothing Then
                    Return moData
                End If
                moData = GetData()
                Return moData
            End Get
        End Property

        Public Enum enAccessKeyModifer
            Access
            Edit
            EditDataBlock
        End Enum

        Structure enType
            Public Const Template As String = "template"
            Public Const Row As String = "row"
        End Structure

        ''' <summary>
        ''' Root constructor without XML. Fields, Join and RowIndex stay at their defaults, and the
        ''' data comes from the identifier through SetData. Without an identifier nothing is set
        ''' yet.
        ''' </summary>
        Friend Sub New(oDataBlock As clDataBlock, oContext As clContext, strPath As String, Optional oRowIdentifier As clRowIdentifier = Nothing)
            MyBase.New(oDataBlock, oContext, strPath)
            SetData(oRowIdentifier)
        End Sub

        ''' <summary>
        ''' fields is split on commas only, without trimming: 'a,b' gives 'a' and 'b', but 'a, b'
        ''' gives ' b'. A missing index means row 0, and a non-numeric index throws.
        ''' </summary>
        Public Sub New(oDataBlock As clDataBlock, oXElement As XElement, oParentRow As clElement, oCurrentRows As Dictionary(Of String, clRow), strPath As String)
            MyBase.New(oDataBlock, oXElement, oParentRow, oCurrentRows, strPath)

            Fields = If(XElement.Attribute("fields") Is Nothing, Nothing, XElement.Attribute("fields").Value.Split(",").ToList)
            RowIndex = Integer.Parse(If(XElement.Attribute("index")?.Value, "0"))
            Join = XElement.Attribute("join")?.Value
        End Sub

        ''' <summary>
        ''' Requires a parent of exactly type clRow whose Data has a row; otherwise returns Nothing.
        ''' </summary>
        Friend Overridable Function GetData() As clData
            If Me.Parent.GetType() IsNot GetType(clRow) Then
                Return Nothing
            End If

            Dim oParentRow As clRowData = CType(Me.Parent, clRow).Data?.Row
            If oParentRow Is Nothing Then
                Return Nothing
            End If

            Dim oRow As clRowData = Nothing
            ' Empty-parent branch: the parent is only an identifier, and this element must be on
            ' the same table. So the row itself is loaded, or prepared for adding, together with
            ' the additional fields, instead of querying a related table.
            If oParentRow.Status = clRowData.enRowStatus.enEmpty Then
                Dim lstFieldIndexes As List(Of Integer)

                If oParentRow.Table.TableID <> Me.Table.TableID Then
                    Throw New MimevelException("Wrong Table")
                End If

                oRow = DataBlock.QueryRow(oParentRow, True, AdditionalFields)
                ' A row prepared for adding gets its key and owner written into its key and owner
                ' fields, so they travel with its field data.
                If oRow.Status = clRowData.enRowStatus.enPreparedForAdding Then
                    oRow.SetFieldData(oRow.Table.KeyField, oRow.Key)
                    oRow.SetFieldData(oRow.Table.OwnerField, oRow.Owner)
                End If

                lstFieldIndexes = New List(Of Integer)
                ' Keeps only the fields named in Fields and records their positions, so RawData is
                ' cut to the same positions. Example: row fields A, B, C with Fields {C, A} keep
                ' indexes 0 and 2, in table order A, C.
                If Fields?.Count > 0 Then
                    oRow.Fields = New clRowData.clFieldList(
                        New clSQLQueryNew.clFieldList(
                            oRow.Fields.Where(Function(oField As FieldMap.Entry, index As Integer)
                                                  If Fields.Contains(oField.FieldID) Then
                                                      lstFieldIndexes.Add(index)
                                                      Return True
                                                  Else
                                                      Return False
                                                  End If
                                              End Function).ToArray()
                          ))

                    oRow.RawData = oRow.RawData.Where(Function(rowData As Object, index As Integer) lstFieldIndexes.Contains(index)).ToArray()
                End If
            Else
                ' Query branch: selects this element's fields (all table fields when none are
                ' listed), the extra fields, filter and sort, then limits the result to rows
                ' related to the parent.
                Dim oSQL As New clSQLQueryNew(Me.Table, enSqlFlags.None)

                If Fields?.Count > 0 Then
                    oSQL.Fields.AddRange(Fields)
                Else ' make sure id and owner fields are set!
                    oSQL.Fields.AddRange(Table.Fields)
                End If
                If Not AdditionalFields Is Nothing Then
                    oSQL.Fields.AddRange(AdditionalFields)
                End If
                If Not Where Is Nothing Then
                    oSQL.Where.Parts.Add(Where)
                End If

                If Not Sort Is Nothing Then
                    oSQL.Sort = Sort
                End If

                ' Without a join attribute, the join-map link between the parent row and this
                ' table is used, and when there is no link the element has no data. With one, the
                ' attribute holds 'childField,parentField' pairs split on ',', '|' or '+'. For
                ' example 'F1|P1+F2|P2' adds F1 = parent's P1 and F2 = parent's P2. A third part
                ' without a fourth is ignored.
                If String.IsNullOrEmpty(Join) Then
                    If Not oSQL.Where.AddJoinPart(oParentRow, Table) Then
                        Return Nothing
                    End If
                Else
                    Dim arrParts = Join.Split({","c, "|"c, "+"c})

                    oSQL.Where.AddSimplePart(arrParts(0), oParentRow.FieldData(arrParts(1), Nothing))

                    If arrParts.Length >= 4 Then
                        oSQL.Where.AddSimplePart(arrParts(2), oParentRow.FieldData(arrParts(3), Nothing))
                    End If
                End If

                ' Queries slower than 100 ms are traced together with their SQL.
                Dim oWatch As New Stopwatch()
                oWatch.Start()

                Dim rows = oSQL.GetRows(DataBlock)
                oWatch.Stop()

                If oWatch.ElapsedMilliseconds > 100 Then
                    mdTracer.TraceInfo($"clMimevelData.GetData took long ({oWatch.ElapsedMilliseconds}ms) at query {oSQL.GetSQL()}")
                End If

                ' RowIndex picks one row of the result. An index beyond the last row leaves no
                ' data; for example index 2 with two rows returns Nothing.
                If rows.Count > RowIndex Then
                    oRow = rows(RowIndex)
                End If
            End If

            If oRow Is Nothing Then
                Return Nothing
            End If
            Return RowFactory(Table, oRow, [Alias])
        End Function

        ''' <summary>
        ''' Nothing leaves the current data as it is. If the data block already holds a row for that
        ''' table that equals the identifier and is prepared for adding, that row object is reused,
        ''' so this element and the data block see the same new row. Otherwise a fresh clRowData is
        ''' built from the identifier. In both cases moTable and mstrId are reset from the row's
        ''' table, so Id becomes the table's entity name.
        ''' </summary>
        Friend Sub SetData(oRowIdentifier As clRowIdentifier, Optional strDak As String = Nothing)
            If oRowIdentifier Is Nothing Then
                Return
            End If

            Dim oRow = DataBlock.Rows.GetValueOrDefault(oRowIdentifier.Table)

            If Not oRow Is Nothing AndAlso oRow.Equals(oRowIdentifier) AndAlso oRow.Status = clRowData.enRowStatus.enPreparedForAdding Then
                moData = New clData(oRowIdentifier) With {
                    .Row = oRow,
                    .Dak = strDak
                }
                moTable = moData.Row.Table
                mstrId = moData.Row.Table.Entity
            Else
                Dim oNewRow As New clRowData(oRowIdentifier)

                moData = New clData(oRowIdentifier) With {
                    .Row = oNewRow,
                    .Dak = strDak
                }
                moTable = oNewRow.Table
                mstrId = oNewRow.Table.Entity
            End If
        End Sub

        Friend Sub Clear()
            moData = Nothing
        End Sub

        ''' <summary>
        ''' Copies key values along a join-map link to attach one row to another. Does nothing if
        ''' either row is Nothing or no link exists in either direction.
        ''' </summary>
        Public Shared Sub JoinRows(oChildRow As clRowData, oParentRow As clRowData, Optional strChildRowId As String = Nothing, Optional strParentRowId As String = Nothing)
            If oChildRow Is Nothing OrElse oParentRow Is Nothing Then
                Return
            End If

            Dim oJoinEntry As JoinMapEntry = oChildRow.Table.GetPossibleJoin(oParentRow.Table)

            If oJoinEntry Is Nothing Then
                oJoinEntry = oParentRow.Table.GetPossibleJoin(oChildRow.Table)
            End If
            If oJoinEntry Is Nothing Then
                Return
            End If

            ' Case one: the child's table is Table1 and Field1 is not its key, so the child holds
            ' the reference. The parent's key, its owner (when stored in a separate field) and the
            ' parent table id are written into the child. A parent with key 'new' and a known
            ' parent row id gets a placeholder instead of 'new'.
            If Not oJoinEntry.Table1 Is Nothing AndAlso oJoinEntry.Table1 = oChildRow.Table.TableID AndAlso oJoinEntry.Field1 <> oChildRow.Table.KeyField.FieldID Then
                Dim strParentKey = If(oParentRow.Key = "new" AndAlso Not String.IsNullOrEmpty(strParentRowId), clMimevelData.clField.GetFieldPlaceholder(strParentRowId, oParentRow.Table.KeyField.FieldID), oParentRow.Key)
                oChildRow.SetFieldData(oJoinEntry.Field1, strParentKey, False)
                If oJoinEntry.Field1 <> oJoinEntry.Owner1 Then
                    oChildRow.SetFieldData(oJoinEntry.Owner1, oParentRow.Owner, False)
                End If
                If Not oJoinEntry.Table2Field Is Nothing Then
                    oChildRow.SetFieldData(oJoinEntry.Table2Field, oParentRow.TableID, False)
                End If
            Else
                ' Case two: the parent holds the reference. It is written only while the parent is
                ' prepared for adding, so JoinRows does not change stored parent rows.
                If oParentRow.Status = clRowData.enRowStatus.enPreparedForAdding Then
                    Dim strChildKey = If(oChildRow.Key = "new" AndAlso Not String.IsNullOrEmpty(strChildRowId), clMimevelData.clField.GetFieldPlaceholder(strChildRowId, oChildRow.Table.KeyField.FieldID), oChildRow.Key)
                    oParentRow.SetFieldData(oJoinEntry.Field2, strChildKey, False)
                    If oJoinEntry.Field2 <> oJoinEntry.Owner2 Then
                        oParentRow.SetFieldData(oJoinEntry.Owner2, oChildRow.Owner, False)
                    End If
                    If Not oJoinEntry.Table2FieldReverse Is Nothing Then
                        oParentRow.SetFieldData(oJoinEntry.Table2FieldReverse, oChildRow.TableID, False)
                    End If
                End If
            End If

        End Sub

        ''' <summary>
        ''' Wraps a loaded row: entity from the table, id and owner from the row, and the access key
        ''' for the EditDataBlock modifier. Type is 'template' for rows prepared for adding and
        ''' 'row' otherwise. Returns Nothing when the row or the table is Nothing.
        ''' </summary>
        Friend Function RowFactory(oTable As TableMap.Entry, oRow As clRowData, strAlias As String) As clData
            If Not oRow Is Nothing AndAlso Not oTable Is Nothing Then
                Return New clData() With {
                    .Entity = oTable.Entity,
                    .Id = oRow.Key,
                    .Alias = strAlias,
                    .Owner = oRow.Owner,
                    .Row = oRow,
                    .Dak = GetRowAccessKey(SessionInfo.SecurityKey, oRow, enAccessKeyModifer.EditDataBlock),
                    .Type = If(oRow.Status = clRowData.enRowStatus.enPreparedForAdding, clRow.enType.Template, clRow.enType.Row)
                }
            Else
                Return Nothing
            End If

        End Function

        ''' <summary>
        ''' Recomputes the key as GetRowAccessKey does and compares it with the given one. The
        ''' modifier name is part of the hashed text, so a key made for one modifier does not match
        ''' another.
        ''' </summary>
        Public Shared Function CheckRowAccessKey(strSecurityKey As String, oRowIdentifier As clRowIdentifier, enModifier As enAccessKeyModifer, strDAK As String) As Boolean
            Return clCryptoAPI.CreateHash(oRowIdentifier.FullID & "seed" & strSecurityKey & enModifier.ToString).Substring(5, 8) = strDAK
        End Function

        ''' <summary>
        ''' The key is the 8 characters from position 5 of a hash over the row's full id, the fixed
        ''' text 'seed', the security key and the modifier name. CheckRowAccessKey recomputes it
        ''' from the same inputs.
        ''' </summary>
        Public Shared Function GetRowAccessKey(securityKey As String, oRowIdentifier As clRowIdentifier, enModifier As enAccessKeyModifer) As String
            If oRowIdentifier Is Nothing Then
                Return Nothing
            Else
                Return clCryptoAPI.CreateHash(oRowIdentifier.FullID & "seed" & securityKey & enModifier.ToString).Substring(5, 8)
            End If
        End Function
    End Class

    ''' <summary>
    ''' Reads one named property value for a target row. The property id is resolved once per
    ''' instance from the name and the element's table, and the value is loaded lazily for the
    ''' current target. When the target has no value yet, a new property row prepared for adding is
    ''' created for it.
    ''' </summary>
    Public Class clPropertyRequest
        Inherits clElement

        Private moTarget As clRowIdentifier
        Private moProperty As clProperty
        Private mbPropertyIdSet As Boolean = False
        Private mstrPropertyId As String

        Public Property [Property] As String
        Public Property PropertyGroup As String

        Public Shared ReadOnly PATH_NODE_NAME As String = "Mimevel.Property"

        Friend Sub New(oDataBlock As clDataBlock, oContext As clContext, strPath As String, Optional oRowIdetifier As clRowIdentifier = Nothing)
            MyBase.New(oDataBlock, oContext, strPath)
            SetData(oRowIdetifier)
        End Sub

        Public Sub SetRowIdentifier(riRoot As clRowIdentifier)
            moTarget = riRoot
        End Sub

        Friend Sub Clear()
            moProperty = Nothing
            moTarget = Nothing
        End Sub

        ''' <summary>
        ''' Returns the cached property or loads it for the current target. After Clear the target
        ''' is Nothing, so Data stays Nothing until SetRowIdentifier or SetData supplies a target.
        ''' </summary>
        Public ReadOnly Property Data As clProperty
            Get
                If Not moProperty Is Nothing Then
                    Return moProperty
                End If

                SetData(moTarget)

                Return moProperty
            End Get
        End Property

        Public Sub SetData(riIdentifier As clRowIdentifier)
            moProperty = Nothing
            moTarget = riIdentifier

            If riIdentifier Is Nothing Then Return

            ' The lookup result is remembered even when it is empty. A name that does not resolve
            ' is not looked up again, and the request keeps yielding Nothing.
            If Not mbPropertyIdSet Then
                mstrPropertyId = clProperty.GetPropertyIDByPropertyName(DataBlock, [Property], moTable.TableID, False)
                mbPropertyIdSet = True
            End If

            If mdTools.IsNotEmpty(mstrPropertyId) Then
                moProperty = clProperty.GetPropertyByPropertyID(DataBlock, moTarget, mstrPropertyId, Nothing)
                If moProperty Is Nothing Then
                    ' No stored value: a new row marked prepared for adding is wrapped, with the
                    ' target and property id set, so Data still returns an object.
                    moProperty = New clProperty(DataBlock, New clRowData(xtbl.PJ.Table) With {.Status = clRowData.enRowStatus.enPreparedForAdding})
                    moProperty.Target = riIdentifier
                    moProperty.PropertyID = mstrPropertyId
                End If
            End If

        End Sub

    End Class

    ''' <summary>
    ''' A row element for a record that has not been saved. Its Data is a new row on its table,
    ''' keyed 'new' unless key='pregen'. Owner and reference fields are filled from the parent row
    ''' and the parent's context rows, then the XML field values are applied.
    ''' </summary>
    Public Class clTemplate
        Inherits clRow

        Public Shared ReadOnly PATH_NODE_NAME As String = "Mimevel.Template"

        Public ReadOnly Property GenerateKey As Boolean

        Public Sub New(oDataBlock As clDataBlock, oXElement As XElement, oParentRow As clElement, oCurrentRows As Dictionary(Of String, clRow), strPath As String)
            MyBase.New(oDataBlock, oXElement, oParentRow, oCurrentRows, strPath)

            GenerateKey = String.Compare(oXElement.Attribute("key")?.Value, "pregen") = 0
        End Sub

        ''' <summary>
        ''' Unlike clRow.GetData, a clTemplate parent is accepted too, so templates can be nested.
        ''' </summary>
        Friend Overrides Function GetData() As clData
            If Me.Parent.GetType() IsNot GetType(clRow) AndAlso Me.Parent.GetType() IsNot GetType(clTemplate) Then
                Return Nothing
            End If

            Dim oParentRow As clRowData = CType(Me.Parent, clRow).Data?.Row
            If oParentRow Is Nothing Then
                Return Nothing
            End If

            Dim oTemplate As New clRowData(Table)
            oTemplate.Key = "new"
            oTemplate.Status = clRowData.enRowStatus.enPreparedForAdding

            ' The owner follows the parent row when both tables use the same owner type; otherwise
            ' the table's default owner is used.
            If oParentRow.Table.OwnerType = Table.OwnerType Then
                oTemplate.Owner = oParentRow.Owner
            Else
                oTemplate.Owner = Table.GetDefaultOwner()
            End If

            ' With key='pregen', a string key field takes the data block's default key. An empty
            ' result, or an auto-counter key field, takes the table's counter value instead.
            ' Without pregen the key stays 'new', which JoinRows replaces with a placeholder in
            ' related rows.
            If GenerateKey Then
                If oTemplate.Table.KeyField.FieldType = mdFieldmap.enFieldType.enString Then
                    oTemplate.Key = DataBlock.GetDefaultKey(oTemplate.Table.TableID, oTemplate.Owner)
                End If
                If String.IsNullOrEmpty(oTemplate.Key) OrElse oTemplate.Table.KeyField.FieldType = mdFieldmap.enFieldType.enAutoCounterXP Then
                    oTemplate.Key = oTemplate.Table.GetCounterValue(DataBlock)
                End If
            End If

            ' Every table field not yet present is set to Nothing, so the template carries the
            ' table's full set of fields.
            For Each oMissingField As FieldMap.Entry In oTemplate.Table.Fields.Where(Function(oCurrentField As FieldMap.Entry) Not oTemplate.Fields.Contains(oCurrentField))
                oTemplate.SetFieldData(oMissingField, Nothing)
            Next

            ' Joins pass this template's id and the parent's id, so a 'new' key can be written as
            ' a placeholder. Each context row of the parent is loaded and joined as well.
            clRow.JoinRows(oTemplate, oParentRow, Id, Parent.Id)

            If Not Parent.Context Is Nothing Then
                For Each contextIdentifier In Parent.Context
                    clRow.JoinRows(oTemplate, DataBlock.QueryRow(contextIdentifier.Value.GetRowIdentifier(), False), Id, Parent.Id)
                Next
            End If

            ' XML field values are written last, so for a field also set by a join above, the XML
            ' value wins.
            If Not AdditionalFields Is Nothing AndAlso AdditionalFields.Count > 0 Then
                For intIndex As Integer = 0 To AdditionalFields.Count - 1
                    oTemplate.SetFieldData(AdditionalFields(intIndex), AdditionalFieldsValues(intIndex))
                Next
            End If

            Return RowFactory(Table, oTemplate, [Alias])
        End Function

    End Class

    ''' <summary>
    ''' A list element. Its Data is a table of rows, fields and column styles that GetList builds
    ''' from the list name. The filter comes from the element's sort, filter and dom, and the
    ''' context from the parent row or from named fetched rows. The shared GetList overloads also
    ''' accept plain SQL, and GetPropertyList takes a property name.
    ''' </summary>
    Public Class clList
        Inherits clElement

        ''' <summary>
        ''' Rows and Fields come from the same query. FieldsStyle holds the styles added while the
        ''' list SQL was built, followed by one style per visible result column.
        ''' </summary>
        Public Class clData
            <Required>
            Public Property Entity As String

            <Required>
            Public Property Rows As New List(Of clRowData)
            <Required>
            Public Property Fields As New List(Of FieldMap.Entry)
            <Required>
            Public Property FieldsStyle As New List(Of clMimevelData.clList.clFieldStyle)
        End Class

        Public Class clField
            Inherits clRow.clField
            Public Property Width As UInt32?
            Public Property Display As Boolean?

        End Class

        Public Class clFieldStyle
            Public Property Visible As Boolean
            Public Property Width As String
            Public Property Format As String

            Public Property Title As String

            Public Property AliasedFieldId As String

        End Class

        ''' <summary>
        ''' Everything that narrows a list: raw dom text, a compiled where and sort, extra select
        ''' fields, a structured filter tree, context rows, report parameters and a free-text query.
        ''' </summary>
        Public Class clFilter
            Public Property Dom As String

            Public Property Where As clSQLQueryNew.clFilter
            Public Property Sort As clSQLQueryNew.clSortList
            Public Property AdditionalFields As List(Of FieldMap.Entry)
            Public Property Filter As clFilterElement
            Public Property Context As New clContext
            Public Property ReportParameters As mdReport.ReportParameterCache
            Public Property Query As String

            ''' <summary>
            ''' Node of a structured filter. Logic nodes combine their Parts with AND or OR.
            ''' Condition nodes compare Field with Value using Op.
            ''' </summary>
            Public Class clFilterElement

                Public Enum enType
                    Logic
                    Condition
                End Enum
                <Required>
                Public Property Type As enType

                Public Enum enLogic
                    LOGIC_AND
                    LOGIC_OR
                End Enum
                Public Property Logic As enLogic
                Public Property Parts As List(Of clFilterElement)

                Public Property Op As mdPublicEnums.enClause_Operator?
                Public Property Field As String
                Private _Value As Object
                Public Property Value As Object
                    Get
                        Return _Value
                    End Get
                    Set(value As Object)
                        _Value = value
                    End Set
                End Property
            End Class

            Friend Class clCustomFilterField
                Inherits FieldMap.Entry
                Implements ISQL

                ''' <summary>
                ''' Uses RealFieldName, or FieldID when that is Nothing. It removes double and
                ''' single quotes, backslashes, dots, slashes and whitespace, then wraps the rest in
                ''' double quotes, so my.field x becomes myfieldx in quotes. An empty name throws.
                ''' </summary>
                Public Overrides Function GetSQL() As String Implements ISQL.GetSQL
                    Dim strFieldName = If(Me.RealFieldName, Me.FieldID)
                    If String.IsNullOrEmpty(strFieldName) Then
                        Throw New MimevelException("clCustomFilterField: no field name set")
                    End If
                    Return """" & (New System.Text.RegularExpressions.Regex("[""\\'\./\s]")).Replace(strFieldName, "") & """"
                End Function

                Public Sub New()
                End Sub
            End Class

        End Class

        ''' <summary>
        ''' Copies a mapped field under the column alias as its FieldID, while RealFieldID still
        ''' returns the mapped id. This lets two result columns from the same field be told apart.
        ''' </summary>
        Public Class clAliasField
            Inherits FieldMap.Entry

            Private ReadOnly mstrRealFieldID As String

            Public Sub New(oField As FieldMap.Entry, strFieldIDAlias As String)
                MyBase.New(oField)

                mstrRealFieldID = oField.FieldID
                Me.FieldID = strFieldIDAlias
            End Sub

            Public Overrides ReadOnly Property RealFieldID As String
                Get
                    Return mstrRealFieldID
                End Get
            End Property
        End Class

        Private moData As clData

        Public ReadOnly Property ContextEntities As String()
        Public ReadOnly Property ListName As String

        Public Shared ReadOnly PATH_NODE_NAME As String = "Mimevel.DataList"

        Public ReadOnly Property Data As clData
            Get
                If Not moData Is Nothing Then
                    Return moData
                End If

                moData = GetData()

                Return moData
            End Get
        End Property

        Public Sub New(oDataBlock As clDataBlock, oXElement As XElement, oParentRow As clElement, oCurrentRows As Dictionary(Of String, clRow), strPath As String)
            MyBase.New(oDataBlock, oXElement, oParentRow, oCurrentRows, strPath)

            ' context holds comma-separated keys that GetData looks up in FetchedRows. Without the
            ' attribute, the parent row is the only context.
            ContextEntities = If(oXElement.Attribute("context")?.Value Is Nothing, Nothing, oXElement.Attribute("context").Value.Split(","))
            ListName = XElement.Attribute("list")?.Value
        End Sub

        Friend Sub Clear()
            moData = Nothing
        End Sub

        ''' <summary>
        ''' Requires a parent of exactly type clRow that has row data. The context is either the
        ''' parent's identifier stored under this list's id, or, for each name in ContextEntities,
        ''' the fetched row stored under that key. Names with no row or no data are skipped.
        ''' </summary>
        Friend Function GetData() As clData
            If Me.Parent.GetType() IsNot GetType(clRow) Then
                Return Nothing
            End If

            Dim oParentRow As clRowData = CType(Me.Parent, clRow).Data?.Row
            If oParentRow Is Nothing Then
                Return Nothing
            End If

            Dim oFilter As New clFilter
            If ContextEntities Is Nothing Then
                oFilter.Context.AddOrSet(Id, New clContextIdentifier(oParentRow))
            Else
                For Each strEntity In ContextEntities
                    Dim oRow As clRow.clData = FetchedRows.GetValueOrDefault(strEntity)?.Data
                    If Not oRow Is Nothing Then
                        oFilter.Context.AddOrSet(strEntity, New clContextIdentifier(oRow.GetRowIdentifier()))
                    End If
                Next
            End If
            oFilter.Sort = Sort
            oFilter.Where = Where
            oFilter.AdditionalFields = AdditionalFields

            Return GetList(DataBlock, oFilter, ListName)
        End Function

        ''' <summary>
        ''' Builds the list SQL from the name, then runs it through GetListInternal. Checks run in
        ''' this order: a report with that name, a name ending in '.*', tag lists, form lists, fixed
        ''' names, and finally the default builder. Tag, printer and portal lists return directly.
        ''' </summary>
        Public Shared Function GetList(oDataBlock As clDataBlock, oFilter As clFilter, strListName As String) As clData
            Dim oResult As New clData()
            Dim oSQL As New clSQLSplit()

            Dim colFieldsStyle As New List(Of clFieldStyle)
            ' Example: 'sales.my_entity' looks up the entity 'my.entity'. If that finds no table,
            ' the entity becomes Nothing and the first part, 'sales', is tried as a table name.
            Dim oEntity = GetListNameEntity(strListName)
            Dim oTable As TableMap.Entry = oEntity.Item2
            Dim strEntity As String = oEntity.Item1

            Dim reportIdentifier = mdReport.GetReportIdentifierFromName(oDataBlock, strListName)
            If Not reportIdentifier Is Nothing Then
                oSQL.SQLInputString = GetReportSQL(oDataBlock, reportIdentifier, colFieldsStyle)
            Else
                Dim oSQLQuery As New clSQLQueryNew(oTable, enSqlFlags.None)

                ' '.*' selects every field of the table, each with a visible style.
                If strListName.EndsWith(".*") Then
                    For Each oField As FieldMap.Entry In oTable.Fields
                        oSQLQuery.Fields.Add(oField)
                        colFieldsStyle.Add(New clFieldStyle() With {.Visible = True})
                    Next
                Else

                    If IsTagList(strListName) Then
                        Return GetTagList(oDataBlock, oFilter, colFieldsStyle, strListName)
                    ElseIf IsCustomFormList(strListName) Then
                        ParseCustomFormSQL(oSQLQuery, oTable, colFieldsStyle, strListName)
                    ElseIf String.Compare(strListName, "event.bycontext", StringComparison.OrdinalIgnoreCase) = 0 Then
                        ' These context-based lists read only the first context entry and return
                        ' an empty list when there is none.
                        If oFilter.Context.Count = 0 Then
                            Return New clData
                        End If
                        oSQLQuery = clEventReference.GetQueryForFill(oFilter.Context.First.Value.GetRowIdentifier(), Nothing, clEventReference.enFilesSelect.All)
                        ParseEventByContextSQL(oSQLQuery, oFilter, colFieldsStyle)
                    ElseIf String.Compare(strListName, "eventreference.bytarget", StringComparison.OrdinalIgnoreCase) = 0 Then
                        If oFilter.Context.Count = 0 Then
                            Return New clData
                        End If
                        oSQLQuery = clEventReference.GetQueryForTarget(oDataBlock, oFilter.Context.First.Value.GetRowIdentifier(), False, clEventReference.enFilesSelect.None)
                        ' The context was already used to build the query. Clearing it keeps
                        ' ParseListFilters from adding a context condition as well.
                        oFilter.Context.Clear()
                        oSQLQuery.Sort.Clear()
                        oSQLQuery.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("7K903", False, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))
                    ElseIf String.Compare(strListName, "document.byeventreference", StringComparison.OrdinalIgnoreCase) = 0 Then
                        If oFilter.Context.Count = 0 Then
                            Return New clData
                        End If
                        oSQLQuery = clEventReference.GetQueryForFill(oFilter.Context.First.Value.GetRowIdentifier(), Nothing, clEventReference.enFilesSelect.ActiveOnly)
                        oFilter.Context.Clear()
                        oSQLQuery.Sort.Clear()
                        oSQLQuery.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("7Q903", False, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))
                    ElseIf String.Compare(strListName, "event.obsoletefiles.byeventreference", StringComparison.OrdinalIgnoreCase) = 0 Then
                        If oFilter.Context.Count = 0 Then
                            Return New clData
                        End If
                        oSQLQuery = clEventReference.GetQueryForFill(oFilter.Context.First.Value.GetRowIdentifier(), Nothing, clEventReference.enFilesSelect.ObsoleteOnly)
                        oFilter.Context.Clear()
                        oSQLQuery.Sort.Clear()
                    ElseIf String.Compare(strListName, "processstate.bycontext", StringComparison.OrdinalIgnoreCase) = 0 Then
                        If oFilter.Context.Count = 0 Then
                            Return New clData
                        End If
                        ParseProcessStateByContextSQL(oSQLQuery, colFieldsStyle)
                    ElseIf String.Compare(strListName, "printers", StringComparison.OrdinalIgnoreCase) = 0 Then
                        Return GetPrintersList()
                    ElseIf strListName.EqualsCI("portals") Then
                        Return GetPortalKeysList()
                    Else
                        ParseDefaultListSQL(oDataBlock, oSQLQuery, oTable, colFieldsStyle, strListName)
                    End If
                End If

                ' A final sort is appended after any sort already set: on the key, or for DISTINCT
                ' queries on the first selected field, since those may not select the key.
                If Not oSQLQuery.Distinct Then
                    oSQLQuery.Sort.Add(oTable.KeyField.FieldID, Nothing)
                Else
                    oSQLQuery.Sort.Add(CType(oSQLQuery.Fields(0), FieldMap.Entry).FieldID, Nothing)
                End If

                oSQL.SQLInputString = oSQLQuery.GetSQL()
            End If

            ' An entity found from the list name takes precedence; otherwise the table's entity is
            ' used.
            oResult.Entity = If(strEntity, If(oTable Is Nothing, Nothing, oTable.Entity))

            Return GetListInternal(oDataBlock, oResult, oFilter, oSQL, oTable, colFieldsStyle, strListName)
        End Function

        ''' <summary>
        ''' Plain SQL lists run without a table, so neither a user-rights nor a context condition is
        ''' added. Filters, '@@' parameters and the read-only rewrite still apply.
        ''' </summary>
        Public Shared Function GetList(oDataBlock As clDataBlock, strSQL As String) As clData
            Return GetListInternal(oDataBlock, New clData, New clFilter, New clSQLSplit() With {.SQLInputString = strSQL}, Nothing, New List(Of clFieldStyle), "query list")
        End Function

        Public Shared Function GetList(oDataBlock As clDataBlock, strSQL As String, oListTable As TableMap.Entry, Optional oFilter As clFilter = Nothing) As clData
            Return GetListInternal(oDataBlock, New clData With {.Entity = oListTable.Entity}, If(oFilter, New clFilter), New clSQLSplit() With {.SQLInputString = strSQL}, oListTable, New List(Of clFieldStyle), "query list")
        End Function

        ''' <summary>
        ''' Lists the stored values of one property for the table of the first context row; a filter
        ''' without context throws. The list name 'propertylist~' + name appears only in messages
        ''' and in parameter handling.
        ''' </summary>
        Public Shared Function GetPropertyList(oDataBlock As clDataBlock, oFilter As clMimevelData.clList.clFilter, strPropertyName As String) As clData
            Dim resultData As New clData() With {.Entity = xtbl.PW.Table.Entity}

            Dim oSQL As New clSQLSplit()

            Dim strListName = "propertylist~" & strPropertyName

            If oFilter.Context Is Nothing OrElse oFilter.Context.Count = 0 Then
                Throw New MimevelException(_T("Die Eigenschaftsliste konnte nicht ermittelt werden", Nothing), New MimevelException("no property list context present"))
            End If

            Dim strTableID = oFilter.Context.First.Value.GetRowIdentifier.TableID

            oSQL.SQLInputString = clProperty.GetPropertyValuesSQLByPropertyName(strPropertyName, strTableID).GetSQL()

            Return GetListInternal(oDataBlock, resultData, oFilter, oSQL, xtbl.PW.Table, New List(Of clFieldStyle), strListName)

        End Function

        ''' <summary>
        ''' Common pipeline. Filter and context conditions are appended first, then user-rights
        ''' conditions; then the '@@' parameters in the finished SQL are replaced and the query is
        ''' made read-only before reading. Parameter replacement works on the text the earlier steps
        ''' produced and reuses the context rows they loaded.
        ''' </summary>
        Private Shared Function GetListInternal(oDataBlock As clDataBlock, oResult As clData, oFilter As clFilter, oSQLSplit As clSQLSplit, oTable As TableMap.Entry, colFieldsStyle As List(Of clMimevelData.clList.clFieldStyle), strListName As String) As clData
            Dim dictContextRows As New Dictionary(Of TableMap.Entry, clRowData)
            ParseListFilters(oDataBlock, oFilter, oSQLSplit, oTable, dictContextRows)
            ParseUserRightsFilters(oDataBlock, oSQLSplit, oTable)
            Dim strSQL As String = ReplaceSQLParameters(oDataBlock, oFilter, dictContextRows, strListName, oSQLSplit.SQLOutputString)
            strSQL = clSQLOptimizer.ToReadonlyQuery(strSQL)

            Try
                ' KeyInfo makes the schema report aliasing, base column names and hidden columns,
                ' which the loop below uses. Any failure, including a missing reader, is rethrown
                ' with the list name and the SQL.
                Using oReader As DbDataReader = oDataBlock.GetDataEngine().GetDataReaderFromQuery(strSQL, CommandBehavior.KeyInfo Or CommandBehavior.SequentialAccess, True)
                    If oReader Is Nothing Then
                        Throw New MimevelException(_T("Fehler in der Listenabfrage", Nothing), New MimevelException($"something went wrong in the SQL of the list: {strListName}"))
                    End If

                    Dim colFields As New List(Of FieldMap.Entry)

                    Using oSchema As DataTable = oReader.GetSchemaTable()
                        For Each oRow As DataRow In oSchema.Rows
                            Dim sFieldName As String = MakeText(oRow("ColumnName"))

                            ' An unnamed column is named 'Col' plus the number of columns kept so
                            ' far; for example, the third kept column becomes Col2.
                            If sFieldName Is Nothing OrElse sFieldName = "" Then sFieldName = $"Col{CStr(colFields.Count)}"

                            Dim strAliasFieldId As String = Nothing
                            Dim oField As FieldMap.Entry = Nothing
                            ' Aliased columns are looked up by their base column. The cloned field
                            ' is wrapped below as a clAliasField named after the alias.
                            If MakeBool(oRow("IsAliased")) Then
                                sFieldName = oRow("BaseColumnName").ToString()
                                oField = FieldNameToField(sFieldName)?.Clone()
                                strAliasFieldId = oField.FieldID
                            Else
                                oField = FieldNameToField(sFieldName)
                            End If
                            If oField Is Nothing Then
                                ' Unknown columns are matched against the filter's extra fields.
                                ' As a last resort a field is made from the column itself: the id
                                ' is padded to three characters with '-', so 'ab' becomes 'ab-',
                                ' and the type comes from the column's data type and size.
                                oField = oFilter.AdditionalFields?.Find(Function(fld) fld.FieldID = sFieldName)
                            End If
                            If oField Is Nothing Then
                                oField = New FieldMap.Entry() With {
                                    .FieldID = sFieldName.PadRight(3, "-"c),
                                    .FieldType = clDataEngine.GetMimevelFieldType(MakeText(oRow("DataTypeName")), "", MakeInt(oRow("ColumnSize"))),
                                    .RealFieldName = sFieldName,
                                    .FriendlyName = sFieldName,
                                    .Table = oTable
                                }
                            End If

                            If Not strAliasFieldId Is Nothing Then
                                oField = New clAliasField(oField, MakeText(oRow("ColumnName")))
                            End If
                            ' Hidden columns, such as key columns a provider adds for KeyInfo, get
                            ' neither a field nor a style. A name containing '(hide)' keeps the
                            ' column but marks its style invisible.
                            If Not MakeBool(oRow("IsHidden")) Then
                                colFieldsStyle.Add(New clFieldStyle With {.Visible = Not sFieldName.Contains("(hide)"), .AliasedFieldId = strAliasFieldId})
                                colFields.Add(oField)
                            End If
                        Next
                    End Using

                    Do While oReader.Read()
                        Dim oRowData As New clRowData(colFields, oReader)
                        oResult.Rows.Add(oRowData)
                    Loop
                    oResult.Fields = colFields
                End Using

                oResult.FieldsStyle = colFieldsStyle
            Catch ex As Exception
                Throw New MimevelException(_T("list_query_error", "Fehler in der Listenabfrage"), New MimevelException($"List name: '{strListName}' sql=\n{strSQL}", ex))
            End Try

            Return oResult
        End Function

        ''' <summary>
        ''' Runs a tag-based list through the data list factory, passing the query text and the dom
        ''' filter as tags. In enum lists only column 0Z999 is visible; in other tag lists the key
        ''' column and 73802 are. The entity is the first tag in the handler's collection.
        ''' </summary>
        Private Shared Function GetTagList(oDataBlock As clDataBlock, oListFilter As clFilter, colFieldsStyle As List(Of clFieldStyle), strTagListName As String) As clData
            Dim oTagHandler As New clTagHandler(strTagListName)
            If Not String.IsNullOrEmpty(oListFilter.Query) Then
                oTagHandler("query") = oListFilter.Query
            End If
            If Not String.IsNullOrEmpty(oListFilter.Dom) Then
                oTagHandler("filter") = oListFilter.Dom
            End If

            Dim oListResult As clDataEngine.clGetListData = New clDataListFactory(oDataBlock, oTagHandler, Nothing, "GetListInternal").Query()
            Dim oResult As New clData

            If oListResult.Rows.Count > 0 Then
                For Each oField In oListResult.Rows(0).Fields
                    If strTagListName.StartsWith("enum", StringComparison.OrdinalIgnoreCase) Then
                        colFieldsStyle.Add(New clFieldStyle With {.Visible = oField.FieldID = "0Z999"})
                    Else
                        colFieldsStyle.Add(New clFieldStyle With {.Visible = oField.FieldID = oField.Table.KeyField.FieldID OrElse oField.FieldID = "73802"})
                    End If
                Next
            End If

            If oListResult.Rows.Count > 0 Then
                oResult.Fields = oListResult.Rows(0).Fields
            End If
            oResult.Rows = oListResult.Rows
            oResult.Entity = oTagHandler.Collection.ElementAt(0).Key
            oResult.FieldsStyle = colFieldsStyle

            Return oResult
        End Function

        ''' <summary>
        ''' Only column 0Z000 is visible. With no result the list has no rows and no fields.
        ''' </summary>
        Private Shared Function GetPrintersList() As clData
            Dim oResult As New clData()
            Dim oListResult As clDataEngine.clGetListData = clPrintJob.GetPrintersData()
            Dim colFields As New List(Of FieldMap.Entry)

            Dim colFieldsStyle As New List(Of clFieldStyle)

            If Not (oListResult Is Nothing) AndAlso oListResult.Rows.Count > 0 Then
                colFields.AddRange(oListResult.Rows(0).Fields)
                For Each oField In oListResult.Rows(0).Fields
                    colFieldsStyle.Add(New clFieldStyle With {.Visible = oField.FieldID = "0Z000"})
                Next
            End If
            If Not (oListResult Is Nothing) Then
                oResult.Rows = oListResult.Rows
            End If
            oResult.Fields = colFields
            oResult.FieldsStyle = colFieldsStyle
            Return oResult
        End Function

        ''' <summary>
        ''' Each portal key becomes a row on a dummy table whose two values are both the key. The
        ''' fields are taken from the first row, and only 0Z000 is shown.
        ''' </summary>
        Private Shared Function GetPortalKeysList() As clData
            Dim strPortalKeys = mdLicense.GetPortalKeys()

            Dim rows As New List(Of clRowData)
            Dim oFields As New List(Of FieldMap.Entry)
            Dim colFieldsStyle As New List(Of clFieldStyle)

            For Each strKey As String In strPortalKeys
                rows.Add(New clRowData(New clRowIdentifier(strKey, Nothing, mdFieldmap.DummyTable()), {strKey, strKey}))
            Next
            oFields.AddRange(rows(0).Fields)

            For Each oField In rows(0).Fields
                colFieldsStyle.Add(New clFieldStyle With {.Visible = oField.FieldID = "0Z000"})
            Next

            Return New clData() With {
                .Rows = rows,
                .Fields = oFields,
                .FieldsStyle = colFieldsStyle
            }
        End Function

        ''' <summary>
        ''' Reads the report row. When field 90836 holds text, it is parsed as XML and each node
        ''' under Designer/MainColumns adds a style. The SQL returned is the text of field 90003.
        ''' </summary>
        Private Shared Function GetReportSQL(oDataBlock As clDataBlock, oTargetReport As clRowIdentifier, colFieldsStyle As List(Of clFieldStyle)) As String
            Dim oReport As clRowData = oDataBlock.QueryRow(oTargetReport, False)
            Dim oXmlFlags As String = oReport.FieldData("90836", Nothing).ValueString()

            If (oXmlFlags.Length <> 0) Then
                Dim oDesigner As XElement = XElement.Parse(oXmlFlags).Element("Designer")?.Element("MainColumns")
                If Not oDesigner Is Nothing Then
                    For Each oColumn As XElement In oDesigner.Descendants()
                        ' Visible is false only for the text 'false', in any letter case. A
                        ' missing attribute leaves the column visible, because Nothing compares
                        ' unequal to 'false'.
                        colFieldsStyle.Add(New clFieldStyle With {
                            .Visible = oColumn.Attribute("Visible")?.Value.ToLower() <> "false",
                            .Width = oColumn.Attribute("Width")?.Value,
                            .Title = oColumn.Attribute("FriendlyName")?.Value,
                            .Format = oColumn.Attribute("Format")?.Value
                        })
                    Next
                End If
            End If

            Return oReport.FieldData("90003", Nothing).ValueString()
        End Function

        ''' <summary>
        ''' Only SQL containing '@@' goes to the report parameter parser. Its callback resolves a
        ''' field id from the context rows. The key field returns the context Id and the owner field
        ''' the Owner. Any other field of the same table is read from that row, which is loaded once
        ''' and kept in dictContextRows, which ParseListFilters may already have filled. Unmatched
        ''' fields give Nothing.
        ''' </summary>
        Private Shared Function ReplaceSQLParameters(oDataBlock As clDataBlock, oListFilter As clFilter, dictContextRows As Dictionary(Of TableMap.Entry, clRowData), strListName As String, strSQL As String) As String
            If strSQL.Contains("@@") Then
                Dim oVBA As New clVBA(oDataBlock, "clReportEventHandler:InitEventHandling", oListFilter.ReportParameters)
                oVBA.FetchData = Function(strField As String)
                                     If String.IsNullOrEmpty(strField) Then
                                         Return Nothing
                                     End If

                                     For Each oContextIdentifier In oListFilter.Context.Values
                                         Dim oIdentifier = oContextIdentifier.GetRowIdentifier()

                                         If oIdentifier.Table.KeyField.FieldID = strField Then
                                             Return oContextIdentifier.Id
                                         End If
                                         If oIdentifier.Table.OwnerField.FieldID = strField Then
                                             Return oContextIdentifier.Owner
                                         End If

                                         Dim oTable As TableMap.Entry = FieldNameToField(strField)?.Table

                                         If Not oTable Is Nothing AndAlso oTable.TableID = oIdentifier.TableID Then
                                             Dim oRowData As clRowData = dictContextRows.GetValueOrDefault(oTable)

                                             If oRowData Is Nothing Then
                                                 oRowData = oDataBlock.QueryRow(oIdentifier, True)
                                                 dictContextRows.AddOrSet(oTable, oRowData)
                                             End If

                                             Return oRowData.FieldData(strField, Nothing)
                                         End If
                                     Next
                                     Return Nothing
                                 End Function

                Return mdReport.ParseUserParameters(oDataBlock, oVBA, strSQL, False, Nothing)
            End If

            Return strSQL
        End Function

        ''' <summary>
        ''' Each 'form.*' name filters field 91802 by one form type, while 'form.all' adds no
        ''' condition. Four columns are selected: key and 91804 visible, owner and 91802 hidden,
        ''' with their styles added in the same order.
        ''' </summary>
        Private Shared Sub ParseCustomFormSQL(oSQL As clSQLQueryNew, oTable As TableMap.Entry, colFieldsStyle As List(Of clFieldStyle), strListName As String)
            Dim oFilter As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND)

            If strListName = "form.app" Then
                oFilter.AddSimplePart("91802", clCustomForm.enCFType.LiveApp)
            End If
            If strListName = "form.component" Then
                oFilter.AddSimplePart("91802", clCustomForm.enCFType.LiveComponent)
            End If
            If strListName = "form.form" Then
                oFilter.AddSimplePart("91802", clCustomForm.enCFType.LiveForm)
            End If
            If strListName = "form.function" Then
                oFilter.AddSimplePart("91802", clCustomForm.enCFType.LiveFunctionLibrary)
            End If
            If strListName = "form.config" Then
                oFilter.AddSimplePart("91802", clCustomForm.enCFType.LiveConfig)
            End If
            If strListName = "form.widget" Then
                oFilter.AddSimplePart("91802", clCustomForm.enCFType.LiveWidget)
            End If

            oSQL.Where.Parts.Add(oFilter)

            oSQL.Fields.Add(oTable.KeyField)
            colFieldsStyle.Add(New clFieldStyle With {.Visible = True})
            oSQL.Fields.Add(FieldNameToField(oTable.OwnerField.FieldID))
            colFieldsStyle.Add(New clFieldStyle With {.Visible = False})
            oSQL.Fields.Add(FieldNameToField("91802"))
            colFieldsStyle.Add(New clFieldStyle With {.Visible = False})
            oSQL.Fields.Add(FieldNameToField("91804"))
            colFieldsStyle.Add(New clFieldStyle With {.Visible = True})
        End Sub

        ''' <summary>
        ''' Adds the columns in order with matching styles. The context is cleared because the query
        ''' was already built from it.
        ''' </summary>
        Private Shared Sub ParseEventByContextSQL(oSQL As clSQLQueryNew, oListFilter As clFilter, colFieldsStyle As List(Of clFieldStyle))
            oSQL.Fields.Add(FieldNameToField("7K000"))
            colFieldsStyle.Add(New clFieldStyle With {.Visible = False})
            oSQL.Fields.Add(FieldNameToField("7K999"))
            colFieldsStyle.Add(New clFieldStyle With {.Visible = False})

            oSQL.Fields.Add(FieldNameToField("7K800"))
            colFieldsStyle.Add(New clFieldStyle With {.Visible = True})
            oSQL.Fields.Add(FieldNameToField("7K806"))
            colFieldsStyle.Add(New clFieldStyle With {.Visible = True})
            oSQL.Fields.Add(FieldNameToField("7K804"))
            colFieldsStyle.Add(New clFieldStyle With {.Visible = True})
            oSQL.Fields.Add(FieldNameToField("7K805"))
            colFieldsStyle.Add(New clFieldStyle With {.Visible = True})
            oSQL.Fields.Add(FieldNameToField("7Q800"))
            colFieldsStyle.Add(New clFieldStyle With {.Visible = True})
            oSQL.Fields.Add(FieldNameToField("7Q801"))
            colFieldsStyle.Add(New clFieldStyle With {.Visible = False})

            oSQL.Fields.Add(FieldNameToField("7L000"))
            colFieldsStyle.Add(New clFieldStyle With {.Visible = False})
            oSQL.Fields.Add(FieldNameToField("7L999"))
            colFieldsStyle.Add(New clFieldStyle With {.Visible = False})

            oListFilter.Context.Clear()
        End Sub

        ''' <summary>
        ''' Selects from three joined tables where 78811 IS NULL. The context is kept, so
        ''' ParseListFilters still limits the rows to it.
        ''' </summary>
        Private Shared Sub ParseProcessStateByContextSQL(oSQL As clSQLQueryNew, colFieldsStyle As List(Of clFieldStyle))
            oSQL.From.Table = xtbl.WV.Table
            oSQL.From.AddTable(xtbl.ZU.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
            oSQL.From.AddTable(xtbl.PZ.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
            oSQL.Where.AddSimplePart("78811", Nothing, mdPublicEnums.enClause_Operator.Clause_IS)

            oSQL.Fields.Add(FieldNameToField("78000"))
            colFieldsStyle.Add(New clFieldStyle With {.Visible = False})
            oSQL.Fields.Add(FieldNameToField("78999"))
            colFieldsStyle.Add(New clFieldStyle With {.Visible = False})
            oSQL.Fields.Add(FieldNameToField("78813"))
            colFieldsStyle.Add(New clFieldStyle With {.Visible = True})
            oSQL.Fields.Add(FieldNameToField("A0800"))
            colFieldsStyle.Add(New clFieldStyle With {.Visible = True})
            oSQL.Fields.Add(FieldNameToField("A1801"))
            colFieldsStyle.Add(New clFieldStyle With {.Visible = True})
            oSQL.Fields.Add(FieldNameToField("A2814"))
            colFieldsStyle.Add(New clFieldStyle With {.Visible = True})


            oSQL.Fields.Add(FieldNameToField("A1000"))
            colFieldsStyle.Add(New clFieldStyle With {.Visible = False})
            oSQL.Fields.Add(FieldNameToField("A1999"))
            colFieldsStyle.Add(New clFieldStyle With {.Visible = False})
        End Sub

        ''' <summary>
        ''' Reads the list options from the name as tags: distinct, a filter (or listfilter) clause
        ''' and the list columns. A known table uses its default list fields and ignores the listed
        ''' columns. Without a table, the first column's table is used, or else the first entry is
        ''' tried as a table name, whose default fields then replace the list. oTable is ByRef, so
        ''' GetList continues with the table found here.
        ''' </summary>
        Private Shared Sub ParseDefaultListSQL(oDataBlock As clDataBlock, oSQL As clSQLQueryNew, ByRef oTable As TableMap.Entry, colFieldsStyle As List(Of clFieldStyle), strListName As String)
            Dim colFields() As String = Nothing

            Dim oTagHandler As New clTagHandler(strListName)
            oSQL.Distinct = MakeBool(oTagHandler("distinct"))

            Dim strListFilter As String = If(oTagHandler("filter"), oTagHandler("listfilter"))

            If Not (strListFilter Is Nothing) Then
                oSQL.Where.Parts.Add(New clSQLQueryNew.clConditionWhereClause(oDataBlock, strListFilter))
            End If

            colFields = MakeText(oTagHandler("list")).Replace("list,", "").Split(",", StringSplitOptions.RemoveEmptyEntries)

            If Not oTable Is Nothing Then
                colFields = mdGlobals.Settings.DBProps.DefaultListFields(oTable.TableID, False)
            ElseIf colFields.Length > 0 Then
                oTable = FieldNameToField(colFields(0))?.Table

                If oTable Is Nothing Then
                    oTable = mdGlobals.TableMap.FindTable(colFields(0))

                    If Not oTable Is Nothing Then
                        colFields = mdGlobals.Settings.DBProps.DefaultListFields(oTable.TableID, False)
                    End If
                End If
            End If

            ' Unknown names are skipped without a style, so each style matches a selected field.
            For Each oField In Array.ConvertAll(colFields, Function(x) FieldNameToField(x))
                If Not oField Is Nothing Then
                    oSQL.Fields.Add(oField)
                    colFieldsStyle.Add(New clFieldStyle() With {.Visible = True})
                End If
            Next

            ' Key and owner are added as hidden columns so each row carries its identity. DISTINCT
            ' lists skip this, since extra columns would change which rows count as distinct.
            If Not oSQL.Fields.Contains(oTable.KeyField) AndAlso Not oSQL.Distinct Then
                oSQL.Fields.Add(FieldNameToField(oTable.KeyField.FieldID))
                colFieldsStyle.Add(New clFieldStyle With {.Visible = False})
            End If

            If Not oSQL.Fields.Contains(oTable.OwnerField) AndAlso Not oSQL.Distinct Then
                oSQL.Fields.Add(FieldNameToField(oTable.OwnerField.FieldID))
                colFieldsStyle.Add(New clFieldStyle With {.Visible = False})
            End If
        End Sub

        ''' <summary>
        ''' Appends the session's rights condition for '21'. For product-owned tables, every '21000'
        ''' in it becomes this table's owner field. For table 78, a leading '21000' becomes '78802',
        ''' so '21000 IN (...)' turns into '78802 IN (...)', and the condition is ORed with 78800 in
        ''' 21, 80 or 20. No table, or an empty condition, adds nothing.
        ''' </summary>
        Private Shared Sub ParseUserRightsFilters(oDataBlock As clDataBlock, oSqlSplitter As clSQLSplit, oTable As TableMap.Entry)
            If Not oTable Is Nothing AndAlso oTable.OwnerType = mdFieldmap.enOwnerType.enOwnerProdukt Then
                Dim strRights As String = SessionInfo.RightsManager.GetFilterCondition("21")
                If mdTools.IsNotEmpty(strRights) Then
                    strRights = strRights.Replace("21000", oTable.OwnerField.FieldID)
                    oSqlSplitter.AppendSQLWhere(New clSQLQueryNew.clConditionWhereClause(oDataBlock, strRights).GetSQL())
                End If
            ElseIf Not oTable Is Nothing AndAlso oTable.TableID = "78" Then
                ' Process Events Right Limitation
                Dim strRights As String = SessionInfo.RightsManager.GetFilterCondition("21")
                If mdTools.IsNotEmpty(strRights) Then
                    If strRights.StartsWith("21000") Then
                        strRights = "78802" & strRights.Substring(5)
                    End If

                    Dim oOrFilter As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR)

                    oOrFilter.AddSimplePart("78800", {"21", "80", "20"}, enClause_Operator.Clause_Equals Or mdPublicEnums.enClause_Operator.Clause_IS Or enClause_Operator.Clause_IN)
                    oOrFilter.Parts.Add(New clSQLQueryNew.clConditionWhereClause(oDataBlock, strRights))

                    oSqlSplitter.AppendSQLWhere(oOrFilter.GetSQL())
                End If

            End If
        End Sub

        ''' <summary>
        ''' Turns the filter into SQL pieces. Extra fields go into SELECT, and the structured filter
        ''' is nested into Where as an AND group. Where goes into WHERE, context rows become one OR
        ''' group, sort sets ORDER BY, and a search query becomes a search over several fields.
        ''' </summary>
        Private Shared Sub ParseListFilters(oDataBlock As clDataBlock, oListFilter As clFilter, oSqlSplitter As clSQLSplit, oTable As TableMap.Entry, dictContextRows As Dictionary(Of TableMap.Entry, clRowData))
            If Not oListFilter?.AdditionalFields Is Nothing Then
                For Each oField In oListFilter.AdditionalFields
                    oSqlSplitter.AppendSQLSelect(oField.GetSQLWithAlias(True, "", enSqlFlags.None))
                Next
            End If

            ' Where is created when missing, so the structured filter below has a place to go.
            ' This changes the filter object that was passed in.
            If oListFilter?.Where Is Nothing Then
                oListFilter.Where = New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND)
            End If
            If Not oListFilter?.Filter Is Nothing Then
                Dim oConditionParts As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND)
                ParseFilter(oTable, oConditionParts, oListFilter.Filter)
                If Not oConditionParts Is Nothing AndAlso oConditionParts.Parts.Count > 0 Then
                    Dim oJoinParts As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND)
                    oJoinParts.Parts.Add(oConditionParts)
                    oListFilter.Where.Parts.Add(oJoinParts)
                End If
            End If
            If Not oListFilter?.Where Is Nothing Then
                oSqlSplitter.AppendSQLWhere(oListFilter.Where.GetSQL())
            End If

            If Not oTable Is Nothing Then
                ' Each context row is loaded and kept in dictContextRows. A row on the list's own
                ' table matches itself; other rows match through a join. The items are ORed, so
                ' rows related to any one context row qualify. DisableAutoWhere skips every item.
                If Not oListFilter?.Context Is Nothing AndAlso oListFilter.Context.Count > 0 Then
                    Dim oOrParts As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR)
                    For Each oContextItem In oListFilter.Context
                        If Not oSqlSplitter.CheckMimevelOption(clSQLSplit.enMimevelSQLOptions.DisableAutoWhere) Then
                            Dim oContextRow As clRowData = oDataBlock.QueryRow(oContextItem.Value.GetRowIdentifier(), False)
                            dictContextRows.AddOrSet(oContextRow.Table, oContextRow)
                            If oContextItem.Value.GetRowIdentifier().Table.CompareTo(oTable) = 0 Then
                                oOrParts.AddSimplePart(oContextRow)
                            Else
                                oOrParts.AddJoinPart(oContextRow, oTable)
                            End If
                        End If
                    Next
                    oSqlSplitter.AppendSQLWhere(oOrParts.GetSQL())
                End If
            End If

            If Not oListFilter?.Sort Is Nothing Then
                oSqlSplitter.SQLOrderBy = oListFilter.Sort.GetSQL()
            End If

            ' The search covers only SELECT columns that are known fields of a table named in
            ' FROM. Both clauses are split into words on commas, spaces, brackets, quotes, dots
            ' and '='.
            If Not String.IsNullOrEmpty(oListFilter?.Query) Then
                Dim oValidTableIds = oSqlSplitter.SQLFrom.Split({","c, " "c, "["c, "]"c, """"c, "."c, "="c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(strPart) mdGlobals.TableMap.TableIDbyFullName(strPart)).Where(Function(strPart) Not String.IsNullOrEmpty(strPart)).ToList()

                Dim oSearchFields = oSqlSplitter.SQLSelect.Split({","c, " "c, "["c, "]"c, """"c, "."c, "="c}, StringSplitOptions.RemoveEmptyEntries).Where(
                    Function(strPart As String)
                        Dim oField = mdGlobals.FieldMap.FieldLookup(strPart)

                        If (oField Is Nothing) Then
                            Return False
                        End If

                        Return oValidTableIds.Contains(oField.TableID)
                    End Function).ToList()

                oSqlSplitter.AppendSQLWhere(New clSQLQueryNew.clConditionSearchMultipleFields(oDataBlock, oSearchFields, oListFilter.Query).GetSQL())
            End If

        End Sub

        ''' <summary>
        ''' Recursive. Each part of a logic node gets its own AND group inside the current group,
        ''' and the node sets that group's logic.
        ''' </summary>
        Public Shared Sub ParseFilter(oTable As TableMap.Entry, oFilter As clSQLQueryNew.clFilter, oFilterElement As clFilter.clFilterElement)
            If oFilterElement.Type = clFilter.clFilterElement.enType.Logic Then
                If (oFilterElement.Logic = clFilter.clFilterElement.enLogic.LOGIC_OR) Then
                    oFilter.Logic = mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR
                Else
                    oFilter.Logic = mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND
                End If
                If Not oFilterElement.Parts Is Nothing AndAlso oFilterElement.Parts.Count > 0 Then

                    For Each oFilterPart In oFilterElement.Parts
                        Dim oConditionParts As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND)
                        oFilter.Parts.Add(oConditionParts)
                        ParseFilter(oTable, oConditionParts, oFilterPart)
                    Next

                End If
            ElseIf oFilterElement.Type = clFilter.clFilterElement.enType.Condition Then
                Dim strField As String = oFilterElement.Field
                ' Without Op, an array value means IN and any other value means equals.
                Dim enOp As mdPublicEnums.enClause_Operator = If(oFilterElement.Op, If(oFilterElement.Value.GetType().IsArray, enClause_Operator.Clause_IN, enClause_Operator.Clause_Equals))
                Dim oValue As Object = oFilterElement.Value

                Dim oFieldOriginal As FieldMap.Entry = Nothing

                ' A known field of another table is translated along the join map when it equals
                ' the join's Field1 or Owner1. The translated name is the one ParseIsCondition
                ' receives.
                If mdGlobals.FieldMap.TryGetValue(strField, oFieldOriginal) AndAlso oFieldOriginal.Table.CompareTo(oTable) <> 0 Then
                    Dim oJoin As JoinMapEntry = oFieldOriginal.Table.GetPossibleJoin(oTable)

                    If Not oJoin Is Nothing Then
                        If oJoin.Field1 = strField Then
                            strField = oJoin.Field2
                        End If

                        If oJoin.Owner1 = strField Then
                            strField = oJoin.Owner2
                        End If
                    End If
                End If

                ' Ids not in the field map become custom fields that quote themselves through
                ' their own GetSQL. They are typed int for BitSet and string for any other
                ' operator.
                If oFieldOriginal Is Nothing Then
                    Dim oCustomField As New clMimevelData.clList.clFilter.clCustomFilterField() With {
                        .FieldID = strField,
                        .RealFieldName = strField,
                        .FieldType = GetFieldTypeByOperator(enOp)
                    }

                    AddFilterSimplePart(oFilter, enOp, oCustomField, oValue)
                Else
                    If (enOp = mdPublicEnums.enClause_Operator.Clause_IS) Then
                        ParseIsCondition(oFilter, strField, CStr(oValue))
                    Else
                        AddFilterSimplePart(oFilter, enOp, oFieldOriginal, oValue)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' An array value with a multi-value operator becomes one OR group with one condition per
        ''' element, added as finished SQL.
        ''' </summary>
        Private Shared Sub AddFilterSimplePart(oFilter As clSQLQueryNew.clFilter, enOp As mdPublicEnums.enClause_Operator, oField As FieldMap.Entry, oValue As Object)
            If IsMultipleFilterPart(oValue, enOp) Then
                Dim oMultipleFilter As New clSQLQueryNew.clFilter(mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_OR)
                For Each oValuePart In CType(oValue, Object())
                    AddFirstLevelFilterSimplePart(oMultipleFilter, enOp, oField, oValuePart)
                Next
                oFilter.Parts.Add(New clSQLQueryNew.clConditionComplex(oMultipleFilter.GetSQL()))
            Else
                AddFirstLevelFilterSimplePart(oFilter, enOp, oField, oValue)
            End If
        End Sub

        Private Shared Sub AddFirstLevelFilterSimplePart(oFilter As clSQLQueryNew.clFilter, enOp As mdPublicEnums.enClause_Operator, oField As FieldMap.Entry, oValue As Object)
            If (enOp = mdPublicEnums.enClause_Operator.Clause_BitSet) Then
                oFilter.Parts.Add(New clSQLQueryNew.clConditionBitCheck(oField, MakeInt(oValue), True))
            Else
                oFilter.AddSimplePart(oField, oValue, enOp)
            End If
        End Sub

        ''' <summary>
        ''' False for values that are not arrays. For arrays it is true when the operator contains
        ''' all bits of 20 or all bits of 23.
        ''' </summary>
        Private Shared Function IsMultipleFilterPart(oValue As Object, enOp As mdPublicEnums.enClause_Operator) As Boolean
            If Not oValue.GetType().IsArray() Then
                Return False
            End If
            Return (enOp And CType(20, mdPublicEnums.enClause_Operator)) = CType(20, mdPublicEnums.enClause_Operator) OrElse (enOp And CType(23, mdPublicEnums.enClause_Operator)) = CType(23, mdPublicEnums.enClause_Operator)
        End Function

        ''' <summary>
        ''' Case-insensitive. 'empty' matches empty or NULL, 'not empty' becomes &lt;&gt; '', and
        ''' any other value adds no condition.
        ''' </summary>
        Private Shared Sub ParseIsCondition(oFilter As clSQLQueryNew.clFilter, strField As String, strValue As String)
            Select Case strValue.ToLower
                Case "empty"
                    oFilter.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull(strField))
                Case "not empty"
                    oFilter.AddSimplePart(strField, "", mdPublicEnums.enClause_Operator.Clause_NotEqual)
            End Select
        End Sub

        Private Shared Function GetFieldTypeByOperator(enOperator As mdPublicEnums.enClause_Operator) As mdFieldmap.enFieldType
            Select Case (enOperator)
                Case mdPublicEnums.enClause_Operator.Clause_BitSet
                    Return mdFieldmap.enFieldType.enInt
                Case Else
                    Return mdFieldmap.enFieldType.enString
            End Select
        End Function

        ''' <summary>
        ''' Drops everything from the first '(', so 'abc(hide)' looks up 'abc'.
        ''' </summary>
        Public Shared Function FieldNameToField(strFieldName As String) As FieldMap.Entry
            If (strFieldName.Contains("("c)) Then
                strFieldName = strFieldName.Split("("c)(0)
            End If
            Return mdGlobals.FieldMap.FieldLookup(strFieldName)
        End Function

        Private Shared Function GetListNameEntity(strListName As String) As Tuple(Of String, TableMap.Entry)
            Dim oListNameParts = strListName.Split({"."c}, StringSplitOptions.RemoveEmptyEntries)
            Dim strEntity As String = oListNameParts.Last().Replace("_", ".")
            Dim oTable As TableMap.Entry = mdGlobals.TableMap.FindTable(strEntity)

            If oTable Is Nothing Then
                strEntity = Nothing
                oTable = mdGlobals.TableMap.FindTable(oListNameParts.First())
            End If

            Return New Tuple(Of String, TableMap.Entry)(strEntity, oTable)
        End Function

        ''' <summary>
        ''' Prefixes are matched case-insensitively and include the comma, so 'enum,x' is a tag list
        ''' but 'enums' is not.
        ''' </summary>
        Private Shared Function IsTagList(strListName As String) As Boolean
            Return strListName.StartsWith("enum,", StringComparison.OrdinalIgnoreCase) OrElse strListName.StartsWith("lookup,", StringComparison.OrdinalIgnoreCase) OrElse strListName.StartsWith("fieldmap,", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Exact, case-sensitive match against the known form list names.
        ''' </summary>
        Private Shared Function IsCustomFormList(strListName As String) As Boolean
            Return {"form.app", "form.component", "form.form", "form.all", "form.function", "form.config", "form.widget"}.Contains(strListName)
        End Function
    End Class

End Class
