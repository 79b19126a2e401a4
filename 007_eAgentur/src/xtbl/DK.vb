Imports mdFieldmap
Namespace xtbl
''' <summary>
''' Field codes for table "DK" (documents of a carer). The field map holds no such table, so queries
''' on it only run where a database brings it.
''' </summary>
Public Class DK
    Public Const TableID = "DK"
    Public Const DokumentenID              = "DK000"
    Public Const Name                      = "DK800"
    Public Const BetreuerNr                = "DK801"
    Public Const DKUrl                     = "DK802"
    Public Const Pfad                      = "DK803"
    Public Const DateiSpeicherSNR          = "DK804"
    Public Const DateiSpeicherShare        = "DK805"
    Public Const DateiSpeicherFolder       = "DK806"
    Public Const DokumentenDatum           = "DK807"
    Public Const wmDocGUID                 = "DK808"
    Public Const Owner                     = "DK999"

    Public Shared ReadOnly Property Table As TableMap.Entry
        Get
            Return mdGlobals.TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
