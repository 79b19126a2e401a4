' Field ids for table 09, built as TableID plus a three-character code, with the Table property
' resolving the table entry from mdGlobals.TableMap.
Namespace xtbl
Public Class PE
#Region "Constants"
    ''' <summary>
    ''' Kept as a string so the leading zero survives: EntityID is "09" &amp; "800" = "09800",
    ''' whereas a numeric table id would drop it.
    ''' </summary>
    Public Const TableID = "09"
    '00
    Public Const ID = TableID & Entry_ID
    ''' <summary>
    ''' Codes 800 to 828 run without gaps, so a field appended here would get "09829".
    ''' </summary>
    Public Const EntityID = TableID & "800"
    Public Const EntryType = TableID & "801"
    Public Const EntryStatus = TableID & "802"
    Public Const OrgType = TableID & "803"
    Public Const LegalBasis = TableID & "804"
    Public Const RegDate = TableID & "805"
    Public Const DelDate = TableID & "806"
    Public Const PDFLink = TableID & "807"
    Public Const Program = TableID & "808"
    Public Const Remark = TableID & "809"
    Public Const Country = TableID & "810"
    Public Const Lastname = TableID & "811"
    Public Const Firstname = TableID & "812"
    Public Const Middlename = TableID & "813"
    Public Const Wholename = TableID & "814"
    Public Const Gender = TableID & "815"
    Public Const Title = TableID & "816"
    Public Const Position = TableID & "817"
    Public Const Language = TableID & "818"
    Public Const StreetNr = TableID & "819"
    Public Const Street = TableID & "820"
    Public Const Zip = TableID & "821"
    Public Const City = TableID & "822"
    Public Const co = TableID & "823"
    Public Const BirthDate = TableID & "824"
    Public Const BirthPlace = TableID & "825"
    Public Const PassportNumber = TableID & "826"
    Public Const Company = TableID & "827"
    ''' <summary>
    ''' Type is bracketed because it is a keyword, and callers still write PE.Type.
    ''' </summary>
    Public Const [Type] = TableID & "828"
    'cross fields internal 
    Public Const Changed = TableID & "900"
    Public Const ReplicationDate = TableID & "901"
    Public Const Created = TableID & "903"
    Public Const CreatedBy = TableID & "904"
    'cross fields external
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
