' Represents a marketing action row of table "9G" whose field 9G806 holds an XML list of follow-up
' process IDs. Constructors that receive a data block parse that XML into an ordered in-memory
' list. The add, remove and reorder methods change the list and then call setProcessXML, which
' writes the list back into Processdef as XML. GetProcessData loads the listed processes from the
' database and numbers them by their list position. Shared converters copy a row's fields into a
' new event row of another table, replacing the start of each field ID.
Imports System.Collections.Generic
Imports System.Xml

Public Class clMarketingAction
    Inherits clRowObjectsBase

    ''' <summary>
    ''' Ordered process IDs; position matters because it becomes the XML ordinal and the Order
    ''' column.
    ''' </summary>
    Private colFollowingProcesses As New List(Of String)

#Region "table definition"
    Public Overrides ReadOnly Property TableID As String
        Get
            Return "9G"
        End Get
    End Property

    Public Sub New()
        ' With no data block there is nothing to parse, so the process list stays empty.
        MyBase.New()
    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)

        InitColFollowingProcesses()
    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oIdentifier As clRowIdentifier)
        MyBase.New(oDataBlock, oIdentifier)

        InitColFollowingProcesses()
    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRow As clRowData)
        MyBase.New(oDataBlock, oRow)

        InitColFollowingProcesses()
    End Sub

    ''' <summary>
    ''' Adds the text of each Prozess element in document order and skips empty ones; ordinal
    ''' attributes are ignored, so order comes from element position. Malformed XML makes LoadXml
    ''' throw. The list is not cleared first.
    ''' </summary>
    Private Sub InitColFollowingProcesses()
        Dim xmlContent As New XmlDocument
        Dim xmlProcess As XmlElement

        If Not String.IsNullOrEmpty(DataBlock("9G806").ValueString) Then
            xmlContent.LoadXml(DataBlock("9G806").ValueString)

            For Each xmlProcess In xmlContent.GetElementsByTagName("Prozess")
                If Not String.IsNullOrEmpty(xmlProcess.InnerText) Then
                    colFollowingProcesses.Add(xmlProcess.InnerText)
                End If
            Next
        End If
    End Sub
#End Region

    <FieldID("9G000")>
    Public Property MarketingID As String
    <FieldID("9G623")>
    Public Property Zahlfirma As String
    <FieldID("9G633")>
    Public Property ProvTyp As String

    <FieldID("9G621")>
    Public Property Podukt As String

    <FieldID("9G629")>
    Public Property Tarif As String

    <FieldID("9G690")>
    Public Property Coupon As String

    <FieldID("9G800")>
    Public Property ValidFrom As Date

    <FieldID("9G801")>
    Public Property ValidUntil As Date

    <FieldID("9G802")>
    Public Property Limit As Integer

    <FieldID("9G803")>
    Public Property Berechnung As Double

    <FieldID("9G804")>
    Public Property Einheit As String
    <FieldID("9G805")>
    Public Property Erfolgsmeldung As String
    <FieldID("9G806")>
    Public Property Processdef As String

    ''' <summary>
    ''' Returns the live list, so caller edits do not reach Processdef until a later method calls
    ''' setProcessXML.
    ''' </summary>
    Public Function FollowingProcesses() As List(Of String)
        Return colFollowingProcesses
    End Function

    ''' <summary>
    ''' Duplicates are accepted.
    ''' </summary>
    Public Sub AddFollowingProcess(ByVal strProcess As String)
        colFollowingProcesses.Add(strProcess)

        setProcessXML()
    End Sub

    ''' <summary>
    ''' Only the first matching entry is removed; if none matches the list is unchanged, but the XML
    ''' is still rewritten.
    ''' </summary>
    Public Sub RemoveFollowingProcess(ByVal strProcess As String)
        colFollowingProcesses.Remove(strProcess)

        setProcessXML()
    End Sub

    Public Function GetProcessData() As DataTable
        ' IDs are joined with quote-comma-quote, each single quote doubled and null IDs turned
        ' into empty strings, so A and B'C give IN('A', 'B''C'). The constant Order of 1 is a
        ' placeholder overwritten below.
        Dim datProcesses As DataTable = DataBlock.DataEngine.GetDataTableFromQuery(String.Format("SELECT PZ_ID, PZ_Name, PZ_Description, [Order] = 1 from Agentur_PZ_Prozesse WHERE PZ_ID IN('{0}')", String.Join("', '", FollowingProcesses.Select(Function(p) If(p, "").Replace("'", "''")).ToArray())), True, Nothing, -1)

        For Each drProcessrow As DataRow In datProcesses.Rows()
            ' One-based list position; with list P2, P1 the P1 row gets Order 2.
            drProcessrow("Order") = colFollowingProcesses.IndexOf(drProcessrow("PZ_ID").ToString()) + 1
        Next

        Return datProcesses
    End Function

    ''' <summary>
    ''' Swaps with the predecessor; the first entry or an absent one (index -1) stays put.
    ''' </summary>
    Public Sub IndexProcessUp(ByVal strProcess As String)
        Dim i As Integer = colFollowingProcesses.IndexOf(strProcess)

        If (i > 0) Then
            colFollowingProcesses(i) = colFollowingProcesses(i - 1)
            colFollowingProcesses(i - 1) = strProcess
        End If

        setProcessXML()
    End Sub

    Public Sub IndexProcessDown(ByVal strProcess As String)
        Dim i As Integer = colFollowingProcesses.IndexOf(strProcess)

        ' The last entry or an absent one stays put.
        If (i >= 0 AndAlso i < colFollowingProcesses.Count - 1) Then
            colFollowingProcesses(i) = colFollowingProcesses(i + 1)
            colFollowingProcesses(i + 1) = strProcess
        End If
        setProcessXML()
    End Sub

    ''' <summary>
    ''' Reflects the list only after a setProcessXML call or as it was loaded.
    ''' </summary>
    Public Function getProcessXML() As String
        Return Processdef
    End Function

    ''' <summary>
    ''' Builds Prozesse with one Prozess per entry, so list X, Y gives &lt;Prozesse&gt;&lt;Prozess
    ''' ordinal="0"&gt;X&lt;/Prozess&gt;&lt;Prozess
    ''' ordinal="1"&gt;Y&lt;/Prozess&gt;&lt;/Prozesse&gt;.
    ''' </summary>
    Public Sub setProcessXML()
        Dim xmlProcessdef As New XmlDocument
        Dim xmlNodeProcessdef As XmlNode = xmlProcessdef.CreateElement("Prozesse")
        Dim xmlNodeProcess As XmlNode
        Dim xmlAttributeProcessOrdering As XmlAttribute

        For Each strProcess As String In colFollowingProcesses
            xmlNodeProcess = xmlProcessdef.CreateElement("Prozess")
            xmlAttributeProcessOrdering = xmlProcessdef.CreateAttribute("ordinal")
            ' IndexOf finds the first match, so repeated IDs all get the ordinal of their first
            ' occurrence.
            xmlAttributeProcessOrdering.Value = colFollowingProcesses.IndexOf(strProcess).ToString()
            xmlNodeProcess.Attributes.Append(xmlAttributeProcessOrdering)
            xmlNodeProcess.InnerText = strProcess
            xmlNodeProcessdef.AppendChild(xmlNodeProcess)
        Next

        xmlProcessdef.AppendChild(xmlNodeProcessdef)
        Processdef = xmlProcessdef.OuterXml
    End Sub

    ''' <summary>
    ''' Copies every field except those whose ID ends in 999 or 000 into a new EK row, keeping
    ''' characters from index 3 on and prefixing "71", so ID ABC123 becomes 71123.
    ''' </summary>
    Public Shared Function ConvertIntersentEventToCustomerEvent(oRow As clRowData, oDataBlock As clDataBlock) As clRowData
        Dim oNewRow As clRowData = oDataBlock.GetNewRowWithAutocounter(xtbl.EK.Table, Nothing)

        For Each col As mdFieldmap.FieldMap.Entry In oRow.Fields
            If Not col.FieldID.EndsWithAnyOf("999", "000") Then
                oNewRow.SetFieldData("71" & col.FieldID.Substring(3), oRow.FieldData(col.FieldID, Nothing), False)
            End If
        Next

        Return oNewRow
    End Function
    ''' <summary>
    ''' Same mapping as the customer variant, but the target row is created in the EB table.
    ''' </summary>
    Public Shared Function ConvertIntersentEventToBetreuerEvent(oRow As clRowData, oDataBlock As clDataBlock) As clRowData
        Dim oNewRow As clRowData = oDataBlock.GetNewRowWithAutocounter(xtbl.EB.Table, Nothing)

        For Each col As mdFieldmap.FieldMap.Entry In oRow.Fields
            If Not col.FieldID.EndsWithAnyOf("999", "000") Then
                oNewRow.SetFieldData("71" & col.FieldID.Substring(3), oRow.FieldData(col.FieldID, Nothing), False)
            End If
        Next

        Return oNewRow
    End Function


    ''' <summary>
    ''' Uses prefix "72" instead of "71", and afterwards sets the owner to the EK table default.
    ''' </summary>
    Friend Shared Function ConvertConctractEventToCustomerEvent(oRow As clRowData, oDataBlock As clDataBlock) As clRowData
        Dim oNewRow As clRowData = oDataBlock.GetNewRowWithAutocounter(xtbl.EK.Table, Nothing)

        For Each col As mdFieldmap.FieldMap.Entry In oRow.Fields
            If Not col.FieldID.EndsWithAnyOf("999", "000") Then
                oNewRow.SetFieldData("72" & col.FieldID.Substring(3), oRow.FieldData(col.FieldID, Nothing), False)
            End If
        Next
        oNewRow.Owner = xtbl.EK.Table.DefaultOwner()
        Return oNewRow
    End Function
End Class
