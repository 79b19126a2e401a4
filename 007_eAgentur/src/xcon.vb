Namespace xcon
    ''' <summary>
    ''' Kind of a notification (clNotification.NotificationType, 7J811). A notification of a downloaded
    ''' transparency register file opens the address data of that file.
    ''' </summary>
    Public Enum NotificationType
        ofNone = 0
        ofFileAcknowledged = 1
    End Enum
End Namespace
