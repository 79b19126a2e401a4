Namespace xtbl
''' <summary>
''' Massnahme
''' </summary>
Public Class RM
    ''' <summary>
    ''' The only table code here starting with "S". ID is declared inside the region below but still
    ''' has the usual TableID + "000" shape. The 6xx references include RisikoID S06R7, which ends
    ''' in RI's TableID, and MandatorID S06H0, which has the same ending as RI.MandatorID (R76H0).
    ''' </summary>
    Public Const TableID As String = "S0"

#Region "Einstellen/Datei übertragen"
    ''' <summary>
    ''' ID
    ''' </summary>
    Public Const ID As String = "S0000"

    ''' <summary>
    ''' Project ID
    ''' </summary>
    Public Const ProjectID As String = "S067V"

    ''' <summary>
    ''' Name des Bewerters
    ''' </summary>
    Public Const Username As String = "S0698"

    ''' <summary>
    ''' Mandanten ID
    ''' </summary>
    Public Const MandatorID As String = "S06H0"

    ''' <summary>
    ''' Kampagne ID
    ''' </summary>
    Public Const CampaignID As String = "S069E"

    ''' <summary>
    ''' Maßnahme Agreement ID
    ''' </summary>
    Public Const AgreementID As String = "S06J1"

    ''' <summary>
    ''' RisikoID
    ''' </summary>
    Public Const RisikoID As String = "S06R7"

    ''' <summary>
    ''' Schaden ID
    ''' </summary>
    Public Const DamageID As String = "S06S1"

    ''' <summary>
    ''' Obsolete fields that keep S0500 and S0501; Status continues at S0502.
    ''' </summary>
    <Obsolete> Public Const Objektname As String = "S0500"
    <Obsolete> Public Const Mandator As String = "S0501"
    Public Const Status As String = "S0502"

    ''' <summary>
    ''' Maßnahmenname
    ''' </summary>
    Public Const Name As String = "S0800"

    ''' <summary>
    ''' Beschreibung
    ''' </summary>
    Public Const Description As String = "S0801"

    ''' <summary>
    ''' Hinweise keeps the 802 suffix it has in RB (R0802).
    ''' </summary>
    Public Const Hinweise As String = "S0802"

    ''' <summary>
    ''' Art der Maßnahmen
    ''' </summary>
    Public Const Art As String = "S0803"

    ''' <summary>
    ''' Gültigkeitsbereich der Maßnahmen von
    ''' </summary>
    Public Const ValidFrom As String = "S0804"

    ''' <summary>
    ''' Gültigkeitsbereich der Maßnahmen bis
    ''' </summary>
    Public Const ValidUntil As String = "S0805"

    ''' <summary>
    ''' Effizienzfaktor
    ''' </summary>
    Public Const EffizienzFaktor As String = "S0806"

    ''' <summary>
    ''' NaechsterTermin is S0807, and Datei follows as S0809; no constant here uses S0808.
    ''' </summary>
    Public Const NaechsterTermin As String = "S0807"

    ''' <summary>
    ''' Dokumente
    ''' </summary>
    Public Const Datei As String = "S0809"

    ''' <summary>
    ''' Kostenschätzung
    ''' </summary>
    Public Const CostEstimated As String = "S0810"

    ''' <summary>
    ''' weitere geschätzte Kosten
    ''' </summary>
    Public Const CostEstimatedAdditional As String = "S0811"

    ''' <summary>
    ''' Kostenbeauftragung
    ''' </summary>
    Public Const CostCommissioned As String = "S0812"

    ''' <summary>
    ''' Ausführungsbeginn
    ''' </summary>
    Public Const BeginExecution As String = "S0813"

    ''' <summary>
    ''' Anspruchsberechtigung
    ''' </summary>
    Public Const Eligibility As String = "S0814"

    ''' <summary>
    ''' MwSt
    ''' </summary>
    Public Const VAT As String = "S0815"

    ''' <summary>
    ''' Ausführungsende
    ''' </summary>
    Public Const EndExecution As String = "S0816"

    ''' <summary>
    ''' Wertsteigernd
    ''' </summary>
    Public Const ValueEnhancing As String = "S0817"

    ''' <summary>
    ''' Tags and DataKey end the S08xx run at 819.
    ''' </summary>
    Public Const Tags As String = "S0818"
    Public Const DataKey As String = "S0819"

#End Region

#Region "Administration"

    ''' <summary>
    ''' Same administration suffixes as the other tables; ExtID adds 912.
    ''' </summary>
    Public Const Changed As String = "S0900"

    ''' <summary>
    ''' Replikationsdatum
    ''' </summary>
    Public Const Replicationdate As String = "S0901"

    Public Const Created As String = "S0903"
    Public Const CreatedBy As String = "S0904"
    Public Const Modified As String = "S0907"
    Public Const ModifiedBy As String = "S0908"
    ''' <summary>
    ''' ExtID is S0912 here but Q6800 in MS.
    ''' </summary>
    Public Const ExtID As String = "S0912"
    Public Const Owner As String = "S0999"

#End Region

    ''' <summary>
    ''' The key is RM.TableID, so the lookup follows any change to the table code.
    ''' </summary>
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return mdGlobals.TableMap(RM.TableID)
        End Get
    End Property

End Class
End Namespace
