' Declares the field codes of table "R3" and returns the table's entry from mdGlobals.TableMap.
' The fields are a name, four class fields, factor and value bounds, a mandator type and the
' administration codes. Every code starts with "R3".
Namespace xtbl
Public Class RN
    Public Const TableID As String = "R3"
    Public Const ID As String = "R3000"

#Region "Einstellen"
    ''' <summary>
    ''' Bezeichnung
    ''' </summary>
    Public Const Name As String = "R3800"

    ''' <summary>
    ''' Klasse 1
    ''' </summary>
    Public Const Klasse1 As String = "R3801"

    ''' <summary>
    ''' Klasse 2
    ''' </summary>
    Public Const Klasse2 As String = "R3802"

    ''' <summary>
    ''' Klasse 3
    ''' </summary>
    Public Const Klasse3 As String = "R3803"

    ''' <summary>
    ''' Klasse 4
    ''' </summary>
    Public Const Klasse4 As String = "R3804"

    ''' <summary>
    ''' Faktor is obsolete and draws a warning wherever it is used. The next two constants carry
    ''' separate from and to codes.
    ''' </summary>
    <Obsolete> Public Const Faktor As String = "R3805"

    ''' <summary>
    ''' Faktor ab Wert
    ''' </summary>
    Public Const FaktorAb As String = "R3806"

    ''' <summary>
    ''' Faktor bis Wert
    ''' </summary>
    Public Const FaktorBis As String = "R3807"

    ''' <summary>
    ''' von
    ''' </summary>
    Public Const ValueFrom As String = "R3808"

    ''' <summary>
    ''' bis
    ''' </summary>
    Public Const ValueTo As String = "R3809"

    ''' <summary>
    ''' MandatorType has no summary and ends the "R38xx" run at "R3810".
    ''' </summary>
    Public Const MandatorType As String = "R3810"

#End Region

#Region "Administration"
    Public Const Changed As String = "R3900"
    Public Const Replicationdate As String = "R3901"
    Public Const Created As String = "R3903"
    Public Const CreatedBy As String = "R3904"
    Public Const Modified As String = "R3907"
    Public Const ModifiedBy As String = "R3908"
    ''' <summary>
    ''' ConfigHash and ConfigPath share the "914" and "917" suffixes with RB, RK and RW.
    ''' </summary>
    Public Const ConfigHash As String = "R3914"
    Public Const ConfigPath As String = "R3917"
    Public Const Owner As String = "R3999"
#End Region

    ''' <summary>
    ''' The lookup runs again on every access.
    ''' </summary>
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return mdGlobals.TableMap(RN.TableID)
        End Get
    End Property

End Class
End Namespace
