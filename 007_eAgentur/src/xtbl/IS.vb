' Lists the field codes of table "Q9", including twenty numbered columns, and returns the matching
' entry from mdGlobals.TableMap. Every constant begins with the table code, so a new field needs
' the same prefix to belong to this table.
Namespace xtbl
''' <summary>
''' Inhalte
''' </summary>
Public Class [IS]
    Public Const TableID As String = "Q9"
    Public Const ID As String = "Q9000"
    Public Const MeldungsKopfID As String = "Q96Q3"
    Public Const TemplateID As String = "Q9800"
    ''' <summary>
    ''' The column names step by ten while the codes step by one. C0010 is "Q9801", C0150 is "Q9815"
    ''' and C0200 is "Q9820".
    ''' </summary>
    Public Const C0010 As String = "Q9801"
    Public Const C0020 As String = "Q9802"
    Public Const C0030 As String = "Q9803"
    Public Const C0040 As String = "Q9804"
    Public Const C0050 As String = "Q9805"
    Public Const C0060 As String = "Q9806"
    Public Const C0070 As String = "Q9807"
    Public Const C0080 As String = "Q9808"
    Public Const C0090 As String = "Q9809"
    Public Const C0100 As String = "Q9810"
    Public Const C0110 As String = "Q9811"
    Public Const C0120 As String = "Q9812"
    Public Const C0130 As String = "Q9813"
    Public Const C0140 As String = "Q9814"
    Public Const C0150 As String = "Q9815"
    Public Const C0160 As String = "Q9816"
    Public Const C0170 As String = "Q9817"
    Public Const C0180 As String = "Q9818"
    Public Const C0190 As String = "Q9819"
    Public Const C0200 As String = "Q9820"
    Public Const Changed As String = "Q9900"
    Public Const Replicationdate As String = "Q9901"
    Public Const Created As String = "Q9903"
    Public Const CreatedBy As String = "Q9904"
    Public Const Modified As String = "Q9907"
    Public Const ModifiedBy As String = "Q9908"
    Public Const Owner As String = "Q9999"

    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return mdGlobals.TableMap([IS].TableID)
        End Get
    End Property
End Class
End Namespace
