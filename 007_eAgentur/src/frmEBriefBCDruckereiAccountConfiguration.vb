Option Explicit On
Option Strict On

''' <summary>
''' Adds nothing; all behaviour comes from the SFTP base dialog.
''' </summary>
Friend Class frmEBriefBCDruckereiAccountConfiguration
    Inherits eAgentur.frmEBriefSftpMitWeisszeileBaseAccountConfiguration

End Class
