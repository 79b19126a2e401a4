''' <summary>
''' Namen der Lookup-Listen (LL_Group), auf die Felder mit dem Parameter "Lookup,<Name>" verweisen.
''' </summary>
Public Class clLookupManager
    Public Const cns_LL_KontoSperrgrund As String = "KontoSperrgrund"
    Public Const cns_LL_TransAnz As String = "TransAnz"
    Public Const cns_LL_TransWert As String = "TransWert"
End Class
