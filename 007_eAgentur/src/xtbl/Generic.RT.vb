' Column codes of table S7 as constants; Table returns the entry TableMap holds for S7.
Namespace xtbl
Public Class RT
    Public Const TableID As String = "S7"
    Public Const ID As String = "S7000"
    ''' <summary>
    ''' ProviderID, AgreementID and RiskactionID all start with S76 and differ only in their last
    ''' two characters.
    ''' </summary>
    Public Const ProviderID As String = "S7611"
    Public Const AgreementID As String = "S76J1"
    Public Const RiskactionID As String = "S76S0"
    Public Const Comment As String = "S7800"
    Public Const Status As String = "S7801"
    Public Const ImmediateExecution As String = "S7802"
    Public Const DateExecutionStart As String = "S7803"
    Public Const DateExecutionEnd As String = "S7804"
    Public Const Caption As String = "S7805"
    Public Const DecisionReason As String = "S7806"
    Public Const AcceptanceDate As String = "S7807"
    Public Const Changed As String = "S7900"
    Public Const ReplicationDate As String = "S7901"
    Public Const Created As String = "S7903"
    Public Const CreatedBy As String = "S7904"
    Public Const Modified As String = "S7907"
    Public Const ModifiedBy As String = "S7908"
    ''' <summary>
    ''' Verified and VerifiedBy use suffixes 910 and 911, which no other class here declares.
    ''' </summary>
    Public Const Verified As String = "S7910"
    Public Const VerifiedBy As String = "S7911"
    ''' <summary>
    ''' Same 912 suffix as ExtID in the V and Y tables; this is the only S table that declares it.
    ''' </summary>
    Public Const ExtID As String = "S7912"
    Public Const Owner As String = "S7999"
    Public Shared ReadOnly Property Table As mdFieldmap.TableMap.Entry
        Get
            Return TableMap(TableID)
        End Get
    End Property
End Class
End Namespace
