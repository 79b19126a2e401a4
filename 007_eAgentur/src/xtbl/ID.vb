' Field ids for table 13 as string constants, each the TableID followed by a three-character code,
' and Table resolves the table entry from mdGlobals.TableMap.
Namespace xtbl
''' <summary>
''' Ausweise
''' </summary>
''' <remarks>
''' </remarks>
Public Class ID
#Region "Constants"
    Public Const TableID = "13"
    ''' <summary>
    ''' Yields "13000", using the 000 code as KU.MgNr ("10000") and SO.ID ("11000") do.
    ''' </summary>
    Public Const czk = TableID & "000"
    ''' <summary>
    ''' Ends in "12", the TableID of IT.
    ''' </summary>
    Public Const Typ = TableID & "612"
    Public Const BeNr = TableID & "650"
    Public Const AddressID = TableID & Entry_AddressID
    Public Const Termin = TableID & "813"
    Public Const GueltigBis = TableID & "814"
    <Obsolete> Public Const EMail = TableID & "811"
    Public Const Bemerkung = TableID & "812"
    'cross fields internal
    Public Const Changed = TableID & "900"
    Public Const ReplicationDate = TableID & "901"
    Public Const Created = TableID & "903"
    Public Const CreatedBy = TableID & "904"
    Public Const Modified = TableID & "907"
    Public Const ModifiedBy = TableID & "908"
    Public Const ExtID = TableID & "912"
    Public Const Search = TableID & "930"
    'cross fields external
    '04
    'Address
    '05 'Adress
    <Obsolete> Public Const Firma = TableID & "800"
    ''' <summary>
    ''' The obsolete codes 800–815 still own their ids. Bemerkung ("13812"), Termin ("13813") and
    ''' GueltigBis ("13814") sit in the same range, so a new field must not take any of these
    ''' suffixes.
    ''' </summary>
    <Obsolete> Public Const Anrede = TableID & "801"
    <Obsolete> Public Const Name = TableID & "802"
    <Obsolete> Public Const Vorname = TableID & "803"
    <Obsolete> Public Const Strasse = TableID & "804"
    <Obsolete> Public Const Land = TableID & "805"
    <Obsolete> Public Const PLZ = TableID & "806"
    <Obsolete> Public Const Wohnort = TableID & "807"
    <Obsolete> Public Const Telefon = TableID & "808"
    <Obsolete> Public Const Telefax = TableID & "809"
    <Obsolete> Public Const MobilTel = TableID & "810"
    <Obsolete> Public Const Titel = TableID & "815"
    '99
    'OwnerField
    Public Const Owner = TableID & "999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return mdGlobals.TableMap.Item(TableID)
        End Get
    End Property
#End Region
End Class
End Namespace
