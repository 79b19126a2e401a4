' Provides the field codes of table "R6" and its entry from mdGlobals.TableMap. The first four
' codes lie in an "R66xx" range with letters in their last positions. The name, insolvency and
' value fields use plain "R68xx" codes.
Namespace xtbl
Public Class RO

    Public Const TableID As String = "R6"
    Public Const ID As String = "R6000"

#Region "Einstellen"
    ''' <summary>
    ''' Fonds oder Portfolio
    ''' </summary>
    Public Const Produkt As String = "R6621"

    ''' <summary>
    ''' Gesellschaft
    ''' </summary>
    Public Const Gesellschaft As String = "R662A"

    ''' <summary>
    ''' Ebene here is not marked obsolete, unlike the fields of that name in RB and RI.
    ''' </summary>
    Public Const Ebene As String = "R66R5"
    Public Const AssetID As String = "R66P7"

    ''' <summary>
    '''  Name
    ''' </summary>
    Public Const Name As String = "R6800"

    ''' <summary>
    ''' Insolvenzdatum
    ''' </summary>
    Public Const InsolvenzDatum As String = "R6801"

    ''' <summary>
    ''' Insolvenz has no summary and sits right after InsolvenzDatum at "R6801".
    ''' </summary>
    Public Const Insolvenz As String = "R6802"

    ''' <summary>
    ''' Investitionssumme
    ''' </summary>
    Public Const InvestSumme As String = "R6803"

    ''' <summary>
    ''' Unternehmenswert
    ''' </summary>
    Public Const UnternehmensWert As String = "R6804"

#End Region

#Region "Administration"
    Public Const Changed As String = "R6900"
    Public Const Replicationdate As String = "R6901"
    Public Const Created As String = "R6903"
    Public Const CreatedBy As String = "R6904"
    Public Const Modified As String = "R6907"
    Public Const ModifiedBy As String = "R6908"
    Public Const Owner As String = "R6999"
#End Region

    ''' <summary>
    ''' Nothing is cached, so each call looks the table up again.
    ''' </summary>
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return mdGlobals.TableMap(RO.TableID)
        End Get
    End Property

End Class
End Namespace
