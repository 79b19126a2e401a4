' Moves data between the application's rows and an external OpenData exchange: it checks rows for
' required fields, serializes customer, contract, affiliate and compliance lists to XML or JSON,
' maps external keys back to local rows, stores received files and sets up API users. Exports go
' through ExportDataRaw, which picks a list type from the table of the first key and serializes it
' with SerializeToXML or SerializeToJson. It then writes an interface relation for each exported
' entry recorded in the settings' meta info. Imports resolve references with
' GetPrimaryKeyForOpenDataReference. The owner name read by GetOpenDataOwner is the one that
' CreateOpenDataWebUser and CreateOpenDataLiveUser write. GetFileRow and SaveOpenDataFile use the
' same file field conventions: 7Q801 when central events are on, otherwise the CRM table id
' followed by 007.
Imports System.IO
Imports System.IO.Compression
Imports System.ServiceModel
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports eAgentur.xtbl
Imports eAgentur.Extensions
Imports Microsoft.Extensions.Logging.Abstractions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports SkiaSharp
Imports mimevel.apiclient
Imports mimevel.interfaces

Public Module mdOpenData

    Public Const OpenDataOpenAPIAuth As String = "OpenDataOpenAPI"
    Public ReadOnly Property OpenDataIconName As String
        Get
            Return mdGlobals.SoftwareIconName
        End Get
    End Property

    ''' <summary>
    ''' Entity kinds that GetTableIdForType maps to table ids "10", "20", "50" and "14".
    ''' </summary>
    Public Enum OpenDataBaseEntity
        affiliate
        customer
        contract
        compliance
    End Enum

    Public Enum enOpenDataContractState
        created
        registered
        signed
        compliant
        refused
        accepted
        canceled
        payed
        ordered
        active
        refunded
        transferred
    End Enum

    Public Enum enOpenDataPaymentReceiveType
        deposit
        fee
    End Enum

    ''' <summary>
    ''' Chooses the login test path in TestOpenDataUserLogin. OpenDataUser has no case there and
    ''' gets an empty string back.
    ''' </summary>
    Public Enum enOpenDataUserType
        OldMWAPIUser
        OpenDataWebLoginUser
        OpenDataUser
    End Enum

    ''' <summary>
    ''' Returns False and records the gaps in oMetaInfo when a required field of the row is empty.
    ''' Each entry in the required list is a set of alternatives split by "|", and each alternative
    ''' is a set of fields split by "+" that must all be set. For example, "14610|14620+14720"
    ''' passes if 14610 is set, or if both 14620 and 14720 are set. If neither holds, all three ids
    ''' are reported as missing.
    ''' </summary>
    Public Function CheckRowForRequiredFields(rdTest As clRowData, ByRef oMetaInfo As clOpenDataMetaInfo, Optional arrCheckingFields As String() = Nothing) As Boolean
        Dim arrRequiredFieldIds As String() = Nothing
        ' The default requirements come from the row's table id. Unknown tables, and tables "10"
        ' and "80", require nothing, so such rows pass unless arrCheckingFields is given.
        Select Case rdTest.TableID
            Case "10"
                arrRequiredFieldIds = {}
            Case "15"
                arrRequiredFieldIds = {"15800"}
            Case "19"
                arrRequiredFieldIds = {"19800"}
            Case "20"
                arrRequiredFieldIds = {"20000", "20006", "20021", "20650"}
            Case "80"
                arrRequiredFieldIds = {}
            ' For tables 70, 71 and 72, the boolean field ending in 801 switches to a different
            ' set of required fields: the 802 and 804 fields replace the 002, 804 and 809 fields.
            Case "70"
                If Not rdTest.FieldData("70801").ValueBoolean Then
                    arrRequiredFieldIds = {"70002", "70804", "70809"}
                Else
                    arrRequiredFieldIds = {"70802", "70804"}
                End If
            Case "71"
                If Not rdTest.FieldData("71801").ValueBoolean Then
                    arrRequiredFieldIds = {"71002", "71804", "71809"}
                Else
                    arrRequiredFieldIds = {"71802", "71804"}
                End If
            Case "72"
                If Not rdTest.FieldData("72801").ValueBoolean Then
                    arrRequiredFieldIds = {"72002", "72804", "72809"}
                Else
                    arrRequiredFieldIds = {"72802", "72804"}
                End If
            Case "7K"
                arrRequiredFieldIds = {"7K806", "7K808"}
            Case "7Q"
                arrRequiredFieldIds = {"7Q806", "7Q808"}
            Case "7M"
                arrRequiredFieldIds = {"7M67N", "7M800"}
            Case "B0"
                If Not rdTest.FieldData("B0870").Empty Then
                    arrRequiredFieldIds = {"B0891", "B0870", "B0807", "B0808", "B0809", "B0810"}
                Else
                    arrRequiredFieldIds = {"B0891", "B0802", "B0804", "B0805", "B0807", "B0808", "B0809", "B0810"}
                End If
            ' Starts from four fields and then adjusts them by B2807. When it is 1, the last two
            ' entries are overwritten, which gives {B2800, B2806, B2000, B2805}. When it is 2, the
            ' list becomes {B2800, B2805, B2809}. Any other value keeps the base list.
            Case "B2"
                arrRequiredFieldIds = {"B2800", "B2806", "B2809", "B2802"}
                If rdTest.FieldData("B2807").ValueInteger = 1 Then
                    arrRequiredFieldIds(arrRequiredFieldIds.Length - 1) = "B2805"
                    arrRequiredFieldIds(arrRequiredFieldIds.Length - 2) = "B2000"
                ElseIf rdTest.FieldData("B2807").ValueInteger = 2 Then
                    arrRequiredFieldIds = {"B2800", "B2805", "B2809"}
                End If
            Case "B3"
                arrRequiredFieldIds = {"B3800", "B3801", "B3803", "B3804", "B3809"}
            Case "14"
                arrRequiredFieldIds = {"14610|14620+14720", "14800", "14801", "14802", "14804|14805"}
            Case Else
                arrRequiredFieldIds = {}
        End Select

        ' A caller-supplied list fully replaces the table defaults instead of adding to them.
        If arrCheckingFields IsNot Nothing Then
            arrRequiredFieldIds = arrCheckingFields
        End If
        Dim arrMissingFields As New List(Of String)

        ' An entry counts as satisfied as soon as one of its "+" groups has no empty field. The
        ' OrElse keeps that result once it is True.
        For Each strFieldsToCheck As String In arrRequiredFieldIds
            Dim bFieldsAreSet As Boolean = False
            For Each strOrFields In strFieldsToCheck.Split("|")
                Dim bAndFieldsAreSet As Boolean = True
                For Each strAndFields In strOrFields.Split("+")
                    If rdTest.FieldData(strAndFields).Empty Then
                        bAndFieldsAreSet = False
                    End If
                Next
                bFieldsAreSet = bFieldsAreSet OrElse bAndFieldsAreSet
            Next
            ' When an entry fails, every id in all of its alternatives is listed, so the message
            ' shows each way the requirement could have been met.
            If Not bFieldsAreSet Then
                strFieldsToCheck.Split("|").ToList.ForEach(Sub(strFieldIds As String)
                                                               strFieldIds.Split("+").ToList.ForEach(Sub(strFieldId As String)
                                                                                                         arrMissingFields.Add(strFieldId)
                                                                                                     End Sub)
                                                           End Sub)
            End If
        Next
        If arrMissingFields.Count > 0 Then
            ' Missing fields for one row are merged across calls. Except adds only ids not already
            ' recorded, so repeated checks do not create duplicates. A first failure stores this
            ' call's list object directly.
            If oMetaInfo.MissingFields.ContainsKey(rdTest.Identifier) Then
                oMetaInfo.MissingFields(rdTest.Identifier).AddRange(arrMissingFields.Except(oMetaInfo.MissingFields(rdTest.Identifier)))
            Else
                oMetaInfo.MissingFields.Add(rdTest.Identifier, arrMissingFields)
            End If

            ' The error text lists every field missing in this call, including ones already
            ' recorded by earlier calls. Each id is looked up in FieldMap for its friendly name.
            Dim strError As String = "Fehlende Felder:" & vbNewLine
            For Each strFieldId As String In arrMissingFields
                strError &= String.Format("Feld {1} mit FieldId {0} ist nicht gesetzt", strFieldId, FieldMap(strFieldId).FriendlyName) & vbNewLine
            Next
            oMetaInfo.Errors.Add(strError)

            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Drops every field that the settings list in ExcludeFields from the row. Fields the row does
    ''' not contain are skipped, and Nothing settings leave the row unchanged.
    ''' </summary>
    Public Sub RemoveExcludedFieldsFromRow(oSettings As clOpenDataSettings, ByRef oRow As clRowData)
        If oSettings IsNot Nothing Then
            For Each strFieldId As String In oSettings.ExcludeFields
                If oRow.ContainsField(strFieldId) Then
                    oRow.RemoveField(FieldMap(strFieldId))
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Dispatches on the runtime type so the generic overload builds its serializer for the
    ''' concrete list class and not for Object. Any other object gives an empty string.
    ''' </summary>
    Public Function SerializeToXML(oObject As Object) As String
        If TypeOf oObject Is clOpenDataCustomersList Then
            Return SerializeToXML(Of clOpenDataCustomersList)(DirectCast(oObject, clOpenDataCustomersList))
        ElseIf TypeOf oObject Is clOpenDataContractsList Then
            Return SerializeToXML(Of clOpenDataContractsList)(DirectCast(oObject, clOpenDataContractsList))
        ElseIf TypeOf oObject Is clOpenDataAffiliatesList Then
            Return SerializeToXML(Of clOpenDataAffiliatesList)(DirectCast(oObject, clOpenDataAffiliatesList))
        ElseIf TypeOf oObject Is clOpenDataCompliancesList Then
            Return SerializeToXML(Of clOpenDataCompliancesList)(DirectCast(oObject, clOpenDataCompliancesList))
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Writes the object as indented XML with the namespace that fits its type as the default
    ''' namespace. Single objects and their list types share the same namespace string. Any other
    ''' type gets an empty namespace.
    ''' </summary>
    Public Function SerializeToXML(Of t)(oObject As t) As String
        Dim strXMLSchema As String = ""

        If TypeOf oObject Is clOpenDataCustomer OrElse TypeOf oObject Is clOpenDataCustomersList Then
            strXMLSchema = "https://mimevel.com/opendata/schemas/investments/v2"
        ElseIf TypeOf oObject Is clOpenDataContract OrElse TypeOf oObject Is clOpenDataContractsList Then
            strXMLSchema = "https://mimevel.com/opendata/schemas/investments/v2"
        ElseIf TypeOf oObject Is clOpenDataAffiliate OrElse TypeOf oObject Is clOpenDataAffiliatesList Then
            strXMLSchema = "https://mimevel.com/opendata/schemas/affiliates/v2"
        ElseIf TypeOf oObject Is clOpenDataCompliance OrElse TypeOf oObject Is clOpenDataCompliancesList Then
            strXMLSchema = "https://mimevel.com/opendata/schemas/compliances/v1"
        End If

        Dim xmlWSet As New XmlWriterSettings
        xmlWSet.Encoding = Text.Encoding.GetEncoding("utf-8")

        ' The declaration is turned off here and written by hand below, so the output can carry
        ' standalone="no", which the writer's own declaration does not write.
        xmlWSet.OmitXmlDeclaration = True
        xmlWSet.Indent = True

        Using oMem = New MemoryStream
            Using xmlW = XmlWriter.Create(oMem, xmlWSet)
                Dim n = New XmlSerializerNamespaces
                n.Add(String.Empty, strXMLSchema)

                xmlW.WriteProcessingInstruction("xml", "version=""1.0"" encoding=""utf-8"" standalone=""no""")
                ' The namespaces object maps the empty prefix to the schema, so elements are
                ' written unprefixed in that default namespace.
                GetSerializer(Of t)(strXMLSchema).Serialize(xmlW, oObject, n)

                ' Substring(1) drops the first decoded character, the byte-order mark written by
                ' the UTF-8 writer. The regex then removes each element whose whole text is the
                ' minimum DateTime value, together with the whitespace before it. That way unset
                ' dates do not appear. Because "." does not match line breaks, only single-line
                ' elements are removed.
                Return xmlWSet.Encoding.GetString(oMem.ToArray).Trim().Substring(1).RegexReplace("\s*\<.*\>0001-01-01\<.*\>", "")
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Serializers built with a default namespace are costly to create, so they are kept once per
    ''' type and schema for the whole process.
    ''' </summary>
    Private gmXmlSerializersCache As New Dictionary(Of String, XmlSerializer)
    ''' <summary>
    ''' The key joins the type's full name and the schema, so the same type under two namespaces
    ''' gets two entries. The lock lets concurrent exports share the dictionary.
    ''' </summary>
    Private Function GetSerializer(Of T)(strSchema As String) As XmlSerializer
        Dim strKey As String = GetType(T).FullName & "|" & strSchema
        SyncLock gmXmlSerializersCache
            If Not gmXmlSerializersCache.ContainsKey(strKey) Then
                gmXmlSerializersCache.Add(strKey, New XmlSerializer(GetType(T), strSchema))
            End If
            Return gmXmlSerializersCache(strKey)
        End SyncLock
    End Function

    ''' <summary>
    ''' Uses the cache entry with an empty schema, which is separate from the entries that
    ''' SerializeToXML uses with a namespace.
    ''' </summary>
    Public Function DeSerializeFromXML(Of t)(strOpenDataXML As String) As t
        Return GetSerializer(Of t)("").Deserialize(New MemoryStream(Text.Encoding.UTF8.GetBytes(strOpenDataXML)))
    End Function

    ''' <summary>
    ''' Built on the first JSON export and reused afterwards. Null properties are left out, and
    ''' dates use a fixed pattern.
    ''' </summary>
    Private gJSONSerializerSettings As JsonSerializerSettings
    Public Function SerializeToJson(oOpenDataObject As Object) As String
        If gJSONSerializerSettings Is Nothing Then
            gJSONSerializerSettings = New JsonSerializerSettings
            gJSONSerializerSettings.NullValueHandling = NullValueHandling.Ignore
            gJSONSerializerSettings.DateFormatString = "yyyy-MM-dd'T'HH:mm:ssZ"
        End If
        Return JsonConvert.SerializeObject(oOpenDataObject, Newtonsoft.Json.Formatting.Indented, gJSONSerializerSettings)
    End Function

    ''' <summary>
    ''' Uses the same null handling and date pattern as SerializeToJson so exported documents read
    ''' back the same way. A fresh settings object is built on each call.
    ''' </summary>
    Public Function DeSerializeFromJson(Of t)(strOpenDataJson As String) As t
        Dim oSerializerSettings As New JsonSerializerSettings

        oSerializerSettings.NullValueHandling = NullValueHandling.Ignore
        oSerializerSettings.DateFormatString = "yyyy-MM-dd'T'HH:mm:ssZ"

        Return JsonConvert.DeserializeObject(Of t)(strOpenDataJson, oSerializerSettings)
    End Function

    ''' <summary>
    ''' Runs the XML validator. On a clScriptException it joins the messages of all reported errors
    ''' with line breaks into strErrors and returns False. Other exceptions reach the caller.
    ''' </summary>
    Public Function CheckXML(oDataBlock As clDataBlock, strXML As String, Optional ByRef strErrors As String = Nothing) As Boolean
        Dim orig As New clOpenDataXMLValidator()

        Try
            orig.ValidateCode(oDataBlock, strXML)
        Catch ex As clScriptException
            Dim strErrorList As New List(Of String)
            ex.Errors.ToList().ForEach(Sub(oError As clErrorInformation) strErrorList.Add(oError.Message))
            strErrors = String.Join(vbNewLine, strErrorList.ToArray)
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Wraps the single key in a list so both overloads share one export path.
    ''' </summary>
    Public Function ExportDataRaw(oSettings As clOpenDataSettings, oKey As clRowIdentifier, Optional oFormat As clOpenDataSettings.enOpendataExportFormat? = Nothing) As String
        Return ExportDataRaw(oSettings, New List(Of clRowIdentifier)({oKey}), oFormat)
    End Function

    ''' <summary>
    ''' Exports the rows for the given keys in the requested format, or in the settings' format when
    ''' none is given. It then stamps an interface relation for each entry in the meta info's
    ''' exported data.
    ''' </summary>
    Public Function ExportDataRaw(oSettings As clOpenDataSettings, colKeys As List(Of clRowIdentifier), Optional oFormat As clOpenDataSettings.enOpendataExportFormat? = Nothing) As String

        Dim oExportObject As Object = Nothing

        ' The list type is chosen from the first key alone, so all keys are expected to come from
        ' the same table. An empty list, or a table other than 10, 20, 50 or 14, gives no export
        ' object, and the result is an empty string.
        If colKeys.Count > 0 Then
            If colKeys.First.TableID = "10" Then
                oExportObject = New clOpenDataCustomersList(oSettings, colKeys.ToArray)
            ElseIf colKeys.First.TableID = "20" Then
                oExportObject = New clOpenDataContractsList(oSettings, colKeys.ToArray)
            ElseIf colKeys.First.TableID = "50" Then
                oExportObject = New clOpenDataAffiliatesList(oSettings, colKeys.ToArray)
            ElseIf colKeys.First.TableID = "14" Then
                oExportObject = New clOpenDataCompliancesList(oSettings, colKeys.ToArray)
            End If
        End If

        If oFormat Is Nothing Then
            oFormat = oSettings.ExportFormat
        End If
        Dim strResult As String = ""
        If oExportObject IsNot Nothing Then
            ' The format is only checked when there is something to export, so a wrong format with
            ' no export object does not throw.
            If oFormat = clOpenDataSettings.enOpendataExportFormat.XML Then
                strResult = SerializeToXML(oExportObject)
            ElseIf oFormat = clOpenDataSettings.enOpendataExportFormat.JSON Then
                strResult = SerializeToJson(oExportObject)
            Else
                Throw New clOpenDataExternalException(_TF("Falsches Exportformat :{0}", oFormat))
            End If
        End If

        ' This runs even when nothing was serialized in this call. Each entry writes its submitted
        ' id and the current time to the relation for the OpenData interface and owner.
        For Each oEntry As KeyValuePair(Of clRowIdentifier, String) In oSettings.MetaInfo.ExporedData
            Dim oRel = clInterfaceRelation.SetRelation(oSettings.DataBlock, oEntry.Key, "OpenData", oSettings.OpendataOwner)
            oRel.SubmittedId = oEntry.Value
            oRel.Submitted = DateTime.Now
            oRel.Save(oSettings.DataBlock)
        Next

        Return strResult
    End Function

    ''' <summary>
    ''' Role types 0, 1, 2, 3 and 9 count as main persons; all others do not.
    ''' </summary>
    Public Function IsOpenDataMainPerson(nRoleType As Integer) As Boolean
        Return nRoleType = 0 OrElse nRoleType = 1 OrElse nRoleType = 2 OrElse nRoleType = 3 OrElse nRoleType = 9
    End Function

    ''' <summary>
    ''' Only role types 50, 51, 52, 60, 70, 71, 72 and 73 are accepted.
    ''' </summary>
    Public Function IsOpenDataPersonRoleType(nRoleType As Integer) As Boolean
        Return nRoleType = 50 OrElse nRoleType = 51 OrElse nRoleType = 52 OrElse nRoleType = 60 OrElse nRoleType = 70 OrElse nRoleType = 71 OrElse nRoleType = 72 OrElse nRoleType = 73
    End Function

    ''' <summary>
    ''' The Else branch is hit only by values outside the four members. It turns them into an
    ''' exception instead of a Nothing table id.
    ''' </summary>
    Public Function GetTableIdForType(type As OpenDataBaseEntity) As String
        Select Case type
            Case OpenDataBaseEntity.customer : Return "10"
            Case OpenDataBaseEntity.contract : Return "20"
            Case OpenDataBaseEntity.affiliate : Return "50"
            Case OpenDataBaseEntity.compliance : Return "14"
            Case Else : Throw New mimevel.common.Exceptions.MimevelException("No file name for unsupported type : " & type.ToString)
        End Select
    End Function

    ''' <summary>
    ''' Reads the owner from the UP row for the logged-on user whose 9I800 is "OpenDataOwner", the
    ''' same pair of fields that the user creation methods write. Throws when no such row exists.
    ''' </summary>
    Public Function GetOpenDataOwner() As String
        Dim qOD As New clSQLQueryNew(eAgentur.xtbl.UP.Table, enSqlFlags.None)
        qOD.Fields.Add("9I801")
        qOD.Where.AddSimplePart("9I698", SessionInfo.User.LogonUserID)
        qOD.Where.AddSimplePart("9I800", "OpenDataOwner")
        Dim strOpenDataOwner As String = SessionInfo.DataBlock.GetDataEngine.GetStrFromQuery(qOD)
        If IsEmpty(strOpenDataOwner) Then Throw New clOpenDataException("no OpenDataPartner configured")
        Return strOpenDataOwner
    End Function

    ''' <summary>
    ''' Resolves an external key to a local row in three steps, using the first that succeeds: the
    ''' key read directly as a row id, then an interface relation for the external id, then a lookup
    ''' of the owner-prefixed key. Returns Nothing when all three fail.
    ''' </summary>
    Public Function GetPrimaryKeyForOpenDataReference(key As String, strTableId As String, strOpenDataOwner As String) As clRowIdentifier

        Dim target As clRowIdentifier = ParseOpenDataKey(key)
        If target IsNot Nothing Then Return target
        ' Reached only when the key is not already a valid local row id.
        Dim oRelation = clInterfaceRelation.GetRelationForExtId(SessionInfo.DataBlock, key, "OpenData", strOpenDataOwner, strTableId)

        If oRelation IsNot Nothing AndAlso IsValidIdentifier(oRelation.Target) Then
            Return oRelation.Target
        Else
            ' Looks for the row whose <table>912 field holds owner & "+" & key and that belongs to
            ' the logged-on user. For table "20", owner "X" and key "abc", it searches 20912 =
            ' "X+abc". The identifier is built from the <table>000 and <table>999 columns.
            Dim oQryTarget As New clSQLQueryNew(TableMap(strTableId), enSqlFlags.None)
            oQryTarget.Fields.AddRange(New String() {strTableId & "000", strTableId & "999"})
            oQryTarget.Where.AddSimplePart(strTableId & "912", strOpenDataOwner & "+" & key)
            oQryTarget.Where.AddSimplePart(strTableId & "904", SessionInfo.User.LogonUserID)

            Dim rd As clRowData = oQryTarget.GetFirstRowData(SessionInfo.DataBlock)

            If rd IsNot Nothing Then
                Return New clRowIdentifier(rd.RawData(0), rd.RawData(1), strTableId)
            Else
                Return Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Creates or updates the portal login of an imported customer or other target. It does so only
    ''' when table 45 exists, a password is given and the settings allow importing login
    ''' credentials.
    ''' </summary>
    Friend Sub CreateWebLoginForTarget(oDataBlock As clDataBlock, oSettings As clOpenDataSettings, riTarget As clRowIdentifier, strPWD As String, strUserId As String, oTarget As clOpenDataObject, rdAddress As clRowData)
        If TableMap.ContainsKey("45") AndAlso Not IsEmpty(strPWD) AndAlso oSettings.ImportPortalLoginCredentials Then
            Dim strField As String
            Dim strWebLogin As String
            Dim strWebPassword As String = strPWD

            ' Only passwords that already carry a hash marker are accepted, so they can be stored
            ' as they are.
            If Not strWebPassword.StartsWithAnyOf("$BCRYPT", "$MD5") Then
                Throw New clOpenDataExternalException("password does not start start with one of the allowed passwordhashmarkers ($BCRYPT, $MD5)")
            End If

            ' Table "10" uses the customer web login field setting and every other table the carer
            ' one. Nothing is written unless that setting is "weblogin".
            strWebLogin = If(riTarget.TableID = "10", Settings.DBProps.CustomerWebLoginField.Value, Settings.DBProps.CarerWebLoginField.Value)
            If Not strWebLogin = "weblogin" Then
                Exit Sub
            End If

            ' Looks for a login of this target whose 45810 is empty or null, and creates a new row
            ' if none is found.
            Dim qWebLogin = New clSQLQueryNew(eAgentur.xtbl.WL.Table, enSqlFlags.None)
            qWebLogin.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("45810"))
            qWebLogin.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(riTarget, "45807", "45999", "45803"))
            Dim rdLogin As clRowData = qWebLogin.GetFirstRowData(oDataBlock)

            If rdLogin Is Nothing Then
                rdLogin = oDataBlock.GetNewRowWithAutocounter(eAgentur.xtbl.WL.Table)
                rdLogin.SetFieldData("45807", riTarget.Key)
                rdLogin.SetFieldData("45803", riTarget.TableID)
            End If

            ' The modified timestamp is needed for the freshness check below, so a target without
            ' it is rejected before anything is saved.
            If Not oTarget.ModifiedNullable.HasValue Then
                Throw New clOpenDataExternalException("missing modified field for " & riTarget.Table.Entity & " " & oTarget.Key)
            End If

            If rdLogin IsNot Nothing Then
                ' An existing login row is overwritten only if its Created value is earlier than
                ' the target's Modified value. A comparison with no value counts as not earlier
                ' and skips the update.
                If rdLogin.ContainsField("45903") Then
                    If Not (rdLogin.Created < oTarget.Modified).GetValueOrDefault() Then Exit Sub
                End If

                ' An explicit user id wins. Otherwise the login name comes from B0821 of the
                ' address for customers (table "10") and from B0822 for other targets.
                strField = If(riTarget.TableID = "10", "B0821", "B0822")
                Dim webLoginUserName As String = If(IsNotEmpty(strUserId), strUserId, rdAddress.FieldData(strField).ValueString)

                rdLogin.SetFieldData("456B0", rdAddress.Key)
                rdLogin.SetFieldData("45807", riTarget.Key)
                rdLogin.SetFieldData("45803", riTarget.TableID)
                rdLogin.SetFieldData("45804", webLoginUserName)
                If Not strWebPassword.StartsWithAnyOf("$BCRYPT", "$MD5") Then
                    strWebPassword = EncryptPassword(strWebPassword)
                End If
                rdLogin.SetFieldData("45805", strWebPassword)
                If FieldMap.ContainsKey("45802") Then
                    rdLogin.SetFieldData("45802", rdAddress.FieldData(strField).ValueString)
                End If

                ' The language comes from the address's B0606 when that field exists in the
                ' schema, otherwise it is "de".
                If FieldMap.ContainsKey("45606") Then
                    If FieldMap.ContainsKey("B0606") Then
                        rdLogin.SetFieldData("45606", rdAddress.FieldData("B0606").ValueString)
                    Else
                        rdLogin.SetFieldData("45606", "de")
                    End If
                End If

                rdLogin.Save(oDataBlock)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads a key as a local row id. Keys with more than three "+"-separated parts are rejected
    ''' without parsing. Any parse error is swallowed and gives Nothing.
    ''' </summary>
    Public Function ParseOpenDataKey(key As String) As clRowIdentifier
        Try
            If key.Split("+").Length > 3 Then Return Nothing
            Dim target As clRowIdentifier = clRowIdentifier.DeSerializeWebFullID(key)
            If IsValidIdentifier(target) Then Return target
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the row that should hold an event's file, with the id of its file field. The entity
    ''' key must resolve to a local row, otherwise it throws. With central events, that row serves
    ''' only as an existence check.
    ''' </summary>
    Public Function GetFileRow(entity As OpenDataBaseEntity, entityKey As String, eventKey As String) As Tuple(Of clRowData, String)
        Dim oSettings As New clOpenDataSettings(SessionInfo.DataBlock, GetOpenDataOwner())
        Dim target As clRowIdentifier = GetPrimaryKeyForOpenDataReference(entityKey, GetTableIdForType(entity), oSettings.OpendataOwner)
        If target Is Nothing Then Throw New clOpenDataExternalException("Target key not found in database.")
        If Settings.DBProps.UseCentralEvents.Value Then
            Return GetFileRowForCentralEvents(eventKey, oSettings)
        Else
            Return GetFileRowDefault(target, eventKey, oSettings)
        End If

    End Function

    ''' <summary>
    ''' Resolves the event in table 7K and its file state row in table 7Q from the two keys returned
    ''' by GetEventKeys. A missing event throws.
    ''' </summary>
    Private Function GetFileRowForCentralEvents(strEventKey As String, oSettings As clOpenDataSettings) As Tuple(Of clRowData, String)
        Dim eventKeys = clOpenDataEvent.GetEventKeys(oSettings, strEventKey)

        Dim eventTarget As clRowIdentifier = GetPrimaryKeyForOpenDataReference(eventKeys.Item1, "7K", oSettings.OpendataOwner)
        If eventTarget Is Nothing Then Throw New clOpenDataExternalException("Event does not exist.")

        Dim stateTarget As clRowIdentifier = GetPrimaryKeyForOpenDataReference(eventKeys.Item2, "7Q", oSettings.OpendataOwner)

        Dim rdState As clRowData = Nothing
        ' A 7Q row with 7Q809 set was replaced by SaveOpenDataFile. In that case, or when no state
        ' row resolves, the first row under the event with 7Q809 False is used.
        If stateTarget Is Nothing OrElse stateTarget.GetRow(SessionInfo.DataBlock).FieldData("7Q809").ValueBoolean Then
            Dim qState = New clSQLQueryNew(eAgentur.xtbl.FI.Table, enSqlFlags.None)
            qState.Where.AddSimplePart("7Q67K", eventTarget.Key)
            qState.Where.AddSimplePart("7Q809", False)
            rdState = qState.GetFirstRowData(SessionInfo.DataBlock)

            ' The new state row gets 7Q912 = owner & "+" & event key, the form the third lookup
            ' step of GetPrimaryKeyForOpenDataReference searches for. It is only prepared here,
            ' not saved.
            If rdState Is Nothing Then
                rdState = SessionInfo.DataBlock.GetNewRowWithAutocounter(eAgentur.xtbl.FI.Table)
                rdState.SetFieldData("7Q999", Settings.UID)
                rdState.SetFieldData("7Q912", oSettings.OpendataOwner & "+" & strEventKey)
                rdState.SetFieldData("7Q67K", eventTarget.Key)
                rdState.SetFieldData("7Q904", SessionInfo.User.UserID)
            End If
        Else
            rdState = stateTarget.GetRow(SessionInfo.DataBlock)
        End If

        Return New Tuple(Of clRowData, String)(rdState, "7Q801")
    End Function

    ''' <summary>
    ''' Resolves the event key inside the CRM table that belongs to the target's table and returns
    ''' the row with that table's file field.
    ''' </summary>
    Private Function GetFileRowDefault(target As clRowIdentifier, eventKey As String, oSettings As clOpenDataSettings) As Tuple(Of clRowData, String)
        Dim tuple = GetCRMTableIdAndFileFieldId(target)

        Dim rddEvent As clRowIdentifier = GetPrimaryKeyForOpenDataReference(eventKey, tuple.Item1, oSettings.OpendataOwner)
        If rddEvent Is Nothing Then Throw New clOpenDataExternalException("Event does not exist.")

        Dim rd As clRowData = rddEvent.GetRow(SessionInfo.DataBlock)
        Return New Tuple(Of clRowData, String)(rd, tuple.Item2)

    End Function

    ''' <summary>
    ''' Maps an entity table to its CRM table and file field: 20 to 70, 50 to 71, and both 10 and B0
    ''' to 72. The file field is always the CRM table id followed by "007", which matches what
    ''' SaveOpenDataFile computes in its default path.
    ''' </summary>
    Private Function GetCRMTableIdAndFileFieldId(target As clRowIdentifier) As Tuple(Of String, String)
        Select Case target.TableID
            Case "20"
                Return New Tuple(Of String, String)("70", "70007")
            Case "10"
                Return New Tuple(Of String, String)("72", "72007")
            Case "50"
                Return New Tuple(Of String, String)("71", "71007")
            Case "B0"
                Return New Tuple(Of String, String)("72", "72007")
            Case Else
                Throw New clOpenDataException("Wrong Entity")
        End Select
    End Function

    ''' <summary>
    ''' Writes the received bytes to archive storage for each identifier and stores the resulting
    ''' path in the row's file field. With no data, nothing happens.
    ''' </summary>
    Public Sub SaveOpenDataFile(oFileInfo As clOpenDataMetaInfo.clOpenDataFileInfo, oDataBlock As clDataBlock)
        If oFileInfo.Data Is Nothing OrElse oFileInfo.Data.Length <= 0 Then Exit Sub
        Dim oVba As New clVBA(oDataBlock, "mdOpenData:SaveOpenDataFile")

        Dim fiZip As New clFileName(oFileInfo.ZipFilePath)
        Try
            For Each oIdentifier As clRowIdentifier In oFileInfo.Identifiers
                Dim rdData As clRowData = oDataBlock.QueryRow(oIdentifier, False)
                Dim strFileId As String = String.Empty
                Dim strFilePath = ""

                ' With central events, the file sits on a 7Q row. The extension and name come from
                ' the zip path first, then from 7Q802 and 7Q800.
                If Settings.DBProps.UseCentralEvents.Value Then
                    strFileId = "7Q801"
                    Dim strFileName As String = FixPath(rdData.FieldData("7Q801").ValueString)
                    Dim strExtension As String = fiZip.Extension
                    If IsEmpty(strExtension) Then strExtension = rdData.FieldData("7Q802").ValueString
                    Dim strArchiveFileName As String = fiZip.FileName
                    If IsEmpty(strArchiveFileName) Then strArchiveFileName = rdData.FieldData("7Q800").ValueString
                    ' If a stored file already exists, identical content means the row is left as
                    ' it is. Different content keeps the old row, flags it with 7Q809 and
                    ' continues on a clone with a new counter and cleared file fields, so the old
                    ' version is preserved.
                    If IsNotEmpty(strFileName) AndAlso clArchiveStorage.Exists(strFileName) Then
                        If clArchiveStorage.ReadAllBytes(strFileName).SequenceEqual(oFileInfo.Data) Then
                            Continue For
                        End If

                        rdData.SetFieldData("7Q809", True)
                        rdData.Save(oDataBlock)
                        ' The clone happens before the storage name is built, so the new file is
                        ' named after the new row's identifier.
                        rdData = rdData.CloneForAddNew(eAgentur.xtbl.FI.Table.GetCounterValue(oDataBlock))
                        rdData.SetFieldData("7Q801", Nothing)
                        rdData.SetFieldData("7Q800", Nothing)
                        rdData.SetFieldData("7Q898", Nothing)
                        rdData.SetFieldData("7Q802", Nothing)
                    End If

                    If IsEmpty(strExtension) Then
                        Throw New clOpenDataExternalException("no extension available for file " & rdData.WebFullID)
                    End If

                    strFilePath = clArchiveStorage.WriteAllBytes(clArchiveStorage.FormatFinalStorageFileName(rdData.Identifier, strArchiveFileName, strExtension), oFileInfo.Data)
                    rdData.SetFieldData("7Q800", strArchiveFileName)
                    rdData.SetFieldData("7Q802", strExtension)
                Else

                    ' Otherwise the file field is the row's table id followed by "007". The
                    ' existing stored path supplies the extension and name when the zip path has
                    ' none.
                    strFileId = rdData.TableID & "007"
                    Dim strExtension As String = fiZip.Extension
                    Dim strArchiveFileName As String = fiZip.FileName
                    If Not rdData.FieldData(strFileId).Empty Then
                        Dim oFileName As New clFileName(FixPath(rdData.FieldData(strFileId).ValueString))
                        If IsEmpty(strExtension) Then strExtension = oFileName.Extension
                        If IsEmpty(strArchiveFileName) Then strArchiveFileName = oFileName.FileName
                    End If
                    If IsEmpty(strExtension) Then
                        Throw New clOpenDataExternalException("no extension available for file " & rdData.WebFullID)
                    End If

                    strFilePath = clArchiveStorage.WriteAllBytes(clArchiveStorage.FormatFinalStorageFileName(rdData.Identifier, strArchiveFileName, strExtension), oFileInfo.Data)
                End If

                ' The stored path is converted to archive form, and the row's file hash is
                ' refreshed before saving.
                rdData.SetFieldData(strFileId, MakeArchivePath(strFilePath))
                clArchiveManager.UpdateFileHash(rdData)
                rdData.Save(oDataBlock)
            Next
        Catch ex As Exception
            LogException("mdOpenData:SaveOpenDataFile", ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Creates an API user for an owner. The user row, the UP row linking the user to the owner
    ''' (read by GetOpenDataOwner), a web login holding the encrypted secret and a right entry are
    ''' all saved together in one bulk. A web setting for the owner is then added.
    ''' </summary>
    Public Sub CreateOpenDataWebUser(oDataBlock As clDataBlock, strClientId As String, strClientSecret As String, strOpenDataOwner As String, Optional strLocale As String = "de-DE")
        Dim oSettings As New clSettings.clWebSettings(Settings.DBProps.WebServerSettings.Value)
        Dim oODWebSetting As clSettings.clWebSetting = oSettings.GetSingleWebSetting("OpenData", strOpenDataOwner)
        ' Refuses to run when the owner already has a web setting or the client id already exists
        ' as a user, before anything is written.
        If oODWebSetting IsNot Nothing Then Throw New clOpenDataException(_TF("Es gibt schon ein OpenData Setting für den OpenData-Owner {0}.", strOpenDataOwner))

        Dim oBulk As New clRowObjectsBulk

        Dim oUser As New clRowData(eAgentur.xtbl.US.Table)
        oUser.Status = clRowData.enRowStatus.enPreparedForAdding
        oUser.Key = strClientId
        If Not oDataBlock.GetDataEngine.CheckUniqueID(oUser.Identifier) Then Throw New clOpenDataException(_TF("Der Benutzer {0} existiert schon.", strClientId))
        ' Only the first two characters of the locale are stored as language, for example "de-DE"
        ' gives "de".
        If FieldMap.ContainsKey("98606") Then oUser.SetFieldData("98606", Left(strLocale, 2))
        oUser.SetFieldData("98816", strLocale)
        oUser.SetFieldData("98800", "mimevelOnlineAPI")
        oUser.SaveBulk(oBulk)

        Dim oUp As clRowData = oDataBlock.GetNewRowWithAutocounter(eAgentur.xtbl.UP.Table)
        oUp.SetFieldData("9I698", oUser.Key)
        oUp.SetFieldData("9I800", "OpenDataOwner")
        oUp.SetFieldData("9I801", strOpenDataOwner)
        oUp.SaveBulk(oBulk)

        ' The web login points at the user row: 45803 is the user table "98" and 45807 the client
        ' id.
        Dim oWL As clRowData = oDataBlock.GetNewRowWithAutocounter(eAgentur.xtbl.WL.Table)
        oWL.SetFieldData("45803", "98")
        oWL.SetFieldData("45804", strClientId)
        If FieldMap.ContainsKey("45606") Then
            oWL.SetFieldData("45606", Left(strLocale, 2))
        End If
        oWL.SetFieldData("45805", EncryptPassword(strClientSecret))
        oWL.SetFieldData("45807", strClientId)
        oWL.SaveBulk(oBulk)

        Dim oRS As clRowData = oDataBlock.GetNewRowWithAutocounter(eAgentur.xtbl.RS.Table)
        oRS.SetFieldData("99698", oUser.Key)
        oRS.SetFieldData("99800", "RightOpenDataAPI")
        oRS.SetFieldData("99801", 2)
        oRS.SaveBulk(oBulk)

        ' The settings XML is rewritten only after the bulk save, so a failed save leaves the web
        ' settings unchanged.
        oBulk.Save(oDataBlock, Nothing, Nothing, True, Nothing)

        Dim newWebsetting = New clSettings.clWebSetting("OpenData")
        newWebsetting.Name = strOpenDataOwner
        newWebsetting.SetSetting("OpenData-Owner", strOpenDataOwner)

        oSettings.colWebSettings.Add(newWebsetting)

        Settings.DBProps.WebServerSettings.Value = oSettings.GetXml()
    End Sub

    ''' <summary>
    ''' Does the same as CreateOpenDataWebUser, except the user is a plain "user" and the encrypted
    ''' secret goes into 98809 on the user row. No web login row is created.
    ''' </summary>
    Public Sub CreateOpenDataLiveUser(oDataBlock As clDataBlock, strClientId As String, strClientSecret As String, strOpenDataOwner As String, Optional strLocale As String = "de-DE")
        Dim oSettings As New clSettings.clWebSettings(Settings.DBProps.WebServerSettings.Value)
        Dim oODWebSetting As clSettings.clWebSetting = oSettings.GetSingleWebSetting("OpenData", strOpenDataOwner)
        If oODWebSetting IsNot Nothing Then Throw New clOpenDataException(_TF("Es gibt schon ein OpenData Setting für den OpenData-Owner {0}.", strOpenDataOwner))

        Dim oBulk As New clRowObjectsBulk

        Dim oUser As New clRowData(eAgentur.xtbl.US.Table)
        oUser.Status = clRowData.enRowStatus.enPreparedForAdding
        oUser.Key = strClientId
        If Not oDataBlock.GetDataEngine.CheckUniqueID(oUser.Identifier) Then Throw New clOpenDataException(_TF("Der Benutzer {0} existiert schon.", strClientId))
        If FieldMap.ContainsKey("98606") Then oUser.SetFieldData("98606", Left(strLocale, 2))
        oUser.SetFieldData("98816", strLocale)
        oUser.SetFieldData("98800", "user")
        oUser.SetFieldData("98809", EncryptPassword(strClientSecret))
        oUser.SaveBulk(oBulk)

        Dim oUp As clRowData = oDataBlock.GetNewRowWithAutocounter(eAgentur.xtbl.UP.Table)
        oUp.SetFieldData("9I698", oUser.Key)
        oUp.SetFieldData("9I800", "OpenDataOwner")
        oUp.SetFieldData("9I801", strOpenDataOwner)
        oUp.SaveBulk(oBulk)

        Dim oRS As clRowData = oDataBlock.GetNewRowWithAutocounter(eAgentur.xtbl.RS.Table)
        oRS.SetFieldData("99698", oUser.Key)
        oRS.SetFieldData("99800", "RightOpenDataAPI")
        oRS.SetFieldData("99801", 2)
        oRS.SaveBulk(oBulk)

        oBulk.Save(oDataBlock, Nothing, Nothing, True, Nothing)

        Dim newWebsetting = New clSettings.clWebSetting("OpenData")
        newWebsetting.Name = strOpenDataOwner
        newWebsetting.SetSetting("OpenData-Owner", strOpenDataOwner)

        oSettings.colWebSettings.Add(newWebsetting)

        Settings.DBProps.WebServerSettings.Value = oSettings.GetXml()

    End Sub

    ''' <summary>
    ''' Tests credentials for the chosen user type and returns the text to show.
    ''' </summary>
    Public Function TestOpenDataUserLogin(oDataBlock As clDataBlock, strClientId As String, strClientSecret As String, oOpenDataUserType As enOpenDataUserType) As String
        Select Case oOpenDataUserType
            Case enOpenDataUserType.OldMWAPIUser
                Return CheckAPIUserLogin(strClientId, strClientSecret)
            Case enOpenDataUserType.OpenDataWebLoginUser
                Dim oSetting As clSettings.clWebSetting = New clSettings.clWebSetting()
                oSetting.Category = "OpenData"
                ' A trailing slash is trimmed from the server address so the API path is not
                ' joined with a double slash. The settings object exists only for this test and is
                ' not saved.
                oSetting.SetSetting("webServerAddress", Settings.DBProps.WebServerAddress.Value.TrimEnd("/"c) & "/OpenData/api/v1")
                oSetting.SetSetting("mimevelOpenDataPartner", True)
                oSetting.SetSetting("user", strClientId)
                oSetting.SetSetting("password", strClientSecret)
                oSetting.SetSetting("OpenData-Owner", Settings.UID)

                Dim oOdSettings As New clOpenDataSettings(oDataBlock)
                oOdSettings.Init(oSetting)
                Dim oLogger As New clAPIClientDummyLogger()
                ' Trace and log are returned after both success and failure. On failure the error
                ' is shown first.
                Try
                    Dim oOdApi As New clOpenDataAPI(oDataBlock, oOdSettings)
                    oOdApi.SetLogProvider(oLogger)

                    oOdApi.Authenticate()
                    Return String.Format("TRACE: " & vbNewLine & "{0}" & vbNewLine & vbNewLine & "LOG:" & vbNewLine & "{1}", oLogger.GetTrace(), oLogger.GetLog())
                Catch ex As Exception
                    ShowError(ex)
                    Return String.Format("TRACE: " & vbNewLine & "{0}" & vbNewLine & vbNewLine & "LOG:" & vbNewLine & "{1}", oLogger.GetTrace(), oLogger.GetLog())
                End Try

            Case Else
                Return String.Empty

        End Select
    End Function

    ''' <summary>
    ''' On Windows, forward slashes become the separator; elsewhere backslashes do. On Linux,
    ''' "a\b/c" becomes "a/b/c".
    ''' </summary>
    Public Function GetOsIndependentFilePath(strPath As String) As String
        Dim strOsIndependentFilePath As String
        If System.Runtime.InteropServices.RuntimeInformation.IsOSPlatform(System.Runtime.InteropServices.OSPlatform.Windows) Then
            strOsIndependentFilePath = strPath.Replace("/"c, Path.DirectorySeparatorChar)
        Else
            strOsIndependentFilePath = strPath.Replace("\"c, Path.DirectorySeparatorChar)
        End If
        Return strOsIndependentFilePath
    End Function

    ''' <summary>
    ''' Collects API client output in memory so TestOpenDataUserLogin can return it as text.
    ''' Requests go into a log builder and traces into a trace builder.
    ''' </summary>
    Private Class clAPIClientDummyLogger
        Inherits clILogProvider
        Private oLog As New StringBuilder
        Private oTrace As New StringBuilder
        ''' <summary>
        ''' Appends one full request record, response headers included, to the log.
        ''' </summary>
        Public Overrides Sub LogRequest(oTraceLevel As Microsoft.Extensions.Logging.LogLevel, oRelation As Object, strRequestURL As String, strPayload As String, nResponseCode As Integer?, strResponse As String, strCaller As String, strMethod As String, Optional oHeaders As IEnumerable(Of LogHeader) = Nothing, Optional strSpoolerID As String = Nothing, Optional nRequestTime As Double = Nothing, Optional dictResponseHeader As Dictionary(Of String, String) = Nothing)
            oLog.Append(String.Format("API-Request:{0}URL: {1}{0}METHOD: {7}{0}Header: {8}{0}Payload: {2}{0}Response:{0}StatusCode: {3}{0}Response: {4}{0}RequestTime: {5} ms{0}ReponseHeader:{0}{6}", vbNewLine, strRequestURL, strPayload, nResponseCode, strResponse, nRequestTime, If(dictResponseHeader Is Nothing, String.Empty, String.Join(vbNewLine, dictResponseHeader.Select(Function(kvp) kvp.Key & ": " & kvp.Value).ToArray)), strMethod, String.Join(vbNewLine, oHeaders.ToList().Select(Function(Header) Header.ToString()).ToArray())))
        End Sub

        ''' <summary>
        ''' Passes the record to the base Trace and also adds it to the trace builder.
        ''' </summary>
        Public Overrides Sub TraceRequest(oTraceLevel As Microsoft.Extensions.Logging.LogLevel, strRequestURL As String, strPayload As String, nResponseCode As Integer?, strResponse As String, strMethod As String, Optional oHeaders As IEnumerable(Of LogHeader) = Nothing, Optional nRequestTime As Double = Nothing, Optional dictResponseHeader As Dictionary(Of String, String) = Nothing)
            Trace(oTraceLevel, strRequestURL, String.Format("API-Request:{0}URL: {1}{0}METHOD: {7}{0}Header: {8}{0}Payload: {2}{0}Response:{0}StatusCode: {3}{0}Response: {4}{0}RequestTime: {5} ms{0}ReponseHeader:{0}{6}", vbNewLine, strRequestURL, strPayload, nResponseCode, strResponse, nRequestTime, If(dictResponseHeader Is Nothing, String.Empty, String.Join(vbNewLine, dictResponseHeader.Select(Function(kvp) kvp.Key & ": " & kvp.Value).ToArray)), strMethod, String.Join(vbNewLine, oHeaders.ToList().Select(Function(Header) Header.ToString()).ToArray())), "")
            ' The format here has no {6} slot, so response headers are left out of the trace text
            ' even though they are passed in.
            oTrace.Append(String.Format("API-Request:{0}URL: {1}{0}METHOD: {7}{0}Header: {8}{0}Payload: {2}{0}Response:{0}StatusCode: {3}{0}Response: {4}{0}RequestTime: {5} ms", vbNewLine, strRequestURL, strPayload, nResponseCode, strResponse, nRequestTime, If(dictResponseHeader Is Nothing, String.Empty, String.Join(vbNewLine, dictResponseHeader.Select(Function(kvp) kvp.Key & ": " & kvp.Value).ToArray)), strMethod, String.Join(vbNewLine, oHeaders.ToList().Select(Function(Header) Header.ToString()).ToArray())))
        End Sub

        ''' <summary>
        ''' Gives the client a blank relation, so it can log without a real interface relation row.
        ''' </summary>
        Public Overrides Function GetDummyRelationForLogging(Of T As IInterfaceRelation)(oAPIClient As IAPIClient) As IInterfaceRelation
            Return New clDummyRelation()
        End Function

        Private Class clDummyRelation
            Implements IInterfaceRelation

            Public Property targetID As String Implements IInterfaceRelation.targetID
            Public Property targetTable As String Implements IInterfaceRelation.targetTable
            Public Property targetOwner As String Implements IInterfaceRelation.targetOwner
            Public Property [Interface] As String Implements IInterfaceRelation.Interface
            Public Property InterfacePartner As String Implements IInterfaceRelation.InterfacePartner
            Public Property ExtID As String Implements IInterfaceRelation.ExtID
            Public Property SubmittedId As String Implements IInterfaceRelation.SubmittedId
            Public Property submitted As Date? Implements IInterfaceRelation.submitted
            Public Property imported As Date? Implements IInterfaceRelation.imported
        End Class

        Function GetLog() As String
            Return oLog.ToString()
        End Function

        Function GetTrace() As String
            Return oTrace.ToString()
        End Function

    End Class

End Module
