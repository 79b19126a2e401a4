' Maps a property record between database rows and the OpenData XML/JSON form. The
' UseCentralEvents database setting chooses between two storage models. In the central model every
' property lives in the 7M table, is linked to its target by key, table and owner fields, and
' stores its property name as an ID in 7M67N. In the old model the row lives in a per-target table
' (72, 71 or 70) and has a table-specific reference field. During import SetTableIDForImport has
' to run before GetSpecialFields, because the old model's flag field name is built from the table
' ID it sets.
Imports System.Runtime.Serialization
Imports System.Windows.Input
Imports System.Xaml
Imports System.Xml.Serialization
Imports eAgentur.api_TXTextControl
Imports eAgentur.Fakturierung
Imports eAgentur.Uebertragung.clS3QueryExtention
Imports eAgentur.xtbl.CV
Imports Newtonsoft.Json

Public Class clOpenDataProperty
    Inherits clOpenDataObject

    Sub New()
    End Sub

    Sub New(oSettings As clOpenDataSettings, oRow As clRowData)
        MyBase.New(oSettings, oRow)
    End Sub

    ''' <summary>
    ''' Defaults to the central table; SetTableId replaces it when an existing row is loaded, and
    ''' SetTableIDForImport replaces it in the old model.
    ''' </summary>
    Private mstrTableID As String = "7M"
    Public Overrides ReadOnly Property TableID As String
        Get
            Return mstrTableID
        End Get
    End Property


    <XmlElement(ElementName:="date")>
    <JsonProperty("date")>
    <FieldIDs("72903", "71903", "70903", "7M903")>
    Public Property [Date] As Date

    <XmlElement(ElementName:="property")>
    <JsonProperty("property")>
    <FieldIDs("72802", "71802", "70802")>
    Public Property [Property] As String

    <XmlElement(ElementName:="public")>
    <JsonProperty("public")>
    <FieldIDs("72804", "71804", "70804")>
    Public Property [Public] As Boolean

    ''' <summary>
    ''' DefaultValueHandling.Include keeps an unset date in the JSON output, which is written
    ''' through the date-only converter.
    ''' </summary>
    <XmlElement(ElementName:="validfrom", DataType:="date")>
    <JsonProperty("validfrom", DefaultValueHandling:=DefaultValueHandling.Include)>
    <JsonConverter(GetType(clOpenDataDateConverter))>
    <DataMember(EmitDefaultValue:=False)>
    <FieldIDs("72002", "71002", "70002", "7M805")>
    Public Property ValidFrom As Date

    <XmlElement(ElementName:="validuntil", DataType:="date")>
    <JsonProperty("validuntil", DefaultValueHandling:=DefaultValueHandling.Include)>
    <JsonConverter(GetType(clOpenDataDateConverter))>
    <DataMember(EmitDefaultValue:=False)>
    <FieldIDs("72003", "71003", "70003", "7M806")>
    Public Property ValidTo As Date

    <XmlElement(ElementName:="comment")>
    <JsonProperty("comment")>
    <FieldIDs("72006", "71006", "70006", "7M804")>
    Public Property Comment As String

    <XmlElement(ElementName:="xpectofield")>
    <JsonProperty("xpectofields")>
    Public Overrides Property MimevelFields As clMimevelField()
        Get
            Return MyBase.MimevelFields()
        End Get
        Set(value As clMimevelField())
            MyBase.MimevelFields = value
        End Set
    End Property

    <JsonProperty("customfields")>
    <XmlElement(ElementName:="customfield")>
    Public Overrides Property CustomFields As clCustomField()
        Get
            Return MyBase.CustomFields()
        End Get
        Set(value As clCustomField())
            MyBase.CustomFields = value
        End Set
    End Property

    <JsonIgnore>
    <XmlIgnore>
    Public Property RealFileName As String


    ''' <summary>
    ''' Keeps the table ID of the loaded row, so later field names built from TableID refer to the
    ''' same table.
    ''' </summary>
    Protected Overrides Sub SetTableId(oIdentifier As clRowIdentifier)
        MyBase.SetTableId(oIdentifier)

        mstrTableID = oIdentifier.TableID
    End Sub

    ''' <summary>
    ''' Only the central model stores the property as an ID in 7M67N; it is translated back to the
    ''' name for export.
    ''' </summary>
    Protected Overrides Sub SetSpecialFields(oSettings As eAgentur.clOpenDataSettings, oRow As clRowData)
        If Settings.DBProps.UseCentralEvents.Value Then
            [Property] = clProperty.GetPropertyNameByPropertyID(oSettings.DataBlock, oRow.FieldData("7M67N").ValueString)
        End If
    End Sub

    ''' <summary>
    ''' TableID must be set before saving
    ''' </summary>
    Protected Overrides Sub SetTableIDForImport(riTarget As clRowIdentifier)
        ' Maps the target's table to the old model's property table: B0 and 10 go to 72, 50 to 71,
        ' and 20 to 70; any other target is rejected. In the central model the table ID is left as
        ' it is.
        If Not Settings.DBProps.UseCentralEvents.Value Then
            Select Case riTarget.TableID
                Case "B0"
                    mstrTableID = "72"

                Case "50"
                    mstrTableID = "71"

                Case "10"
                    mstrTableID = "72"

                Case "20"
                    mstrTableID = "70"

                Case Else
                    Throw New clOpenDataException(_TF("Set Referenz Property altes Ereignismodell, Target hat falsche Tabelle"))
            End Select
        End If
    End Sub

    Protected Overrides Function GetSpecialFields(oSettings As clOpenDataSettings, Optional riTarget As clRowIdentifier = Nothing) As List(Of clRowData.clFieldData)
        Dim colRes As List(Of clRowData.clFieldData) = MyBase.GetSpecialFields(oSettings, riTarget)
        ' With a target in the central model, the name is resolved to an ID for the target's
        ' table. Otherwise a flag field named from TableID is set; for example, target 20 in the
        ' old model gives 70801.
        If Settings.DBProps.UseCentralEvents.Value AndAlso riTarget IsNot Nothing Then
            colRes.Add(New clRowData.clFieldData("7M67N", clProperty.GetPropertyIDByPropertyName(oSettings.DataBlock, [Property], riTarget.TableID, True)))
        Else
            colRes.Add(New clRowData.clFieldData(TableID & "801", True))
        End If

        Return colRes
    End Function

    Shared Function GetOpendataPropertiesForTarget(oSettings As clOpenDataSettings, oTarget As clRowIdentifier) As List(Of clOpenDataProperty)
        Dim colRes As New List(Of clOpenDataProperty)

        ' The old model yields an empty list, as does excluding 7M from export.
        If Settings.DBProps.UseCentralEvents.Value _
                AndAlso Not oSettings.ExcludeFields.Contains("7M") Then

            Dim sqlQuery As New clSQLQueryNew(xtbl.PJ.Table, enSqlFlags.None)
            sqlQuery.Fields.AddRange(xtbl.PJ.Table.Fields)

            ' Matches the target by key, owner and table, using the same fields that SetReferences
            ' fills.
            sqlQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oTarget, "7M801", "7M802", "7M800"))

            For Each row In sqlQuery.GetHierarchicalRowDataList(oSettings.DataBlock)
                ' Rows lacking the required fields per MetaInfo are skipped.
                If CheckRowForRequiredFields(row, oSettings.MetaInfo) Then
                    colRes.Add(New clOpenDataProperty(oSettings, row))
                End If
            Next
        End If

        Return colRes
    End Function
    Protected Overrides Function GetOwner(oSettings As eAgentur.clOpenDataSettings, Optional riTarget As clRowIdentifier = Nothing) As String
        ' Only contract targets (20) in the old model take the target's owner. If that owner
        ' appears as an alias value in ProductExportAliases, it is translated back to its key.
        ' Every other case uses the PJ table's default owner.
        If Not Settings.DBProps.UseCentralEvents.Value AndAlso riTarget IsNot Nothing Then
            Select Case riTarget.TableID
                Case "20"
                    Dim strOwner As String = riTarget.Owner
                    If oSettings.ProductExportAliases.ContainsValue(strOwner) Then
                        Return oSettings.ProductExportAliases.GetKeyByValue(strOwner)
                    Else
                        Return strOwner
                    End If
            End Select
        End If

        Return xtbl.PJ.Table.DefaultOwner
    End Function


    Protected Overrides Sub SetReferences(oSettings As eAgentur.clOpenDataSettings, ByRef oRow As clRowData, Optional riTarget As clRowIdentifier = Nothing, Optional strOpendataUser As String = Nothing)

        If riTarget Is Nothing Then
            Throw New clOpenDataException(_T(""))
        End If

        ' In the central model the link consists of three fields: key, table and owner. In the old
        ' model only the key goes into the reference field of the matching per-target table; the
        ' accepted tables match those in SetTableIDForImport.
        If Settings.DBProps.UseCentralEvents.Value Then
            oRow.SetFieldData("7M801", riTarget.Key, False)
            oRow.SetFieldData("7M800", riTarget.TableID, False)
            oRow.SetFieldData("7M802", riTarget.Owner, False)
        Else
            Select Case riTarget.TableID
                Case "B0"
                    oRow.SetFieldData("726B0", riTarget.Key, False)
                Case "50"
                    oRow.SetFieldData("71650", riTarget.Key, False)
                Case "10"
                    oRow.SetFieldData("72610", riTarget.Key, False)
                Case "20"
                    oRow.SetFieldData("70620", riTarget.Key, False)
                Case Else
                    Throw New clOpenDataException(_TF("Set Referenz Property altes Ereignismodell, Target hat falsche Tabelle"))
            End Select
        End If

    End Sub

End Class
