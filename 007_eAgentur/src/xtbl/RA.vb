' Holds the field codes of table "R1" as string constants and returns its entry from
' mdGlobals.TableMap. Several fields are marked Obsolete. They still compile, but each reference
' to them draws a compiler warning.
Namespace xtbl
''' <summary>
''' Analysen
''' </summary>
Public Class RA
    Public Const TableID As String = "R1"
    Public Const ID As String = "R1000"

#Region "Einstellen/Datei übertragen"
    ''' <summary>
    ''' verantwortlicher Mandant
    ''' </summary>
    Public Const Responsible As String = "R1698"

    Public Const TimeseriesItemID As String = "R16I2"
    ''' <summary>
    ''' Deleting an Obsolete constant breaks any caller that still names it. The attribute only
    ''' warns.
    ''' </summary>
    <Obsolete> Public Const RisikoID As String = "R16R7"
    <Obsolete> Public Const PlanPostenID As String = "R16P1"
    <Obsolete> Public Const PlanPostenOwner As String = "R17P1"
    <Obsolete> Public Const Korrelation As String = "R1800"
    <Obsolete> Public Const VarNeg As String = "R1801"
    <Obsolete> Public Const VarPos As String = "R1802"
    <Obsolete> Public Const VarUnit As String = "R1803"
    Public Const Name As String = "R1804"
    Public Const Description As String = "R1805"

    ''' <summary>
    ''' Bewertungsform
    ''' </summary>
    Public Const [Type] As String = "R1806"

    Public Const Value As String = "R1807"
    Public Const Method As String = "R1808"
    Public Const Variance As String = "R1809"

#End Region

#Region "Administration"
    Public Const Changed As String = "R1900"
    Public Const Replicationdate As String = "R1901"
    Public Const Created As String = "R1903"
    Public Const CreatedBy As String = "R1904"
    Public Const Modified As String = "R1907"
    Public Const ModifiedBy As String = "R1908"
    ''' <summary>
    ''' Bezeichner is obsolete here, while MD and RI in this namespace declare a field of the same
    ''' name that is not marked obsolete.
    ''' </summary>
    <Obsolete> Public Const Bezeichner As String = "R1930"
    Public Const Owner As String = "R1999"
#End Region

    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return mdGlobals.TableMap(RA.TableID)
        End Get
    End Property
End Class
End Namespace
