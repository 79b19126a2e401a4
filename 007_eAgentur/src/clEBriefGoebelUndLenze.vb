' Adapts the shared SFTP-with-blank-line print submission to one print shop by supplying its batch
' provider name, batch ID prefix, default server host, spool type name and account dialog. After a
' batch is submitted, it marks the spool entry as transferred and saves it.
Imports eAgentur.clEBriefCommonBase

Public Class clEBriefGoebelUndLenze
    Inherits clEBriefSftpMitWeisszeileCommonBase

    Private Shared logger As clLogger = clLogger.Instance("eAgentur.EBrief.clEBriefBCDruckerei", Microsoft.Extensions.Logging.LogLevel.Information)

    Friend Overrides Function GetBatchProviderName() As String
        Return "GoebelUndLenze-Batch"
    End Function

    Protected Overrides Function GetBatchIDsPrefix() As String
        Return "GoebelUndLenze-"
    End Function

    Protected Overrides Function GetDefaultSftpServerHost() As String
        Return "ftp.goebel-lenze.de"
    End Function

    Public Overrides Function GetSpoolEntryTypeName() As String
        ' Derived from the class name, so renaming the class changes the stored spool type name.
        Return (GetType(clEBriefGoebelUndLenze)).Name
    End Function

    Friend Overrides Function GetAccountConfigDialog() As Form
        Return New frmEBriefGoebelUndLenzeDruckereiAccountConfiguration()
    End Function

    Protected Overrides Sub AfterSubmitBatch(oDataBlock As clDataBlock, oSpoolEntry As clSpool, oProgress As clProgressCallback)
        ' Set before Save so the new status is persisted.
        oSpoolEntry.JobStatus = "295 - An Druckerei übertragen"
        oSpoolEntry.Save(oDataBlock)
    End Sub

    Public Overrides Function CreateEBriefHelperInstance(strAccountAndPassword As String) As IEBriefCommonHelper
        ' The account string is ignored; the helper adds nothing to its base.
        Return New clGoebelUndLenzeDruckereiHelperImpl()
    End Function

    Friend Class clGoebelUndLenzeDruckereiHelperImpl
        Inherits clSftpMitWeisszeileDruckereiHelperImpl

    End Class

End Class
