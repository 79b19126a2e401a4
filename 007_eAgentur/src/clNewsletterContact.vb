' Holds a newsletter contact and can fill it from a stored address row, with FieldID and FieldIDs
' attributes on its properties naming the row fields that feed each property. The constructor
' taking clAddress refreshes the address row, then FillFromRow reads Id from the newsletter-ID
' field, the attributed properties and the custom fields named by a mapping. Two nested contract
' resolvers rename members between .NET and JSON names, one for writing and one for reading.
' GetIdentifier returns the address identifier that relation calls use to link a contact to a
' local record.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization
Imports mimevel.interfaces

Public Class clNewsletterContact
    Private mAddress As clAddress
    ''' <summary>
    ''' Field ID read into Id by FillFromRow; the third constructor can replace it.
    ''' </summary>
    Private mstrNewsletterID As String = "B0405"

    Public Property Id As String
    ''' <summary>
    ''' The IDs are tried in order, and the first non-null value is used.
    ''' </summary>
    <FieldIDs(New String() {"B0821", "B0822"})>
    Public Property Email As String
    <FieldID("B0804")>
    Public Property FirstName As String
    <FieldID("B0805")>
    Public Property LastName As String
    <FieldID("B0807")>
    Public Property Address As String
    <FieldID("B0810")>
    Public Property City As String
    <FieldID("B0809")>
    Public Property PLZ As String
    <FieldID("B0815")>
    Public Property PhonePriv As String
    <FieldID("B0817")>
    Public Property Phone As String
    <FieldID("B0883")>
    Public Property OptIn As Integer

    Public Property CustomFields As Dictionary(Of String, String)

    Public Sub New()
        CustomFields = New Dictionary(Of String, String)
    End Sub

    Public Sub New(strEmailAddress As String)
        Me.Email = strEmailAddress
        CustomFields = New Dictionary(Of String, String)
    End Sub

    Public Sub New(oAddress As clAddress, dictCustomFieldMapping As Dictionary(Of String, String), Optional strNewsletterIDFieldID As String = "B0405")
        mAddress = oAddress
        mstrNewsletterID = strNewsletterIDFieldID
        mAddress.FillRowFromProperties()
        ' mAddress must be set, since its row supplies every value.
        FillFromRow(mAddress.Row, dictCustomFieldMapping)
    End Sub

    Private Sub FillFromRow(oRowData As clRowData, dictCustomFieldMapping As Dictionary(Of String, String))
        Dim oColData = oRowData.FieldData(mstrNewsletterID, Nothing)
        Id = oColData.ValueString

        For Each oProperty In Me.GetType().GetProperties()
            Try
                For Each oAttribute In oProperty.GetCustomAttributes(False)
                    ' Once Email holds a value, its remaining attributes are skipped, so the
                    ' earlier source stays.
                    If oProperty.Name = "Email" AndAlso mdTools.IsNotEmpty(oProperty.GetValue(Me)?.ToString) Then
                        Continue For
                    End If
                    If TypeOf oAttribute Is FieldID Then
                        Dim oFieldId As FieldID = DirectCast(oAttribute, FieldID)
                        oColData = oRowData.FieldData(oFieldId.GetID, Nothing)
                        Dim oValue As Object = oColData.Value
                        If Not oValue Is Nothing Then
                            ' A null field leaves the property unchanged; a value of the wrong
                            ' type makes SetValue throw, which is swallowed below so the other
                            ' properties still fill.
                            oProperty.SetValue(Me, oValue)
                        End If
                    ElseIf TypeOf oAttribute Is FieldIDs Then
                        For Each value As FieldID In DirectCast(oAttribute, FieldIDs).GetAttributes
                            oColData = oRowData.FieldData(value.GetID, Nothing)
                            Dim oValue As Object = oColData.Value
                            If Not oValue Is Nothing Then
                                oProperty.SetValue(Me, oValue)
                                Exit For
                            End If
                        Next
                    End If
                Next
            Catch ex As Exception
                mdLogger.SilentlyIgnoreException(ex)
            End Try
        Next

        If CustomFields Is Nothing Then
            CustomFields = New Dictionary(Of String, String)
        End If
        ' Cleared so repeated fills do not hit duplicate keys on Add; mapping keys are row field
        ' IDs and values are custom-field names, e.g. an entry F to Name stores the row's F value
        ' under Name.
        CustomFields.Clear()
        For Each kp In dictCustomFieldMapping
            CustomFields.Add(kp.Value, oRowData.FieldData(kp.Key, Nothing).ValueString)
        Next
    End Sub

    ''' <summary>
    ''' Used for writing: a member is emitted only if the mapping names it, and then under the
    ''' mapped JSON name.
    ''' </summary>
    Public Class SerializationMappingResolver : Inherits DefaultContractResolver
        Private dictMapping As Dictionary(Of String, String)
        Private mbShouldSerializeId As Boolean = True

        Public Sub New(memberNameToJsonNameMap As Dictionary(Of String, String), Optional bShouldSerializeId As Boolean = True)
            Me.dictMapping = memberNameToJsonNameMap
            mbShouldSerializeId = bShouldSerializeId
        End Sub

        Protected Overrides Function CreateProperty(ByVal member As Reflection.MemberInfo, ByVal memberSerialization As Newtonsoft.Json.MemberSerialization) As JsonProperty
            Dim prop = MyBase.CreateProperty(member, memberSerialization)
            If member.Name = "Id" Then
                ' Because the mapping check follows, Id is written only when it is mapped and the
                ' flag is true; an unmapped Id is suppressed either way.
                prop.ShouldSerialize = Function(instance As Object) mbShouldSerializeId
            End If
            If dictMapping.ContainsKey(member.Name) Then
                prop.PropertyName = dictMapping(member.Name)
            Else
                ' Unmapped members are never written, e.g. with only Email mapped to EmailAddress,
                ' just EmailAddress appears.
                prop.ShouldSerialize = Function(instance As Object) False
            End If
            Return prop
        End Function
    End Class

    Public Class DeserializationMappingResolver : Inherits DefaultContractResolver
        ' maps JSON input to the target class

        Private dict As Dictionary(Of String, String)

        Public Sub New(Optional memberNameToJsonNameMap As Dictionary(Of String, String) = Nothing)
            dict = memberNameToJsonNameMap
            If dict Is Nothing Then
                dict = New Dictionary(Of String, String)

            End If
        End Sub

        Protected Overrides Function ResolvePropertyName(propertyName As String) As String
            Dim strPropertyName As String = ""

            ' Names missing from the map fall back to the default resolver's name.
            If Not dict.TryGetValue(propertyName, strPropertyName) Then
                Return MyBase.ResolvePropertyName(propertyName)
            End If

            Return strPropertyName
        End Function
    End Class

    ''' <summary>
    ''' Contacts not built from an address return Nothing, which AddContact and UpdateContact check
    ''' before touching relations.
    ''' </summary>
    Public Function GetIdentifier() As clRowIdentifier

        If mAddress IsNot Nothing Then
            Return mAddress.Identifier
        End If

        Return Nothing
    End Function
End Class
