Imports OutputPro.Core.Template
Imports OutputPro.Core.Data
Imports System.Xml.Serialization

Public Class clOutputProService
    Inherits clManagedClass

    Private moReportID As clRowIdentifier
    Private moOutputProReport As OutputPro.Core.Template.TemplateSettings
    Private moLink As Dictionary(Of String, clOutputProQuery)
    ''' <summary>
    ''' An array with all available subtables for an OutputPro report
    ''' </summary>
    ''' <remarks>purpose of possibility: to determine information about a subtable for a field, for example the field type, even though the table is not loaded in the datablock itself</remarks>
    Public Shared SubTableList As List(Of clRowData)


    Public ReadOnly Property ReportID As clRowIdentifier
        Get
            Return moReportID
        End Get
    End Property

    Public ReadOnly Property OutputProReport As OutputPro.Core.Template.TemplateSettings
        Get
            If moOutputProReport Is Nothing Then CreateReportData()

            Return moOutputProReport
        End Get
    End Property

    Public ReadOnly Property LinkedQueries As Dictionary(Of String, clOutputProQuery)
        Get
            If moLink Is Nothing Then moLink = GetRawQueries()

            Return moLink
        End Get
    End Property

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub

#Region "Webservice Call Functions"

    ''' <summary>
    ''' Ruft alle erlaubten Templates zu einem Query ab
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAllowedTemplates() As mimevel.apiclient.mimevelLive.backoffice.api.v1.outputpro.queries.allowed_templates.get.Response
        Return MimevelLiveClient?.GetAllowedTemplates(DataBlock.GetRow(xtbl.RE.Table, False).FieldData("90000").ValueString)
    End Function

    ''' <summary>
    ''' Ruft die Template selbst ab
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetTemplateDetails() As mimevel.apiclient.mimevelLive.backoffice.api.v1.outputpro.templates.get.Response
        Return MimevelLiveClient.GetTemplateDetails(DataBlock.GetRow(xtbl.RE.Table, False).Key)
    End Function

    ''' <summary>
    ''' Ruft alle Queries ab
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetQueries() As mimevel.apiclient.mimevelLive.backoffice.api.v1.outputpro.queries.get.Response
        Return MimevelLiveClient.GetQueries()
    End Function

#End Region


    ''' <summary>
    ''' All linked Queries for a Template
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Used for a Combobox, so String.Empty will also be returned</remarks>
    Function GetLinkedQueriesForComboBox() As List(Of clRowData)
        Dim colLinkedQuer As New List(Of clRowData)
        Dim colAllowed As List(Of mimevel.apiclient.mimevelLive.backoffice.api.v1.outputpro.templates.get.LinkedQuery) = GetTemplateDetails().LinkedQueries

        For Each quer In colAllowed
            colLinkedQuer.Add(CreateComboBoxItem(quer.QueryId, quer.Name))
        Next
        Return colLinkedQuer

    End Function


    ''' <summary>
    ''' All available SubTables of a selected Query
    ''' </summary>
    ''' <param name="strQueryID">ID of the choosen Query</param>
    ''' <returns></returns>
    ''' <remarks>For debugging reasons Query ID cannot be consructed automatically, because "Fields." results in Empty string</remarks>
    Function GetSubTablesForComboBox(Optional strQueryID As String = "") As List(Of clRowData)

        If IsEmpty(strQueryID) Then
            strQueryID = (DataBlock.Rows(xtbl.RE.Table).FieldData("90003").ValueString)
        End If

        If IsEmpty(strQueryID) Then
            Return Nothing
        End If

        Dim Result As New List(Of clRowData)
        Dim oSelectedQuer As clOutputProQuery = LinkedQueries(strQueryID)
        For Each item In oSelectedQuer.SubQueries.Keys
            Result.Add(CreateComboBoxItem(item, item))
        Next
        SubTableList = Result
        Return Result

    End Function

    ''' <summary>
    ''' Links a Query (strQueryId) to a Template (DataBlock.GetRow(xtbl.RE.Table, False).Key)
    ''' </summary>
    ''' <returns>Boolean: If True: Successfully created the link, If False: The link was not created</returns>
    ''' <remarks>Needs at least one Query to Link to (else returns False) and a Template (else returns False)</remarks>
    Function LinkTamplate(strQueryId As String) As Boolean
        If IsEmpty(strQueryId) Then
            Return False
        End If

        Dim oRequest As New mimevel.apiclient.mimevelLive.backoffice.api.v1.outputpro.queries.allowed_templates.post.Request()
        oRequest.TemplateId = DataBlock.GetRow(xtbl.RE.Table, False).FieldData("90000").ValueString

        MimevelLiveClient.PostAllowedTemplates(strQueryId, oRequest)
        Return True

    End Function

    ''' <summary>
    ''' Unlinks a Template (strTemplateId) from a Query (strQueryId)
    ''' </summary>
    ''' <returns>Boolean: If True: Successfully deleted the link, If False: The link was not deleted</returns>
    ''' <remarks>Needs at least one Template to unlink (else returns False) and a Query to unlink (else returns False)</remarks>
    Function DeleteAllowedTemplates(strQueryId As String, strTemplateId As String) As Boolean
        If IsEmpty(strQueryId) Then
            Return False
        End If

        Dim oRequest As New mimevel.apiclient.mimevelLive.backoffice.api.v1.outputpro.queries.allowed_templates.post.Request()
        oRequest.TemplateId = DataBlock.GetRow(xtbl.RE.Table, False).FieldData("90000").ValueString

        MimevelLiveClient.DeleteAllowedTemplates(strQueryId, strTemplateId)
        Return True

    End Function


    ''' <summary>
    ''' Create Report Data from a local row and xml field
    ''' </summary>
    Public Sub CreateReportData()
        Dim oMainRow As clRowData = DataBlock.Rows(xtbl.RE.Table)
        Dim strReportData As String = oMainRow.FieldData("90800").ValueString

        Dim oReport As OutputPro.Core.Template.TemplateSettings
        If IsNotEmpty(strReportData) Then
            'Report configured => parse Report data
            oReport = ConvertXMLToObject(Of OutputPro.Core.Template.TemplateSettings)(strReportData)
        Else
            'Report not configured => initialize empty report object
            oReport = New OutputPro.Core.Template.TemplateSettings
            oReport.MainDocument.Exclude = False
            oReport.MainDocument.NoArchiveEntry = False
            oReport.MainDocument.StartNewArchiveEntry = False
            oReport.MainDocument.SeparateArchiveEntry = False
            oReport.MainDocument.DetailTable = Nothing
            oReport.MainDocument.ContinueDetailDocument = False

        End If

        moReportID = oMainRow.Identifier.Clone()
        'Fill Subtempate Info
        FillReportData(oReport)
        moOutputProReport = oReport

    End Sub

    ''' <summary>
    ''' Create Report Data from a local row and xml field
    ''' </summary>
    Public Sub RecreateReportData()
        ResetService()
        CreateReportData()
    End Sub

    ''' <summary>
    ''' Fill Report Data
    ''' </summary>
    Public Sub FillReportData(oReportData As OutputPro.Core.Template.TemplateSettings)
        Dim dictSubDocuments As Dictionary(Of String, clRowData) = GetSubDocuments(oReportData.SubDocuments.Select(Function(doc) doc.ReportId).ToList())

        For Each oSubDoc In oReportData.SubDocuments
            'Fill ID from subdoc
            oSubDoc.Id = dictSubDocuments(oSubDoc.ReportId).FieldData("90807").ValueString
        Next

    End Sub

    Public Function GetSubDocuments(colSubReportIds As List(Of String)) As Dictionary(Of String, clRowData)
        Dim oFilter = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
        oFilter.Parts.Add(New clSQLQueryNew.clConditionIn("90000", colSubReportIds))
        Return DataBlock.GetDataEngine().GetListNew(xtbl.RE.Table, oFilter).Rows.ToDictionary(Function(row) row.Key, Function(row) row)
    End Function

    Public Sub SaveConfiguration()
        Dim oMainRow As clRowData = DataBlock.Rows(xtbl.RE.Table)

        'Fill Report Data
        FillReportData(OutputProReport)
        'Konversion to xml
        oMainRow.SetFieldData("90800", ConvertObjectToXML(Of OutputPro.Core.Template.TemplateSettings)(OutputProReport))
        oMainRow.Save(DataBlock)

    End Sub

    Public Sub ResetService()
        moReportID = Nothing
        moOutputProReport = Nothing
        moLink = Nothing
        SubTableList = Nothing
    End Sub

    ''' <summary>
    ''' Wandelt die vom Server gelieferten Query-Informationen in eine verwendbare Liste um
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetRawQueries() As Dictionary(Of String, clOutputProQuery)

        Dim colAvailableQueries As New Dictionary(Of String, clOutputProQuery)

        'Us webserice to get allowed Queries and convert to classes
        Dim oResponse As mimevel.apiclient.mimevelLive.backoffice.api.v1.outputpro.templates.get.Response = GetTemplateDetails()
        If oResponse Is Nothing Then
            ShowInfo(_T(""), _T(""))
            Return colAvailableQueries
        End If


        'Only fetch queries which are available in the template.
        Dim colAvailableQueriesIDs As New HashSet(Of String)()
        oResponse.LinkedQueries.ForEach(Sub(quer) colAvailableQueriesIDs.Add(quer.QueryId))
        Dim oSqlQuery As New clSQLQueryNew(xtbl.RE.Table)
        oSqlQuery.Where.Parts.Add(New clSQLQueryNew.clConditionIn("90000", colAvailableQueriesIDs))
        Dim oQueries As List(Of clRowData) = oSqlQuery.GetRows(Me.DataBlock)

        For Each oQuery In oQueries
            Dim oFetchedQuery As New clOutputProQuery
            oFetchedQuery.ID = oQuery.Key
            oFetchedQuery.MainQuery = oQuery.FieldData("90003").ValueString
            oFetchedQuery.QueryName = oQuery.FieldData("90001").ValueString

            Dim oRootDataContainer = SnapshotDefinition.FromXml(oQuery.FieldData("90800").ValueString)
            If oRootDataContainer Is Nothing Then
                Return Nothing
            End If

            'Breadth Search alle SubQueries hinzufügen
            Dim oQueue = New Queue(Of DataContainerDefinition)()
            oQueue.Enqueue(oRootDataContainer)

            While oQueue.Count > 0
                Dim dataDefinition = oQueue.Dequeue()
                oFetchedQuery.SubQueries.Add(dataDefinition.Name, dataDefinition.Query)

                If dataDefinition.DetailDefinitions IsNot Nothing AndAlso dataDefinition.DetailDefinitions.Count > 0 Then
                    For Each subDef In dataDefinition.DetailDefinitions.Values
                        oQueue.Enqueue(subDef)
                    Next
                End If
            End While

            colAvailableQueries.Add(oFetchedQuery.ID, oFetchedQuery)
        Next

        Return colAvailableQueries
    End Function

    Public Shared Function ConvertObjectToXML(Of T)(oObject As T) As String

        Dim xwsSettings As New System.Xml.XmlWriterSettings With {
            .Indent = True,
            .IndentChars = ("  "),
            .OmitXmlDeclaration = True,
            .NewLineOnAttributes = False
        }

        Dim xmlns As New XmlSerializerNamespaces()
        xmlns.Add("", "") 'To remove namespaces

        Using oStringWriter As New IO.StringWriter()
            Using oXmlWriter As Xml.XmlWriter = Xml.XmlWriter.Create(oStringWriter, xwsSettings)
                GetSerializer(Of T)().Serialize(oXmlWriter, oObject, xmlns)
            End Using
            Return oStringWriter.ToString()
        End Using

    End Function

    Private Shared Function ConvertXMLToObject(Of T)(strXmlData As String) As T
        If String.IsNullOrEmpty(strXmlData) Then Return Nothing

        Using oStringReader As New IO.StringReader(strXmlData)
            Return CType(GetSerializer(Of T).Deserialize(oStringReader), T)
        End Using
    End Function


    ''' <summary>
    ''' Erzeugt/findet einen XmlSerializer für den Typen T.
    ''' </summary>
    ''' <typeparam name="T">Typ</typeparam>
    ''' <returns>Den XmlSerializer</returns>
    Public Shared Function GetSerializer(Of T)() As XmlSerializer
        Return GetCachedXmlSerializer(GetType(T))
    End Function

    Public Shared Function FormatDefinitionsForComboBox() As List(Of clRowData)
        Dim Result As New List(Of clRowData)
        Dim clDefinitions As clVariableFormatDefinitions = clVariableFormatDefinitions.FromXML(Settings.DBProps.OutputProVariableFormatDefinitions.Value)

        For Each item In clDefinitions.VariableFormatDefinition
            Result.Add(CreateComboBoxItemWithDesc(item.Key, item.Description))
        Next

        Return Result
    End Function

    ''' <summary>
    ''' Creates an "item" with an ID and a Text for a combo box
    ''' The ID is used as value, the text is displayed in the combo box
    ''' </summary>
    Public Shared Function CreateComboBoxItem(strItemID As String, strItemName As String) As clRowData

        Dim oRow As New clRowData(DummyTable)
        oRow.Owner = "Dummy"
        oRow.Key = strItemID

        'Add fields
        Dim rawDate(2) As String
        rawDate(0) = oRow.Key
        rawDate(1) = strItemName
        oRow.Fields.Add(oRow.Fields(1))

        'Sets data
        oRow.RawData = rawDate

        'Return clRowData 
        Return oRow

    End Function

    Public Shared Function CreateComboBoxItemWithDesc(strItemID As String, strItemName As String) As clRowData

        Dim oRow As New clRowData(DummyTable)
        oRow.Owner = "Dummy"
        oRow.Key = strItemID

        'Add fields
        Dim rawDate(2) As String
        rawDate(0) = oRow.Key
        rawDate(1) = oRow.Key
        oRow.Fields.Add(oRow.Fields(1))
        'Add fields
        rawDate(2) = strItemName
        oRow.Fields.Add(oRow.Fields(1))

        'Sets data
        oRow.RawData = rawDate

        'Return clRowData 
        Return oRow

    End Function

#Region "Helper Classes"
    <Serializable>
    <Xml.Serialization.XmlType(TypeName:="VariableFormatDefinitions")>
    Public Class clVariableFormatDefinitions

        Public Sub New()
        End Sub

        <Xml.Serialization.XmlElement("VariableFormat")>
        Public Property VariableFormatDefinition As New List(Of clVariableFormatDefinition)

        Public Function GetXML() As String
            Dim settings = New Xml.XmlWriterSettings()
            settings.Encoding = New Text.UTF8Encoding(False)
            settings.Indent = True
            settings.OmitXmlDeclaration = True
            Using oMemStr As New IO.MemoryStream()
                Using xmlWriter = Xml.XmlWriter.Create(oMemStr, settings)
                    Dim xmlns As New Xml.Serialization.XmlSerializerNamespaces()
                    xmlns.Add("", "")
                    GetCachedXmlSerializer(GetType(clVariableFormatDefinitions), Nothing, {GetType(clVariableFormatDefinition)}, New Xml.Serialization.XmlRootAttribute("VariableFormatDefinitions"), Nothing, Nothing).Serialize(xmlWriter, Me, xmlns)
                End Using
                Return settings.Encoding.GetString(oMemStr.ToArray())
            End Using
        End Function

        Public Shared Function FromXML(strXML As String) As clVariableFormatDefinitions
            Dim result As clVariableFormatDefinitions
            If IsNotEmpty(strXML) Then
                'Object zurückserialisieren
                result = DirectCast(GetCachedXmlSerializer(GetType(clVariableFormatDefinitions), Nothing, {GetType(clVariableFormatDefinition)}, New Xml.Serialization.XmlRootAttribute("VariableFormatDefinitions"), Nothing, Nothing).Deserialize(New mdTools.clXmlStringReader(strXML)), clVariableFormatDefinitions)
            Else
                result = New clVariableFormatDefinitions()
            End If
            Return result
        End Function
    End Class

    Public Class clVariableFormatDefinition
        Public Sub New()
        End Sub

        <Xml.Serialization.XmlAttribute("key")> Public Property Key As String
        Public Property Format As String
        Public Property Description As String
        Public Property Suffix As String
    End Class

    ''' <summary>
    ''' A Query which is available in the current template
    ''' </summary>
    Public Class clOutputProQuery
        Public Property ID As String
        Public Property QueryName As String
        Public Property MainQuery As String
        Public ReadOnly Property SubQueries As New Dictionary(Of String, String)
    End Class

#End Region
End Class
