Namespace xtbl
''' <summary>
''' Codes in this class all start with "Q6". The holder fields run from Q6001 to Q6021 in
''' declaration order; ExtID is in the 800 range and the administration fields are in the 900 range.
''' </summary>
Public Class MS
    Public Const TableID As String = "Q6"
    Public Const ID As String = "Q6000"
    ''' <summary>
    ''' Account Holder
    ''' </summary>
    Public Const Holder As String = "Q6001"
    ''' <summary>
    ''' TaxNo
    ''' </summary>
    Public Const TaxNo As String = "Q6002"
    ''' <summary>
    ''' TaxCountry
    ''' </summary>
    Public Const TaxCountry As String = "Q6003"
    ''' <summary>
    ''' First Name
    ''' </summary>
    Public Const FirstName As String = "Q6004"
    ''' <summary>
    ''' Last Name
    ''' </summary>
    Public Const LastName As String = "Q6005"
    ''' <summary>
    ''' Natural Person
    ''' </summary>
    Public Const NaturalPerson As String = "Q6006"
    ''' <summary>
    ''' Organisation Holder Type
    ''' </summary>
    Public Const OrganisationHolderType As String = "Q6007"
    ''' <summary>
    ''' Company Name
    ''' </summary>
    Public Const CompanyName As String = "Q6008"
    ''' <summary>
    ''' Controlling Type
    ''' </summary>
    Public Const ControllingType As String = "Q6009"
    ''' <summary>
    ''' Address Country
    ''' </summary>
    Public Const AddressCountry As String = "Q6010"
    ''' <summary>
    ''' Address Line 1
    ''' </summary>
    Public Const AddressLine1 As String = "Q6011"
    ''' <summary>
    ''' Address Line 2
    ''' </summary>
    Public Const AddressLine2 As String = "Q6012"
    ''' <summary>
    ''' Birth Day
    ''' </summary>
    Public Const BirthDay As String = "Q6013"
    ''' <summary>
    ''' Birth City
    ''' </summary>
    Public Const BirthCity As String = "Q6014"
    ''' <summary>
    ''' AcctHolderType
    ''' </summary>
    Public Const FATCA_AcctHolderType As String = "Q6015"
    ''' <summary>
    ''' TaxPayerImplementingDate
    ''' </summary>
    Public Const TaxPayerImplementingDate As String = "Q6016"
    ''' <summary>
    ''' NationalExemptions
    ''' </summary>
    Public Const NationalExemptions As String = "Q6017"
    ''' <summary>
    ''' ProvisionText
    ''' </summary>
    Public Const ProvisionText As String = "Q6018"
    ''' <summary>
    ''' Language
    ''' </summary>
    Public Const Language As String = "Q6019"
    ''' <summary>
    ''' Role
    ''' </summary>
    Public Const Role As String = "Q6020"
    ''' <summary>
    ''' AffectedPerson
    ''' </summary>
    Public Const AffectedPerson As String = "Q6021"
    ''' <summary>
    ''' ExtID uses suffix 800 here but 912 in RM (S0912), so the suffix of a like-named field
    ''' differs from table to table.
    ''' </summary>
    Public Const ExtID As String = "Q6800"
    ''' <summary>
    ''' Ends in "Q4", MD's TableID, following the pattern own TableID, then "6", then another
    ''' table's TableID.
    ''' </summary>
    Public Const MeldungsDetailID As String = "Q66Q4"
    ''' <summary>
    ''' Ends in "Q6", this class's own TableID, unlike MeldungsDetailID, which ends in MD's.
    ''' DG.ParentID ends in DG's own code in the same way.
    ''' </summary>
    Public Const Parent As String = "Q66Q6"

    Public Const Changed As String = "Q6900"
    Public Const Replicationdate As String = "Q6901"
    Public Const Created As String = "Q6903"
    Public Const CreatedBy As String = "Q6904"
    Public Const Modified As String = "Q6907"
    Public Const ModifiedBy As String = "Q6908"
    ''' <summary>
    ''' HideLog keeps the 913 suffix it has in MD (Q4913).
    ''' </summary>
    Public Const HideLog As String = "Q6913"
    Public Const Owner As String = "Q6999"

    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return mdGlobals.TableMap(MS.TableID)
        End Get
    End Property
End Class
End Namespace
