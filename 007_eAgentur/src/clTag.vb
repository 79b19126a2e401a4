''' <summary>
''' Represents a tag attached to one target record of several possible kinds. ObjectTableID decides
''' which key property holds the target. Target reads and writes that link, filling related key,
''' owner and person fields from the data block when it is set. TargetToString, SearchName and
''' CommentsToString build display text from the same fields. CheckAccess, ElevationAllowed and
''' EditAllowed gate actions and edits using the Actions flags, the elevation settings and the
''' current user's logon and groups.
''' </summary>
<TableID("2F")>
Public Class clTag
    Inherits clCheckableNotifyRowObjectsBase
    Implements IEqualityComparer(Of clTag)

    <FieldID("2F610")> Public Property Customer As String
    <FieldID("2F620")> Public Property Contract As String
    <FieldID("2F680")> Public Property Holding As String
    <FieldID("2F621")> Public Property Product As String
    <FieldID("2F608")> Public Property Country As String
    <FieldID("2F650")> Public Property Agent As String
    <FieldID("2F6B0")> Public Property Person As String
    <FieldID("2F62G")> Public Property Type As String
    <FieldID("2F800")> Public Property Comment As String
    <FieldID("2F903")> Public Property Created As Date?
    <FieldID("2F904")> Public Property CreatedBy As String

    ''' <summary>
    ''' The FieldIDGetOnly properties use an ID range separate from the stored fields above.
    ''' </summary>
    <FieldIDGetOnly("2G800")> Public Property TypeName As String
    <FieldIDGetOnly("2G801")> Public Property TypeComment As String
    <FieldIDGetOnly("2G803")> Public Property ObjectTableID As String
    ''' <summary>
    ''' Actions is a bit set tested by CheckAccess with IsBitSet, so one tag can cover several
    ''' actions at once.
    ''' </summary>
    <FieldIDGetOnly("2G802")> Public Property Actions As clTagAction.enTagAction
    <FieldIDGetOnly("2G805")> Public Property ElevatedEditOnly As Boolean
    <FieldIDGetOnly("2G804")> Public Property ElevatedOverride As Boolean
    <FieldIDGetOnly("2G698")> Public Property ElevatedUser As String
    <FieldIDGetOnly("2G807")> Public Property ColorHexCode As String
    <FieldIDGetOnly("2G806")> Public Property Priority As Integer?

    Public Sub New()

    End Sub

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)

    End Sub

    Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(oDataBlock, oRow)

    End Sub

    Public Overrides Sub SetDefaults()
        FillAdditionalTables = True
    End Sub

    ''' <summary>
    ''' The getter builds the identifier from the key property matching ObjectTableID, using Product
    ''' as owner for the PR, PV and BN tables and Owner otherwise; any other ObjectTableID yields
    ''' Nothing.
    ''' </summary>
    <mdColumnStyle.NoColumn>
    Public Property Target As clRowIdentifier
        Get
            Select Case ObjectTableID
                Case xtbl.PR.TableID
                    Return New clRowIdentifier(Product, Product, xtbl.PR.TableID)
                Case xtbl.KU.TableID
                    Return New clRowIdentifier(Customer, Owner, xtbl.KU.TableID)
                Case xtbl.PV.TableID
                    Return New clRowIdentifier(Contract, Product, xtbl.PV.TableID)
                Case xtbl.BN.TableID
                    Return New clRowIdentifier(Holding, Product, xtbl.BN.TableID)
                Case xtbl.LD.TableID
                    Return New clRowIdentifier(Country, Owner, xtbl.LD.TableID)
                Case xtbl.VE.TableID
                    Return New clRowIdentifier(Person, Owner, xtbl.VE.TableID)
                Case xtbl.BE.TableID
                    Return New clRowIdentifier(Agent, Owner, xtbl.BE.TableID)
                Case Else
                    Return Nothing
            End Select
        End Get
        Set
            ' ObjectTableID is set first so the Select below and the other target-based properties
            ' follow the new target. Each case overwrites only the properties it names, so the PR
            ' case changes nothing but Product.
            ObjectTableID = Value.TableID
            Select Case ObjectTableID
                Case xtbl.PR.TableID
                    Product = Value.Key
                Case xtbl.KU.TableID
                    Customer = Value.Key
                    Owner = Value.Owner
                    ' Person is read from the target row itself, so DataBlock must be able to load
                    ' that row.
                    Person = DataBlock.QueryRow(Value).FieldData("106B0").ValueString
                Case xtbl.BE.TableID
                    Agent = Value.Key
                    Owner = Value.Owner
                    Person = DataBlock.QueryRow(Value).FieldData("506B0").ValueString
                Case xtbl.VE.TableID
                    Person = Value.Key
                    Owner = Value.Owner
                Case xtbl.PV.TableID
                    Contract = Value.Key
                    Product = Value.Owner
                    ' For a PV target with key K and owner P, Contract becomes K and Product
                    ' becomes P. The loaded contract row then supplies Holding, Customer and
                    ' Owner. The customer row found by Customer supplies Person, so Customer must
                    ' be set before that last query.
                    Dim rdContract As clRowData = DataBlock.QueryRow(Value)
                    Holding = rdContract.FieldData("20610").ValueString
                    Customer = rdContract.FieldData("20610").ValueString
                    Owner = rdContract.FieldData("20710").ValueString
                    Person = DataBlock.QueryRow(New clRowIdentifier(Customer, xtbl.KU.Table)).FieldData("106B0").ValueString
                Case xtbl.BN.TableID
                    ' Holding and Customer both take the key, and Product and Owner both take the
                    ' owner; Person then comes from the customer row with that key.
                    Holding = Value.Key
                    Product = Value.Owner
                    Customer = Value.Key
                    Owner = Value.Owner
                    Person = DataBlock.QueryRow(New clRowIdentifier(Customer, xtbl.KU.Table)).FieldData("106B0").ValueString
                Case xtbl.LD.TableID
                    Country = Value.Key
                    Owner = Value.Owner
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Shows both key and owner for the two-part targets, and a fixed fallback text for an unknown
    ''' table ID.
    ''' </summary>
    Public ReadOnly Property TargetToString As String
        Get
            Select Case ObjectTableID
                Case xtbl.PR.TableID
                    Return _TF("Produkt {0}", Product)
                Case xtbl.KU.TableID
                    Return _TF("Kunde {0}", Customer)
                Case xtbl.PV.TableID
                    Return _TF("Vertrag {0}/{1}", Contract, Product)
                Case xtbl.BN.TableID
                    Return _TF("Beteiligung {0}/{1}", Holding, Product)
                Case xtbl.LD.TableID
                    Return _TF("Land {0}", Country)
                Case xtbl.BE.TableID
                    Return _TF("Vermittler {0}", Agent)
                Case xtbl.VE.TableID
                    Return _TF("Person {0}", Person)
                Case Else
                    Return _T("Unbekannter Zieldatensatz")
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Cache for SearchName, filled on first read and not cleared when Target changes.
    ''' </summary>
    Private mstrSeachName As String
    Public ReadOnly Property SearchName As String
        Get
            ' The lookup reruns while the cached text is empty, so an empty result is retried on
            ' the next read rather than kept.
            If IsEmpty(mstrSeachName) Then
                Select Case ObjectTableID
                    ' All these targets resolve the name through Person, so Target must have
                    ' filled Person before the first read.
                    Case xtbl.VE.TableID, xtbl.BE.TableID, xtbl.KU.TableID, xtbl.PV.TableID, xtbl.BN.TableID
                        mstrSeachName = MakeText(DataBlock.GetDomFirst("B0890", {"B0000", Person}, {"B0999", xtbl.AD.Table.DefaultOwner}))
                    Case xtbl.PR.TableID
                        mstrSeachName = MakeText(DataBlock.GetDomFirst("21001", {"21999", Product}, {"21999", Product}))
                    Case xtbl.LD.TableID
                        mstrSeachName = MakeText(DataBlock.GetDomFirst("08801", {"08000", Country}, {"08999", xtbl.LD.Table.DefaultOwner}))
                    Case Else
                        mstrSeachName = _T("-")
                End Select
            End If
            Return mstrSeachName
        End Get
    End Property

    Public ReadOnly Property ActionsToString As String
        Get
            Return clTagAction.TagActionToString(Actions)
        End Get
    End Property

    Public ReadOnly Property CommentsToString As String
        Get
            ' Comment "A" and TypeComment "B" give A, a dashed line and B on three lines; the
            ' separator appears only when both are non-empty.
            Return MakeText(Comment) & If(IsNotEmpty(Comment) AndAlso IsNotEmpty(TypeComment), vbNewLine & "------------------" & vbNewLine, "") & MakeText(TypeComment)
        End Get
    End Property

    Public Shared Function ValidTargetTable(strTableID As String) As Boolean
        Return IsOneOf(strTableID, TableMap.TagTables)
    End Function

    Public Function CheckAccess(oEventArgs As clTagAction.clTagActionEventArgs) As clTagAction.clTagActionCheckAccessResult
        ' Only an action whose bit is set in Actions is checked. A result carries this tag only
        ' when its check failed; every other path returns the None result.
        If IsBitSet(Actions, oEventArgs.Action) Then
            Dim oResult = New clTagAction.clTagActionCheckAccessResult(oEventArgs.Action)
            If oResult.CheckFailed Then
                oResult.Tag = Me
                Return oResult
            End If
        End If
        Return New clTagAction.clTagActionCheckAccessResultNone
    End Function

    Public Overloads Function Equals(x As clTag, y As clTag) As Boolean Implements IEqualityComparer(Of clTag).Equals
        ' Equality ignores the target and all other fields, so two tags with the same Key and
        ' Owner are equal.
        Return x.Key = y.Key AndAlso x.Owner = y.Owner
    End Function

    Public Overloads Function GetHashCode(obj As clTag) As Integer Implements IEqualityComparer(Of clTag).GetHashCode
        ' Equal tags share Key and Owner, so they always get the same hash, as hashed collections
        ' need.
        Return obj.Key.GetHashCode Or obj.Owner.GetHashCode
    End Function

    ''' <summary>
    ''' Determine if this tag can be elevated by the current user.
    ''' </summary>
    ''' <returns>True if elevation is allowed, false otherwise.</returns>
    Public Function ElevationAllowed() As Boolean
        ' Without ElevatedOverride no user may elevate, whatever ElevatedUser holds.
        If Not ElevatedOverride Then Return False
        'check elevated user (ElevatedUser may be empty, "Default" or contain the explicit logon name/group name)
        If String.IsNullOrEmpty(ElevatedUser) _
        OrElse ElevatedUser.ToLower.Equals("Default".ToLower) _
        OrElse ElevatedUser.ToLower.Equals(User.LogonUserID.ToLower) Then Return True

        ' A missing group list denies. Group names are matched case-insensitively, so ElevatedUser
        ' "Sales" matches a group "sales".
        If User.Groups Is Nothing Then Return False
        For Each group As String In User.Groups
            If group.ToLower.Equals(ElevatedUser.ToLower) Then Return True
        Next

        Return False
    End Function

    Public Function EditAllowed() As Boolean
        ' Editing is open to everyone unless ElevatedEditOnly is set; the user and group checks
        ' below then match those in ElevationAllowed.
        If Not ElevatedEditOnly Then Return True
        'check elevated user (ElevatedUser may be empty, "Default" or contain the explicit logon name/group name)
        If String.IsNullOrEmpty(ElevatedUser) _
        OrElse ElevatedUser.ToLower.Equals("Default".ToLower) _
        OrElse ElevatedUser.ToLower.Equals(User.LogonUserID.ToLower) Then Return True

        If User.Groups Is Nothing Then Return False
        For Each group As String In User.Groups
            If group.ToLower.Equals(ElevatedUser.ToLower) Then Return True
        Next

        Return False
    End Function


End Class
