' Adds validation checks and two row-mapping classes to the AIFMD reporting class. The AIF-level
' class gets CheckConcentration, which returns an "Error" element tagged CAF-084 when the
' professional and retail investor percentages do not add up, or Nothing when they pass. It also
' gets shared checks for the reporting start date and the legal basis. Two attribute-mapped row
' classes bind AIFM-level (table Q5) and AIF-level (table Q4) detail fields to properties. Setting
' the SUPPRESS_AIFMD_VALIDATION debug flag bypasses both checks that read it.
Imports eAgentur.Meldewesen.Interfaces
Imports System.Data.Common
Imports mimevel
Imports System.Text.RegularExpressions

Partial Public Class clReportingAIFMD

    Partial Public Class clAIFMD_AIF
        Inherits clRowObjectsBase

#Region "05 Concentration"
        ''' <summary>
        ''' Returns Nothing when the check passes, otherwise an Error element with BafinID and Info
        ''' attributes, so callers can collect the results as XML.
        ''' </summary>
        Friend Function CheckConcentration() As Xml.Linq.XElement
            If IsDebugFlagTrue("SUPPRESS_AIFMD_VALIDATION", False) Then
                Return Nothing
            End If

            ' A sum of exactly 100 passes at once, for example 60 + 40, whatever assumptions
            ' exist.
            If F119_ICPercProClients + F120_ICPercRetailInvestors = 100 Then
                Return Nothing
            End If

            Dim bContains119 As Boolean = False
            Dim bContains120 As Boolean = False

            ' Scans the detail rows for assumptions on questions 119 and 120; rows without a
            ' question number are ignored.
            For Each l_detail In Details
                If l_detail.F014_QuestionNumber.HasValue AndAlso l_detail.F014_QuestionNumber.Value = 119 Then bContains119 = True
                If l_detail.F014_QuestionNumber.HasValue AndAlso l_detail.F014_QuestionNumber.Value = 120 Then bContains120 = True
            Next

            ' With assumptions for both questions, 0 + 0 is also accepted; any other non-100 sum,
            ' such as 50 + 30, fails with the "100% or 0%" text.
            If bContains119 AndAlso bContains120 = True Then
                If F119_ICPercProClients = 0 AndAlso F120_ICPercRetailInvestors = 0 Then
                    Return Nothing
                End If
                Dim eResult As New Xml.Linq.XElement("Error")
                eResult.Add(New Xml.Linq.XAttribute("BafinID", "CAF-084"))
                eResult.Add(New Xml.Linq.XAttribute("Info", ($"Die Felder ProfessionalInvestor und RetailInvestor müssen genau 100% oder 0% ergeben.")))
                Return eResult
            End If

            ' Without assumptions for both questions, 0 + 0 gets its own message, which asks for
            ' the assumptions or a 100% sum.
            If F119_ICPercProClients = 0 AndAlso F120_ICPercRetailInvestors = 0 Then
                Dim eResult As New Xml.Linq.XElement("Error")
                eResult.Add(New Xml.Linq.XAttribute("BafinID", "CAF-084"))
                eResult.Add(New Xml.Linq.XAttribute("Info", $"Es müssen Assumptions für die Fragen 119 und 120 hinterlegt werden oder die Summe der von professionellen Kunden und Kleinanlegern gemeldeten Prozentsätze muss 100% betragen."))
                Return eResult
            End If
            ' Every remaining case has a non-zero sum other than 100, for example 70 + 20, and is
            ' reported with the plain "must be 100%" text.
            Dim eResult2 As New Xml.Linq.XElement("Error")
            eResult2.Add(New Xml.Linq.XAttribute("BafinID", "CAF-084"))
            eResult2.Add(New Xml.Linq.XAttribute("Info", "Die Felder ProfessionalInvestor und RetailInvestor müssen genau 100% ergeben."))
            Return eResult2
        End Function
#End Region

        ''' <summary>
        ''' The date must pass the AIFM-level start date check first, and then must not fall before
        ''' the product's approval date.
        ''' </summary>
        Public Shared Function IsReportingStartDateValid(dDate As Date, strMLID As String, oDataBlock As clDataBlock) As Boolean
            If IsDebugFlagTrue("SUPPRESS_AIFMD_VALIDATION", False) Then
                Return True
            End If
            Dim oVBA As New clVBA(oDataBlock, "clReportingAIFMD.IsReportingStartDateValid")

            If Not clAIFMD_AIFM.IsReportingStartDateValid(dDate) Then Return False

            ' Follows the report ID through its planning entry to the product, reads that
            ' product's approval date (PR_Zulassung), and passes it to MakeDate with Nothing as
            ' the second argument.
            Dim dProduktstart As Date = MakeDate(oVBA.GetValueFromQuery("SELECT TOP 1 PR_Zulassung
FROM AIFM_ML_Meldungen
INNER JOIN AIFM_PL_Planungen ON PL_ID = ML_PlanID AND PL_Owner = ML_Owner
INNER JOIN Agentur_PR_Produkte ON PR_Produktname = PL_Produkt AND PR_Produktname = PL_Produkt
WHERE ML_ID = @MeldungsID",
                                       DBLayer.NewParameter("MeldungsID", strMLID)), Nothing)

            ' Only dates strictly earlier than the product start fail, so a report starting on the
            ' approval day itself is valid.
            If dDate < dProduktstart Then Return False
            Return True
        End Function

        ''' <summary>
        ''' Only a null or empty value is accepted; any non-empty text makes the check fail.
        ''' </summary>
        Public Shared Function IsLegalBasisValid(strValue As String) As Boolean
            If String.IsNullOrEmpty(strValue) Then Return True
            Return False
        End Function
    End Class

    '----------------------------------------------------------------------------------------------------------
    '                                  AIFM LEVEL
    '----------------------------------------------------------------------------------------------------------

    <TableID("Q5")> Public Class clAIFMD_AIFM_Details
        Inherits clRowObjectsBase
        ''' <summary>
        ''' The three constructors forward to the base class: one with no data, one with a data
        ''' block, and one with a data block and an existing row.
        ''' </summary>
        Public Sub New()
        End Sub
        Public Sub New(oDataBlock As clDataBlock)
            MyBase.New(oDataBlock)
        End Sub
        Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
            MyBase.New(DataBlock, oRow)
        End Sub
        ''' <summary>
        ''' FieldID attributes bind each property to a field code of table Q5, and the TableID
        ''' attribute on the class binds it to that table.
        ''' </summary>
        <FieldID("Q5800")> Public Property Group As String
        <FieldID("Q56Q3")> Public Property MeldungsKopfID As String
        <FieldID("Q5001")> Public Property M026_MarketRanking As Integer?
        <FieldID("Q5002")> Public Property M027_MarketCodeType As String
        <FieldID("Q5003")> Public Property M028_MICCode As String
        <FieldID("Q5004")> Public Property M029_AggregatedValueMarket As Double?
        <FieldID("Q5005")> Public Property M030_InstrumentsRanking As Integer?
        <FieldID("Q5006")> Public Property M031_SubAssetTypeCode As String
        <FieldID("Q5007")> Public Property M032_AggregatedValueSubAsset As Double?
    End Class

    '----------------------------------------------------------------------------------------------------------
    '                                  AIF LEVEL
    '----------------------------------------------------------------------------------------------------------

    <TableID("Q4")> Partial Public Class clAIFMD_AIF_Details
        Inherits clRowObjectsBase
        Public Sub New()
        End Sub
        Public Sub New(oDataBlock As clDataBlock)
            MyBase.New(oDataBlock)
        End Sub
        Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
            MyBase.New(DataBlock, oRow)
        End Sub
        <FieldID("Q4800")> Public Property Group As String
        <FieldID("Q46Q0")> Public Property MeldungID As String
        ''' <summary>
        ''' The rank of the row within its group: each group fills its own ranking field.
        ''' </summary>
        Public ReadOnly Property F10_ID As Integer
            Get
                ' The candidate list ends with a zero, so a row whose ranking fields are all unset
                ' yields 0 and not a null value.
                Return mdTools.Coalesce({F064_Ranking, F094_Ranking, F103_Ranking, F114_Ranking, F160_RankingAIFtoCP, F166_RankingCPtoAIF, F173_RankingCCP, F296_Ranking, CType(0, Integer?)}).Value
            End Get
        End Property
        ''' <summary>
        ''' CheckConcentration looks for the values 119 and 120 in this field to decide whether
        ''' assumptions exist for those questions.
        ''' </summary>
        <FieldID("Q4001")> Public Property F014_QuestionNumber As Integer?
        <FieldID("Q4002")> Public Property F015_AssumptionDesc As String
        <FieldID("Q4003")> Public Property F034_SCNatCode As String
        <FieldID("Q4004")> Public Property F035_SCISINCode As String
        <FieldID("Q4005")> Public Property F036_SCSEDOLCode As String
        <FieldID("Q4006")> Public Property F037_SCCUSIPCode As String
        <FieldID("Q4007")> Public Property F038_SCBloombergCode As String
        <FieldID("Q4008")> Public Property F039_SCReutersCode As String
        <FieldID("Q4009")> Public Property F040_SCName As String
        <FieldID("Q4010")> Public Property F042_MAIFName As String
        <FieldID("Q4011")> Public Property F043_MReportingMemberState As String
        <FieldID("Q4012")> Public Property F044_MNationalCode As String
        <FieldID("Q4013")> Public Property F045_PBName As String
        <FieldID("Q4014")> Public Property F046_PBLEICode As String
        <FieldID("Q4015")> Public Property F047_PBBICCode As String
        <FieldID("Q4016")> Public Property F058_InvestStrategyCode As String
    End Class

End Class
