' Describes an accounting journal type stored in table 61, whose ID is the account number and
' whose Type flags say which kind of journal it is. Bank details are read through
' clBankAccountLight objects that are created on first access and then cached. These objects come
' from the Kontoverbindung or FinanceAccount key when set, otherwise from this object itself. The
' read-only bank properties return the finance bank account's values, with the obsolete
' per-journal fields as the alternative source. GetExportAccount evaluates the ExportAccount text
' as a single-line script to produce the export account.
Imports System.ComponentModel

Public Class clFondsTransactionType
    Inherits clRowObjectsBase

    ''' <summary>
    ''' The table ID comes from this override, not from a TableID attribute as in the other row
    ''' classes here.
    ''' </summary>
    Public Overrides ReadOnly Property TableID As String
        Get
            Return "61"
        End Get
    End Property

    ''' <summary>
    ''' Gibt die Art der Buchungsjournals an
    ''' </summary>
    <Flags>
    Public Enum enAccountingType
        ''' <summary>
        ''' Each value is a distinct power of two, so a journal can carry several kinds at once:
        ''' Kreditor plus Debitor gives 8 Or 16 = 24, and none (0) means no kind is set.
        ''' </summary>
        <Description("Hauptbuch")> enMainBook = 1
        <Description("Aktivkonto")> enActive = 2
        <Description("Finanzkonto")> enBankAccount = 4
        <Description("Kreditor")> enCreditor = 8
        <Description("Debitor")> enDebitor = 16
        <Description("Planungskonto")> enPlan = 32
        <Description("Verrechnungskonto")> enOffsetAccount = 64
        none = 0
    End Enum

    ''' <summary>
    ''' Kontonummer der dem Journal übergeordneten Kontengruppe
    ''' </summary>
    <FieldID("61000")> Public Property ID() As Integer
    ''' <summary>
    ''' Bezeichnung des Buchungsjournals (entspricht Bezeichnung der Kontengruppe)
    ''' </summary>
    <FieldID("61001")> Public Property Description() As String
    ''' <summary>
    ''' Gibt an, ob das Journal intern oder extern zugeordnet ist
    ''' </summary>
    <FieldID("61002")> Public Property External() As Boolean

    ''' <summary>
    ''' These obsolete fields stay mapped to their columns; BankField, BLZField, KtoNrField,
    ''' BICField and IBANField are the alternative sources of the bank properties further down.
    ''' </summary>
    <Obsolete("Use field of financebankaccount")>
    <FieldID("61006")> Public Property BZahlerField As String
    <Obsolete("Use field of financebankaccount")>
    <FieldID("61007")> Public Property BankField() As String
    <Obsolete("Use field of financebankaccount")>
    <FieldID("61008")> Public Property BLZField() As String
    <Obsolete("Use field of financebankaccount")>
    <FieldID("61009")> Public Property KtoNrField() As String
    <Obsolete("Use field of financebankaccount")>
    <FieldID("61801")> Public Property BICField() As String
    <Obsolete("Use field of financebankaccount")>
    <FieldID("61802")> Public Property IBANField() As String
    <Obsolete("Use field of financebankaccount")>
    <FieldID("61806")> Public Property KVLandField() As String

    ''' <summary>
    ''' Buchungsjournal-Typ (Kreditor/Debitor/Bank/Planung/Hauptbuch)
    ''' </summary>
    <FieldID("61010")> Public Property Type() As enAccountingType
    ''' <summary>
    ''' Legt fest, ob die Kontobuchungen negativ eintragen werden sollen
    ''' </summary>
    <Obsolete("This field is obsolete and never used in the default code")>
    <FieldID("61800")> Public Property Negieren() As Boolean
    ''' <summary>
    ''' Legt fest, welcher Summe das Konto zugeordnet ist
    ''' </summary>
    <FieldID("6166B")> Public Property Gruppe() As Integer
    ''' <summary>
    ''' Kontonummer des Journals in einem externen System
    ''' </summary>
    <FieldID("61807")> Public Property ExportAccount() As String


    <Obsolete("Use credentials of financebankaccount")>
    <FieldID("61808")> Public Property FintsContactFile() As String
    <Obsolete("Use credentials of financebankaccount")>
    <FieldID("61809")> Public Property FintsContactPin() As String
    <Obsolete("Use credentials of financebankaccount")>
    <FieldID("61810")> Public Property FintsContactUserID() As String

    <Obsolete("dont use this property anymore")>
    <FieldID("61812")> Public Property FintsAccountNo() As String
    <Obsolete("Use credentials of financebankaccount")>
    <FieldID("61811")> Public Property FintsAccountBankcode() As String
    <Obsolete("Use credentials of financebankaccount")>
    <FieldID("61813")> Public Property FintsAccountCurrency() As String
    <Obsolete("Use credentials of financebankaccount")>
    <FieldID("61814")> Public Property FintsFetchCamtField() As Boolean
    <FieldID("61815")> Public Property FintsSQL() As String
    <FieldID("61816")> Public Property OPOS As Boolean
    <FieldID("61817")> Public Property OPOSContraAccount As Integer?

    ''' <summary>
    ''' The account number is the key of the type; without an OPOS contra account the contra
    ''' account is the account itself.
    ''' </summary>
    <mdColumnStyle.NoColumn()> Public ReadOnly Property Account As Integer
        Get
            Return ID
        End Get
    End Property
    ''' <summary>
    ''' Example: ID 1200 with no OPOS contra account gives 1200; with OPOSContraAccount 1590 it
    ''' gives 1590.
    ''' </summary>
    <mdColumnStyle.NoColumn()> Public ReadOnly Property Contraaccount As Integer
        Get
            Return OPOSContraAccount.GetValueOrDefault(ID)
        End Get
    End Property

    <FieldID("616B0")> Public Property AddressID As String
    <FieldID("616B2")> Public Property Kontoverbindung As String
    <FieldID("61724")> Public Property Vertrieb As String
    <FieldID("613B2")> Public Property FinanceAccount As String

    ''' <summary>
    ''' Built once and cached in moBankAccount. With a Kontoverbindung, the account is loaded by
    ''' that key, the Vertrieb owner and table B2; otherwise it is built from this journal itself.
    ''' Changing Kontoverbindung or Vertrieb after the first read does not replace the cached
    ''' object.
    ''' </summary>
    Public ReadOnly Property BankAccount As clBankAccountLight
        Get
            If moBankAccount Is Nothing Then
                moBankAccount = If(IsNotEmpty(Kontoverbindung),
                                New clBankAccountLight(DataBlock, New clRowIdentifier(Kontoverbindung, Vertrieb, "B2")),
                                New clBankAccountLight(DataBlock, Me))
            End If
            Return moBankAccount
        End Get
    End Property

    ''' <summary>
    ''' Same lazy, cached pattern as BankAccount, but keyed by FinanceAccount; the bank-detail
    ''' properties below read through it.
    ''' </summary>
    Public ReadOnly Property FinanceBankAccount As clBankAccountLight
        Get
            If moFinanceBankAccount Is Nothing Then
                moFinanceBankAccount = If(IsNotEmpty(FinanceAccount),
                                         New clBankAccountLight(DataBlock, New clRowIdentifier(FinanceAccount, Vertrieb, "B2")),
                                          New clBankAccountLight(DataBlock, Me)) 'Legacy support old fields not supported KVID
            End If
            Return moFinanceBankAccount
        End Get
    End Property

    ''' <summary>
    ''' With bank credentials present, the fetchmt940 setting decides and is inverted: a setting
    ''' that reads as true returns False, one that reads as false returns True, and a missing
    ''' setting returns True. Without credentials, the obsolete FintsFetchCamtField is used.
    ''' </summary>
    Public ReadOnly Property FintsFetchCamt As Boolean
        Get
            If FinanceBankAccount IsNot Nothing AndAlso FinanceBankAccount.Credentials IsNot Nothing Then
                If FinanceBankAccount.Credentials.GetSetting("fetchmt940") IsNot Nothing Then
                    Return Not MakeBool(FinanceBankAccount.Credentials.GetSetting("fetchmt940"))
                Else
                    Return True
                End If
            Else
                Return FintsFetchCamtField
            End If
        End Get
    End Property
    ''' <summary>
    ''' This and the following properties share one rule: the value comes from the finance bank
    ''' account when it exists, else from the matching obsolete field. For example, IBAN comes from
    ''' FinanceBankAccount.IBAN or IBANField, and the currency from Waehrung or
    ''' FintsAccountCurrency.
    ''' </summary>
    Public ReadOnly Property AccountNumber As String
        Get
            If FinanceBankAccount IsNot Nothing Then
                Return FinanceBankAccount.KontoNr
            Else
                Return KtoNrField
            End If
        End Get
    End Property
    Public ReadOnly Property IBAN As String
        Get
            If FinanceBankAccount IsNot Nothing Then
                Return FinanceBankAccount.IBAN
            Else
                Return IBANField
            End If
        End Get
    End Property
    Public ReadOnly Property BankNumber As String
        Get
            If FinanceBankAccount IsNot Nothing Then
                Return FinanceBankAccount.BLZ
            Else
                Return BLZField
            End If
        End Get
    End Property
    Public ReadOnly Property BIC As String
        Get
            If FinanceBankAccount IsNot Nothing Then
                Return FinanceBankAccount.BIC
            Else
                Return BICField
            End If
        End Get
    End Property
    Public ReadOnly Property BankName As String
        Get
            If FinanceBankAccount IsNot Nothing Then
                Return FinanceBankAccount.Bank
            Else
                Return BankField
            End If
        End Get
    End Property
    Public ReadOnly Property FinanceAccountCurrency As String
        Get
            If FinanceBankAccount IsNot Nothing Then
                Return FinanceBankAccount.Waehrung
            Else
                Return FintsAccountCurrency
            End If
        End Get
    End Property
    ''' <summary>
    ''' Backing caches for BankAccount and FinanceBankAccount; nothing in this class resets them, so
    ''' each keeps its first result for the object's lifetime.
    ''' </summary>
    Dim moBankAccount As clBankAccountLight = Nothing
    Dim moFinanceBankAccount As clBankAccountLight = Nothing

    Sub New()
    End Sub

    Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub

    Sub New(oDataBlock As clDataBlock, oRI As clRowIdentifier)
        MyBase.New(oDataBlock, oRI)
    End Sub

    Sub New(oDataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
    End Sub

    ''' <summary>
    ''' Looks a journal up by account number and owner: the number becomes the text key of a row
    ''' identifier for the BT table.
    ''' </summary>
    Sub New(oDatablock As clDataBlock, nKonto As Integer, strOwner As String)
        MyBase.New(oDatablock, New clRowIdentifier(nKonto.ToString, strOwner, xtbl.BT.Table))
    End Sub

    ''' <summary>
    ''' Static locals in an instance method are kept per object, so the script context and the
    ''' parsed script are built on the first call and reused, and later changes to ExportAccount are
    ''' not picked up. The first character of ExportAccount is dropped before parsing, so the text
    ''' must hold at least one character. Each call runs the script with the given fetch delegate
    ''' and converts the result to text.
    ''' </summary>
    Friend Function GetExportAccount(oFetchData As mdBaseScripts.BaseScript.FetchDataDelegate) As String
        Static ctx = New clVBA(DataBlock, NameOf(clFondsTransactionType) & ":" & NameOf(GetExportAccount))
        Static oscp = New mdScriptEngine.clSingleLineScript(ctx, ParseXText(ExportAccount.Substring(1)), "", "eAgentur.mdBaseScripts.BaseScript")
        Return MakeText(oscp.Execute(DataBlock, oFetchData))
    End Function
End Class
