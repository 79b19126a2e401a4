''' <summary>
''' Models a link row in table C4 that ties a contract to a sales quota. The contract and
''' sales-quota references are each stored as three string fields (key, owner, table) and rebuilt
''' into row identifiers on demand. Customer name, contract state, share and the two agents are read
''' lazily from the referenced contract and sales-quota rows through the data block. Agent names are
''' stored as a side effect of the identifier getters, so an identifier must be read before its
''' name. The shared GetSalesQuotaUsage loads every usage row pointing at a given contract or sales
''' quota.
''' </summary>
<TableID("C4")>
Public Class clSalesQuotaUsage
    Inherits clRowObjectsBase
#Region "Member-Variablen"
    ''' <summary>
    ''' Filled only by the AgentIdentifier getter, together with mstrAgentName.
    ''' </summary>
    Private mriAgentIdentifier As clRowIdentifier = Nothing
    Private mstrAgentName As String
    Private mstrCustomerName As String
    ''' <summary>
    ''' Filled only by the SalesQuotaAgentIdentifier getter, together with mstrSalesQuotaAgentName.
    ''' </summary>
    Private mriSalesQuotaAgentIdentifier As clRowIdentifier = Nothing
    Private mstrSalesQuotaAgentName As String
    Private moContract As clContract = Nothing
    Private mbCustomerNameSet As Boolean = False
    Private mbContractSet As Boolean = False
    ''' <summary>
    ''' Cleared by the ContractIdentifier setter so that the agent is looked up again for a new
    ''' contract.
    ''' </summary>
    Private mbAgentSet As Boolean = False
    Private mbSalesQuotaAgentSet As Boolean = False
#End Region

#Region "Konstruktoren"
    Public Sub New()

    End Sub

    Public Sub New(DataBlock As clDataBlock)
        MyBase.New(DataBlock)
    End Sub

    Public Sub New(DataBlock As clDataBlock, oRI As clRowIdentifier)
        MyBase.New(DataBlock, oRI)
    End Sub

    Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(DataBlock, oRow)
    End Sub

#End Region

    Public Overrides Sub SetDefaults()
        MyBase.SetDefaults()
        ' New rows start with type 12. GetSalesQuotaUsage only returns rows whose C4808 value
        ' matches clLink.enLinktype.enLink_enSalesQuota.
        Typ = 12
    End Sub

#Region "Eigenschaften"
    ''' <summary>
    ''' C4800, C4801 and C4802 hold the contract reference as key, table and owner.
    ''' GetSalesQuotaUsage queries these same field IDs.
    ''' </summary>
    <FieldID("C4800")>
    Public Property ContractId As String

    <FieldID("C4801")>
    <mdColumnStyle.NoColumn>
    Public Property ContractTableId As String

    <FieldID("C4802")>
    Public Property Product As String

    ''' <summary>
    ''' C4805, C4806 and C4807 hold the sales-quota reference as key, table and owner.
    ''' </summary>
    <FieldID("C4805")>
    Public Property SalesQuotaId As String

    <FieldID("C4806")>
    <mdColumnStyle.NoColumn>
    Public Property SalesQuotaTableId As String

    <FieldID("C4807")>
    Public Property SalesQuotaOwner As String

    <FieldID("C4808")>
    <mdColumnStyle.NoColumn>
    Public Property Typ As Integer

    ' -------------------- Nicht durch Column gedeckt
    <mdColumnStyle.NoColumn>
    Public Property ContractIdentifier As clRowIdentifier
        Get
            ' An empty ContractId means there is no contract, even if the other two fields hold
            ' values. Product is used as the identifier's owner part.
            If mdTools.IsEmpty(ContractId) Then
                Return Nothing
            Else
                Return New clRowIdentifier(ContractId, Product, ContractTableId)
            End If
        End Get
        Set(value As clRowIdentifier)
            If value Is Nothing Then
                ContractId = Nothing
                ContractTableId = Nothing
                Product = Nothing
            Else
                ContractId = value.Key
                ContractTableId = value.TableID
                Product = value.Owner
            End If
            ' Setting a different contract makes the next AgentIdentifier read look up the agent
            ' again.
            mbAgentSet = False
        End Set
    End Property

    Public ReadOnly Property CustomerName As String
        Get
            ' Returns the stored name unchanged when there is no contract or the contract's
            ' KundenNr is empty. That stored name is Nothing on a fresh object.
            If Not mbCustomerNameSet AndAlso ContractIdentifier IsNot Nothing Then
                If Not mbContractSet Then
                    moContract = New clContract(DataBlock, ContractIdentifier)
                End If
                If mdTools.IsNotEmpty(moContract.KundenNr) Then
                    ' Reads the first value of field 10930 from the customer (KU) table row keyed
                    ' by the contract's KundenNr.
                    mstrCustomerName = mdTypes.MakeText(DataBlock.GetDom("10930", enDOMFunction.DOMFirst, New clRowIdentifier(moContract.KundenNr, xtbl.KU.Table), False))
                End If
            End If
            Return mstrCustomerName
        End Get
    End Property

    Public ReadOnly Property ContractState As String
        Get
            ' Each read loads the contract row from ContractIdentifier. The result is Nothing when
            ' no contract is set.
            If ContractIdentifier IsNot Nothing Then
                If Not mbContractSet Then
                    moContract = New clContract(DataBlock, ContractIdentifier)
                End If
                Return moContract.Status
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property Share As Double?
        Get
            ' Returns the contract's nullable VerssummeNullable, or Nothing when no contract is
            ' set.
            If ContractIdentifier IsNot Nothing Then
                If Not mbContractSet Then
                    moContract = New clContract(DataBlock, ContractIdentifier)
                End If
                Return moContract.VerssummeNullable
            Else
                Return Nothing
            End If
        End Get
    End Property

    <mdColumnStyle.NoColumn>
    Public Property SalesQuotaIdentifier As clRowIdentifier
        Get
            ' Same pattern as ContractIdentifier: an empty SalesQuotaId yields Nothing, and
            ' SalesQuotaOwner supplies the owner part.
            If mdTools.IsEmpty(SalesQuotaId) Then
                Return Nothing
            Else
                Return New clRowIdentifier(SalesQuotaId, SalesQuotaOwner, SalesQuotaTableId)
            End If
        End Get
        Set(value As clRowIdentifier)
            If value Is Nothing Then
                SalesQuotaId = Nothing
                SalesQuotaTableId = Nothing
                SalesQuotaOwner = Nothing
            Else
                SalesQuotaId = value.Key
                SalesQuotaTableId = value.TableID
                SalesQuotaOwner = value.Owner
            End If
        End Set
    End Property

    <mdColumnStyle.NoColumn>
    Public ReadOnly Property AgentIdentifier As clRowIdentifier
        Get
            ' The agent comes from the contract's BetreuerNr. If BeOwner is empty, the BE table's
            ' default owner is used. The agent's Suchname is stored in mstrAgentName as a side
            ' effect. When BetreuerNr is empty, the previously stored identifier is returned.
            If Not mbAgentSet AndAlso ContractIdentifier IsNot Nothing Then
                Dim oContract As New clContract(DataBlock, ContractIdentifier)
                If mdTools.IsNotEmpty(oContract.BetreuerNr) Then
                    mriAgentIdentifier = New clRowIdentifier(oContract.BetreuerNr, mdTools.Coalesce(oContract.BeOwner, xtbl.BE.Table.DefaultOwner), xtbl.BE.TableID)
                    mstrAgentName = mdTypes.MakeText(DataBlock.GetDom(xtbl.BE.Suchname, enDOMFunction.DOMFirst, mriAgentIdentifier))
                End If
            End If
            Return mriAgentIdentifier
        End Get
    End Property

    Public ReadOnly Property AgentId As String
        Get
            ' Calls the AgentIdentifier getter twice, which loads the contract each time.
            If AgentIdentifier IsNot Nothing Then
                Return AgentIdentifier.Key
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property AgentName As String
        Get
            ' Only set by the AgentIdentifier getter. Read AgentIdentifier or AgentId first,
            ' otherwise this stays Nothing.
            Return mstrAgentName
        End Get
    End Property

    <mdColumnStyle.NoColumn>
    Public ReadOnly Property SalesQuotaAgentIdentifier As clRowIdentifier
        Get
            ' Resolves the agent from the sales quota's BeNr and owner, falling back to the BE
            ' default owner. The flag is set only when BeNr is filled, so an empty BeNr is looked
            ' up again on every read.
            If Not mbSalesQuotaAgentSet AndAlso SalesQuotaIdentifier IsNot Nothing Then
                Dim oSalesQuota As New clSalesQuota(DataBlock, SalesQuotaIdentifier)
                If mdTools.IsNotEmpty(oSalesQuota.BeNr) Then
                    mriSalesQuotaAgentIdentifier = New clRowIdentifier(oSalesQuota.BeNr, mdTools.Coalesce(oSalesQuota.Owner, xtbl.BE.Table.DefaultOwner), xtbl.BE.TableID)
                    mstrSalesQuotaAgentName = mdTypes.MakeText(DataBlock.GetDom(xtbl.BE.Suchname, enDOMFunction.DOMFirst, mriSalesQuotaAgentIdentifier))
                    mbSalesQuotaAgentSet = True
                End If
            End If
            Return mriSalesQuotaAgentIdentifier
        End Get
    End Property

    Public ReadOnly Property SalesQuotaAgentId As String
        Get
            If SalesQuotaAgentIdentifier IsNot Nothing Then
                Return SalesQuotaAgentIdentifier.Key
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property SalesQuotaAgentName As String
        Get
            ' Only set by the SalesQuotaAgentIdentifier getter. Read SalesQuotaAgentIdentifier or
            ' SalesQuotaAgentId first.
            Return mstrSalesQuotaAgentName
        End Get
    End Property
    Public ReadOnly Property Linktype As clLink.enLinktype
        Get
            ' Exposes the raw integer Typ (C4808) as the clLink link-type enum.
            Return CType(Typ, clLink.enLinktype)
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Returns usage rows from the LK table for a contract (table "20") or a sales quota (table
    ''' "59"). A Nothing target, or any other table, returns an empty list without running a query.
    ''' </summary>
    Public Shared Function GetSalesQuotaUsage(oDataBlock As clDataBlock, riTarget As clRowIdentifier) As List(Of clSalesQuotaUsage)
        Dim lstUsages As New List(Of clSalesQuotaUsage)
        If riTarget IsNot Nothing Then
            Dim sqlQuery As New clSQLQueryNew(xtbl.LK.Table, enSqlFlags.None)
            ' For a target in table "20", its key, owner and table are matched against C4800,
            ' C4802 and C4801. For table "59", they are matched against C4805, C4807 and C4806.
            If riTarget.TableID = "20" Then
                sqlQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(riTarget, "C4800", "C4802", "C4801"))
            ElseIf riTarget.TableID = "59" Then
                sqlQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(riTarget, "C4805", "C4807", "C4806"))
            End If
            ' With no target condition, no query runs. This keeps an unrestricted select over LK
            ' from happening.
            If sqlQuery.Where.Parts.Count > 0 Then
                sqlQuery.Where.AddSimplePart("C4808", clLink.enLinktype.enLink_enSalesQuota)
                ' Each result row becomes a clSalesQuotaUsage through the data-block/row
                ' constructor.
                lstUsages.AddRange(sqlQuery.GetRows(Of clSalesQuotaUsage)(oDataBlock, Function(db, rd) New clSalesQuotaUsage(db, rd)))
            End If
        End If
        Return lstUsages
    End Function

End Class
