' Supplies the key/value lists behind process-designer selection fields, opens a chosen record in
' its editor window and opens translation editing for a record. ProvideListForEx switches on a
' selector string; each case builds owner-filtered queries through the shared data block's data
' engine and turns each row into a pair. ShowRecord checks the table id first, then opens the
' matching editor inside a progress indicator. The data block and the fallback attribute string
' given to the constructor are the only state, and every method reads them.
Imports System.Data.Common
Imports eAgentur.components
Imports eAgentur.xtbl
Imports mimevel.common.Exceptions
Imports mimevel.interfaces

Public Class clProcessDesignerUIListProvider
    Implements IUIListProvider

    ''' <summary>
    ''' Orders pairs by Value alone, using the default string comparer; keys are ignored, and
    ''' because List.Sort is unstable, pairs with equal values end up in no defined order.
    ''' </summary>
    Class clSortKeyValuePairByValueComparer
        Inherits Comparer(Of KeyValuePair(Of String, String))

        ''' <summary>
        ''' Shared instance, so the script case can sort without allocating a comparer each time.
        ''' </summary>
        Public Shared ReadOnly [Default] As clSortKeyValuePairByValueComparer = New clSortKeyValuePairByValueComparer()

        Public Overrides Function Compare(x As KeyValuePair(Of String, String), y As KeyValuePair(Of String, String)) As Integer
            Return Comparer(Of String).Default.Compare(x.Value, y.Value)
        End Function
    End Class

    ''' <summary>
    ''' Data block used by every query, row lookup and editor in this class.
    ''' </summary>
    Dim moDataBlock As clDataBlock
    Dim mstrPossibleAttributes As String
    Public Sub New(oDataBlock As clDataBlock, PossibleAttributes As String)
        Me.moDataBlock = oDataBlock
        mstrPossibleAttributes = PossibleAttributes
        ' Turning Nothing into "" lets the PossibleAttributes case treat a missing and an empty
        ' fallback alike: both yield an empty list.
        If mstrPossibleAttributes Is Nothing Then
            mstrPossibleAttributes = ""
        End If
    End Sub

    ''' <summary>
    ''' Passing no target id makes the PossibleAttributes case fall back to the constructor's
    ''' attribute string.
    ''' </summary>
    Public Function ProvideListFor(table As String) As List(Of KeyValuePair(Of String, String)) Implements IUIListProvider.ProvideListFor
        Return ProvideListForEx(table, Nothing)
    End Function

    ''' <summary>
    ''' An unknown selector matches no case and returns an empty list. An exception is caught and
    ''' shown, and the rows added before the failure are still returned.
    ''' </summary>
    Public Function ProvideListForEx(table As String, targetId As String) As List(Of KeyValuePair(Of String, String)) Implements IUIListProvider.ProvideListForEx
        Dim result As New List(Of KeyValuePair(Of String, String))
        Try
            Select Case table
                Case "91" ' Datenquelle
                    ' Key and value are both the ID, sorted by ID.
                    Dim oQuery As New clSQLQuery(moDataBlock.DataEngine)
                    oQuery.AddFields(CF.ID)
                    oQuery.AddSimpleWhereClause(CF.Owner, CF.Table.DefaultOwner)
                    oQuery.AddOrderClause(CF.ID)

                    ' The type filter depends on the PZ row: an A0808 value of 2 restricts the
                    ' list to Web and XForms forms, and any other value to Form. Without a PZ row,
                    ' forms of every type are listed.
                    Dim oPZRow As clRowData = Me.moDataBlock.GetRow(PZ.Table, False)
                    If Not oPZRow Is Nothing Then
                        Dim oColType As clRowData.clFieldData = oPZRow.FieldData("A0808", Nothing)
                        If oColType.ValueInteger = 2 Then
                            oQuery.AddSimpleWhereClause(CF.Type, New Object() {clCustomForm.enCFType.Web, clCustomForm.enCFType.XForms}, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_IN)
                        Else
                            oQuery.AddSimpleWhereClause(CF.Type, New Object() {clCustomForm.enCFType.Form}, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_IN)
                        End If
                    End If

                    Using reader As DbDataReader = moDataBlock.DataEngine.GetDataReaderFromQuery(oQuery)
                        Do While reader.Read()
                            Dim id As String = reader.GetString(0)
                            result.Add(New KeyValuePair(Of String, String)(id, id))
                        Loop
                        reader.Close()
                    End Using

                Case "90" ' textbaustein
                    ' Key is the report ID and value its decoded name; the query orders by the
                    ' stored name, before decoding.
                    Dim oQuery As New clSQLQuery(moDataBlock.DataEngine)
                    oQuery.AddFields(RE.ID, RE.ReportName)
                    oQuery.AddSimpleWhereClause(RE.Owner, RE.Table.DefaultOwner)
                    oQuery.AddOrderClause(RE.ReportName)

                    Using reader As DbDataReader = moDataBlock.DataEngine.GetDataReaderFromQuery(oQuery)
                        Do While reader.Read()
                            result.Add(New KeyValuePair(Of String, String)(reader.GetString(0), Decode(MakeText(reader.GetValue(1)))))
                        Loop
                        reader.Close()
                    End Using
                Case US.TableID
                    ' Runs two queries and appends both results, users first and then groups;
                    ' neither query has an order clause. Key and value are both the Group column.
                    Dim oQuery As New clSQLQuery(moDataBlock.DataEngine)
                    oQuery.AddFields(US.Group)
                    oQuery.AddSimpleWhereClause(US.Owner, US.Table.DefaultOwner)
                    oQuery.AddSimpleWhereClause(US.EntryType, "user")

                    Using reader As DbDataReader = moDataBlock.DataEngine.GetDataReaderFromQuery(oQuery)
                        Do While reader.Read()
                            Dim id As String = reader.GetString(0)
                            result.Add(New KeyValuePair(Of String, String)(id, id))
                        Loop
                        reader.Close()
                    End Using

                    ' Needs a fresh query object, because the first one already carries the "user"
                    ' entry-type filter.
                    oQuery = New clSQLQuery(moDataBlock.DataEngine)
                    oQuery.AddFields(US.Group)
                    oQuery.AddSimpleWhereClause(US.Owner, US.Table.DefaultOwner)
                    oQuery.AddSimpleWhereClause(US.EntryType, "group")

                    Using reader As DbDataReader = moDataBlock.DataEngine.GetDataReaderFromQuery(oQuery)
                        Do While reader.Read()
                            Dim id As String = reader.GetString(0)
                            result.Add(New KeyValuePair(Of String, String)(id, id))
                        Loop
                        reader.Close()
                    End Using

                Case "script" ' Script
                    ' Builds a combined script list: PT names get the prefix "33/", AT names get
                    ' "62/", and matching web service names get "web:". All three are merged and
                    ' sorted at the end.
                    Dim oQuery As New clSQLQuery(moDataBlock.DataEngine)
                    oQuery.AddFields(PT.Typname)
                    oQuery.AddSimpleWhereClause(PT.Owner, PT.Table.DefaultOwner)
                    oQuery.AddOrderClause(PT.Typname)

                    Using reader As DbDataReader = moDataBlock.DataEngine.GetDataReaderFromQuery(oQuery)
                        Do While reader.Read()
                            Dim id As String = "33/" + reader.GetString(0)
                            result.Add(New KeyValuePair(Of String, String)(id, id))
                        Loop
                        reader.Close()
                    End Using

                    oQuery = New clSQLQuery(moDataBlock.DataEngine)
                    oQuery.AddFields(AT.Typname)
                    oQuery.AddSimpleWhereClause(AT.Owner, AT.Table.DefaultOwner)
                    oQuery.AddOrderClause(AT.Typname)

                    Using reader As DbDataReader = moDataBlock.DataEngine.GetDataReaderFromQuery(oQuery)
                        Do While reader.Read()
                            Dim id As String = "62/" + reader.GetString(0)
                            result.Add(New KeyValuePair(Of String, String)(id, id))
                        Loop
                        reader.Close()
                    End Using

                    ' An underscore in LIKE matches any single character, so it must be escaped to
                    ' match literally. Bracket escaping suits SQL Server; PostgreSQL LIKE has no
                    ' bracket classes, so that branch uses backslash escapes instead.
                    Dim pattern As String = "%[_]TransitionListener[_]%"
                    Dim pattern2 As String = "%[_]olcp[_]%"
                    If (mdGlobals.DBLayer.Postgres()) Then
                        pattern = "%\_TransitionListener\_%"
                        pattern2 = "%\_olcp\_%"
                    End If
                    Dim oWSquery As clSQLQuery = New clSQLQuery(moDataBlock.GetDataEngine())
                    oWSquery.AddFields(WS.Name)
                    oWSquery.AddSimpleWhereClause(WS.Owner, WS.Table.DefaultOwner)
                    oWSquery.AddSimpleWhereClause(WS.Name, pattern, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Like)
                    oWSquery.AddOrderClause(WS.Name)
                    Using oReader As DbDataReader = moDataBlock.DataEngine.GetDataReaderFromQuery(oWSquery)
                        Do While oReader.Read()
                            ' The "62/" prefix is added before stripping, so it sits in front of
                            ' the marker and is removed with it.
                            Dim name As String = "62/" + Decode(oReader.GetString(0))
                            ' hide part before "TransitionListener"
                            If (name.Contains("_TransitionListener_")) Then
                                ' Example: a stored name "ab_TransitionListener_Foo" becomes
                                ' "62/ab_TransitionListener_Foo". Everything up to and including
                                ' the first marker is then cut, leaving "Foo", so the entry is
                                ' "web:Foo".
                                name = name.Substring(name.IndexOf("_TransitionListener_") + "_TransitionListener_".Length)
                            End If
                            result.Add(New KeyValuePair(Of String, String)("web:" + name, "web:" + name))
                        Loop
                        oReader.Close()
                    End Using

                    oWSquery.AddSimpleWhereClause(WS.Name, pattern2, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Like, WHERE_CLAUSE_LOGIC.LOGIC_OR)
                    ' Second web service pass, a separate query that filters only on the "_olcp_"
                    ' pattern.
                    oWSquery = New clSQLQuery(moDataBlock.GetDataEngine())
                    oWSquery.AddFields(WS.Name)
                    oWSquery.AddSimpleWhereClause(WS.Owner, WS.Table.DefaultOwner)
                    oWSquery.AddSimpleWhereClause(WS.Name, pattern2, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Like)
                    oWSquery.AddOrderClause(WS.Name)
                    Using oReader As DbDataReader = moDataBlock.DataEngine.GetDataReaderFromQuery(oWSquery)
                        Do While oReader.Read()
                            Dim name As String = "62/" + Decode(oReader.GetString(0))
                            ' hide part before "olcp"
                            If (name.Contains("_olcp_")) Then
                                ' Example: a stored name "x_olcp_Bar" becomes "web:Bar", cut after
                                ' the first "_olcp_".
                                name = name.Substring(name.IndexOf("_olcp_") + "_olcp_".Length)
                            End If
                            result.Add(New KeyValuePair(Of String, String)("web:" + name, "web:" + name))
                        Loop
                        oReader.Close()
                    End Using

                    ' The order clauses above only sort within each query; this sort interleaves
                    ' all sources by value. Key equals value here, so the order is also key order.
                    result.Sort(clSortKeyValuePairByValueComparer.Default)

                Case "PossibleAttributes" ' list of possible attrs
                    ' Starts from the constructor string. Whenever a target id is given, it is
                    ' replaced by the process's own PossibleAttributes, even when no A0 row is
                    ' found.
                    Dim strAttrs = Me.mstrPossibleAttributes
                    If Not targetId Is Nothing Then
                        ' try to evaluate process_attr of A0000
                        Dim oFound As clRowData = Me.moDataBlock.QueryRow(New clRowIdentifier(targetId, PZ.Table.DefaultOwner, "A0"), False)
                        ' If the target A0 row exists, the first A0000 whose A0800 equals the
                        ' target id is used as the target instead. If none is found, the original
                        ' id stays.
                        If oFound.Status <> clRowData.enRowStatus.enEmpty Then
                            ' search for row which uses this row (if any)
                            Dim strA_ID As String = MakeText(moDataBlock.GetDomFirst("A0000", New String()() {New String() {"A0800", targetId}}))

                            If IsNotEmpty(strA_ID) Then
                                targetId = strA_ID
                            End If
                        End If
                        strAttrs = (New clProcess(Me.moDataBlock, New clRowIdentifier(targetId, Settings.DBProps.UID.Value, PZ.Table))).PossibleAttributes
                    End If
                    ' Returns an empty list when there are no attributes, from either the
                    ' constructor string or the process.
                    If String.IsNullOrEmpty(strAttrs) Then
                        Return result
                    End If
                    ' Splits on both ';' and ','; "a;b,c" gives a, b and c. Empty parts and spaces
                    ' are kept: "a;;b" yields an empty entry, and "a, b" yields " b".
                    For Each strAttr As String In strAttrs.Split(";"c, ","c)
                        result.Add(New KeyValuePair(Of String, String)(strAttr, strAttr))
                    Next
                Case "printers"
                    ' One pair per printer row, with the first column's text as both key and
                    ' value.
                    For Each oPrinter As clRowData In clPrintJob.GetPrintersData().Rows
                        result.Add(New KeyValuePair(Of String, String)(oPrinter.Col1Text, oPrinter.Col1Text))
                    Next
                Case "A0"

                    ' Key is the process ID and value its decoded name, ordered by the stored
                    ' name.
                    Dim oQuery As New clSQLQuery(moDataBlock.DataEngine)
                    oQuery.AddFields(PZ.ID)
                    oQuery.AddFields(PZ.Name)
                    oQuery.AddSimpleWhereClause(PZ.Owner, PZ.Table.DefaultOwner)
                    oQuery.AddOrderClause(PZ.Name)

                    Using reader As DbDataReader = moDataBlock.DataEngine.GetDataReaderFromQuery(oQuery)
                        Do While reader.Read()
                            result.Add(New KeyValuePair(Of String, String)(reader.GetString(0), Decode(reader.GetString(1))))
                        Loop
                        reader.Close()
                    End Using
            End Select

        Catch ex As Exception
            ' Errors are reported here rather than thrown, so callers always get a list back.
            ShowError(ex, _T("clProcessDesignerUIListProvider.ProvideListForEx", Nothing), True)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' A table id outside the five supported ones throws. An empty record id only shows an error
    ''' and returns, without opening any window.
    ''' </summary>
    Public Sub ShowRecord(strTableID As String, strID As String) Implements IUIListProvider.ShowRecord
        If Not strTableID.IsAnyOf("91", "33", "62", "90", "9H") Then
            Throw New MimevelException($"unsupported table {strTableID}")
        End If

        If IsEmpty(strID) Then
            ShowError(_T("clProcessDesignerUIListProvider.OpenScriptByName", Nothing))
            Exit Sub
        End If

        Select Case strTableID
            Case "91" 'Datenquelle
                ' The custom-form window gets its own new data block, not this provider's. A
                ' failure to select the form is shown, not thrown.
                Dim oCustForm As frmFrameCustomForms = frmFrameCustomForms.GetInstance(moDataBlock.GetDataEngine().GetNewDataBlock("clProcessDesignerUIListProvider.ShowRecord"))
                Using (frmIndeterminatedProgress.Show())
                    oCustForm.ShowWithPos()
                    If strID IsNot Nothing Then
                        Try
                            oCustForm.SelectedCustomForm = strID
                        Catch ex As Exception
                            ShowError(ex)
                        End Try
                    End If
                End Using
            ' Rebuilds a "33/Name" or "62/Name" path, the same form the script list in
            ' ProvideListForEx produces. Example: table "62" and id "Foo" open "62/Foo".
            Case "33", "62"

                Dim obj As frmCodeCenter = frmCodeCenter.GetInstance
                Using (frmIndeterminatedProgress.Show())
                    obj.ShowWithPos()
                    Try
                        obj.Show()
                        obj.OpenScriptAndSelectMethod(strTableID & "/" & strID)
                    Catch ex As Exception
                        ShowError(ex)
                    End Try
                End Using
            Case "9H"
                Dim obj As frmCodeCenter = frmCodeCenter.GetInstance
                Using (frmIndeterminatedProgress.Show())
                    obj.ShowWithPos()
                    Try
                        obj.Show()
                        ' The given id is first replaced by the 9H000 value found through a 9H800
                        ' lookup, and the path is built from that value.
                        strID = MakeText(moDataBlock.GetDom("9H000", enDOMFunction.DOMFirst, "9H800,~%" & strID))
                        obj.OpenScriptAndSelectMethod(strTableID & "/" & strID)
                    Catch ex As Exception
                        ShowError(ex)
                    End Try
                End Using
            Case "90"
                Dim oTextBausteinForm As frmFrameBerichtsdesigner = frmFrameBerichtsdesigner.GetInstance(moDataBlock.GetDataEngine().GetNewDataBlock("clProcessDesignerUIListProvider.ShowRecord"))
                Using (frmIndeterminatedProgress.Show())
                    oTextBausteinForm.ShowWithPos()
                    If strID IsNot Nothing Then
                        Try
                            ' Selects the report whose RE row id is the given id, inside a window
                            ' backed by its own new data block.
                            oTextBausteinForm.DataExplorer.SelectItem(New clRowIdentifier(strID, RE.Table))
                        Catch ex As Exception
                            ShowError(ex)
                        End Try
                    End If
                End Using
        End Select
    End Sub

    Public Sub EditTranslation(strTableID As String, strID As String) Implements IUIListProvider.EditTranslation
        ' Tables without a translation context only get an info message, and nothing is opened.
        If IsEmpty(mdLocalizer.GetTranslationContext(strTableID)) Then
            ShowInfo(_T("clProcessDesignerUIListProvider.EditTranslation", Nothing), _T("clProcessDesignerUIListProvider.EditTranslation", Nothing))
            Exit Sub
        End If

        ' Editing uses a new data block with its own engine and cache, so it shares no cached rows
        ' with this provider's data block.
        Dim oDataBlockEdit As clDataBlock = New clDataBlock(DataEngineFactory("clProcessDesignerUIListProvider"), New clCache(), "clProcessDesignerUIListProvider")
        ' The owner comes from the table map entry for the table id, and the same identifier is
        ' set on the block and used to fill the dialog.
        Dim objID = New clRowIdentifier(strID, TableMap(strTableID).DefaultOwner, strTableID)
        oDataBlockEdit.SetUniqueID(objID)
        Dim frmEditTranslation As New frmCustomFormDialog(oDataBlockEdit, "Translation_Edit_Config", _T("clProcessDesignerUIListProvider.EditTranslation", Nothing), "", True, False, "world")
        frmEditTranslation.ShowAndFill(objID)
    End Sub
End Class
