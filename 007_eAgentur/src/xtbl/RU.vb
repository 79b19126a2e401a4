' Names the field codes of table "R8" and resolves its entry from mdGlobals.TableMap. Besides the
' usual administration codes, its block carries Approved and ApprovedBy at "R8910" and "R8911",
' which no other table here declares.
Namespace xtbl
''' <summary>
''' Risikobewertungen
''' </summary>
Public Class RU

    Public Const TableID As String = "R8"
    Public Const ID As String = "R8000"

#Region "Einstellen/Datei übertragen"
    ''' <summary>
    ''' Name des Bewerters
    ''' </summary>
    Public Const Username As String = "R8698"

    ''' <summary>
    ''' StufenID and WahrschID are obsolete, while StufenFaktor and WahrschFaktor further down
    ''' remain active. Removing the obsolete pair would break any caller still naming it.
    ''' </summary>
    <Obsolete> Public Const StufenID As String = "R86R3"
    <Obsolete> Public Const WahrschID As String = "R86R4"

    ''' <summary>
    ''' RisikoID
    ''' </summary>
    Public Const RisikoID As String = "R86R7"

    ''' <summary>
    ''' PrognoseID
    ''' </summary>
    Public Const PrognoseID As String = "R86S2"

    ''' <summary>
    ''' Bemerkung
    ''' </summary>
    Public Const Bemerkung As String = "R8800"

    ''' <summary>
    ''' The fields from Aufgaben to Completed have no summaries. Their codes run without gaps from
    ''' "R8801" to "R8816", so the next free code in this run is "R8817".
    ''' </summary>
    Public Const Aufgaben As String = "R8801"
    Public Const Datei As String = "R8802"
    Public Const Ende As String = "R8803"
    Public Const Schadenwirkung As String = "R8804"
    Public Const NaechsterTermin As String = "R8805"
    Public Const KeinRisiko As String = "R8806"
    Public Const StufenFaktor As String = "R8807"
    Public Const WahrschFaktor As String = "R8808"
    Public Const PrognoseFaktor As String = "R8809"
    Public Const RisikoWert As String = "R8810"
    Public Const RisikoWertGewichtet As String = "R8811"
    Public Const BewertungsArt As String = "R8812"
    Public Const RatingWert As String = "R8813"
    Public Const RatingQuelle As String = "R8814"
    Public Const RisikoKlasse As String = "R8815"
    Public Const Completed As String = "R8816"

#End Region

#Region "Administration"
    Public Const Changed As String = "R8900"
    Public Const Replicationdate As String = "R8901"
    Public Const Created As String = "R8903"
    Public Const CreatedBy As String = "R8904"
    Public Const Modified As String = "R8907"
    Public Const ModifiedBy As String = "R8908"

    ''' <summary>
    ''' Approved Date
    ''' </summary>
    Public Const Approved As String = "R8910"

    ''' <summary>
    ''' Approved By
    ''' </summary>
    Public Const ApprovedBy As String = "R8911"

    ''' <summary>
    ''' Owner ends in "999", matching the last administration code of every other table in this
    ''' namespace.
    ''' </summary>
    Public Const Owner As String = "R8999"
#End Region

    ''' <summary>
    ''' Each read indexes the shared map with "R8" again.
    ''' </summary>
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return mdGlobals.TableMap(RU.TableID)
        End Get
    End Property

End Class
End Namespace
