''' <summary>
''' Verknüpfung (Tabelle LK / C4) zwischen einem Ziel- und einem betroffenen Datensatz, z.B. ein
''' Favorit (Ziel: Benutzer, betroffen: Datensatz) oder die Beobachtung eines Datensatzes.
''' </summary>
<TableID("C4")>
Public Class clLink
    Inherits clRowObjectsBase

    ''' <summary> Art der Verknüpfung (Feld C4808).
    ''' </summary>
    Public Enum enLinktype
        ''' <summary> Ziel: Datei, betroffen: Ereignis, zu dem die Datei abgelegt wurde </summary>
        enLink_enOldEventToFileLink = 2
        ''' <summary> Ziel: Benutzer, betroffen: Favorit des Benutzers </summary>
        enLink_enFavorite = 4
        ''' <summary> Ziel: Benutzer, betroffen: beobachteter Datensatz </summary>
        enLink_enChangeObserver = 9
        ''' <summary> Ziel: Vertrag, betroffen: Vertriebskontingent (clSalesQuotaUsage) </summary>
        enLink_enSalesQuota = 12
        ''' <summary> Freigabe eines Geheimnisses an einen Empfänger (clSecretAccess) </summary>
        enLink_enSecureAccess = 13
    End Enum

#Region "Konstruktoren"
    Public Sub New()
    End Sub

    Public Sub New(DataBlock As clDataBlock)
        MyBase.New(DataBlock)
    End Sub

    Public Sub New(DataBlock As clDataBlock, oRI As clRowIdentifier)
        MyBase.New(DataBlock, oRI)
    End Sub

    Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(DataBlock, oRow)
    End Sub
#End Region

#Region "Eigenschaften"
    <FieldID("C4800")>
    Public Property TargetID As String

    <FieldID("C4801")>
    Public Property TargetTable As String

    <FieldID("C4802")>
    Public Property TargetOwner As String

    <FieldID("C4803")>
    Public Property TargetZusatzID As String

    <FieldID("C4804")>
    Public Property Comment As String

    <FieldID("C4805")>
    Public Property ConcernID As String

    <FieldID("C4806")>
    Public Property ConcernTable As String

    <FieldID("C4807")>
    Public Property ConcernOwner As String

    <FieldID("C4808")>
    Public Property Typ As Integer

    <mdColumnStyle.NoColumn>
    Public ReadOnly Property Linktype As enLinktype
        Get
            Return CType(Typ, enLinktype)
        End Get
    End Property

    ''' <summary> Der Zieldatensatz aus C4800 (Schlüssel), C4802 (Besitzer) und C4801 (Tabelle); ohne Schlüssel Nothing.
    ''' </summary>
    <mdColumnStyle.NoColumn>
    Public Property TargetIdentifier As clRowIdentifier
        Get
            If mdTools.IsEmpty(TargetID) Then Return Nothing
            Return New clRowIdentifier(TargetID, TargetOwner, TargetTable)
        End Get
        Set(value As clRowIdentifier)
            TargetID = value?.Key
            TargetOwner = value?.Owner
            TargetTable = value?.TableID
        End Set
    End Property

    ''' <summary> Der betroffene Datensatz aus C4805 (Schlüssel), C4807 (Besitzer) und C4806 (Tabelle); ohne Schlüssel Nothing.
    ''' </summary>
    <mdColumnStyle.NoColumn>
    Public Property ConcernIdentifier As clRowIdentifier
        Get
            If mdTools.IsEmpty(ConcernID) Then Return Nothing
            Return New clRowIdentifier(ConcernID, ConcernOwner, ConcernTable)
        End Get
        Set(value As clRowIdentifier)
            ConcernID = value?.Key
            ConcernOwner = value?.Owner
            ConcernTable = value?.TableID
        End Set
    End Property
#End Region

End Class
