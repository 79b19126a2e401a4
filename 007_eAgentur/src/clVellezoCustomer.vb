' Builds the customer object for a row of table "10" and attaches a person built from the matching
' xtbl.AD row, plus at most one investment survey. Unlike the contract, this loading does not
' check FillSubData. The contract later reads the surveys through Investmentsurvey.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters

Public Class clVellezoCustomer
    Inherits clOpenDataObject
    Public Sub New()

    End Sub
    Public Sub New(oSettings As clOpenDataSettings, oRow As clRowData)
        MyBase.New(oSettings, oRow)
    End Sub
    Public Overrides ReadOnly Property TableID As String
        Get
            Return "10"
        End Get
    End Property

    <JsonProperty("person")>
    Public Property Person As clVellezoPerson

    ''' <summary>
    ''' Same pattern as the contract's events: the list is Nothing until it is set or filled, the
    ''' setter replaces its contents, and the getter returns a copy.
    ''' </summary>
    Private mColInvestmentSurvey As List(Of clVellezoInvestmentSurvey)
    <JsonProperty("investmentsurveys")>
    Public Property Investmentsurvey As clVellezoInvestmentSurvey()
        Get
            Return mColInvestmentSurvey?.ToArray
        End Get
        Set(value As clVellezoInvestmentSurvey())
            If (mColInvestmentSurvey Is Nothing) Then mColInvestmentSurvey = New List(Of clVellezoInvestmentSurvey)
            mColInvestmentSurvey.Clear()
            If (value IsNot Nothing) Then
                mColInvestmentSurvey.AddRange(value)
            End If
        End Set
    End Property

    <JsonProperty("customfields")>
    Public Overrides Property CustomFields As clCustomField()
        Get
            Return MyBase.CustomFields
        End Get
        Set(value As clCustomField())
            MyBase.CustomFields = value
        End Set
    End Property
    <JsonIgnore>
    Public Overrides Property MimevelFields As clMimevelField()
        Get
            Return MyBase.MimevelFields
        End Get
        Set(value As clMimevelField())
            MyBase.MimevelFields = value
        End Set
    End Property
    Protected Overrides Sub SetObjects(oSettings As clOpenDataSettings, oTarget As clRowIdentifier)
        MyBase.SetObjects(oSettings, oTarget)
        Dim sqlCustomer As New clSQLQueryNew(xtbl.AD.Table, enSqlFlags.None)
        sqlCustomer.Fields.AddRange(xtbl.AD.Table.Fields)
        sqlCustomer.From.AddTable(xtbl.KU.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
        sqlCustomer.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oTarget))
        ' This is the first xtbl.AD row joined with xtbl.KU that matches the target. Its key and
        ' owner also select the survey below.
        Dim drCurrent = sqlCustomer.GetFirstRowData(oSettings.DataBlock)

        Person = New clVellezoPerson(oSettings, drCurrent)

        ' Created before the exclusion check, so an excluded "15000" leaves an empty list rather
        ' than Nothing.
        If (mColInvestmentSurvey Is Nothing) Then mColInvestmentSurvey = New List(Of clVellezoInvestmentSurvey)

        If (Not oSettings.ExcludeFields.Contains("15000")) Then
            Dim sqlInvestment As New clSQLQueryNew(xtbl.AE.Table, enSqlFlags.None)
            sqlInvestment.Fields.AddRange(xtbl.AE.Table.Fields)
            sqlInvestment.Where.AddSimplePart("156B0", drCurrent.Key)
            sqlInvestment.Where.AddSimplePart("15999", drCurrent.Owner)
            ' With MaxRecords at 1, only the first row in the "15800" sort order becomes a survey.
            sqlInvestment.MaxRecords = 1
            sqlInvestment.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry("15800", False, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))

            For Each drCurrentAnalyse In sqlInvestment.GetRowDataList(oSettings.DataBlock)
                mColInvestmentSurvey.Add(New clVellezoInvestmentSurvey(oSettings, drCurrentAnalyse))
            Next
        End If

    End Sub
End Class
