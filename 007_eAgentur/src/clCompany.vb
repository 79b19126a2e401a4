''' <summary>
''' Maps one company row of table "23" onto typed properties, each bound to a field ID by a FieldID
''' attribute, and adds lazily created related objects: an address found by AddressID, an accounting
''' mandator keyed by the company key, and a light bank-account view. Loading by short name or row
''' identifier funnels into CurrentCompany with a row, which clears the cached bank account, applies
''' defaults, fills fields and runs AfterFill in that order. Currency lives on the accounting
''' mandator, and each Save and SaveBulk override saves the mandator first when Currency has been
''' set, then the company itself.
''' </summary>
Public Class clCompany
    Inherits clRowObjectsBase

    Private moAddress As clAddress = Nothing

    ''' <summary>
    ''' Set by the Currency setter; it makes each Save overload and SaveBulk save the accounting
    ''' mandator before the company.
    ''' </summary>
    Private mbSaveAccountingMandator As Boolean = False
    Private moAccountingMandator As clAccountingMandator = Nothing

    Public Overrides ReadOnly Property TableID As String
        Get
            ' Table ID; the field IDs below all share this prefix.
            Return "23"
        End Get
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal DataBlock As clDataBlock)
        MyBase.New(DataBlock)
    End Sub

    ''' <summary>
    ''' Loads the company whose ID is strShortName under the table's default owner.
    ''' </summary>
    Public Sub New(ByVal DataBlock As clDataBlock, ByVal strShortName As String)
        MyBase.New(DataBlock)
        CurrentCompany(strShortName)
    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRI As clRowIdentifier)
        MyBase.New(oDataBlock)
        CurrentCompany(oRI)
    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRow As clRowData)
        ' Takes an already read row; CurrentCompany is not called on this path, so SetDefaults is
        ' not applied here.
        MyBase.New(oDataBlock, oRow)
    End Sub

    ''' <summary>
    ''' Creates the accounting mandator from Key as it stands after filling, unless one already
    ''' exists, which is then kept.
    ''' </summary>
    Public Overrides Sub AfterFill()
        MyBase.AfterFill()
        If (moAccountingMandator Is Nothing) Then
            moAccountingMandator = New clAccountingMandator(DataBlock, Key)
        End If
    End Sub

    ''' <summary>
    ''' Seeds the owner field with the table's default owner and fixed default account numbers;
    ''' CurrentCompany calls this before FillObject, so values from the loaded row are applied after
    ''' these.
    ''' </summary>
    Public Overrides Sub SetDefaults()
        SetField("23999", xtbl.AF.Table.DefaultOwner)
        CompKontoVortrag = 9000
        CompKontoProvision = 5000
        CompKontoProvPayOut = 6000
        CompKontoUebertrag = 9001
        CompKontoVorschuss = 7000
        CompKontoVorschussAusgleich = 7001
        CompKontoAbschlag = 6001
    End Sub

    <FieldID("23000")> Public Property ShortName As String

    <FieldID("23001"), System.Obsolete("Use field from address instead")> Public Property CompName As String

    <FieldID("23002"), System.Obsolete("Use field from address instead")> Public Property CompName2 As String

    <FieldID("23007")> Public Property CompUSt As Boolean

    <FieldID("236B0")> Public Property AddressID As String


    <FieldID("23009")> Public Property CompAccountBank As String

    <FieldID("23008")> Public Property CompAccountOwner As String

    <FieldID("23010")> Public Property CompAccountBankCode As String

    <FieldID("23011")> Public Property CompAccountCode As String

    <FieldID("23809")> Public Property CompAccountIBAN As String

    <FieldID("23810")> Public Property CompAccountBIC As String

    <FieldID("23019")> Public Property Comment As String


    <FieldID("23659")> Public Property CompCostProcedure As String
    <FieldID("23633")> Public Property CompProvProcedure As String

    <FieldID("23803")> Public Property CompKontoVortrag As Integer
    <FieldID("23800")> Public Property CompKontoProvision As Integer
    <FieldID("23801")> Public Property CompKontoProvPayOut As Integer
    <FieldID("23804")> Public Property CompKontoUebertrag As Integer
    <FieldID("23805")> Public Property CompKontoVorschuss As Integer
    <FieldID("23806")> Public Property CompKontoVorschussAusgleich As Integer
    <FieldID("23808")> Public Property CompKontoAbschlag As Integer
    <FieldID("23807")> Public Property CompProvAuszahlungSchwelle As Decimal
    <FieldID("23802")> Public Property TextDTA As String

    <FieldID("23811")> Public Property VertriebBeendet As Boolean

    <System.Obsolete("Use AccountingMandatorProperty")>
    Public Property Currency As String
        Get
            Return AccountingMandator.Currency
        End Get
        Set(value As String)
            AccountingMandator.Currency = value
            mbSaveAccountingMandator = True
        End Set
    End Property

    Public ReadOnly Property Address() As clAddress
        Get
            ' Built once from the AddressID current at first access and reused after that.
            If (moAddress Is Nothing) Then
                moAddress = New clAddress(DataBlock, AddressID)
            End If
            Return moAddress
        End Get
    End Property

    Public ReadOnly Property AccountingMandator As clAccountingMandator
        Get
            If (moAccountingMandator Is Nothing) Then
                moAccountingMandator = New clAccountingMandator(DataBlock, Key)
            End If
            Return moAccountingMandator
        End Get
    End Property

    Public Sub CurrentCompany(ByVal strFirmaID As String)
        ' Builds a row identifier from the ID, the table's default owner and the table, then loads
        ' through the identifier overload.
        CurrentCompany(New clRowIdentifier(strFirmaID, xtbl.AF.Table.DefaultOwner, xtbl.AF.Table))
    End Sub

    Public Sub CurrentCompany(ByVal oRI As clRowIdentifier)
        ' Queries the row from the data block and hands it to the row overload.
        CurrentCompany(DataBlock.QueryRow(oRI))
    End Sub

    Public Sub CurrentCompany(ByVal oRow As clRowData)
        ' The bank account view is built from Me, so it is dropped before the new row is loaded
        ' and rebuilt on the next access.
        moBankAccount = Nothing
        SetDefaults()
        FillObject(oRow)
        AfterFill()
    End Sub

    Private moBankAccount As clBankAccountLight = Nothing
    Public ReadOnly Property BankAccount As clBankAccountLight
        Get
            If (moBankAccount Is Nothing) Then
                moBankAccount = New clBankAccountLight(Me)
            End If
            Return moBankAccount
        End Get
    End Property

    Friend Overrides Function Save(ByVal oDataBlock As clDataBlock, Optional ByVal strUserName As String = Nothing, Optional ByVal oSaveSession As clDataBlock.clSaveSession = Nothing) As String
        ' Each save path saves the mandator first, passing on the same user name, session, data or
        ' field arguments where the mandator's overload takes them, then saves the company through
        ' the base class.
        If (mbSaveAccountingMandator) Then AccountingMandator.Save(strUserName, oSaveSession)
        Return MyBase.Save(oDataBlock, strUserName, oSaveSession)
    End Function

    Public Overrides Function Save(Optional ByVal strUserName As String = Nothing, Optional ByVal oSaveSession As clDataBlock.clSaveSession = Nothing) As String
        If (mbSaveAccountingMandator) Then AccountingMandator.Save(strUserName, oSaveSession)
        Return MyBase.Save(strUserName, oSaveSession)
    End Function

    Public Overrides Function Save(oDataBlock As clDataBlock) As String
        If (mbSaveAccountingMandator) Then AccountingMandator.Save(oDataBlock)
        Return MyBase.Save(oDataBlock)
    End Function

    Public Overrides Function Save(arrAdditionalFields As IEnumerable) As String
        If (mbSaveAccountingMandator) Then AccountingMandator.Save(arrAdditionalFields)
        Return MyBase.Save(arrAdditionalFields)
    End Function

    Public Overrides Sub SaveBulk(oBulkSaver As clRowObjectsBulk)
        If (mbSaveAccountingMandator) Then AccountingMandator.SaveBulk(oBulkSaver)
        MyBase.SaveBulk(oBulkSaver)
    End Sub

End Class
