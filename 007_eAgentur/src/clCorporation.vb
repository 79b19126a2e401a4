''' <summary>
''' Field IDs below share the "2A" prefix of this table ID.
''' </summary>
<TableID("2A")>
Public Class clCorporation
    Inherits eAgentur.clRowObjectsBase

    Private moAccountingMandator As clAccountingMandator = Nothing
    Private moAddress As clAddress = Nothing


    Sub New()
    End Sub
    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)

    End Sub
    Public Sub New(oDataBlock As clDataBlock, strID As String)
        ' Only the ID string is given, so the identifier takes the table's default owner.
        MyBase.New(oDataBlock, New clRowIdentifier(strID, xtbl.GS.Table.DefaultOwner(), xtbl.GS.Table))

    End Sub
    Public Sub New(oDataBlock As clDataBlock, oRI As clRowIdentifier)
        MyBase.New(oDataBlock, oRI)

    End Sub
    Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)

        MyBase.New(oDataBlock, oRow)
    End Sub

    ''' <summary>
    ''' tadsATMHandler:"CO2A6B0"
    ''' tadsText:"Adresse"
    ''' tadsDescription:"Adresseinstanz.ID der Adresse"
    ''' </summary>
    <FieldID("2A6B0")>
    Public Property AddressID As String

    ''' <summary>
    ''' tadsATMHandler:"CO2A801"
    ''' tadsText:"Bundesbankleitzahl"
    ''' tadsDescription:"Bundesbankleitzahl zu Mandant"
    ''' </summary>
    <FieldID("2A801")>
    Public Property BundesbankID As String

    ''' <summary>
    ''' tadsATMHandler:"CO2A802"
    ''' tadsText:"BaFin-ID"
    ''' tadsDescription:"BaFin Nummer der 'Bank' Corporation zu Kreditinstituts Identifikationsnummer nach  §53 der deutschen Kreditinstitutsmeldeverordnung."
    ''' </summary>
    <FieldID("2A802")>
    Public Property BaFinID As String

    ''' <summary>
    ''' tadsATMHandler:"CO2A803"
    ''' tadsText:"LEI"
    ''' tadsDescription:"Legal Entity Identifier als internationale ID der 'Bank' Corporation zu Kreditinstituts Identifikationsnummer nach  §53 der deutschen Kreditinstitutsmeldeverordnung."
    ''' </summary>
    <FieldID("2A803"), Obsolete("Use field from address instead")>
    Public Property LegalEntityID As String

    ''' <summary>
    ''' tadsATMHandler:"CO2A804"
    ''' tadsText:"Firmennummer"
    ''' tadsDescription:"Nummer der 'Bank' Corporation zu Kreditinstituts Identifikationsnummer nach  §53 der deutschen Kreditinstitutsmeldeverordnung."
    ''' </summary>
    <FieldID("2A804")>
    Public Property FirmenNr As String

    ''' <summary>
    ''' tadsATMHandler:"CO2A805"
    ''' tadsText:"Meldekategorie"
    ''' tadsDescription:"Meldekategorie der 'Bank' Corporation zu Kreditinstituts Identifikationsnummer nach  §53 der deutschen Kreditinstitutsmeldeverordnung."
    ''' </summary>
    <FieldID("2A805")>
    Public Property FilerCategory As String

    ''' <summary>
    ''' tadsATMHandler:"CO2A806"
    ''' tadsText:"GIIN"
    ''' tadsDescription:"Global Intermediary Identification Number als internationale ID der 'Bank' Corporation zu Kreditinstituts Identifikationsnummer nach  §53 der deutschen Kreditinstitutsmeldeverordnung."
    ''' </summary>
    <FieldID("2A806"), Obsolete("Use field from address instead")>
    Public Property GIIN As String

    Public ReadOnly Property Address As eAgentur.clAddress
        Get
            ' Built once from AddressID on first access and then cached, so a later change to
            ' AddressID is not reflected until a new object is created.
            If moAddress Is Nothing Then moAddress = New clAddress(Me.DataBlock, Me.AddressID)
            Return moAddress
        End Get
    End Property

    Public ReadOnly Property AccountingMandator As eAgentur.clAccountingMandator
        Get
            ' Keyed by this row's Key and cached like Address; it is created on first access even
            ' if no matching mandator exists.
            If moAccountingMandator Is Nothing Then moAccountingMandator = New eAgentur.clAccountingMandator(Me.DataBlock, Me.Key)
            Return moAccountingMandator
        End Get
    End Property

    ''' <summary>
    ''' tadsATMHandler:"CO2A808"
    ''' tadsText:"BIC"
    ''' tadsDescription:"BIC als internationale ID der 'Bank' Corporation"
    ''' </summary>
    <FieldID("2A808")>
    Public Property BIC As String

    ''' <summary>
    ''' Looks up for Corporation Products
    ''' </summary>
    ''' <returns>The names of the products of this corporation</returns>
    Public Function GetProducts() As List(Of String)
        ' A new list is returned each time, and it is empty when no product references this
        ' corporation.
        Dim oProductList As New List(Of String)
        Dim oSQLQuery = New clSQLQueryNew
        oSQLQuery.From.Table = xtbl.PR.Table

        oSQLQuery.Fields.Add(xtbl.PR.Produktname)
        ' Products are matched by their corporation ID equal to this row's Key, so the row must
        ' already have a key.
        oSQLQuery.Where.AddSimplePart(xtbl.PR.Gesellschaft, Key)
        ' Runs a fresh query on every call with no caching, so callers should keep the result
        ' rather than call this repeatedly.
        For Each dtrRow As clRowData In Me.DataBlock.GetDataEngine.GetListNew(oSQLQuery).Rows
            oProductList.Add(dtrRow.FieldData(xtbl.PR.Produktname).ValueString)
        Next
        Return oProductList
    End Function


End Class
