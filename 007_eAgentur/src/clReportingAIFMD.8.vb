' Holds one AIF row of the AIFMD report as nullable properties, each tagged with a FieldID code
' that ties it to a stored field, and gathers that row's detail records. The data constructor
' first builds the fund object from field Q0500. It then queries the detail table for rows whose
' Q46Q0 equals this row's Key and whose Q4999 equals the table's default owner, and wraps each row
' as a detail object in Details. The two GetDetails overloads read from that list by group: one
' returns a filtered sequence, the other a 1-based dictionary that fills gaps with blank details.
Imports eAgentur.Cfg

Partial Public Class clReportingAIFMD

    Partial Public Class clAIFMD_AIF
        Inherits clRowObjectsBase

        ''' <summary>
        ''' Filled only by the data constructor. After the parameterless constructor it stays empty,
        ''' so the first GetDetails yields nothing and the second returns only blank details.
        ''' </summary>
        Public Details As New List(Of clAIFMD_AIF_Details)

        ''' <summary>
        ''' The monthly series run in blocks of twelve, January to December, and their FieldID codes
        ''' count up by one across all blocks. So Q0102 is the gross return for January and Q0114
        ''' starts the net return block. The values are nullable, so a month with no value stays
        ''' Nothing rather than zero.
        ''' </summary>
        <FieldID("Q0102")> Public Property F219_GrossInvestReturnJan As Decimal?
        <FieldID("Q0103")> Public Property F220_GrossInvestReturnFeb As Decimal?
        <FieldID("Q0104")> Public Property F221_GrossInvestReturnMar As Decimal?
        <FieldID("Q0105")> Public Property F222_GrossInvestReturnApr As Decimal?
        <FieldID("Q0106")> Public Property F223_GrossInvestReturnMay As Decimal?
        <FieldID("Q0107")> Public Property F224_GrossInvestReturnJun As Decimal?
        <FieldID("Q0108")> Public Property F225_GrossInvestReturnJul As Decimal?
        <FieldID("Q0109")> Public Property F226_GrossInvestReturnAug As Decimal?
        <FieldID("Q0110")> Public Property F227_GrossInvestReturnSep As Decimal?
        <FieldID("Q0111")> Public Property F228_GrossInvestReturnOct As Decimal?
        <FieldID("Q0112")> Public Property F229_GrossInvestReturnNov As Decimal?
        <FieldID("Q0113")> Public Property F230_GrossInvestReturnDec As Decimal?
        <FieldID("Q0114")> Public Property F231_NetInvestReturnJan As Decimal?
        <FieldID("Q0115")> Public Property F232_NetInvestReturnFeb As Decimal?
        <FieldID("Q0116")> Public Property F233_NetInvestReturnMar As Decimal?
        <FieldID("Q0117")> Public Property F234_NetInvestReturnApr As Decimal?
        <FieldID("Q0118")> Public Property F235_NetInvestReturnMay As Decimal?
        <FieldID("Q0119")> Public Property F236_NetInvestReturnJun As Decimal?
        <FieldID("Q0120")> Public Property F237_NetInvestReturnJul As Decimal?
        <FieldID("Q0121")> Public Property F238_NetInvestReturnAug As Decimal?
        <FieldID("Q0122")> Public Property F239_NetInvestReturnSep As Decimal?
        <FieldID("Q0123")> Public Property F240_NetInvestReturnOct As Decimal?
        <FieldID("Q0124")> Public Property F241_NetInvestReturnNov As Decimal?
        <FieldID("Q0125")> Public Property F242_NetInvestReturnDec As Decimal?
        <FieldID("Q0126")> Public Property F243_NAVChangeJan As Decimal?
        <FieldID("Q0127")> Public Property F244_NAVChangeFeb As Decimal?
        <FieldID("Q0128")> Public Property F245_NAVChangeMar As Decimal?
        <FieldID("Q0129")> Public Property F246_NAVChangeApr As Decimal?
        <FieldID("Q0130")> Public Property F247_NAVChangeMay As Decimal?
        <FieldID("Q0131")> Public Property F248_NAVChangeJun As Decimal?
        <FieldID("Q0132")> Public Property F249_NAVChangeJul As Decimal?
        <FieldID("Q0133")> Public Property F250_NAVChangeAug As Decimal?
        <FieldID("Q0134")> Public Property F251_NAVChangeSep As Decimal?
        <FieldID("Q0135")> Public Property F252_NAVChangeOct As Decimal?
        <FieldID("Q0136")> Public Property F253_NAVChangeNov As Decimal?
        <FieldID("Q0137")> Public Property F254_NAVChangeDec As Decimal?
        <FieldID("Q0138")> Public Property F255_SubscriptionsJan As Decimal?
        <FieldID("Q0139")> Public Property F256_SubscriptionsFeb As Decimal?
        <FieldID("Q0140")> Public Property F257_SubscriptionsMar As Decimal?
        <FieldID("Q0141")> Public Property F258_SubscriptionsApr As Decimal?
        <FieldID("Q0142")> Public Property F259_SubscriptionsMay As Decimal?
        <FieldID("Q0143")> Public Property F260_SubscriptionsJun As Decimal?
        <FieldID("Q0144")> Public Property F261_SubscriptionsJul As Decimal?
        <FieldID("Q0145")> Public Property F262_SubscriptionsAug As Decimal?
        <FieldID("Q0146")> Public Property F263_SubscriptionsSep As Decimal?
        <FieldID("Q0147")> Public Property F264_SubscriptionsOct As Decimal?
        <FieldID("Q0148")> Public Property F265_SubscriptionsNov As Decimal?
        <FieldID("Q0149")> Public Property F266_SubscriptionsDec As Decimal?
        <FieldID("Q0150")> Public Property F267_RedemptionsJan As Decimal?
        <FieldID("Q0151")> Public Property F268_RedemptionsFeb As Decimal?
        <FieldID("Q0152")> Public Property F269_RedemptionsMar As Decimal?
        <FieldID("Q0153")> Public Property F270_RedemptionsApr As Decimal?
        <FieldID("Q0154")> Public Property F271_RedemptionsMay As Decimal?
        <FieldID("Q0155")> Public Property F272_RedemptionsJun As Decimal?
        <FieldID("Q0156")> Public Property F273_RedemptionsJul As Decimal?
        <FieldID("Q0157")> Public Property F274_RedemptionsAug As Decimal?
        <FieldID("Q0158")> Public Property F275_RedemptionsSep As Decimal?
        <FieldID("Q0159")> Public Property F276_RedemptionsOct As Decimal?
        <FieldID("Q0160")> Public Property F277_RedemptionsNov As Decimal?
        <FieldID("Q0161")> Public Property F278_RedemptionsDec As Decimal?
        <FieldID("Q0162")> Public Property F279_StressTest15 As String
        <FieldID("Q0163")> Public Property F280_StressTest16 As String
        ''' <summary>
        ''' Unlike its neighbours this flag is not nullable, so an unset value reads as False.
        ''' </summary>
        <FieldID("Q0164")> Public Property F281_RehypothecationFlag As Boolean
        <FieldID("Q0165")> Public Property F282_RehypothecatedPerc As Decimal?
        <FieldID("Q0166")> Public Property F283_UnsecuredBorrowing As Decimal?
        <FieldID("Q0167")> Public Property F284_SCBPrimeBroker As Decimal?
        <FieldID("Q0168")> Public Property F285_SCBReverseRepo As Decimal?
        <FieldID("Q0169")> Public Property F286_SCBOther As Decimal?
        <FieldID("Q0170")> Public Property F287_ExTradedDerivatives As Decimal?
        <FieldID("Q0171")> Public Property F288_OTCDerivatives As Decimal?
        <FieldID("Q0172")> Public Property F289_SPosBorrowedSecuritiesVal As Decimal?
        <FieldID("Q0173")> Public Property F294_LevGrossMethod As Decimal?
        <FieldID("Q0174")> Public Property F295_LevCommitmentMethod As Decimal?

        ''' <summary>
        ''' Creates an empty row with no fund and no details loaded.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal DataBlock As clDataBlock, ByVal oRow As clRowData)
            MyBase.New(DataBlock, oRow)
            ' The fund is looked up by the string value of field Q0500 of the same row passed to
            ' the base constructor.
            Me.oFonds = New clFonds(DataBlock, oRow.FieldData("Q0500", Nothing).ValueString)
            Using oSql As New clSQLQueryNew(enSqlFlags.None)
                oSql.Fields.AddRange(xtbl.MD.Table.Fields)
                ' Links detail rows to this row through Key. The next filter also restricts them
                ' to the detail table's default owner, so details stored under any other owner are
                ' not loaded.
                oSql.Where.AddSimplePart("Q46Q0", Key)
                oSql.Where.AddSimplePart("Q4999", xtbl.MD.Table.DefaultOwner)
                ' Adds one detail object per returned row, in the order the query yields them.
                ' That order decides which entry the dictionary overload picks when two details
                ' share a group and ID.
                For Each oRow1 In oSql.GetRowDataList(DataBlock)
                    Me.Details.Add(New clAIFMD_AIF_Details(DataBlock, oRow1))
                Next
            End Using

        End Sub

        ''' <summary>
        ''' Lazy filter over Details by exact, case-sensitive group match. It is evaluated again on
        ''' each enumeration, so later changes to Details show up in it.
        ''' </summary>
        Friend Function GetDetails(ByVal strGroup As String) As IEnumerable(Of clAIFMD_AIF_Details)
            Return Details.Where(Function(x) String.Equals(x.Group, strGroup))
        End Function

        ''' <summary>
        ''' Returns exactly nMinCount entries keyed 1 to nMinCount, one per ID. Details with a
        ''' larger ID are left out, and a zero or negative count gives an empty dictionary. For
        ''' example, with nMinCount 3 and group details of IDs 1 and 3, the result is {1: found, 2:
        ''' blank, 3: found}.
        ''' </summary>
        Friend Function GetDetails(ByVal strGroup As String, ByVal nMinCount As Integer) As Dictionary(Of Integer, clAIFMD_AIF_Details)
            Dim ofDict As New Dictionary(Of Integer, clAIFMD_AIF_Details)
            For i As Integer = 1 To nMinCount
                Dim oFound = Details.Where(Function(x) String.Equals(x.Group, strGroup) AndAlso x.F10_ID = i).FirstOrDefault
                If oFound Is Nothing Then
                    ' The blank detail is built only from the data block and is not added to
                    ' Details. So each call creates fresh blanks, and edits made to them are not
                    ' kept in the row's list.
                    oFound = New clAIFMD_AIF_Details(DataBlock)
                End If
                ' Keys come from the loop counter and are unique, so Add cannot throw here.
                ofDict.Add(i, oFound)
            Next
            Return ofDict
        End Function

    End Class

End Class
