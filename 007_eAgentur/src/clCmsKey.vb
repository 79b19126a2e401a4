Public Class clCmsKey
    Inherits clRowObjectsBase

#Region "FieldProperties"

    ''' <summary>Gets or sets the field containing the value for the CMS key</summary>
    <FieldID("9R800")>
    Public Property CMSKey As String

    ''' <summary>Gets or sets the field that describes the type of content that a key holds
    ''' (Kundentext, Fotos, Tags)</summary>
    <FieldID("9R801")>
    Public Property ContentType As Integer

    ''' <summary>Gets or sets the field that references the table that a key corresponds to.</summary>
    <FieldID("9R802")>
    Public Property TargetTable As String

    ''' <summary>Gets or sets the field containing the start-date for the key's validity.</summary>
    <FieldID("9R804")>
    Public Property ValidFrom As Date?

    ''' <summary>Gets or sets the field containing the end-date for the key's validity.</summary>
    <FieldID("9R805")>
    Public Property ValidUntil As Date?

#End Region

#Region "TableID"

    ''' <summary>
    ''' Every FieldID in this class starts with this table ID, e.g. "9R800".
    ''' </summary>
    Public Overrides ReadOnly Property TableID() As String
        Get
            Return "9R"
        End Get
    End Property

#End Region

#Region "Custom Properties"

    ''' <summary>
    ''' Possible values for the keys display-permissions
    ''' </summary>
    Public Enum enDisplayRestriction
        ''' <summary>
        ''' The enum values are bit positions, not mask values. GetAllowedBitmask passes them to
        ''' SetBit and IsBitSet as indexes.
        ''' </summary>
        <ComponentModel.Description("öffentlich")>
        [Public] = 0

        <ComponentModel.Description("registrierter Benutzer")>
        User = 1

        <ComponentModel.Description("Vermittler")>
        Agent = 2

        <ComponentModel.Description("Beteiligter")>
        Holding = 3

    End Enum

#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(DataBlock As clDataBlock, ri As clRowIdentifier)
        MyBase.New(DataBlock, ri)
    End Sub

    Public Sub New(Datablock As clDataBlock, oRow As clRowData)
        MyBase.New(Datablock, oRow)
    End Sub

#End Region

#Region "Other Functionality ??"

    ''' <summary>
    ''' Since a current-user can hold more than one of our key-types
    ''' and some of our key-types also contain one another (at least the lower-case ones) with a toggle-button
    ''' we have to always add a key and child-permissions, and remove subordinate child-permissions when othe higher rights are
    ''' handed out.
    '''
    ''' I.e. For Keys: 1. Public & 2. User - Which are toggled on.
    ''' Toggling {1} On should give the user ( 1 + 2 ) - With {2} toggled on adding {1} should remove the {2}
    ''' Toggling {agent} On should remove only {public} & {user}, while {agent} & {owner} complement each other
    ''' </summary>
    ''' <param name="nCurrentMask"></param>
    ''' <param name="enToggledBit"></param>
    ''' <returns></returns>
    Public Shared Function GetAllowedBitmask(ByVal nCurrentMask As Integer, ByVal enToggledBit As enDisplayRestriction) As Integer

        ' The Current-User has toggled that display-bit
        ' Bitmask:  0 - Public
        '           1 - User
        '           2 - Agent
        '           3 - Holding

        Select Case enToggledBit
            ' nCurrentMask must already contain the new state of the toggled bit. Each case reads
            ' that bit to tell whether it was switched on or off.
            Case enDisplayRestriction.Public
                ' The Current-User has toggled this bit-mask on/off
                If IsBitSet(nCurrentMask, enDisplayRestriction.Public) Then ' THe Current-User has this bit toggled on
                    ' Returns a mask holding only the toggled bit, so all other permissions are
                    ' dropped.
                    Return SetBit(0, CInt(enToggledBit))
                Else ' The Current-User has this bit toggled off
                    Return 0
                End If

            Case enDisplayRestriction.User
                ' The literal 1 here is enDisplayRestriction.User.
                If IsBitSet(nCurrentMask, 1) Then ' THe Current-User has this bit toggled on

                    ' The only thing that can coexist with User in terms of toggles is public.
                    Return SetBit(0, CInt(enToggledBit))

                Else
                    Return 0
                End If
            ' Only the Public and User bits are cleared; Agent and Holding stay as given. For
            ' example, a mask with Public, User and Agent set comes back with only Agent.
            Case enDisplayRestriction.Agent, enDisplayRestriction.Holding

                ' Calculate a new permission bitmask, removing all toggles for public, user.
                ' Adding or removing a Holding- or Agent-toggle fully supercedes these
                ' permissions.
                Return (nCurrentMask And Not (SetBit(0, enDisplayRestriction.Public) Or SetBit(0, enDisplayRestriction.User)))

            ' A value outside the enum leaves the mask unchanged.
            Case Else
                Return nCurrentMask
        End Select

    End Function
#End Region

End Class
