' Models both sides of a share transfer: a source built from a contract and targets built from an
' address and an optional customer. The base class keeps the address, the parameters and a share
' fraction. From these it derives liability and votes, applying the share and the rounding
' settings in clTransferParams. clTransferTarget keeps its share and target sum consistent in both
' directions against the source sum, while clTransferSource reads and writes its contract
' directly.
Imports eAgentur.mdColumnStyle
Imports eAgentur.mdPublicEnums
Imports eAgentur.mdTools
Imports eAgentur.mdTypes

Public MustInherit Class clTransferParticipant
    Protected moAddress As clAddress
    Protected moParams As clTransferParams
    ''' <summary>
    ''' The share is a fraction such as 0.25 for 25 %. clTransferTarget.Amount writes it directly
    ''' and bypasses the Share setter.
    ''' </summary>
    Protected mnTgtShare As Double
    Protected Sub New(oAddress As clAddress, oParams As clTransferParams)
        moAddress = oAddress
        moParams = oParams
    End Sub

    <NoColumn>
    Public Overridable Property Share As Double
        Set(value As Double)
            mnTgtShare = value
        End Set
        Get
            Return mnTgtShare
        End Get
    End Property
    ''' <summary>
    ''' Applies the share and rounds, so 1000 times 0.25 gives 250.
    ''' </summary>
    Public Function GetShare(ByVal nValue As Decimal) As Decimal
        Return RoundKfmDec(nValue * Share)
    End Function

    Public Function GetAddresss() As clAddress
        Return moAddress
    End Function
    Public Function GetParams() As clTransferParams
        Return moParams
    End Function

    Protected Function GetLiability(ByVal nSourceLiability As Decimal) As Decimal
        ' Takes the rounding step from HKRundungAuf, and any value below 1 becomes 1.
        Dim nRoundFrom As Decimal = MakeDecimal(moParams.HKRundungAuf.Value)
        If nRoundFrom < 1 Then nRoundFrom = 1
        ' An empty HKRundung gives type 0, and otherwise CInt converts the value.
        Dim enRoundingType As enRoundingType = CType(If(moParams.HKRundung.IsEmpty, 0, CInt(moParams.HKRundung.Value)), enRoundingType)
        ' Unless HKUebertr is true, the amount carried over is 0 whatever the rounding.
        Dim nSource As Decimal = If(MakeBool(moParams.HKUebertr.Value), GetShare(nSourceLiability), 0)

        ' Rounds to a multiple of the step. With 1234 and a step of 100, enRoundKfm and round down
        ' give 1200 and round up gives 1300. Any other type returns the amount unrounded.
        Select Case enRoundingType
            Case enRoundingType.enRoundKfm : Return RoundKfmDec(nSource / nRoundFrom, 0) * nRoundFrom
            Case enRoundingType.enRoundDown : Return Math.Floor(nSource / nRoundFrom) * nRoundFrom
            Case enRoundingType.enRoundUp : Return Math.Ceiling(nSource / nRoundFrom) * nRoundFrom
        End Select
        Return nSource
    End Function
    ''' <summary>
    ''' Uses the same HKUebertr switch and share as liability, but no rounding step.
    ''' </summary>
    Protected Function GetVotes(ByVal nSourceVotes As Decimal) As Decimal
        Dim nSource As Decimal = If(MakeBool(moParams.HKUebertr.Value), GetShare(nSourceVotes), 0)
        Return nSource
    End Function
End Class

Public Class clTransferTarget
    Inherits clTransferParticipant

    Public TargetContract As clContract
    Public TransactionSet As Integer
    Public CreatePayoutBankAccountUsagesForOneActiveBankAccount As Boolean
    Private mstrMgNr As String
    Private mstrBeNr As String
    Private mnPrice As Decimal
    Private mnTgtVersSumme As Decimal
    Private mnSrcVersSumme As Decimal

    ''' <summary>
    ''' Fixes the source sum here, and the target sum and price stay 0 until Share or Amount is set.
    ''' A missing customer gives an empty customer number.
    ''' </summary>
    Public Sub New(oAddress As clAddress, oCustomer As clCustomer, nSrcVersSumme As Decimal, oParams As clTransferParams)
        MyBase.New(oAddress, oParams)
        mstrMgNr = If(oCustomer Is Nothing, “”, oCustomer.KundenNr)
        mnSrcVersSumme = nSrcVersSumme
        mnTgtVersSumme = 0
        mnPrice = 0
    End Sub

    <ColumnStyleAttribute(“Kunden-Nr.”)> Public ReadOnly Property MgNr As String
        Get
            Return mstrMgNr
        End Get
    End Property
    <ColumnStyleAttribute(“Person”)> Public ReadOnly Property AddressID As String
        Get
            Return Me.moAddress.Key
        End Get
    End Property
    Public ReadOnly Property Name As String
        Get
            Return Me.moAddress.Suchname
        End Get
    End Property
    <ColumnStyleAttribute(“Vermittler”)> Public Property BeNr As String
        Get
            Return mstrBeNr
        End Get
        Set(value As String)
            mstrBeNr = value
        End Set
    End Property
    ''' <summary>
    ''' Setting the share recomputes the target sum, so 0.25 of 10000 gives 2500.
    ''' </summary>
    <NoColumn> Public Overrides Property Share As Double
        Set(value As Double)
            MyBase.Share = value
            mnTgtVersSumme = MakeDecimal(RoundKfm(mnSrcVersSumme * mnTgtShare))
        End Set
        Get
            Return MyBase.Share
        End Get
    End Property
    <ColumnStyleAttribute(“Anteil”)> Public Property ShareString As String
        Get
            Return Share.ToString(“P4”)
        End Get
        Set(value As String)
            ' Accepts "25 %" or "25": the percent sign and blanks are stripped and the number is
            ' divided by 100. Double.Parse uses the current culture and throws on text it cannot
            ' read.
            value = MakeText(value).TrimEnd(“%”c).Trim
            Me.Share = Double.Parse(value) / 100
        End Set
    End Property
    <ColumnStyleAttribute(“Ansch.-Kosten”, “N2”)> Public Property Price As Decimal
        Get
            If mnPrice = 0 Then Return 0
            Return mnPrice
        End Get
        Set(value As Decimal)
            mnPrice = value
        End Set
    End Property
    <ColumnStyleAttribute(“Ziel-Summe”, “N2”)> Public Property Amount As Decimal
        Get
            Return mnTgtVersSumme
        End Get
        Set(value As Decimal)
            ' Derives the share back from the source sum, so 2500 of 10000 gives 0.25. A source
            ' sum of 0.001 or less gives 0.
            mnTgtVersSumme = value
            mnTgtShare = If(mnSrcVersSumme > 0.001, mnTgtVersSumme / mnSrcVersSumme, 0)
        End Set
    End Property
    <ColumnStyleAttribute(“Haftkapital”, “N2”)> Public ReadOnly Property Liability As Decimal
        Get
            ' Targets take the source liability and votes from the parameters, not from a
            ' contract.
            Return GetLiability(MakeDecimal(moParams.QuellHaftkapital.Value))
        End Get
    End Property
    <ColumnStyleAttribute(“Feste Stimmen”, “N2”)> Public ReadOnly Property Votes As Decimal
        Get
            Return GetVotes(MakeDecimal(moParams.QuellFesteStimmen.Value))
        End Get
    End Property

End Class

Public Class clTransferSource
    Inherits clTransferParticipant
    Private moContract As clContract

    Public Sub New(oContract As clContract, oParams As clTransferParams)
        ' Reads the address through the contract's customer at construction time.
        MyBase.New(oContract.GetCustomer.Address, oParams)
        moContract = oContract
    End Sub

    <ColumnStyleAttribute(“Produkt”)> Public ReadOnly Property Owner As String
        Get
            Return moContract.Owner
        End Get
    End Property
    <ColumnStyleAttribute(“Vertrags-Nr.”)> Public ReadOnly Property VertragsNr As String
        Get
            Return moContract.VertragsNr
        End Get
    End Property
    Public ReadOnly Property Name As String
        Get
            Return Me.moAddress.Suchname
        End Get
    End Property
    <ColumnStyleAttribute(“Vermittler”)> Public ReadOnly Property BeNr As String
        Get
            Return moContract.BetreuerNr
        End Get
    End Property
    <ColumnStyleAttribute(“Zeichn.-Summe”, “N2”)> Public ReadOnly Property Amount As Decimal
        Get
            Return MakeDecimal(moContract.Verssumme)
        End Get
    End Property
    <ColumnStyleAttribute(“Haftkapital”, “N2”)> Public ReadOnly Property Liability As Decimal
        Get
            ' Passes Nothing to the contract's GetLiability, then applies the base share and
            ' rounding.
            Return GetLiability(moContract.GetLiability(Nothing))
        End Get
    End Property
    <ColumnStyleAttribute(“vertraglich vereinbarter Preis”, “N2”)> Public Property SalesPrice As Decimal?
        Get
            Return moContract.SalesPrice
        End Get
        Set(value As Decimal?)
            ' Writes straight through to the contract, so an edit here changes the contract
            ' object.
            moContract.SalesPrice = value
        End Set
    End Property
    <ColumnStyleAttribute(“Verkaufserlös”, “N2”)> Public Property SalesPriceAdditionalCosts As Decimal?
        Get
            Return moContract.VerkaufspreisNullable
        End Get
        Set(value As Decimal?)
            moContract.VerkaufspreisNullable = value
        End Set
    End Property

    Public Function GetContract() As clContract
        Return moContract
    End Function


End Class
