' Declares the table "60" row object: the transaction fields bound by FieldID, plus the open-item
' values and the check state used by checkable lists. GetOpos loads or creates the linked clOpos
' on first use. CreateSollTrans uses that item and FondsTransaction to build a new, filled Soll
' booking. AccountingTarget and Target share one cached accounting-target object, so whichever
' reads it first fixes the owner used to load it.
Imports eAgentur.Fields.BD_Fields

<TableID("60")> _
Partial Public Class clOposTransaction
	Inherits clRowObjectsBase
    Implements mdColumnStyle.ICheckableRow

    ''' <summary>
    ''' Cache shared by AccountingTarget and Target. It is never reset once loaded.
    ''' </summary>
    Private moAccountingTarget As clAccountingTarget

	''' <summary>
	''' Set by the query methods and read through ICheckableRow.
	''' </summary>
	Public Property Checked() As Boolean Implements mdColumnStyle.ICheckableRow.Checked

	<FieldID("60930")> Public Property Suchname() As String
    <FieldID("60680")> Public Property BeteiligungsNr As String
    <FieldID("60620")> Public Property VertragsNr As String
    <FieldID("6066W")> Public Property TargetID As String
    <FieldID("6076W")> Public Property TargetOwner As String
    <FieldID("606B0")> Public Property AddressID As String
    <FieldID("60006")> Public Property Transaction As Integer
    <FieldID("60005")> Public Property BuchungsDatum() As Date
    <FieldID("60664")> Public Property Currency As String
    <FieldID("60003")> Public Property BuchungsText As String
	<FieldID("60816")> Public Property Anlass As String
	<FieldID("60808")> Public Property BelegNr As String
	<FieldID("60665")> Public Property SollBuchungsID As String
    <FieldID("60811")> Public Property FWBuchungsSumme As Decimal?
    <FieldID("60364")> Public Property FWCurrency As String
    <FieldID("60812")> Public Property FWKurs As Decimal?
    <FieldID("60813")> Public Property FWUmrechnung As Date?
    <FieldID("60818")> Public Property FWQuelle As String
    <FieldID("60724")> Public Property Vertrieb As String
	<FieldID("60815")> Public Property FWBuchung As Boolean

	' OP
	Public Property Opos As clOpos
    Public Property FondsTransaction As clFondsTransaction_new

    Public Property OposID As String
    Public Property Art As String
    Public Property SummeOffen As Decimal
    Public Property SummeGesamt As Decimal
	Public Property SummeFWOffen As Decimal?
	Public Property SummeFWGesamt As Decimal?
    Public Property AusgleichKonto As Integer
    Public Property OposKonto As Integer
    Public Property GegenKonto As Integer
    Public Property Gesperrt As Boolean
    Public Property Sperrgrund As String
    Public Property Approved As Date?
    Public Property ApprovedBy As String
    Public Property DueDate As Date?
	Public Property AuszahlungIn As String
	Public Property Zahlstatus As String

	''' <summary>
	''' True when the open amount is negative. Zero gives false.
	''' </summary>
	Friend Function Zahlungsart() As Boolean
		Return Me.SummeOffen < 0
	End Function

    ''' <summary>
    ''' Returns the cached open item, or builds it on first call. Without an OposID it creates an
    ''' item that is not loaded from storage, prefilled from this row with the due date taken from
    ''' the booking date. With an OposID it loads by ID and owner. A Nothing data block falls back
    ''' to this object's own.
    ''' </summary>
    Public Function GetOpos(oDataBlock As clDataBlock) As clOpos
		If Me.Opos Is Nothing Then
            If String.IsNullOrEmpty(Me.OposID) Then
                Me.Opos = New clOpos(If(oDataBlock, DataBlock))
                Me.Opos.OpenAmount = Me.SummeOffen
                Me.Opos.SourceTransactionID = Me.Key
                Me.Opos.DueDate = Me.BuchungsDatum
                Me.Opos.Vertrieb = Coalesce(Me.Vertrieb, Settings.UID)
                Me.Opos.Owner = Me.Owner
                Return Me.Opos
            Else
                Me.Opos = New clOpos(If(oDataBlock, DataBlock), Me.OposID, Me.Owner)
            End If
        End If
        Return Me.Opos
    End Function


    Public Property SollBuchung As clSollTransaction


    ''' <summary>
    ''' Builds a Soll booking for this open item under a new counter key and links it through
    ''' FondsTransaction.SollBuchungsID, so FondsTransaction must be set, as the identifier
    ''' constructor does. It sets the due date to the valuta date or tomorrow, and the amount to the
    ''' foreign open sum for foreign-value transactions or to the open sum otherwise. It throws if
    ''' the address differs from the transaction's, or if no foreign balance is known. Opos,
    ''' FondsTransaction, the usage and the booking have their rows refilled.
    ''' </summary>
    Public Function CreateSollTrans(Datablock As clDataBlock, Optional riAD As clRowIdentifier = Nothing, Optional riVTorBN As clRowIdentifier = Nothing, Optional oUsage As clBankAccountUsage = Nothing) As clSollTransaction
        Dim oSB As New clSollTransaction(Datablock)
        oSB.Owner = Me.Owner
        oSB.FondsID = Me.Owner
        oSB.Key = eAgentur.xtbl.SB.Table.GetCounterValue(Datablock)

        Me.GetOpos(Datablock)
        Me.FondsTransaction.SollBuchungsID = oSB.Key

        If riVTorBN IsNot Nothing Then
            Select Case riVTorBN.TableID
                Case "20"
                    oSB.VertragsNr = riVTorBN.Key
                    oSB.BeteiligungsNr = New clContract(Datablock, riVTorBN).KundenNr
                Case "80" : oSB.BeteiligungsNr = riVTorBN.Key
            End Select
        End If

        ' An address that conflicts with the transaction's own address throws. Otherwise the
        ' address key is taken, and its owner becomes Vertrieb unless a usage overrides it below.
        If riAD IsNot Nothing Then
            If IsNotEmpty(FondsTransaction.AddressID) AndAlso IsNotEmpty(riAD.Key) AndAlso FondsTransaction.AddressID <> riAD.Key Then
                Throw New ArgumentException(_T("Unterschiedliche Adressen der Sachbearbeitung", Nothing))
            End If
            oSB.AddressID = riAD.Key
            oSB.Vertrieb = riAD.Owner
        End If

        oSB.TransactionDueDate = Me.FondsTransaction.ValutaDate.GetValueOrDefault(Today.AddDays(1))
        oSB.TransactionState = clSollTransaction.enSollTransactionState.Due
        oSB.TransactionType = 100
        oSB.NoOfRate = 1
        oSB.TransactionSet = 0

        If Me.FondsTransaction.IsForeignValue Then
            If Not Me.SummeFWOffen.HasValue Then Throw New mimevel.common.Exceptions.MimevelException(_T("Devisensaldo nicht ermittelbar", Nothing))
            oSB.TransactionValue = Me.SummeFWOffen.Value
            oSB.TransactionCurrency = Me.FWCurrency
        Else
            oSB.TransactionValue = Me.SummeOffen
            oSB.TransactionCurrency = Me.Currency
        End If
        oSB.AutoGenerated = True
        oSB.OPOS = True

        'Zahlungszweck aus OP holen
        oSB.ZahlungsZweck = Me.Opos.UsageType


        If Not (oUsage Is Nothing) Then
            oSB.ZweckKontoID = oUsage.Key
            oSB.Vertrieb = oUsage.Owner
            oSB.ZweckKonto = oUsage
            oSB.KontoVerbindung = oUsage.KontoVerbindung
            oSB.CostCalculationType = oUsage.CostCalculationType
            oUsage.FillRowFromProperties()
        Else
            oSB.CostCalculationType = Settings.DBProps.DTAZVCostCalculationType.Value
        End If

        ' The rows of the open item and transaction are refilled before CalculateDescription
        ' builds the text from them.
        Me.Opos.FillRowFromProperties()
        Me.FondsTransaction.FillRowFromProperties()

        'Buchungstext
        oSB.CalculateDescription(Datablock, Nothing, Me.Opos, Me.FondsTransaction, oUsage)

        oSB.FillRowFromProperties()
        Return oSB
    End Function


	''' <summary>
	''' Loads the accounting target from TargetID on first read, using Vertrieb or Settings.UID as
	''' owner. Returns Nothing when TargetID is empty.
	''' </summary>
	Public ReadOnly Property AccountingTarget As clAccountingTarget
		Get
			If Me.moAccountingTarget Is Nothing Then
				If IsNotEmpty(Me.TargetID) Then
					Me.moAccountingTarget = New clAccountingTarget(DataBlock, New clRowIdentifier(Me.TargetID, Coalesce(Me.Vertrieb, Settings.UID), eAgentur.xtbl.BZ.Table))
				End If
			End If

			Return Me.moAccountingTarget
		End Get
	End Property

	''' <summary>
	''' Picks the row this item belongs to, in this order: contract number, holding number,
	''' accounting target (which needs both TargetID and TargetOwner), and otherwise the MN-table
	''' identifier of the owner. For example, an item with both a contract and a holding number
	''' resolves to the contract.
	''' </summary>
	Public ReadOnly Property Target As clRowIdentifier
		Get
			If IsNotEmpty(Me.VertragsNr) Then
                Return New clRowIdentifier(Me.VertragsNr, Me.Owner, eAgentur.xtbl.VT.Table)
			ElseIf IsNotEmpty(Me.BeteiligungsNr) Then
                Return New clRowIdentifier(Me.BeteiligungsNr, Me.Owner, eAgentur.xtbl.BN.Table)
			ElseIf IsNotEmpty(Me.TargetID) AndAlso IsNotEmpty(Me.TargetOwner) Then
				If Me.moAccountingTarget Is Nothing Then
                    Me.moAccountingTarget = New clAccountingTarget(Me.DataBlock, New clRowIdentifier(Me.TargetID, Coalesce(Me.TargetOwner, Me.Vertrieb, Settings.UID), eAgentur.xtbl.BZ.Table))
				End If

				Return Me.moAccountingTarget.TargetIdentifier
			Else
                Return New clRowIdentifier(Me.Owner, eAgentur.xtbl.MN.Table)
			End If
		End Get
    End Property


End Class
