' Represents a bank or crypto-wallet account row of the KV table, together with the holder address
' data that payment files need. Each constructor fills the bank fields and the holder's street,
' postcode, town, LEI, country and birth data from one kind of source record: a KV row, a
' contract, a carer, a fund, fund costs, a company, a booking key or an address. CreateBankAccount
' then turns that state into a clBankAccount for the bank tools. Shared helpers find or create
' crypto accounts by wallet address and build a cleaned account holder name from an address row.
' The nested clCryptoDataMisc holds wallet keys as XML and yields a wallet object on demand.
Imports eAgentur.Net.BankTools
Imports mimevel.einvoice
Imports eAgentur.Net.Tools
Imports System.Xml
Imports mimevel.crypto

#Enable Warning BC42353, BC42356 ' Function is async

<TableID("B2")>
Public Class clBankAccountLight
    Inherits clCheckableNotifyRowObjectsBase

    ''' <summary>
    ''' Reference and ReferenceTable identify the source record; each non-row constructor sets them,
    ''' and CreateBankAccount passes them on and uses ReferenceTable to pick the account icon.
    ''' </summary>
    Public Reference As String
    Public ReferenceTable As String
    Public Strasse As String
    ''' <summary>
    ''' Built as postcode, a space and town, then trimmed, so an empty postcode gives just the town.
    ''' </summary>
    Public PLZ_Ort As String 'Needed in SEPA 
    Public PLZ As String
    Public Ort As String
    Public LEI As String
    ''' <summary>
    ''' Birth, CityOfBirth and CountryOfBirth are only filled when the source address is of type
    ''' person; otherwise they stay Nothing.
    ''' </summary>
    Public Birth As Date?
    Public CityOfBirth As String
    Public CountryOfBirth As String

    <FieldID("B2803")>
    Public Property Bank As String
    <FieldID("B2804")>
    Public Property BLZ As String
    <FieldID("B2801")>
    Public Property BIC As String
    <FieldID("B2802")>
    Public Property IBAN As String
    <FieldID("B2610")>
    Public Property MgNr As String
    <FieldID("B2650")>
    Public Property BeNr As String

    <FieldID("B2805")>
    Public Property KontoNr As String
    <FieldID("B2800")>
    Public Property KontoInhaber As String
    <FieldID("B2807")>
    Public Property Kontoart As String

    <FieldID("B26B0")>
    Public Property AddressID As String '1-System //Networkveryfication Adresse nur für diese

    <FieldID("B2808")>
    Public Property Sperrgrund As String
    <FieldID("B2809")>
    Public Property Waehrung As String

    <FieldID("B2912")>
    Public Property ExtID As String '1-System //External ID to reference account to table NC

    <FieldID("B2812")>
    Public Property CredentialName As String
    ''' <summary>
    ''' The getter yields Nothing both when no crypto data exists and when GetXml finds nothing
    ''' worth storing. The setter always replaces the object; a value not starting with "&lt;XML",
    ''' such as "", gives an empty object whose Type stays Nothing.
    ''' </summary>
    <FieldID("B2811")>
    Public Property CryptoDataXML As String
        Get
            If mCryptoData IsNot Nothing Then Return mCryptoData.GetXml
            Return Nothing
        End Get
        Set(value As String)
            mCryptoData = New clCryptoDataMisc(value)
        End Set
    End Property

    <mdColumnStyle.NoColumn>
    Public ReadOnly Property CryptoData As clCryptoDataMisc
        Get
            Return mCryptoData
        End Get
    End Property
    ''' <summary>
    ''' Loaded once from the "BankCredentials" web settings using CredentialName. The flag is set
    ''' even when the lookup returns Nothing, so later changes to CredentialName are not seen by
    ''' this instance.
    ''' </summary>
    <mdColumnStyle.NoColumn>
    Public ReadOnly Property Credentials As clSettings.clWebSetting
        Get
            If Not mbCredentialsSet Then
                mCredentials = clSettings.clWebSettings.GetWebSetting("BankCredentials", CredentialName)
                mbCredentialsSet = True
            End If
            Return mCredentials
        End Get
    End Property

    Private mCryptoData As clCryptoDataMisc
    Private mCredentials As clSettings.clWebSetting
    Private mbCredentialsSet As Boolean = False

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Builds the row identifier for the KV table from the given id.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, strId As String)
        MyBase.New(oDataBlock, New clRowIdentifier(strId, xtbl.KV.Table))
    End Sub
    Public Sub New(oDataBlock As clDataBlock, oRowId As clRowIdentifier)
        MyBase.New(oDataBlock, oRowId)
    End Sub

    Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
    End Sub

    ''' <summary>
    ''' Resolves the holder address before copying it. With the new-address setting on, only the
    ''' linked address in B26B0 is used. Otherwise the customer in B2610 is tried first and the
    ''' carer in B2650 only when B2610 is empty. When no source is found, all address fields keep
    ''' their defaults.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, oRow As clRowData, strReference As String, tblReference As String)
        Me.New(oDataBlock, oRow)
        Reference = strReference
        ReferenceTable = tblReference

        Dim oAddress As clAddress = Nothing
        If mdGlobals.Settings.DBProps.UseNewAddresses.Value Then

            If mdTools.IsNotEmpty(oRow.FieldData("B26B0", Nothing).ValueString) Then
                oAddress = New clAddress(oDataBlock, oRow.FieldData("B26B0", Nothing).ValueString)
            End If
        Else
            If mdTools.IsNotEmpty(oRow.FieldData("B2610", Nothing).ValueString) Then
                oAddress = New clCustomer(DataBlock, oRow.FieldData("B2610", Nothing).ValueString).Address
            ElseIf mdTools.IsNotEmpty(oRow.FieldData("B2650", Nothing).ValueString) Then
                oAddress = New clCarer(DataBlock, oRow.FieldData("B2650", Nothing).ValueString).Address
            End If
        End If

        If oAddress IsNot Nothing Then
            ' OptionalForename and OptionalSurname are later handed to the bank-tool address in
            ' CreateBankAccount next to the holder name.
            OptionalForename = mdTypes.MakeText(oAddress.Vorname)
            OptionalSurname = mdTypes.MakeText(oAddress.Nachname)
            Strasse = mdTypes.MakeText(oAddress.Strasse)
            PLZ_Ort = (mdTypes.MakeText(oAddress.PLZ) & " " & mdTypes.MakeText(oAddress.Wohnort)).Trim
            PLZ = mdTypes.MakeText(oAddress.PLZ)
            Ort = mdTypes.MakeText(oAddress.Wohnort)
            LEI = mdTypes.MakeText(oAddress.LegalEntityID)
            If oAddress.Typ = clAddress.enAddressType.enPerson Then
                Birth = oAddress.GebDat
                CityOfBirth = oAddress.GebOrt
                CountryOfBirth = oAddress.GebLand
            End If
            Country = mdTypes.MakeText(oAddress.Land)
        End If
    End Sub

    <Obsolete("Dieser Overload funktioniert nur mit dem obsoleten Feld VT.KontoverbindungAuszahlooung und nicht mit Zweckkonten.")>
    Public Sub New(DataBlock As clDataBlock, oContract As clContract, Optional bPayOut As Boolean = False)
        Reference = oContract.VertragsNr & "//" & oContract.ProduktName
        ReferenceTable = "20"
        Dim oCustomer As clCustomer = oContract.GetCustomer

        If mdGlobals.Settings.DBProps.UseNewBankAccounts.Value Then
            Dim strKVID As String = ""
            If mdGlobals.FieldMap.ContainsKey("20813") AndAlso mdGlobals.FieldMap.ContainsKey("206B2") Then
                strKVID = mdTypes.MakeText(oContract.GetField(If(bPayOut AndAlso Not oContract.FieldIsEmpty("20813", Nothing), "20813", "206B2"), Nothing))
            End If

            If mdTools.IsNotEmpty(strKVID) Then
                InternalLoadAccount(DataBlock, strKVID)
            End If
        Else

            Bank = mdTypes.MakeText(oContract.GetField("20802", Nothing))
            If String.IsNullOrEmpty(Bank) Then Bank = mdTypes.MakeText(oCustomer.GetField("10017", Nothing))
            BLZ = mdTypes.MakeText(oContract.GetField("20803", Nothing))
            If String.IsNullOrEmpty(BLZ) Then BLZ = mdTypes.MakeText(oCustomer.GetField("10018", Nothing))
            KontoNr = mdTypes.MakeText(oContract.GetField("20804", Nothing))
            If String.IsNullOrEmpty(KontoNr) Then KontoNr = mdTypes.MakeText(oCustomer.GetField("10019", Nothing))
            KontoInhaber = mdTypes.MakeText(oContract.GetField("20805", Nothing))
            If String.IsNullOrEmpty(KontoInhaber) Then KontoInhaber = mdTypes.MakeText(oCustomer.GetField("10020", Nothing))
            ' The old field model has no bank country, so it is fixed to "DE".
            BankCountry = "DE"
        End If
        ' Forename and surname are copied only when the holder name is blank after trimming, so a
        ' named holder is never mixed with the customer's own name.
        If mdToolsPrivate.Trim(KontoInhaber) = "" Then
            OptionalForename = oCustomer.Address.Vorname
            OptionalSurname = oCustomer.Address.Nachname
        End If
        Strasse = oCustomer.Address.Strasse
        PLZ_Ort = (mdTypes.MakeText(oCustomer.Address.PLZ) & " " & mdTypes.MakeText(oCustomer.Address.Wohnort)).Trim
        PLZ = mdTypes.MakeText(oCustomer.Address.PLZ)
        Ort = mdTypes.MakeText(oCustomer.Address.Wohnort)
        LEI = mdTypes.MakeText(oCustomer.Address.LegalEntityID)
        Country = mdTypes.MakeText(oCustomer.Address.Land)
        If oCustomer.Address.Typ = clAddress.enAddressType.enPerson Then
            Birth = oCustomer.Address.GebDat
            CityOfBirth = oCustomer.Address.GebOrt
            CountryOfBirth = oCustomer.Address.GebLand
        End If
    End Sub

    ''' <summary>
    ''' Same two paths as the contract overload: with new bank accounts the KV id is read from field
    ''' 506B2, otherwise the bank data comes from the carer's own fields and the bank country is set
    ''' to "DE".
    ''' </summary>
    Public Sub New(DataBlock As clDataBlock, oCarer As clCarer)

        Reference = oCarer.BetreuerNr
        ReferenceTable = "50"
        If mdGlobals.Settings.DBProps.UseNewBankAccounts.Value Then
            Dim strKVID As String = mdTypes.MakeText(oCarer.GetField("506B2", Nothing))
            If Not String.IsNullOrEmpty(strKVID) Then
                InternalLoadAccount(DataBlock, strKVID)
            End If
        Else

            Bank = mdTypes.MakeText(oCarer.GetField("50014", Nothing))
            BLZ = mdTypes.MakeText(oCarer.GetField("50015", Nothing))
            KontoNr = mdTypes.MakeText(oCarer.GetField("50016", Nothing))
            KontoInhaber = mdTypes.MakeText(oCarer.GetField("50017", Nothing))
            BankCountry = "DE"
        End If

        If mdToolsPrivate.Trim(KontoInhaber) = "" Then
            OptionalForename = oCarer.Address.Vorname
            OptionalSurname = oCarer.Address.Nachname
        End If

        Strasse = oCarer.Address.Strasse
        PLZ_Ort = (mdTypes.MakeText(oCarer.Address.PLZ) & " " & mdTypes.MakeText(oCarer.Address.Wohnort)).Trim
        PLZ = mdTypes.MakeText(oCarer.Address.PLZ)
        Ort = mdTypes.MakeText(oCarer.Address.Wohnort)
        LEI = mdTypes.MakeText(oCarer.Address.LegalEntityID)
        Country = mdTypes.MakeText(oCarer.Address.Land)
        If oCarer.Address.Typ = clAddress.enAddressType.enPerson Then
            Birth = oCarer.Address.GebDat
            CityOfBirth = oCarer.Address.GebOrt
            CountryOfBirth = oCarer.Address.GebLand
        End If
    End Sub

    ''' <summary>
    ''' Copies bank data, including IBAN and BIC, straight from the fund fields; the fund address
    ''' supplies both the bank country and the holder address.
    ''' </summary>
    Public Sub New(oFonds As clFonds)

        Reference = oFonds.ProductName
        ReferenceTable = "21"


        KontoInhaber = mdTypes.MakeText(oFonds.GetField("21011", Nothing))

        Bank = mdTypes.MakeText(oFonds.GetField("21012", Nothing))
        BLZ = mdTypes.MakeText(oFonds.GetField("21013", Nothing))
        KontoNr = mdTypes.MakeText(oFonds.GetField("21014", Nothing))
        BIC = mdTypes.MakeText(oFonds.GetField("21834", Nothing))
        IBAN = mdTypes.MakeText(oFonds.GetField("21835", Nothing))
        BankCountry = mdTypes.MakeText(oFonds.GetAddress().Land)

        Strasse = mdTypes.MakeText(oFonds.GetAddress().Strasse)
        PLZ_Ort = (mdTypes.MakeText(oFonds.GetAddress().PLZ) & " " & mdTypes.MakeText(oFonds.GetAddress().Wohnort)).Trim
        PLZ = mdTypes.MakeText(oFonds.GetAddress().PLZ)
        Ort = mdTypes.MakeText(oFonds.GetAddress().Wohnort)
        LEI = mdTypes.MakeText(oFonds.GetAddress().LegalEntityID)
        Country = mdTypes.MakeText(oFonds.GetAddress().Land)
    End Sub

    ''' <summary>
    ''' Reference is the cost type and product name joined by "//". The holder address comes from
    ''' the record's own fields 63011 to 63013 instead of an address object, so no LEI or birth data
    ''' is set and Country is fixed to "DE".
    ''' </summary>
    Public Sub New(oFC As clFondsCosts)
        Reference = mdTypes.MakeText(oFC.CostType) & "//" & oFC.ProductName
        ReferenceTable = "63"

        KontoInhaber = mdTypes.MakeText(oFC.GetField("63006", Nothing))

        Bank = mdTypes.MakeText(oFC.GetField("63007", Nothing))
        BLZ = mdTypes.MakeText(oFC.GetField("63008", Nothing))
        KontoNr = mdTypes.MakeText(oFC.GetField("63009", Nothing))
        IBAN = mdTypes.MakeText(oFC.GetField("63802", Nothing))
        BIC = mdTypes.MakeText(oFC.GetField("63801", Nothing))
        BankCountry = mdTypes.MakeText(oFC.GetField("63806", Nothing))

        Strasse = mdTypes.MakeText(oFC.GetField("63011", Nothing))
        PLZ_Ort = (mdTypes.MakeText(oFC.GetField("63012", Nothing)) & " " & mdTypes.MakeText(oFC.GetField("63013", Nothing))).Trim()
        PLZ = mdTypes.MakeText(oFC.GetField("63012", Nothing))
        Ort = mdTypes.MakeText(oFC.GetField("63013", Nothing))
        Country = "DE"
    End Sub

    ''' <summary>
    ''' All bank values come from the company's account properties; the company address gives the
    ''' bank country and holder address.
    ''' </summary>
    Public Sub New(oCompany As clCompany)
        Reference = oCompany.ShortName
        ReferenceTable = "23"

        KontoInhaber = mdTypes.MakeText(oCompany.CompAccountOwner)
        Bank = mdTypes.MakeText(oCompany.CompAccountBank)
        BLZ = mdTypes.MakeText(oCompany.CompAccountBankCode)
        KontoNr = mdTypes.MakeText(oCompany.CompAccountCode)
        IBAN = mdTypes.MakeText(oCompany.CompAccountIBAN)
        BIC = mdTypes.MakeText(oCompany.CompAccountBIC)
        BankCountry = mdTypes.MakeText(oCompany.Address.Land)

        Strasse = mdTypes.MakeText(oCompany.Address.Strasse)
        PLZ_Ort = (mdTypes.MakeText(oCompany.Address.PLZ) & " " & mdTypes.MakeText(oCompany.Address.Wohnort)).Trim()
        PLZ = mdTypes.MakeText(oCompany.Address.PLZ)
        Ort = mdTypes.MakeText(oCompany.Address.Wohnort)
        LEI = mdTypes.MakeText(oCompany.Address.LegalEntityID)
        Country = mdTypes.MakeText(oCompany.Address.Land)
    End Sub

    ''' <summary>
    ''' Bank data comes from the linked finance bank account when FinanceAccount is set. Otherwise
    ''' it comes from the booking key's own fields, but only when all seven of those fields exist in
    ''' the field map; if not, the bank fields stay empty.
    ''' </summary>
    Public Sub New(oDataBlock As clDataBlock, oBT As clFondsTransactionType)
        Reference = mdTypes.MakeText(oBT.Key) & "//" & oBT.Owner
        ReferenceTable = "61"

        If mdTools.IsNotEmpty(oBT.FinanceAccount) Then
            KontoInhaber = oBT.FinanceBankAccount.KontoInhaber
            Bank = oBT.FinanceBankAccount.Bank
            BLZ = oBT.FinanceBankAccount.BLZ
            KontoNr = oBT.FinanceBankAccount.KontoNr
            BIC = oBT.FinanceBankAccount.BIC
            IBAN = oBT.FinanceBankAccount.IBAN
            BankCountry = oBT.FinanceBankAccount.Country
            Waehrung = oBT.FinanceBankAccount.Waehrung
        ElseIf FieldMap.ContainsKey("61006") _
               AndAlso FieldMap.ContainsKey("61007") _
               AndAlso FieldMap.ContainsKey("61008") _
               AndAlso FieldMap.ContainsKey("61009") _
               AndAlso FieldMap.ContainsKey("61801") _
               AndAlso FieldMap.ContainsKey("61802") _
               AndAlso FieldMap.ContainsKey("61806") Then
            KontoInhaber = oBT.BZahlerField
            Bank = oBT.BankField
            BLZ = oBT.BLZField
            KontoNr = oBT.KtoNrField
            BIC = oBT.BICField
            IBAN = oBT.IBANField
            BankCountry = oBT.KVLandField
        End If

        ' The owner is looked up as a product, then as a billing company, then as a corporation,
        ' and the first match supplies the address. If none matches, an error is shown but the
        ' object is still built, without address data.
        Dim oAD As clAddress = Nothing
        If oDataBlock.GetDataEngine.CheckIDExists(New clRowIdentifier(oBT.Owner, oBT.Owner, xtbl.PR.Table)) Then
            oAD = mdSollTransactions.GetFonds(oDataBlock, oBT.Owner).Address
        ElseIf oDataBlock.GetDataEngine.CheckIDExists(New clRowIdentifier(oBT.Owner, xtbl.AF.Table)) Then
            Dim oComp As New clCompany(oDataBlock, oBT.Owner)
            oAD = oComp.Address
        ElseIf oDataBlock.GetDataEngine.CheckIDExists(New clRowIdentifier(oBT.Owner, xtbl.GS.Table)) Then
            Dim oCorp As New clCorporation(oDataBlock, oBT.Owner)
            oAD = oCorp.Address
        End If
        If oAD IsNot Nothing Then
            Strasse = mdTypes.MakeText(oAD.Strasse)
            PLZ_Ort = mdTypes.MakeText(oAD.PLZ & " " & oAD.Wohnort).Trim()
            PLZ = mdTypes.MakeText(oAD.PLZ)
            Ort = mdTypes.MakeText(oAD.Wohnort)
            LEI = mdTypes.MakeText(oAD.LegalEntityID)
            Country = mdTypes.MakeText(oAD.Land)
        Else
            ShowError(_TF("Für den Buchungsschlüssel {0} vom Buchhaltungsmandanten {1} existiert weder kein Produkt, keine Abrechnungsfirma und keine Gesellschaft, dadurch kann das Konto nicht korrekt initialisiert werden.", oBT.Key, oBT.Owner))
        End If
    End Sub

    ''' <summary>
    ''' Uses the address search name as holder name and the address country as bank country, and
    ''' links the account to the address through AddressID.
    ''' </summary>
    Public Sub New(oAD As clAddress)
        KontoInhaber = oAD.Suchname
        BankCountry = oAD.Land
        AddressID = oAD.Key

        Strasse = mdTypes.MakeText(oAD.Strasse)
        PLZ_Ort = (mdTypes.MakeText(oAD.PLZ) & " " & mdTypes.MakeText(oAD.Wohnort)).Trim
        PLZ = mdTypes.MakeText(oAD.PLZ)
        Ort = mdTypes.MakeText(oAD.Wohnort)
        LEI = mdTypes.MakeText(oAD.LegalEntityID)
        Country = mdTypes.MakeText(oAD.Land)
    End Sub

    <Obsolete("InternalLoadAccount oder Konstruktor verwenden")>
    Public Sub LoadAccount(Datablock As clDataBlock, strID As String)

        InternalLoadAccount(Datablock, strID)
        Dim rdKV As clRowData = Datablock.GetRow(New clRowIdentifier(strID, xtbl.KV.Table), False, False)
        If Not rdKV.FieldData("B26B0", Nothing).Empty Then
            Dim oAD As New clAddress(Datablock, Datablock.QueryRow(New clRowIdentifier(rdKV.FieldData("B26B0", Nothing).ValueString, xtbl.AD.Table), False))
            AddressID = oAD.Key
            OptionalForename = mdTypes.MakeText(oAD.Vorname)
            OptionalSurname = mdTypes.MakeText(oAD.Nachname)
            Strasse = mdTypes.MakeText(oAD.Strasse)
            PLZ_Ort = (mdTypes.MakeText(oAD.PLZ) & " " & mdTypes.MakeText(oAD.Wohnort)).Trim
            PLZ = mdTypes.MakeText(oAD.PLZ)
            Ort = mdTypes.MakeText(oAD.Wohnort)
            LEI = mdTypes.MakeText(oAD.LegalEntityID)
            If oAD.Typ = clAddress.enAddressType.enPerson Then
                Birth = oAD.GebDat
                CityOfBirth = oAD.GebOrt
                CountryOfBirth = oAD.GebLand
            End If
            Country = mdTypes.MakeText(oAD.Land)
        End If
    End Sub
    ''' <summary>
    ''' Copies the nine bank fields from the KV row with the given id. BankCountry goes through its
    ''' setter, so a stored "D", "A", "C" or blank value is normalized first. Address, reference and
    ''' crypto fields are left as they are.
    ''' </summary>
    Protected Sub InternalLoadAccount(Datablock As clDataBlock, strID As String)
        Dim rdKV As clRowData = Datablock.GetRow(New clRowIdentifier(strID, xtbl.KV.Table), False, False)
        KontoInhaber = rdKV.FieldData("B2800", Nothing).ValueStringNullable
        BIC = rdKV.FieldData("B2801", Nothing).ValueStringNullable
        IBAN = rdKV.FieldData("B2802", Nothing).ValueStringNullable
        Bank = rdKV.FieldData("B2803", Nothing).ValueStringNullable
        BLZ = rdKV.FieldData("B2804", Nothing).ValueStringNullable
        KontoNr = rdKV.FieldData("B2805", Nothing).ValueStringNullable
        BankCountry = rdKV.FieldData("B2806", Nothing).ValueStringNullable
        Waehrung = rdKV.FieldData("B2809", Nothing).ValueStringNullable
        Sperrgrund = rdKV.FieldData("B2808", Nothing).ValueStringNullable
    End Sub

    ''' <summary>
    ''' Gives text such as "Kto 1234, Bank X (DE 12345678)"; empty parts simply leave gaps.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "Kto " & KontoNr & ", " & Bank & " (" & BankCountry & " " & BLZ & ")"
    End Function

    ''' <summary>
    ''' Country is the holder's country. It is held only in this field, defaults to "DE" and is
    ''' normalized by FixCountry on every assignment.
    ''' </summary>
    Private mstrCountry As String = "DE"
    Public Property Country() As String
        Get
            Return mstrCountry
        End Get
        Set(value As String)
            mstrCountry = FixCountry(value)
        End Set
    End Property

    ''' <summary>
    ''' BankCountry is read from and written to field B2806 of the underlying row, so the normalized
    ''' value ends up in that row.
    ''' </summary>
    Public Property BankCountry() As String
        Get
            Return Row.FieldData("B2806", Nothing).ValueStringNullable
        End Get
        Set(value As String)
            Row.SetFieldData("B2806", FixCountry(value), False)
        End Set
    End Property

    ''' <summary>
    ''' Trims the value first, then maps blank or "D" to "DE", "A" to "AT" and "C" to "CH", so " A "
    ''' gives "AT". Any other value is returned as it was passed in.
    ''' </summary>
    Private Function FixCountry(value As String) As String
        Dim strLand As String = mdTypes.MakeText(value).Trim
        If strLand = String.Empty OrElse strLand = "D" Then
            Return "DE"
        ElseIf strLand = "A" Then
            Return "AT"
        ElseIf strLand = "C" Then
            Return "CH"
        Else
            Return value
        End If
    End Function
    ''' <summary>
    ''' These names stay Nothing unless a constructor or LoadAccount filled them from an address.
    ''' </summary>
    Private OptionalForename As String
    Private OptionalSurname As String
    ''' <summary>
    ''' Builds two bank-tool addresses: the holder address from Country, birth data, KontoInhaber
    ''' and the address fields, and the bank address, where BankCountry serves as both country code
    ''' and town-and-country and Bank as name. The icon is chosen by ReferenceTable. The currency
    ''' code is only set when Waehrung is filled, otherwise clBankAccount keeps its own default.
    ''' </summary>
    Public Function CreateBankAccount() As clBankAccount
        Dim oAddress As New mdBankToolGlobal.clAddress
        oAddress.CountryCode = Country
        oAddress.Birth = Birth
        oAddress.CountryOfBirth = CountryOfBirth
        oAddress.CityOfBirth = CityOfBirth

        oAddress.Name1 = KontoInhaber
        oAddress.Street = Strasse
        oAddress.ZIP_Town = PLZ_Ort
        oAddress.PLZ = PLZ
        oAddress.Ort = Ort
        oAddress.LEI = LEI
        oAddress.OptionalForename = OptionalForename
        oAddress.OptionalSurname = OptionalSurname
        Dim oBank As New mdBankToolGlobal.clAddress
        oBank.CountryCode = BankCountry
        oBank.TownAndCountry = BankCountry
        oBank.Name1 = Bank
        Dim oBA As clBankAccount = New clBankAccount(oAddress, oBank, BLZ, KontoNr, IBAN, BIC, Reference, ReferenceTable, mdGlobals.IconStore.GetImageSmall(ReferenceTable, clIconStore.enIconState.NormalIcon))
        If mdTools.IsNotEmpty(Waehrung) Then
            oBA.CurrencyCode = Waehrung
        End If
        Return oBA
    End Function

    ''' <summary>
    ''' Opens the "Crypto_NewWallet" form and changes state only on OK, without saving. The wallet
    ''' address becomes both KontoNr and the crypto data address.
    ''' </summary>
    Public Sub ShowNewWalletDialog(parent As Form)
        Dim xiform As New frmCustomFormDialog(DataBlock, "Crypto_NewWallet", "Neue Wallet erstellen", "", True, False, Nothing, False, False)
        If xiform.ShowDialogWithPos(parent) = DialogResult.OK Then
            Kontoart = "Krypto"
            KontoNr = mdTypes.MakeText(xiform.GetControlData()("Address"))
            ' Assigning "" creates an empty crypto data object, so the lines below never work on
            ' Nothing.
            If mCryptoData Is Nothing Then CryptoDataXML = ""
            ' Sets the flag from whether a password was entered, but the setter cannot turn an
            ' existing true back to false.
            mCryptoData.NeedsPassword = mdTools.IsNotEmpty(mdTypes.MakeText(xiform.GetControlData()("Password")))
            mCryptoData.Address = mdTypes.MakeText(xiform.GetControlData()("Address"))
            mCryptoData.Type = mdTypes.MakeText(xiform.GetControlData()("Type"))
            ' The encrypted key and password hint are only taken when a password is needed;
            ' otherwise both keep their old values.
            If mCryptoData.NeedsPassword Then
                mCryptoData.PrivateKeyCrypted = mdTypes.MakeText(xiform.GetControlData()("PGPData"))
                mCryptoData.PasswordHint = mdTypes.MakeText(xiform.GetControlData()("PasswordHint"))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns Nothing for an empty address or for the fixed address checked here, compared
    ''' ignoring case. Otherwise it searches KV rows whose account number equals the wallet address
    ''' and whose account type is "2", and returns the first one. A Nothing result list makes the
    ''' count test fail, which also gives Nothing.
    ''' </summary>
    Public Shared Function GetFirstCryptoAccount(DataBlock As clDataBlock, strWalletAddress As String) As clBankAccountLight
        If String.IsNullOrEmpty(strWalletAddress) OrElse strWalletAddress.Equals("0x0000000000000000000000000000000000000000", StringComparison.OrdinalIgnoreCase) Then
            Return Nothing
        End If
        Dim oSQL As New clSQLQueryNew(xtbl.KV.Table)
        oSQL.Where.AddSimplePart("B2805", strWalletAddress)
        oSQL.Where.AddSimplePart("B2807", "2")
        Dim lstRows As List(Of clRowData) = oSQL.GetRowDataList(DataBlock)
        If lstRows?.Count > 0 Then
            Return New clBankAccountLight(DataBlock, lstRows(0))
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' When no crypto account exists, a person address is created with the wallet address as
    ''' surname and saved. The account is built from that address only after saving, so AddressID
    ''' takes the key the saved address holds. The account then gets type "2", the wallet address as
    ''' account number and the default owner, and is saved.
    ''' </summary>
    Public Shared Function GetOrCreateCryptoAccount(DataBlock As clDataBlock, strWalletAddress As String) As clBankAccountLight
        Dim oKV As clBankAccountLight = GetFirstCryptoAccount(DataBlock, strWalletAddress)
        If oKV IsNot Nothing Then Return oKV
        Dim oAD As New clAddress(DataBlock)
        oAD.Owner = xtbl.AD.Table.DefaultOwner
        oAD.Typ = clAddress.enAddressType.enPerson
        oAD.Nachname = strWalletAddress
        oAD.Save(DataBlock)
        oKV = New clBankAccountLight(oAD)
        oKV.Owner = xtbl.KV.Table.DefaultOwner
        oKV.Kontoart = "2"
        oKV.KontoNr = strWalletAddress
        oKV.Save(DataBlock)
        Return oKV
    End Function

    ''' <summary>
    ''' For address type 0 the name is "forename, surname", built when at least one part is filled.
    ''' For other types field B0870 is used. If the result is blank after removing spaces, field
    ''' B0890 is used instead.
    ''' </summary>
    Public Shared Function GetAccountHolderName(rdAddress As clRowData, Optional oParentForm As mdGlobals.clFormWrapper = Nothing) As String

        Dim strKontoInhaber As String = String.Empty
        If rdAddress.FieldData("B0891", Nothing).ValueInteger = 0 Then
            Dim strVorname As String = rdAddress.FieldData("B0805", Nothing).ValueString.Trim
            Dim strNachname As String = rdAddress.FieldData("B0804", Nothing).ValueString.Trim

            If mdTools.IsNotEmpty(strVorname) OrElse mdTools.IsNotEmpty(strNachname) Then
                strKontoInhaber = mdTools.ReplaceUmlaute(strVorname & ", " & strNachname)
            End If
        Else
            strKontoInhaber = mdTools.ReplaceUmlaute(rdAddress.FieldData("B0870", Nothing).ValueString)
        End If
        If String.IsNullOrEmpty(clStrUtil.StripSpaces(strKontoInhaber)) Then
            strKontoInhaber = mdTools.ReplaceUmlaute(rdAddress.FieldData("B0890", Nothing).ValueString)
        End If
        ' The control name has accented letters reduced and is then adjusted by the SEPA rules for
        ' the configured format version. For example "Łódź" becomes "Lodz" before that step.
        Dim strControlKonocontoInhaber As String = ReplaceSpecialChars(strKontoInhaber)
        strControlKonocontoInhaber = clPaymentSEPA.PatchAccountHolder(strControlKonocontoInhaber, mdGlobals.Settings.DBProps.SEPAPaymentFormatVersion)
        ' The user is only asked when the control name differs and a parent form is given.
        ' Choosing 1000 takes the control name, while 1001 or closing the dialog keeps the
        ' generated name. Without a form the generated name is returned unchanged.
        If strControlKonocontoInhaber <> strKontoInhaber AndAlso oParentForm IsNot Nothing Then
            Dim iResult As Integer = ShowInfo(oParentForm, _T("", Nothing), _TF("Im Namen des Kontoinhabers ""{0}"" sind nicht erlaubte Zeichen für die Zahlungsdateien, bitte überprüfen Sie den Vorschlag vom System:", strKontoInhaber),
                                              Nothing, Nothing,
                                              {_Option(_TF("Abgeändertern Systemvorschlag ""{0}"" verwenden", strControlKonocontoInhaber), 1000),
                                              _Option(_TF("Generierten Name ""{0}"" verwenden", strKontoInhaber), 1001)},
                                              TaskDialog.TaskDialogIcon.Information, False, -1, -1)
            If iResult = 1000 Then
                strKontoInhaber = strControlKonocontoInhaber
            End If
        End If
        Return strKontoInhaber
    End Function

    ''' <summary>
    ''' Builds the map on every call. Each key is the plain letter, and its value lists the accented
    ''' forms that collapse into it.
    ''' </summary>
    Private Shared Function ReplaceSpecialChars(strValue As String) As String
        Dim specialChars As Dictionary(Of Char, String) = New Dictionary(Of Char, String)()
        specialChars.Add("A", "ÄÀÁÂÃÅǍĄĂÆ")
        specialChars.Add("a", "äàáâãåǎąăæ")
        specialChars.Add("C", "ÇĆĈČ")
        specialChars.Add("c", "çćĉč")
        specialChars.Add("D", "ĎĐ")
        specialChars.Add("d", "đďð")
        specialChars.Add("E", "ÈÉÊËĚĘ")
        specialChars.Add("e", "èéêëěę")
        specialChars.Add("G", "ĜĢĞ")
        specialChars.Add("g", "ĝģğ")
        specialChars.Add("H", "Ĥ")
        specialChars.Add("h", "ĥ")
        specialChars.Add("I", "ÌÍÎÏ")
        specialChars.Add("i", "ìíîï")
        specialChars.Add("J", "Ĵ")
        specialChars.Add("j", "ĵ")
        specialChars.Add("K", "Ķ")
        specialChars.Add("k", "ķ")
        specialChars.Add("L", "ĹĻŁĽ")
        specialChars.Add("l", "ĺļłľ")
        specialChars.Add("N", "ÑŃŇ")
        specialChars.Add("n", "ñńň")
        specialChars.Add("O", "ÖÒÓÔÕŐØŒ")
        specialChars.Add("o", "öòóôõőøœ")
        specialChars.Add("R", "ŔŘ")
        specialChars.Add("r", "ŕř")
        specialChars.Add("S", "ẞŚŜŞŠȘ")
        specialChars.Add("s", "ßśŝşšș")
        specialChars.Add("T", "ŤŢÞȚ")
        specialChars.Add("t", "ťţþț")
        specialChars.Add("U", "ÜÙÚÛŰŨŲŮ")
        specialChars.Add("u", "üùúûűũųů")
        specialChars.Add("W", "Ŵ")
        specialChars.Add("w", "ŵ")
        specialChars.Add("Y", "ÝŸŶ")
        specialChars.Add("y", "ýÿŷ")
        specialChars.Add("Z", "ŹŽ")
        specialChars.Add("z", "źžż")

        ' Each listed character is replaced everywhere in the string by its plain letter, so "Æ"
        ' becomes "A" and "ß" becomes "s". The targets are plain letters that appear in no list,
        ' so the order of replacement does not change the result.
        For Each key As KeyValuePair(Of Char, String) In specialChars
            For Each specialChar As Char In key.Value.ToCharArray()
                strValue = strValue.Replace(specialChar, key.Key)
            Next
        Next

        Return strValue
    End Function

    ''' <summary>
    ''' Walks the KV rows joined to the given address and returns the first with account type "2".
    ''' When the second-set-of-eyes setting is on, unverified accounts are skipped.
    ''' </summary>
    Public Shared Function GetFirstCryptoAccount(DataBlock As clDataBlock, oAD As clAddress) As clBankAccountLight
        Dim oSQL As New clSQLQueryNew(xtbl.KV.Table)
        oSQL.Where.AddJoinPart(oAD.Identifier, xtbl.KV.Table)
        For Each oKV As clRowData In oSQL.GetRowDataList(DataBlock)
            Dim oCustomer As New clBankAccountLight(DataBlock, oKV)
            If Not Settings.DBProps.SecondSetOfEyesBankAccounts.Value OrElse oCustomer.IsVerfied Then
                If oCustomer.Kontoart = "2" Then Return oCustomer
            End If
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' Holds the public and private wallet data of one account and converts it to and from an XML
    ''' property bag with "public" and "private" sections.
    ''' </summary>
    Public Class clCryptoDataMisc
        Sub New(xml As String)
            Dim xpropbag As New clXMLPropBag
            ' Only strings starting with "<XML" are parsed; anything else, including Nothing,
            ' leaves every member at its default, so Type stays Nothing instead of "PGP".
            If xml?.StartsWith("<XML") Then
                xpropbag.XML = xml
                XPubKey = xpropbag.GetXMLValue("public", "xpubkey", "").ToString()
                Type = xpropbag.GetXMLValue("public", "type", "PGP").ToString()
                Address = xpropbag.GetXMLValue("public", "address", "").ToString()

                PrivateKey = xpropbag.GetXMLValue("private", "privatekey", "").ToString()
                ' Mnemonics are stored as one comma-separated value; splitting drops empty
                ' entries, so an empty value gives an empty list.
                Mnemonics.AddRange(xpropbag.GetXMLValue("private", "mnemonics", "").ToString().Split(",", StringSplitOptions.RemoveEmptyEntries))
                mbNeedsPassword = mdTypes.MakeBool(xpropbag.GetXMLValue("private", "needspassword", False))
                PrivateKeyCrypted = xpropbag.GetXMLValue("private", "privatekeycrypted", "").ToString()
                PasswordHint = xpropbag.GetXMLValue("private", "passwordhint", "").ToString()
            End If
        End Sub

        Public XPubKey As String
        ''' <summary>
        ''' PrivateKey and Mnemonics are only reachable through their getters, which throw once a
        ''' password is required.
        ''' </summary>
        Private PrivateKey As String
        Private Mnemonics As New List(Of String)
        Private Property mbNeedsPassword As Boolean = False
        ''' <summary>
        ''' The flag can only go from false to true. Assigning false after true has no effect for
        ''' this instance.
        ''' </summary>
        Public Property NeedsPassword() As Boolean
            Get
                Return mbNeedsPassword
            End Get
            Set(value As Boolean)
                If Not mbNeedsPassword Then mbNeedsPassword = value 'Reset to false is not allowed
            End Set
        End Property
        Public Property PrivateKeyCrypted As String
        Public Property PasswordHint As String
        Public Property Address As String
        Public Property Type As String
        ''' <summary>
        ''' Returns Nothing when there is no xpub key, private key, mnemonic or password flag and
        ''' Type is not "WC". The address and encrypted key do not count, so a "PGP" object holding
        ''' only those serializes to Nothing.
        ''' </summary>
        Public Function GetXml() As String
            If mdTools.IsEmpty(XPubKey) AndAlso mdTools.IsEmpty(PrivateKey) AndAlso Mnemonics.Count = 0 AndAlso Not NeedsPassword AndAlso Type <> "WC" Then Return Nothing
            Dim xpropbag As New clXMLPropBag
            xpropbag.SetXMLValue("public", "xpubkey", XPubKey, False)
            xpropbag.SetXMLValue("public", "type", Type, False)
            xpropbag.SetXMLValue("public", "address", Address, False)
            xpropbag.SetXMLValue("private", "privatekey", PrivateKey, False)
            xpropbag.SetXMLValue("private", "mnemonics", String.Join(",", Mnemonics.ToArray), False)
            xpropbag.SetXMLValue("private", "needspassword", mbNeedsPassword, False)
            xpropbag.SetXMLValue("private", "privatekeycrypted", PrivateKeyCrypted, False)
            xpropbag.SetXMLValue("private", "passwordhint", PasswordHint, False)
            Return xpropbag.XML
        End Function

        ''' <summary>
        ''' Blocks on the async version without a progress callback, so any password is asked
        ''' through the synchronous AskPassword.
        ''' </summary>
        Public Function GetWallet(oAuthManager As clWalletAuthManager, strChain As String) As mimevel.crypto.clWallet
            Return GetWalletAsync(oAuthManager, strChain, Nothing).Result
        End Function
        Public Sub SetprivateKey(strPrivateKey As String)
            PrivateKey = strPrivateKey
        End Sub
        Public Function GetPrivateKey() As String
            ' Throws whenever a password is required, so the plain key is only handed out for
            ' wallets without one.
            If mbNeedsPassword Then Throw New mimevel.common.Exceptions.MimevelException("Passwortabfrage noch nicht implementiert")
            Return PrivateKey
        End Function
        Public Sub AddMneomic(strMneomic As String)
            Mnemonics.Add(strMneomic)
        End Sub

        Public Function GetMneomics() As List(Of String)
            If mbNeedsPassword Then Throw New mimevel.common.Exceptions.MimevelException("Passwortabfrage noch nicht implementiert")
            Return Mnemonics
        End Function
        ''' <summary>
        ''' For "PGP", a wallet is built only when an encrypted key exists and a password is needed.
        ''' The password is asked asynchronously when a progress callback is given, and the key is
        ''' decrypted with it. An empty decryption result gives Nothing. For "WC" a wallet is built
        ''' from the address and chain with the auth manager's callback. Every other case returns
        ''' Nothing.
        ''' </summary>
        Public Async Function GetWalletAsync(oAuthManager As clWalletAuthManager, strChain As String, oProgress As clProgressCallback) As Task(Of clWallet)
            If Type = "PGP" AndAlso IsNotEmpty(PrivateKeyCrypted) Then
                If NeedsPassword Then
                    Dim strPW As String
                    If oProgress IsNot Nothing Then
                        strPW = Await oAuthManager.AskPasswordAsync(oProgress)
                    Else
                        strPW = oAuthManager.AskPassword()
                    End If
                    Dim strPrivateKey As String = mimevel.crypto.clPGP.DecryptString(PrivateKeyCrypted, strPW)
                    If String.IsNullOrEmpty(strPrivateKey) Then Return Nothing
                    Return clWallet.FromReadableText(strPrivateKey, strChain)
                End If
            ElseIf Type = "WC" Then
                Return New mimevel.crypto.clWalletWC(Address, strChain, AddressOf oAuthManager.AskWalletConnect)
            End If
            Return Nothing
        End Function
    End Class
End Class
