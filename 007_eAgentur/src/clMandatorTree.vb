''' <summary>
''' The holding structure of a mandator on a key date, read from the mandator structure (table H1,
''' xtbl.MU): a row stored under a mandator (its owner) says that this mandator holds the share
''' H1801 of the mandator H16H0. BuildTree lists one clMandatorTreeInfo per link: the mandator itself
''' at level 0, the mandators it holds below it (levels 1, 2, ...) and those that hold it above it
''' (levels -1, -2, ...). A mandator that comes back on its own path ends the path and is marked as
''' Einheitsgesellschaft.
''' </summary>
Public Class clMandatorTree

    Public ReadOnly TreeNodes As New List(Of clMandatorTreeInfo)

    Private ReadOnly moDataBlock As clDataBlock

    Public Sub New(oDataBlock As clDataBlock)
        moDataBlock = oDataBlock
    End Sub

    ''' <summary>
    ''' One link of the structure with the values of its H1 row (empty for the ends without a row).
    ''' </summary>
    Public Class clMandatorTreeInfo

        ''' <summary>The H1 fields shown per link, in column order.</summary>
        Private Shared ReadOnly FieldIDs As String() = {xtbl.MU.Share, xtbl.MU.TotalShare, xtbl.MU.Unit, xtbl.MU.Type, xtbl.MU.Reason, xtbl.MU.ValidFrom, xtbl.MU.ValidUntil}

        ''' <summary>Columns of the tree: the level, the fields and the indirect share.</summary>
        Public Const FieldCount As Integer = 9

        Public Shared ReadOnly Property Fields As mdFieldmap.FieldMap.Entry()
            Get
                Return FieldIDs.Select(Function(strID) FieldMap(strID)).ToArray
            End Get
        End Property

        Public ReadOnly FieldData As List(Of clRowData.clFieldData)
        Public ReadOnly Level As Integer
        Public Mandator As String = ""
        Public ParentMandator As String = ""
        Public Einheitsgesellschaft As String = ""
        Public IndirectShare As Decimal
        Friend ReadOnly Children As New List(Of clMandatorTreeInfo)

        Public Sub New(oFieldData As List(Of clRowData.clFieldData), nLevel As Integer)
            FieldData = oFieldData
            Level = nLevel
            For Each oField In Fields
                If Not FieldData.Exists(Function(f) f.FieldID = oField.FieldID) Then FieldData.Add(New clRowData.clFieldData(oField, Nothing))
            Next
        End Sub

        Private Function Value(strFieldID As String) As clRowData.clFieldData
            Return FieldData.Find(Function(f) f.FieldID = strFieldID)
        End Function

        Public ReadOnly Property Reason As String
            Get
                Return Value(xtbl.MU.Reason).ValueString
            End Get
        End Property

        Public ReadOnly Property ShareType As String
            Get
                Return Value(xtbl.MU.Type).ValueString
            End Get
        End Property

        Public ReadOnly Property Unit As String
            Get
                Return Value(xtbl.MU.Unit).ValueString
            End Get
        End Property

        Public ReadOnly Property ValidFrom As Date?
            Get
                Return Value(xtbl.MU.ValidFrom).ValueDateNullable
            End Get
        End Property

        Public ReadOnly Property ValidUntil As Date?
            Get
                Return Value(xtbl.MU.ValidUntil).ValueDateNullable
            End Get
        End Property

        ''' <summary>
        ''' The part of the held mandator that this link gives: Share / TotalShare, or Share in
        ''' percent without a total; 1 for a link without a row.
        ''' </summary>
        Public ReadOnly Property Quota As Decimal
            Get
                If IsEmpty(Value(xtbl.MU.Share).ValueString) Then Return 1D
                Dim nTotal As Decimal = MakeDecimal(Value(xtbl.MU.TotalShare).ValueString)
                Return MakeDecimal(Value(xtbl.MU.Share).ValueString) / If(nTotal > 0D, nTotal, 100D)
            End Get
        End Property

        ''' <summary>
        ''' The indirect share of this link and, going down, of every link below it: the product of
        ''' the quotas from here.
        ''' </summary>
        Public Sub SetIndirectShare(Optional nAbove As Decimal = 1D)
            IndirectShare = nAbove * Quota
            For Each oChild In Children
                oChild.SetIndirectShare(IndirectShare)
            Next
        End Sub
    End Class

    Private Class clLink
        Public Holder As String
        Public Held As String
        Public Row As clRowData
    End Class

    ''' <summary>
    ''' Builds TreeNodes for strMandator from the links valid on dDate, only of the given types and
    ''' reasons when any are given.
    ''' </summary>
    Public Sub BuildTree(oDataBlock As clDataBlock, strMandator As String, oProgress As clProgressCallback, dDate As Date, arrTypes As String(), arrReasons As String())
        TreeNodes.Clear()
        Dim lstLinks As New List(Of clLink)
        For Each oRow In New clSQLQueryNew(xtbl.MU.Table).GetRowDataList(If(oDataBlock, moDataBlock))
            Dim dFrom = oRow.FieldData(xtbl.MU.ValidFrom).ValueDateNullable
            Dim dUntil = oRow.FieldData(xtbl.MU.ValidUntil).ValueDateNullable
            If dFrom.HasValue AndAlso dFrom.Value.Date > dDate.Date Then Continue For
            If dUntil.HasValue AndAlso dUntil.Value.Date < dDate.Date Then Continue For
            If arrTypes.Length > 0 AndAlso Not arrTypes.Contains(oRow.FieldData(xtbl.MU.Type).ValueString) Then Continue For
            If arrReasons.Length > 0 AndAlso Not arrReasons.Contains(oRow.FieldData(xtbl.MU.Reason).ValueString) Then Continue For
            lstLinks.Add(New clLink With {.Holder = oRow.Owner, .Held = oRow.FieldData(xtbl.MU.MandatorID).ValueString, .Row = oRow})
        Next
        oProgress?.Increment(1)

        Dim lstHolders = lstLinks.Where(Function(l) l.Held = strMandator).ToList
        If lstHolders.Count = 0 Then
            AddBelow(Add(Nothing, strMandator, "", 0, Nothing), lstLinks, {strMandator})
        Else
            For Each oLink In lstHolders
                Dim oRoot = Add(oLink.Row, strMandator, oLink.Holder, 0, Nothing)
                AddBelow(oRoot, lstLinks, {strMandator})
                AddAbove(oLink.Holder, oRoot, lstLinks, {strMandator}, -1)
            Next
        End If
    End Sub

    Private Function Add(oRow As clRowData, strMandator As String, strParent As String, nLevel As Integer, oParentInfo As clMandatorTreeInfo) As clMandatorTreeInfo
        Dim lstData As New List(Of clRowData.clFieldData)
        If oRow IsNot Nothing Then lstData.AddRange(clMandatorTreeInfo.Fields.Select(Function(f) oRow.FieldData(f)))
        Dim oInfo As New clMandatorTreeInfo(lstData, nLevel) With {.Mandator = strMandator, .ParentMandator = strParent}
        TreeNodes.Add(oInfo)
        oParentInfo?.Children.Add(oInfo)
        Return oInfo
    End Function

    Private Sub AddBelow(oInfo As clMandatorTreeInfo, lstLinks As List(Of clLink), arrPath As String())
        For Each oLink In lstLinks.Where(Function(l) l.Holder = oInfo.Mandator)
            Dim oChild = Add(oLink.Row, oLink.Held, oInfo.Mandator, oInfo.Level + 1, oInfo)
            If arrPath.Contains(oLink.Held) Then
                oChild.Einheitsgesellschaft = oLink.Held
            Else
                AddBelow(oChild, lstLinks, arrPath.Concat({oLink.Held}).ToArray)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds strHolder at nLevel above oHeld, once per mandator that holds it, or once as a top.
    ''' </summary>
    Private Sub AddAbove(strHolder As String, oHeld As clMandatorTreeInfo, lstLinks As List(Of clLink), arrPath As String(), nLevel As Integer)
        If arrPath.Contains(strHolder) Then
            oHeld.Einheitsgesellschaft = strHolder
            Return
        End If
        Dim lstHolders = lstLinks.Where(Function(l) l.Held = strHolder).ToList
        If lstHolders.Count = 0 Then
            Add(Nothing, strHolder, "", nLevel, Nothing).Children.Add(oHeld)
        Else
            For Each oLink In lstHolders
                Dim oInfo = Add(oLink.Row, strHolder, oLink.Holder, nLevel, Nothing)
                oInfo.Children.Add(oHeld)
                AddAbove(oLink.Holder, oInfo, lstLinks, arrPath.Concat({strHolder}).ToArray, nLevel - 1)
            Next
        End If
    End Sub

End Class
