' Holds one AIFM-level report record as a row object: private backing fields sit behind
' properties, and each property carries a FieldID code. Alongside the record are the shared checks
' that validate such a record and its ranked detail rows. Instance members work from the record's
' recipient and its Details collection: ReportingMemberState turns the recipient into a two-letter
' country, and the GetDetails overloads select detail rows by group, with the second one filling
' ranks that have no row with blank rows. The shared Is...Valid and Is...Consistant functions take
' plain values, not an instance. Each of them returns True at once when the debug flag
' SUPPRESS_AIFMD_VALIDATION is set, so that flag turns off every rule below as a whole.
Imports eAgentur.Meldewesen.eMIR.Helpers
Imports sds = System.Data.SqlDbType


Partial Public Class clReportingAIFMD

    Partial Public Class clAIFMD_AIFM
        Inherits clRowObjectsBase



#Region "Other Declarations"

        ''' <summary>
        ''' Value-type fields start at their defaults (0, False, the minimum Date) until set, so an
        ''' unset code, amount or period date cannot be told apart from a real zero; only
        ''' _M013_LastReportFlag is nullable and can remain Nothing.
        ''' </summary>
        Private _Empfaenger As String
        Private _Gesellschaft As String
        Private _LieferungArt As Integer
        Private _InstKontaktAnrede As String
        Private _InstKontaktVorname As String
        Private _InstKontaktName As String
        Private _InstKontaktTel As String
        Private _InstKontaktTelefax As String
        Private _InstKontaktMail As String
        Private _InstKontaktExtranetID As String
        Private _InstKontaktAbteilung As String
        Private _M004_FilingType As String
        Private _M005_AIFMContentType As Integer
        Private _M006_PeriodStartDate As Date
        Private _M007_PeriodEndDate As Date
        Private _M008_PeriodType As String
        Private _M009_PeriodYear As String
        Private _M010_ChangeFrequencyCode As String
        Private _M011_ChangeContentsCode As Integer
        Private _M012_ChangeObligationQuarter As String
        Private _M013_LastReportFlag As Nullable(Of Boolean)
        Private _M016_ReportCode As Integer
        Private _M021_NoReportFlag As Boolean
        Private _M033_TotalAuMAmountEuro As Double
        Private _M034_TotalAUMAmountBC As Double
        Private _M035_BaseCurrency As String
        Private _M036_FXRefRateType As String
        Private _M037_FXRate As Decimal
        Private _M038_FXRefRateDescription As String

#End Region


#Region "Properties"

        ''' <summary>
        ''' Q362A and Q3815 on Gesellschaft and Empfaenger are the same field codes that
        ''' IsFilingTypeValid filters on, so renaming a code here without changing it there would
        ''' split the two.
        ''' </summary>
        <FieldID("Q3815")>
        Public Property Empfaenger As String
            Get
                Return _Empfaenger
            End Get
            Set(value As String)
                _Empfaenger = value
            End Set
        End Property

        <FieldID("Q362A")>
        Public Property Gesellschaft As String
            Get
                Return _Gesellschaft
            End Get
            Set(value As String)
                _Gesellschaft = value
            End Set
        End Property

        <FieldID("Q3814")>
        Public Property LieferungArt As Integer
            Get
                Return _LieferungArt
            End Get
            Set(value As Integer)
                _LieferungArt = value
            End Set
        End Property

        <FieldID("Q3811")>
        Public Property InstKontaktAnrede As String
            Get
                Return _InstKontaktAnrede
            End Get
            Set(value As String)
                _InstKontaktAnrede = value
            End Set
        End Property

        <FieldID("Q3812")>
        Public Property InstKontaktVorname As String
            Get
                Return _InstKontaktVorname
            End Get
            Set(value As String)
                _InstKontaktVorname = value
            End Set
        End Property

        <FieldID("Q3806")>
        Public Property InstKontaktName As String
            Get
                Return _InstKontaktName
            End Get
            Set(value As String)
                _InstKontaktName = value
            End Set
        End Property

        <FieldID("Q3807")>
        Public Property InstKontaktTel As String
            Get
                Return _InstKontaktTel
            End Get
            Set(value As String)
                _InstKontaktTel = value
            End Set
        End Property

        <FieldID("Q3809")>
        Public Property InstKontaktTelefax As String
            Get
                Return _InstKontaktTelefax
            End Get
            Set(value As String)
                _InstKontaktTelefax = value
            End Set
        End Property

        <FieldID("Q3808")>
        Public Property InstKontaktMail As String
            Get
                Return _InstKontaktMail
            End Get
            Set(value As String)
                _InstKontaktMail = value
            End Set
        End Property

        <FieldID("Q3805")>
        Public Property InstKontaktExtranetID As String
            Get
                Return _InstKontaktExtranetID
            End Get
            Set(value As String)
                _InstKontaktExtranetID = value
            End Set
        End Property

        <FieldID("Q3810")>
        Public Property InstKontaktAbteilung As String
            Get
                Return _InstKontaktAbteilung
            End Get
            Set(value As String)
                _InstKontaktAbteilung = value
            End Set
        End Property

        <FieldID("Q3816")>
        Public Property M004_FilingType As String
            Get
                Return _M004_FilingType
            End Get
            Set(value As String)
                _M004_FilingType = value
            End Set
        End Property

        <FieldID("Q3817")>
        Public Property M005_AIFMContentType As Integer
            Get
                Return _M005_AIFMContentType
            End Get
            Set(value As Integer)
                _M005_AIFMContentType = value
            End Set
        End Property

        <FieldID("Q3818")>
        Public Property M006_PeriodStartDate As Date
            Get
                Return _M006_PeriodStartDate
            End Get
            Set(value As Date)
                _M006_PeriodStartDate = value
            End Set
        End Property

        <FieldID("Q3819")>
        Public Property M007_PeriodEndDate As Date
            Get
                Return _M007_PeriodEndDate
            End Get
            Set(value As Date)
                _M007_PeriodEndDate = value
            End Set
        End Property

        <FieldID("Q3820")>
        Public Property M008_PeriodType As String
            Get
                Return _M008_PeriodType
            End Get
            Set(value As String)
                _M008_PeriodType = value
            End Set
        End Property

        <FieldID("Q3821")>
        Public Property M009_PeriodYear As String
            Get
                Return _M009_PeriodYear
            End Get
            Set(value As String)
                _M009_PeriodYear = value
            End Set
        End Property

        <FieldID("Q3822")>
        Public Property M010_ChangeFrequencyCode As String
            Get
                Return _M010_ChangeFrequencyCode
            End Get
            Set(value As String)
                _M010_ChangeFrequencyCode = value
            End Set
        End Property

        <FieldID("Q3823")>
        Public Property M011_ChangeContentsCode As Integer
            Get
                Return _M011_ChangeContentsCode
            End Get
            Set(value As Integer)
                _M011_ChangeContentsCode = value
            End Set
        End Property

        <FieldID("Q3824")>
        Public Property M012_ChangeObligationQuarter As String
            Get
                Return _M012_ChangeObligationQuarter
            End Get
            Set(value As String)
                _M012_ChangeObligationQuarter = value
            End Set
        End Property

        <FieldID("Q3825")>
        Public Property M013_LastReportFlag As Nullable(Of Boolean)
            Get
                Return _M013_LastReportFlag
            End Get
            Set(value As Nullable(Of Boolean))
                _M013_LastReportFlag = value
            End Set
        End Property

        <FieldID("Q3826")>
        Public Property M016_ReportCode As Integer
            Get
                Return _M016_ReportCode
            End Get
            Set(value As Integer)
                _M016_ReportCode = value
            End Set
        End Property

        <FieldID("Q3827")>
        Public Property M021_NoReportFlag As Boolean
            Get
                Return _M021_NoReportFlag
            End Get
            Set(value As Boolean)
                _M021_NoReportFlag = value
            End Set
        End Property

        <FieldID("Q3828")>
        Public Property M033_TotalAuMAmountEuro As Double
            Get
                Return _M033_TotalAuMAmountEuro
            End Get
            Set(value As Double)
                _M033_TotalAuMAmountEuro = value
            End Set
        End Property

        <FieldID("Q3829")>
        Public Property M034_TotalAUMAmountBC As Double
            Get
                Return _M034_TotalAUMAmountBC
            End Get
            Set(value As Double)
                _M034_TotalAUMAmountBC = value
            End Set
        End Property

        <FieldID("Q3830")>
        Public Property M035_BaseCurrency As String
            Get
                Return _M035_BaseCurrency
            End Get
            Set(value As String)
                _M035_BaseCurrency = value
            End Set
        End Property

        <FieldID("Q3831")>
        Public Property M036_FXRefRateType As String
            Get
                Return _M036_FXRefRateType
            End Get
            Set(value As String)
                _M036_FXRefRateType = value
            End Set
        End Property

        <FieldID("Q3832")>
        Public Property M037_FXRate As Decimal
            Get
                Return _M037_FXRate
            End Get
            Set(value As Decimal)
                _M037_FXRate = value
            End Set
        End Property

        <FieldID("Q3833")>
        Public Property M038_FXRefRateDescription As String
            Get
                Return _M038_FXRefRateDescription
            End Get
            Set(value As String)
                _M038_FXRefRateDescription = value
            End Set
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' Recomputed on every read from the current Empfaenger, so it changes as soon as the
        ''' recipient is reassigned.
        ''' </summary>
        Friend ReadOnly Property ReportingMemberState As String
            Get
                Return EmpfaengerCountry(Empfaenger)
            End Get
        End Property


        ''' <summary>
        ''' Returns a deferred LINQ query, so the group filter runs again on each enumeration and
        ''' reflects the Details collection as it is at that moment.
        ''' </summary>
        Friend Function GetDetails(ByVal strGroup As String) As IEnumerable(Of clAIFMD_AIFM_Details)
            Return Details _
                .Where(Function(Detail) Detail.Group = strGroup)
        End Function

        ''' <summary>
        ''' Builds a dictionary keyed 1 to nMinCount, one detail per rank; if nMinCount is zero or
        ''' negative, the loop does not run and the result is empty. Ranks above nMinCount are left
        ''' out even if such details exist.
        ''' </summary>
        Public Function GetDetails(ByVal strGroup As String, ByVal nMinCount As Integer) As Dictionary(Of Integer, clAIFMD_AIFM_Details)
            Dim res As New Dictionary(Of Integer, clAIFMD_AIFM_Details)
            For i = 1 To nMinCount
                ' Copies the loop counter into a per-iteration local before the lambda uses it.
                Dim nRank As Integer = i
                ' The rank of a detail is the first non-Nothing value of M026_MarketRanking,
                ' M030_InstrumentsRanking and 0, so a detail with neither ranking counts as rank 0
                ' and never matches a key from 1 upwards; if two details share a rank,
                ' FirstOrDefault keeps the first one.
                Dim Detail As clAIFMD_AIFM_Details = Details _
                    .Where(Function(d) d.Group = strGroup _
                        AndAlso nRank = mdTools.Coalesce({d.M026_MarketRanking, d.M030_InstrumentsRanking, CType(0, Integer?)}).Value) _
                    .FirstOrDefault
                ' Fills the gap with a blank detail built on DataBlock. For example, with
                ' nMinCount 3 and details ranked 1 and 3, key 2 receives such a blank row.
                If Detail Is Nothing Then
                    Detail = New clAIFMD_AIFM_Details(DataBlock)
                End If
                res.Add(i, Detail)
            Next
            Return res
        End Function

        ''' <summary>
        ''' Stamps the creation time with the local clock, not UTC.
        ''' </summary>
        Public Overrides Sub SetDefaults()
            LieferungErstelltAm = Date.Now
        End Sub

        ''' <summary>
        ''' Takes the two characters right after an "ESMA_" prefix, so "ESMA_FR" gives "FR"; the
        ''' recipient needs at least two characters after the prefix, or Substring throws. Any other
        ''' recipient maps to "DE".
        ''' </summary>
        Public Shared Function EmpfaengerCountry(ByVal strEmpfaenger As String) As String
            If strEmpfaenger.StartsWithCI("ESMA_") Then
                Return strEmpfaenger.Substring("ESMA_".Length, 2)
            Else
                Return "DE"
            End If
        End Function

        ''' <summary>
        ''' Only an INIT filing is checked against stored data; all other filing types pass. An INIT
        ''' filing is valid exactly when the query below finds no row.
        ''' </summary>
        Public Shared Function IsFilingTypeValid(
            ByVal oDataBlock As clDataBlock,
            ByVal strFilingType As String,
            ByVal strGesellschaft As String,
            ByVal strRecipient As String,
            ByVal bTest As Boolean,
            ByVal strPeriod As String
            ) As Boolean
            If mdTools.IsDebugFlagTrue("SUPPRESS_AIFMD_VALIDATION") Then
                Return True
            End If
            If strFilingType <> "INIT" Then
                Return True
            End If
            ' Joins the MK and DU tables and adds one filter part per condition: company (Q362A),
            ' recipient (Q3815), period (Q3800), test flag (Q3802), an ESMA% pattern on the
            ' recipient, C6804 not empty and C6806 empty or null.
            Dim sqlValidate As New clSQLQueryNew(xtbl.MK.Table, enSqlFlags.None)

            sqlValidate.From.AddTable(xtbl.DU.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
            sqlValidate.Where.AddSimplePart("Q362A", strGesellschaft)
            sqlValidate.Where.AddSimplePart("Q3815", strRecipient)
            sqlValidate.Where.AddSimplePart("Q3800", strPeriod)
            sqlValidate.Where.AddSimplePart("Q3802", bTest)
            sqlValidate.Where.AddSimplePart("Q3815", "ESMA%", mdPublicEnums.enClause_Operator.Clause_Like)
            sqlValidate.Where.AddSimplePart("C6804", String.Empty, mdPublicEnums.enClause_Operator.Clause_NotEqual)
            sqlValidate.Where.AddSimplePart("C6806", "", mdPublicEnums.enClause_Operator.Clause_EqualOrNull)

            ' Any matching row makes the function return False; no row found means True.
            Dim res = sqlValidate.GetFirstRowData(oDataBlock)
            Return res Is Nothing
        End Function

        ''' <summary>
        ''' Accepts only the first day of January, April, July or October: the first of April
        ''' passes, while the second of April or the first of May fails. The time of day is not
        ''' checked.
        ''' </summary>
        Public Shared Function IsReportingStartDateValid(ByVal dDate As DateTime) As Boolean
            If mdTools.IsDebugFlagTrue("SUPPRESS_AIFMD_VALIDATION") Then
                Return True
            End If
            Return dDate.Day = 1 AndAlso dDate.Month.IsAnyOf(1, 4, 7, 10)
        End Function

        Public Shared Function IsChangeObligationQuarterValid(
            ByVal strChangeObligationQuarter As String,
            ByVal strChangeFrequencyCode As String,
            ByVal nChangeContentsCode As Integer
            ) As Boolean
            If mdTools.IsDebugFlagTrue("SUPPRESS_AIFMD_VALIDATION") Then
                Return True
            End If
            ' The quarter must be filled exactly when there is a change, that is when the contents
            ' code is not 0 or the frequency code is set. Contents 0 with an empty frequency and
            ' an empty quarter gives False Xor True, which is valid; contents 2 with an empty
            ' quarter gives False Xor False, which is invalid.
            Return IsNotEmpty(strChangeObligationQuarter) Xor (nChangeContentsCode = 0 AndAlso IsEmpty(strChangeFrequencyCode))
        End Function

        Public Shared Function IsMICCodeValid(
            ByVal strMICCode As String,
            ByVal strMarketType As String
            ) As Boolean
            If mdTools.IsDebugFlagTrue("SUPPRESS_AIFMD_VALIDATION") Then
                Return True
            End If
            ' A MIC code is required when the market type is "MIC" and forbidden for any other
            ' type, including an empty one.
            Return (strMarketType = "MIC") Xor IsEmpty(strMICCode)
        End Function

        Public Shared Function IsAggregatedValueAmountValid(
            ByVal nAggregatedValueAmount As Decimal?,
            ByVal strMarketType As String
            ) As Boolean
            If mdTools.IsDebugFlagTrue("SUPPRESS_AIFMD_VALIDATION") Then
                Return True
            End If
            ' No amount is needed when the market type is empty or is NOT or NTA_NTA_NOTA,
            ' compared case-insensitively.
            If strMarketType.IsAnyOfCI("NOT", "NTA_NTA_NOTA") OrElse mdTools.IsEmpty(strMarketType) Then Return True

            Return nAggregatedValueAmount.HasValue
        End Function

        ''' <summary>
        ''' Checks that an entry's amount fits the ordering of the other ranked entries, which are
        ''' passed in the dictionary shape built by the second GetDetails overload. A higher-ranked
        ''' entry (lower number) must not be worth less, and a lower-ranked entry must not be worth
        ''' more. Ranking duplicates also fail.
        ''' </summary>
        Public Shared Function IsAggregatedValueConsistant(
            ByVal nAggregatedValueAmount As Decimal?,
            ByVal nMarketRanking As Integer?,
            ByVal dictAggregatedValues As Dictionary(Of Integer, clAIFMD_AIFM_Details),
            ByVal strMarketType As String
            ) As Boolean
            If mdTools.IsDebugFlagTrue("SUPPRESS_AIFMD_VALIDATION") Then
                Return True
            End If
            ' Without a usable market type, a ranking or any entries to compare with, there is
            ' nothing to check, so the entry passes.
            If strMarketType.IsAnyOfCI("NOT", "NTA_NTA_NOTA") OrElse
                    IsEmpty(strMarketType) OrElse
                    Not nMarketRanking.HasValue OrElse
                    dictAggregatedValues Is Nothing OrElse
                    dictAggregatedValues.Count = 0 Then
                Return True
            End If

            ' Wert an sich plausibel?
            Dim lstRankings As New List(Of Integer)
            ' The dictionary key serves as the default ranking for each entry.
            For Each value In dictAggregatedValues
                Dim Detail = value.Value
                Dim nRanking = value.Key
                Dim nValue As Decimal?
                Dim strMarketCodeType = String.Empty
                ' Selects the value and code type by group. In both groups, M026_MarketRanking
                ' overrides the dictionary key when it has a value.
                Select Case Detail.Group
                    Case "M026-M029"
                        nValue = MakeDecimalNullable(Detail.M029_AggregatedValueMarket)
                        strMarketCodeType = Detail.M027_MarketCodeType
                        If Detail.M026_MarketRanking.HasValue Then
                            nRanking = Detail.M026_MarketRanking.Value
                        End If
                    Case "M030-M032"
                        nValue = MakeDecimalNullable(Detail.M032_AggregatedValueSubAsset)
                        strMarketCodeType = Detail.M031_SubAssetTypeCode
                        If Detail.M026_MarketRanking.HasValue Then
                            nRanking = Detail.M026_MarketRanking.Value
                        End If
                    Case Else
                        ' dieser Fall kann nicht passieren.
                End Select
                ' Entries with no value, or whose code type is NOT or NTA_NTA_NOTA, are skipped
                ' and also do not reserve their ranking.
                If nValue.HasValue AndAlso
                        Not strMarketCodeType.IsAnyOfCI("NOT", "NTA_NTA_NOTA") Then
                    ' OK, hier steckt etwas inhaltliches, dann behandeln:
                    If lstRankings.Contains(nRanking) Then
                        ' Inkonsistent, da doppelt
                        Return False
                    End If
                    ' lstRankings also includes the entry's own ranking when it is in the
                    ' dictionary, so one other entry with the same ranking makes the check fail on
                    ' the second occurrence.
                    lstRankings.Add(nRanking)
                    ' Equal rankings are not compared by value. For example, with ranking 2 and
                    ' amount 500, an entry ranked 3 worth 600 fails, and an entry ranked 1 worth
                    ' 400 fails.
                    If nRanking > nMarketRanking.Value Then
                        If nValue.Value > nAggregatedValueAmount.Value Then
                            ' Inkonsistent, da Wert oben höher ist als Wert der Markt
                            Return False
                        End If
                    ElseIf nRanking < nMarketRanking.Value Then
                        If nValue.Value < nAggregatedValueAmount.Value Then
                            ' Inkonsistent, da Wert unten kleiner ist als Wert der Markt
                            Return False
                        End If
                    End If
                End If
            Next


            ' Reached only when every counted entry has a distinct ranking and sits on the correct
            ' side of the checked amount.
            Return True
        End Function

        ''' <summary>
        ''' Each AIF code must fit the band of the AIFM code. AIFs with code 0 are ignored, and an
        ''' empty array passes.
        ''' </summary>
        Public Shared Function IsAIFMReportCodeConsistant(ByVal strReportingCode As Integer, ByVal arrAIFs As clAIFMD_AIF()) As Boolean
            If mdTools.IsDebugFlagTrue("SUPPRESS_AIFMD_VALIDATION") Then
                Return True
            End If
            For Each AIF In arrAIFs
                If AIF.F020_AIFReportCode = 0 Then
                    Continue For
                End If
                ' AIFM code 1 requires every AIF code to be 1. AIFM codes in the Between range 2
                ' to 5 allow AIF codes up to 34 except 1. AIFM codes above 5 require AIF codes of
                ' 35 or more. An AIFM code of 0 or below sets no constraint.
                If strReportingCode = 1 Then
                    If AIF.F020_AIFReportCode <> 1 Then
                        Return False
                    End If
                ElseIf Between(strReportingCode, 2, 5) Then
                    If AIF.F020_AIFReportCode > 34 OrElse AIF.F020_AIFReportCode = 1 Then
                        Return False
                    End If
                ElseIf strReportingCode > 5 Then
                    If AIF.F020_AIFReportCode < 35 Then
                        Return False
                    End If
                End If
            Next
            Return True
        End Function

        Public Shared Function IsAIFMReportingContentsCodeValid(
            ByVal nReportingCode As Integer,
            nReportingContentsCode As Integer
            ) As Boolean
            If mdTools.IsDebugFlagTrue("SUPPRESS_AIFMD_VALIDATION") Then
                Return True
            End If
            ' Maps each AIFM code to one allowed contents code: 1 needs 2, 2 to 5 need 1, and
            ' every other value, including 0 and negative values, needs 3.
            Select Case nReportingCode
                Case 1
                    Return (nReportingContentsCode = 2)
                Case 2, 3, 4, 5
                    Return (nReportingContentsCode = 1)
                Case Else
                    Return (nReportingContentsCode = 3)
            End Select
        End Function
#End Region


    End Class


End Class
