' Maps one person record to a JSON/XML serializable object and back, and gathers or imports the
' records attached to it. Most scalar properties are tied to row fields through FieldID
' attributes. SetSpecialFields and GetSpecialFields convert the fields that do not map one to one:
' phone lists, the comma-joined nationality field and the coded marital status. SetObjects queries
' related rows into the child collections and records each exported subperson in
' oSettings.MetaInfo.ExportedPersons under the target. On import, ImportSubObjectsAfter passes
' this person's resolved identifier to every child, while ImportUsages runs separately because it
' also needs a contract identifier.
Option Explicit On
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports Newtonsoft.Json

''' <summary>
''' XmlType gives the element name "person" that XmlSerializer writes for this class.
''' </summary>
<Serializable()>
<XmlTypeAttribute(TypeName:="person")>
Public Class clOpenDataPerson
    Inherits clOpenDataObject

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal oSettings As clOpenDataSettings, ByVal oRow As clRowData)
        MyBase.New(oSettings, oRow)
    End Sub

    Public Overrides ReadOnly Property TableID As String
        Get
            ' The same "B0" literal is passed at ImportSubObjectsAfter when this person's own row
            ' identifier is resolved.
            Return "B0"
        End Get
    End Property

    ''' <summary>
    ''' FieldID ties a property to a row field; properties without it (nationalities, phone arrays,
    ''' marital status) are filled and written only through SetSpecialFields and GetSpecialFields.
    ''' </summary>
    <JsonProperty("type")>
    <XmlElement(ElementName:="type")>
    <FieldID("B0891")> Public Property Type As Integer

    <JsonProperty("companyname")>
    <XmlElement(ElementName:="companyname")>
    <FieldID("B0870")> Public Property Company() As String

    <JsonProperty("salutation")>
    <XmlElement(ElementName:="salutation")>
    <FieldID("B0802")> Public Property Salutation() As String

    <JsonProperty("title")>
    <XmlElement(ElementName:="title")>
    <FieldID("B0803")> Public Property Title() As String

    <JsonProperty("forename")>
    <XmlElement(ElementName:="forename")>
    <FieldID("B0804")> Public Property Forename() As String

    <JsonProperty("surname")>
    <XmlElement(ElementName:="surname")>
    <FieldID("B0805")> Public Property Surname() As String

    <JsonProperty("street")>
    <XmlElement(ElementName:="street")>
    <FieldID("B0807")> Public Property Street() As String

    <JsonProperty("zip")>
    <XmlElement(ElementName:="zip")>
    <FieldID("B0809")> Public Property Zip() As String

    <JsonProperty("city")>
    <XmlElement(ElementName:="city")>
    <FieldID("B0810")> Public Property City() As String

    <JsonProperty("country")>
    <XmlElement(ElementName:="country")>
    <FieldID("B0808")> Public Property Country() As String

''' <summary>
''' DefaultValueHandling.Ignore leaves an unset DateTime (its default value) out of the JSON, and
''' the XML DataType "date" writes only the date part.
''' </summary>
<JsonProperty("birthdate", DefaultValueHandling:=DefaultValueHandling.Ignore)>
    <JsonConverter(GetType(clOpenDataDateConverter))>
    <XmlElement(ElementName:="birthdate", DataType:="date")>
    <FieldID("B0833")>
    <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False)>
    Public Property BirthDate() As DateTime

    <JsonProperty("birthplace")>
    <XmlElement(ElementName:="birthplace")>
    <FieldID("B0834")> Public Property BirthPlace() As String

    <JsonProperty("birthcountry")>
    <XmlElement(ElementName:="birthcountry")>
    <FieldID("B0835")> Public Property Birthcountry() As String

    ''' <summary>
    ''' Filled from the first entry of the comma-separated B0608 value in SetSpecialFields.
    ''' </summary>
    <JsonProperty("nationality")>
    <XmlElement(ElementName:="nationality")>
    Public Property Nationality() As String

    ''' <summary>
    ''' XmlElement on an array makes XmlSerializer write one repeated "furthernationality" element
    ''' per entry, with no wrapping element.
    ''' </summary>
    <JsonProperty("furthernationalities")>
    <XmlElement(ElementName:="furthernationality")>
    Public Property Furthernationalities() As String()

    <JsonProperty("position")>
    <XmlElement(ElementName:="position")>
    <FieldID("B0811")> Public Property Postion() As String

    <JsonProperty("emailpriv")>
    <XmlElement(ElementName:="emailpriv")>
    <FieldID("B0821")> Public Property EmailPriv() As String

    <JsonProperty("mobilepriv")>
    <XmlElement(ElementName:="mobilepriv")>
    <FieldID("B0823")> Public Property MobilePriv() As String

    ''' <summary>
    ''' Holds only the filled values of B0815 and B0816, in that order, so it has zero to two
    ''' entries after SetSpecialFields.
    ''' </summary>
    <JsonProperty("phonepriv")>
    <XmlElement(ElementName:="phonepriv")>
    Public Property PhonePriv() As String()

    <JsonProperty("webpriv")>
    <XmlElement(ElementName:="webpriv")>
    <FieldID("B0825")> Public Property WebPriv() As String

    <JsonProperty("email")>
    <XmlElement(ElementName:="email")>
    <FieldID("B0822")> Public Property Email() As String

    <JsonProperty("mobile")>
    <XmlElement(ElementName:="mobile")>
    <FieldID("B0824")> Public Property Mobile() As String

    <JsonProperty("phone")>
    <XmlElement(ElementName:="phone")>
    Public Property Phone() As String()

    <JsonProperty("web")>
    <XmlElement(ElementName:="web")>
    <FieldID("B0826")> Public Property Web() As String

''' <summary>
''' Nullable so that a missing or unknown code stays Nothing, which Json.NET then omits; XML goes
''' through MaritalstatusProxy instead.
''' </summary>
<JsonProperty("maritalstatus", DefaultValueHandling:=DefaultValueHandling.Ignore)>
    <XmlIgnore()>
    <System.Runtime.Serialization.DataMember(EmitDefaultValue:=False, IsRequired:=False)>
    Public Property Maritalstatus() As Integer?

    ''' <summary>
    ''' The getter's -1 for a missing value is not written out, because
    ''' ShouldSerializeMaritalstatusProxy returns False in exactly that case; reading XML stores the
    ''' element's integer into Maritalstatus.
    ''' </summary>
    <JsonIgnore()>
    <XmlElement(ElementName:="maritalstatus")>
    Public Property MaritalstatusProxy() As Integer
        Get
            If Maritalstatus.HasValue = False Then Return -1
            Return Maritalstatus
        End Get
        Set(ByVal value As Integer)
            Maritalstatus = value
        End Set
    End Property

    ''' <summary>
    ''' XmlSerializer looks up a method named ShouldSerialize plus the property name and skips the
    ''' element when it returns False.
    ''' </summary>
    Public Function ShouldSerializeMaritalstatusProxy() As Boolean
        Return Maritalstatus.HasValue
    End Function

    <JsonProperty("education")>
    <XmlElement(ElementName:="education")>
    <FieldID("B0829")> Public Property Education() As String

    ''' <summary>
    ''' Overridden only to attach the JSON and XML names; the value is stored in the base class.
    ''' </summary>
    <JsonProperty("xpectofields")>
    <XmlElement(ElementName:="xpectofield")>
    Public Overrides Property MimevelFields As clMimevelField()
        Get
            Return MyBase.MimevelFields
        End Get
        Set(value As clMimevelField())
            MyBase.MimevelFields = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns a fresh array copied from the list, or Nothing if the list was never
    ''' created, so changing the returned array does not change the list. The setter replaces the
    ''' whole contents; assigning Nothing clears the list, after which the getter returns an empty
    ''' array instead of Nothing.
    ''' </summary>
    Private mColBankAccounts As List(Of clOpenDataBankAccount)
    <JsonProperty("bankaccounts")>
    <XmlElement(ElementName:="bankaccount")>
    Public Property Bankaccounts As clOpenDataBankAccount()
        Get
            Return mColBankAccounts?.ToArray()
        End Get
        Set(value As clOpenDataBankAccount())
            If mColBankAccounts Is Nothing Then mColBankAccounts = New List(Of clOpenDataBankAccount)
            mColBankAccounts.Clear()
            If value IsNot Nothing Then mColBankAccounts.AddRange(value)
        End Set
    End Property

    ''' <summary>
    ''' Same copy-on-read list pattern as Bankaccounts; wallets are imported in
    ''' ImportSubObjectsAfter and their usages in ImportUsages.
    ''' </summary>
    Private mColWallets As List(Of clOpenDataWallet)
    <JsonProperty("wallets")>
    <XmlElement(ElementName:="wallet")>
    Public Property Wallets As clOpenDataWallet()
        Get
            Return mColWallets?.ToArray()
        End Get
        Set(value As clOpenDataWallet())
            If mColWallets Is Nothing Then mColWallets = New List(Of clOpenDataWallet)
            mColWallets.Clear()
            If value IsNot Nothing Then mColWallets.AddRange(value)
        End Set
    End Property

    ''' <summary>
    ''' SetObjects clears and refills this list with at most one row.
    ''' </summary>
    Private mColIdentifications As List(Of clOpenDataIdentification)
    <JsonProperty("identifications")>
    <XmlElement(ElementName:="identification")>
    Public Property Identifications As clOpenDataIdentification()
        Get
            Return mColIdentifications?.ToArray()
        End Get
        Set(value As clOpenDataIdentification())
            If mColIdentifications Is Nothing Then mColIdentifications = New List(Of clOpenDataIdentification)
            mColIdentifications.Clear()
            If value IsNot Nothing Then mColIdentifications.AddRange(value)
        End Set
    End Property

    ''' <summary>
    ''' SetObjects adds to this list without clearing it first; ExportedPersons keeps a related
    ''' person from being added twice for the same target.
    ''' </summary>
    Private mColSubpersons As List(Of clOpenDataSubPerson)
    <JsonProperty("subpersons")>
    <XmlElement(ElementName:="subperson")>
    Public Property SubPersons As clOpenDataSubPerson()
        Get
            Return mColSubpersons?.ToArray()
        End Get
        Set(value As clOpenDataSubPerson())
            If mColSubpersons Is Nothing Then mColSubpersons = New List(Of clOpenDataSubPerson)
            mColSubpersons.Clear()
            If value IsNot Nothing Then mColSubpersons.AddRange(value)
        End Set
    End Property

    ''' <summary>
    ''' Filled only when FillSubData is set.
    ''' </summary>
    Private mColEvents As List(Of clOpenDataEvent)
    <JsonProperty("events")>
    <XmlElement(ElementName:="event")>
    Public Property Events As clOpenDataEvent()
        Get
            Return mColEvents?.ToArray()
        End Get
        Set(value As clOpenDataEvent())
            If mColEvents Is Nothing Then mColEvents = New List(Of clOpenDataEvent)
            mColEvents.Clear()
            If value IsNot Nothing Then mColEvents.AddRange(value)
        End Set
    End Property

    ''' <summary>
    ''' Cleared and refilled by SetObjects whether or not FillSubData is set.
    ''' </summary>
    Private mColProperties As List(Of clOpenDataProperty)
    <JsonProperty("properties")>
    <XmlElement(ElementName:="property")>
    Public Property Properties As clOpenDataProperty()
        Get
            Return mColProperties?.ToArray()
        End Get
        Set(value As clOpenDataProperty())
            If mColProperties Is Nothing Then mColProperties = New List(Of clOpenDataProperty)
            mColProperties.Clear()
            If value IsNot Nothing Then mColProperties.AddRange(value)
        End Set
    End Property

    ''' <summary>
    ''' Overridden only to attach the JSON and XML names; the value is stored in the base class.
    ''' </summary>
    <JsonProperty("customfields")>
    <XmlElement(ElementName:="customfield")>
    Public Overrides Property CustomFields As clCustomField()
        Get
            Return MyBase.CustomFields
        End Get
        Set(value As clCustomField())
            MyBase.CustomFields = value
        End Set
    End Property

    Private mColCustomObjects As List(Of clOpenDataCustomObject)
    <JsonProperty("customobjects")>
    <XmlElement(ElementName:="customobject")>
    Public Property CustomObjects As clOpenDataCustomObject()
        Get
            Return mColCustomObjects?.ToArray()
        End Get
        Set(value As clOpenDataCustomObject())
            If mColCustomObjects Is Nothing Then mColCustomObjects = New List(Of clOpenDataCustomObject)
            mColCustomObjects.Clear()
            If value IsNot Nothing Then mColCustomObjects.AddRange(value)
        End Set
    End Property

    ''' <summary>
    ''' Adds the base lookup's results to any entries already in the list rather than replacing
    ''' them.
    ''' </summary>
    Protected Overrides Sub SetCustomObjects(oSettings As clOpenDataSettings, oTarget As clRowIdentifier)
        If Me.mColCustomObjects Is Nothing Then Me.mColCustomObjects = New List(Of clOpenDataCustomObject)
        Me.mColCustomObjects.AddRange(GetCustomObjects(oSettings, oTarget))
    End Sub

    ''' <summary>
    ''' Only fields that exist and are not empty are collected, so the phone arrays hold only filled
    ''' values, in field order.
    ''' </summary>
    Protected Overrides Sub SetSpecialFields(oSettings As clOpenDataSettings, oRow As clRowData)
        Dim colPhonePriv As New List(Of String), colPhone As New List(Of String)
        If oRow.ContainsField("B0815") = True Then If oRow.FieldData("B0815").Empty = False Then colPhonePriv.Add(oRow.FieldData("B0815").ValueString)
        If oRow.ContainsField("B0816") = True Then If oRow.FieldData("B0816").Empty = False Then colPhonePriv.Add(oRow.FieldData("B0816").ValueString)
        If oRow.ContainsField("B0817") = True Then If oRow.FieldData("B0817").Empty = False Then colPhone.Add(oRow.FieldData("B0817").ValueString)
        If oRow.ContainsField("B0818") = True Then If oRow.FieldData("B0818").Empty = False Then colPhone.Add(oRow.FieldData("B0818").ValueString)
        If oRow.ContainsField("B0608") = True Then
            If oRow.FieldData("B0608").Empty = False Then
                Dim strNationality As String = oRow.FieldData("B0608").ValueString
                ' Example: "A,B,C" gives Nationality "A" and Furthernationalities {"B","C"};
                ' "A,B," gives {"B",""}, because the split keeps empty trailing parts.
                If strNationality.Contains(",") = True Then
                    Me.Nationality = strNationality.Split(",")(0)
                    Me.Furthernationalities = strNationality.Substring(strNationality.IndexOf(","c) + 1).Split(","c)
                Else
                    Me.Nationality = strNationality
                End If
            End If
        End If
        ' Always assigned, so after this call an empty list becomes an empty array rather than
        ' Nothing.
        Me.PhonePriv = colPhonePriv.ToArray()
        Me.Phone = colPhone.ToArray()
        ' Each known code maps to a fixed integer, e.g. "GS" gives 12; any other value, including
        ' an empty one, leaves Maritalstatus Nothing, so it is omitted from JSON and XML.
        Select Case oRow.FieldData("B0828").ValueString
            Case "LD"
                Me.Maritalstatus = 0
            Case "VH"
                Me.Maritalstatus = 1
            Case "GS"
                Me.Maritalstatus = 12
            Case "GT"
                Me.Maritalstatus = 11
            Case "VW"
                Me.Maritalstatus = 13
            Case "LP"
                Me.Maritalstatus = 20
            Case "LA"
                Me.Maritalstatus = 22
            Case "LV"
                Me.Maritalstatus = 23
            Case "NA"
                Me.Maritalstatus = 99
            Case Else
                Me.Maritalstatus = Nothing
        End Select
    End Sub

    ''' <summary>
    ''' Adds to the base list. Only the first two phone entries are written back, so entries beyond
    ''' index 1 are dropped.
    ''' </summary>
    Protected Overrides Function GetSpecialFields(oSettings As clOpenDataSettings, Optional riTarget As clRowIdentifier = Nothing) As List(Of clRowData.clFieldData)
        Dim lstFields As List(Of clRowData.clFieldData) = MyBase.GetSpecialFields(oSettings, riTarget)
        If Me.PhonePriv IsNot Nothing Then
            If Me.PhonePriv.Length > 0 Then lstFields.Add(New clRowData.clFieldData("B0815", Me.PhonePriv(0)))
            If Me.PhonePriv.Length > 1 Then lstFields.Add(New clRowData.clFieldData("B0816", Me.PhonePriv(1)))
        End If
        If Me.Phone IsNot Nothing Then
            If Me.Phone.Length > 0 Then lstFields.Add(New clRowData.clFieldData("B0817", Me.Phone(0)))
            If Me.Phone.Length > 1 Then lstFields.Add(New clRowData.clFieldData("B0818", Me.Phone(1)))
        End If
        Dim strMarital As String = ""
        ' A value with no matching Case leaves strMarital empty, and then no B0828 field is added.
        Select Case Me.Maritalstatus
            Case 0
                strMarital = "LD"
            Case 1
                strMarital = "VH"
            Case 11
                strMarital = "GT"
            Case 12
                strMarital = "GS"
            Case 13
                strMarital = "VW"
            Case 20
                strMarital = "LP"
            Case 22
                strMarital = "LA"
            Case 23
                strMarital = "LV"
            Case 99
                strMarital = "FU"
        End Select
        If IsNotEmpty(strMarital) Then lstFields.Add(New clRowData.clFieldData("B0828", strMarital))
        ' Rejoins the nationalities with commas, e.g. "A" and {"B"} give "A,B"; B0608 is always
        ' added, as an empty string when neither value is set.
        Dim colNationalities As New List(Of String)
        If IsNotEmpty(Me.Nationality) Then colNationalities.Add(Me.Nationality)
        If Me.Furthernationalities IsNot Nothing AndAlso Me.Furthernationalities.Length > 0 Then colNationalities.AddRange(Me.Furthernationalities)
        lstFields.Add(New clRowData.clFieldData("B0608", Join(colNationalities.ToArray, ",")))
        Return lstFields
    End Function

    Protected Overrides Sub SetObjects(oSettings As clOpenDataSettings, oTarget As clRowIdentifier)
        ' The entry must exist before the subperson loop below indexes ExportedPersons(oTarget);
        ' without it that indexer would throw.
        MyBase.SetObjects(oSettings, oTarget)

        If oSettings.MetaInfo.ExportedPersons.ContainsKey(oTarget) = False Then oSettings.MetaInfo.ExportedPersons.Add(oTarget, New List(Of clRowIdentifier))

        'identifications
        If Me.mColIdentifications Is Nothing Then Me.mColIdentifications = New List(Of clOpenDataIdentification)
        ' Cleared before the query, so an excluded B3000 leaves no identifications at all.
        Me.mColIdentifications.Clear()
        If oSettings.ExcludeFields.Contains("B3000") = False Then
            Dim objSQL As New clSQLQueryNew(xtbl.LE.Table)
            objSQL.Fields.AddRange(xtbl.LE.Table.Fields)
            objSQL.From.AddTable(xtbl.AD.Table, JOIN_TYPE.FULL_JOIN)
            ' The subquery takes the maximum B3809 over the target's rows, and the outer condition
            ' keeps only rows matching that maximum; with MaxRecords 1, at most one identification
            ' is added.
            objSQL.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oTarget))
            Dim objSQLsub As New clSQLQueryNew
            objSQLsub.From.Table = xtbl.LE.Table
            objSQLsub.Fields.Add(New clSQLQueryNew.clGroupFunctionField("B3809", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMMax, ""))
            objSQLsub.Where.AddJoinPart(oTarget, xtbl.LE.Table)
            objSQL.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(FieldMap.Item("B3809").GetSQL, "(" & objSQLsub.GetSQL & ")", enClause_Operator.Clause_Equals))
            objSQL.MaxRecords = 1
            For Each objRow As clRowData In objSQL.GetRowDataList(oSettings.DataBlock)
                If CheckRowForRequiredFields(objRow, oSettings.MetaInfo) = True Then
                    Me.mColIdentifications.Add(New clOpenDataIdentification(oSettings, objRow))
                End If
            Next
        End If

        'subpersons
        If Me.mColSubpersons Is Nothing Then Me.mColSubpersons = New List(Of clOpenDataSubPerson)
        ' Selects the rows whose B06B0 and B0999 equal the target's key and owner.
        Dim objSQLPerson As New clSQLQueryNew(xtbl.AD.Table)
        objSQLPerson.Where.AddSimplePart("B06B0", oTarget.Key)
        objSQLPerson.Where.AddSimplePart("B0999", oTarget.Owner)
        For Each objRow As clRowData In objSQLPerson.GetRowDataList(oSettings.DataBlock)
            If CheckRowForRequiredFields(objRow, oSettings.MetaInfo) = True Then
                Dim iType As Integer
                ' Captured before B0891 may be overwritten further down, so the subperson keeps
                ' the row's own role value.
                iType = CInt(objRow.FieldData("B0891").ValueInteger)
                ' A row passes if it has a person role type and SubmitSubpersons is on. Otherwise
                ' it passes only if this person's Type is 2 and the row type is 50 (the empty
                ' branch falls through), or its type string is in AdditionalRolesForExport and
                ' SubmitSubpersons is on. Example: SubmitSubpersons off, Type 2, row type 50 gives
                ' a kept row.
                If (IsOpenDataPersonRoleType(objRow.FieldData("B0891").ValueInteger) = False OrElse Not oSettings.SubmitSubpersons) Then
                    If Me.Type = 2 AndAlso objRow.FieldData("B0891").ValueInteger = 50 Then
                    ElseIf oSettings.AdditionalRolesForExport.Contains(objRow.FieldData("B0891").ValueString) = False OrElse Not oSettings.SubmitSubpersons Then
                        Continue For
                    End If
                End If
                ' With no B0895 reference, the row itself becomes the subperson, but only when the
                ' row looked up by its type value has B9805 equal to 9; that row is then stamped
                ' with this person's Type.
                If objRow.FieldData("B0895").Empty = True Then
                    If oSettings.DataBlock.QueryRow(New clRowIdentifier(objRow.FieldData("B0891").ValueString, xtbl.TA.Table)).FieldData("B9805").ValueInteger = 9 Then
                        oSettings.MetaInfo.ExportedPersons(oTarget).Add(objRow.Identifier)
                        objRow.SetFieldData("B0891", Me.Type, False)
                        Me.mColSubpersons.Add(New clOpenDataSubPerson(oSettings, iType, objRow))
                    End If
                Else
                    ' Otherwise B0895 names another person row; it is added once per target, and
                    ' only if it is a main person, because ExportedPersons is checked before
                    ' adding.
                    Dim objRelatedPerson As clRowData = oSettings.DataBlock.QueryRow(New clRowIdentifier(objRow.FieldData("B0895").ValueString, xtbl.AD.Table))
                    If IsOpenDataMainPerson(objRelatedPerson.FieldData("B0891").ValueInteger) = True Then
                        If oSettings.MetaInfo.ExportedPersons(oTarget).Contains(objRelatedPerson.Identifier) = False Then
                            oSettings.MetaInfo.ExportedPersons(oTarget).Add(objRelatedPerson.Identifier)
                            Me.mColSubpersons.Add(New clOpenDataSubPerson(oSettings, iType, objRelatedPerson))
                        End If
                    End If
                End If
            End If
        Next

        If oSettings IsNot Nothing AndAlso oSettings.FillSubData = True Then
            'events
            If Me.mColEvents Is Nothing Then Me.mColEvents = New List(Of clOpenDataEvent)
            ' Centrally kept events come from a single lookup; otherwise event rows are queried
            ' directly, with 72801 False separating them from the property rows queried below.
            If Settings.DBProps.UseCentralEvents.Value = True Then
                Me.mColEvents.AddRange(clOpenDataEvent.GetOpendataEventsForTarget(oSettings, oTarget))
            Else
                If oSettings.ExcludeFields.Contains("72000") = False Then
                    Dim objSQL As New clSQLQueryNew(xtbl.EK.Table)
                    objSQL.Where.AddSimplePart("726B0", oTarget.Key)
                    objSQL.Where.AddSimplePart("72999", oTarget.Owner)
                    objSQL.Where.AddSimplePart("72801", False)
                    ' An empty AllowedDocuments array applies no document filter.
                    If oSettings.AllowedDocuments.Length > 0 Then objSQL.Where.Parts.Add(New clSQLQueryNew.clConditionIn("72809", oSettings.AllowedDocuments))
                    For Each objRow As clRowData In objSQL.GetRowDataList(oSettings.DataBlock)
                        If CheckRowForRequiredFields(objRow, oSettings.MetaInfo) = True Then
                            ' Rows with no 72007 value are kept; rows with a value are skipped
                            ' unless it ends with one of AllowedFileExtensions.
                            If objRow.FieldData("72007").Empty = False Then
                                If objRow.FieldData("72007").ValueString.EndsWithAnyOfCI(oSettings.AllowedFileExtensions) = False Then
                                    Continue For
                                End If
                            End If
                            Me.mColEvents.Add(New clOpenDataEvent(oSettings, objRow))
                        End If
                    Next
                End If
            End If
        End If

        If Me.mColProperties Is Nothing Then Me.mColProperties = New List(Of clOpenDataProperty)
        Me.mColProperties.Clear()
        If Settings.DBProps.UseCentralEvents.Value = True Then
            Me.mColProperties.AddRange(clOpenDataProperty.GetOpendataPropertiesForTarget(oSettings, oTarget))
        Else
            If oSettings.ExcludeFields.Contains("72000") = False Then
                Dim objSQL As New clSQLQueryNew(xtbl.EK.Table)
                objSQL.Where.AddSimplePart("726B0", oTarget.Key)
                objSQL.Where.AddSimplePart("72999", oTarget.Owner)
                ' Same query as for events, but with 72801 True, so each row becomes either an
                ' event or a property.
                objSQL.Where.AddSimplePart("72801", True)
                For Each objRow As clRowData In objSQL.GetRowDataList(oSettings.DataBlock)
                    If CheckRowForRequiredFields(objRow, oSettings.MetaInfo) = True Then
                        Me.mColProperties.Add(New clOpenDataProperty(oSettings, objRow))
                    End If
                Next
            End If
        End If


    End Sub

    Protected Overrides Sub EditImportRow(oRow As clRowData, oSettings As clOpenDataSettings)
        ' B0892 is forced to 63 on new rows and on rows without the field before the base class
        ' processes the row, so existing rows that already carry a value keep it.
        If oRow.Status = clRowData.enRowStatus.enPreparedForAdding OrElse oRow.ContainsField("B0892") = False Then
            oRow.SetFieldData("B0892", 63, False)
        End If
        MyBase.EditImportRow(oRow, oSettings)
    End Sub

    Protected Overrides Sub ImportSubObjectsAfter(oSettings As clOpenDataSettings, strOpendataUser As String, Optional riTarget As clRowIdentifier = Nothing)
        ' This person's own identifier becomes the parent for every child import below;
        ' collections that were never created are skipped.
        Dim riSelf As clRowIdentifier = GetIdentifierForOpenDataReference(oSettings, Key, "B0", GetOwner(oSettings))
        If Me.mColBankAccounts IsNot Nothing Then
            For Each oBankaccount As clOpenDataBankAccount In Me.mColBankAccounts
                oBankaccount.Import(oSettings, strOpendataUser, riSelf)
            Next
        End If
        If Me.mColWallets IsNot Nothing Then
            For Each oWallet As clOpenDataWallet In Me.mColWallets
                oWallet.Import(oSettings, strOpendataUser, riSelf)
            Next
        End If
        If Me.mColIdentifications IsNot Nothing Then
            For Each oIdent As clOpenDataIdentification In Me.mColIdentifications
                oIdent.Import(oSettings, strOpendataUser, riSelf)
            Next
        End If
        If Me.mColSubpersons IsNot Nothing Then
            For Each oPerson As clOpenDataSubPerson In Me.mColSubpersons
                oPerson.Import(oSettings, strOpendataUser, riSelf)
            Next
        End If
        If Me.mColEvents IsNot Nothing Then
            For Each oEvent As clOpenDataEvent In Me.mColEvents
                oEvent.Import(oSettings, strOpendataUser, riSelf)
            Next
        End If
        If Me.mColProperties IsNot Nothing Then
            For Each oProperty As clOpenDataProperty In Me.mColProperties
                oProperty.Import(oSettings, strOpendataUser, riSelf)
            Next
        End If
        If Me.mColCustomObjects IsNot Nothing Then
            For Each oCustomObject As clOpenDataCustomObject In Me.mColCustomObjects
                oCustomObject.Import(oSettings, strOpendataUser, riSelf)
            Next
        End If
        Return
    End Sub

    ''' <summary>
    ''' Goes through the Bankaccounts and Wallets getters, which return copies, and then recurses
    ''' into each subperson's Person, so usages of nested persons are imported against the same
    ''' contract.
    ''' </summary>
    Public Sub ImportUsages(oSettings As clOpenDataSettings, strOpendataUser As String, riContract As clRowIdentifier)
        If Me.Bankaccounts IsNot Nothing Then
            For Each oAccount As clOpenDataBankAccount In Me.Bankaccounts
                If oAccount.Usages IsNot Nothing Then
                    For Each oUsage As clOpenDataAccountUsage In oAccount.Usages
                        Me.ImportUsage(oSettings, strOpendataUser, oUsage, oAccount, riContract)
                    Next
                End If
            Next
        End If
        If Me.Wallets IsNot Nothing Then
            For Each oWallet As clOpenDataWallet In Me.Wallets
                If oWallet.Usages IsNot Nothing Then
                    For Each oUsage As clOpenDataAccountUsage In oWallet.Usages
                        Me.ImportUsage(oSettings, strOpendataUser, oUsage, oWallet, riContract)
                    Next
                End If
            Next
        End If
        If Me.mColSubpersons IsNot Nothing Then
            For Each oSubPerson As clOpenDataSubPerson In Me.mColSubpersons
                oSubPerson.Person.ImportUsages(oSettings, strOpendataUser, riContract)
            Next
        End If
    End Sub

    Private Sub ImportUsage(oSettings As clOpenDataSettings, strOpendataUser As String, oUsage As clOpenDataAccountUsage, oUsageTarget As clOpenDataObject, riContract As clRowIdentifier)
        ' Resolves the account or wallet row and the usage row; when the usage row is not found, a
        ' new row is prepared for its key instead.
        Dim riUsageTarget As clRowIdentifier = GetIdentifierForOpenDataReference(oSettings, oUsageTarget.Key, oUsageTarget.TableID, GetOwner(oSettings)), oRow As clRowData
        Dim riUsage As clRowIdentifier = GetIdentifierForOpenDataReference(oSettings, oUsage.Key, oUsage.TableID, GetOwner(oSettings))
        If riUsage Is Nothing Then
            oRow = GetRowForAddingForKey(oSettings, oUsage.Key, GetOwner(oSettings), oUsage.TableID)
        Else
            oRow = oSettings.DataBlock.QueryRow(riUsage)
        End If
        ' Without a modified value on this person, the comparison below is impossible, so the
        ' import stops with an exception.
        If Me.ModifiedNullable Is Nothing Then Throw New clOpenDataExternalException("missing modified field for " & oRow.Table.Entity & " " & Key)
        ' The usage fields are applied only when the stored row is not newer than this person, the
        ' row is new, or ForceImport is set; e.g. a stored row changed after the person's Modified
        ' value is skipped without error.
        If oRow.Modified <= Me.Modified OrElse oRow.Status = clRowData.enRowStatus.enPreparedForAdding OrElse oSettings.ForceImport Then
            For Each oField As clRowData.clFieldData In oUsage.GetFields(oSettings, riContract)
                oRow.SetFieldData(oField)
            Next
            ' Links the usage row to the account or wallet row through that row's key.
            oRow.SetFieldData(New clRowData.clFieldData("196B2", riUsageTarget.Key))
            If CheckRowForRequiredFields(oRow, oSettings.MetaInfo) = True Then
                If oRow.Status = clRowData.enRowStatus.enPreparedForAdding Then
                    ' For new rows, the first stored value of each key field is compared with the
                    ' value just set; a different natural or intermediate key throws, while a
                    ' different business key throws only when the row's own business key is not
                    ' empty.
                    Dim strNaturalKey As String = MakeText(oSettings.DataBlock.GetDom("19610", enDOMFunction.DOMFirst, oRow.Identifier))
                    Dim strIntermediateKey As String = MakeText(oSettings.DataBlock.GetDom("19720", enDOMFunction.DOMFirst, oRow.Identifier))
                    Dim strBusinessKey As String = MakeText(oSettings.DataBlock.GetDom("19620", enDOMFunction.DOMFirst, oRow.Identifier))
                    If IsNotEmpty(strNaturalKey) Then
                        If strNaturalKey <> oRow.FieldData("19610").ValueString Then
                            Throw New clOpenDataExternalException(_TF("ReferenceChange of {0} (key:{1}) not allowed", xtbl.ZK.Table.Entity, oUsage.Key))
                        End If
                    End If
                    If IsNotEmpty(strIntermediateKey) Then
                        If strIntermediateKey <> oRow.FieldData("19720").ValueString Then
                            Throw New clOpenDataExternalException(_TF("ReferenceChange of {0} (key:{1}) not allowed", xtbl.ZK.Table.Entity, oUsage.Key))
                        End If
                    End If
                    If IsNotEmpty(strBusinessKey) Then
                        If strBusinessKey <> oRow.FieldData("19620").ValueString Then
                            If oRow.FieldData("19620").Empty = False Then
                                Throw New clOpenDataExternalException(_TF("ReferenceChange of {0} (key:{1}) not allowed", xtbl.ZK.Table.Entity, oUsage.Key))
                            End If
                        End If
                    End If
                End If
                ' New rows go through AddNewData only when an import user is given; in every other
                ' case the row is stored with Save.
                If oRow.Status = clRowData.enRowStatus.enPreparedForAdding AndAlso IsNotEmpty(strOpendataUser) Then
                    clDataEngine.AddNewData(oSettings.DataBlock, oRow, strOpendataUser)
                Else
                    oRow.Save(oSettings.DataBlock)
                End If
            End If
        End If
    End Sub

End Class
