''' <summary>
''' Describes a mail client that connects with credentials, reports a message count, and reads,
''' deletes or flags messages by number.
''' </summary>
Public Interface ISimpleMailClient
    Property Progress As clProgressCallback

    ReadOnly Property Count As Integer
    ReadOnly Property ServerName As String
    ReadOnly Property UserName As String
    ''' <summary>
    ''' bCheckRemoteCertificate defaults to True when omitted.
    ''' </summary>
    Sub Connect(ByVal strServer As String, ByVal strUser As String, ByVal strPassword As String, Optional bCheckRemoteCertificate As Boolean = True)
    Function GetMail(ByVal nMail As Integer) As String
    Sub DeleteMail(ByVal nMail As Integer)
    Sub SetReadFlag(ByVal nMail As Integer)
    Sub Disconnect()
End Interface
