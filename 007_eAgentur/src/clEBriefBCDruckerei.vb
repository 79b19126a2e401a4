''' <summary>
''' Configures the shared SFTP-with-Weisszeile provider base for one print shop by supplying its
''' batch provider name, batch ID prefix, default SFTP host, spool entry type name and account
''' dialog. CreateEBriefHelperInstance calls BeginRequirePrivilege for Login, ignores the account
''' string and returns a helper that adds nothing to the base SFTP helper, so the upload behavior
''' comes entirely from the base classes.
''' </summary>
Public Class clEBriefBCDruckerei
    Inherits clEBriefSftpMitWeisszeileCommonBase


    Private Shared logger As clLogger = clLogger.Instance("eAgentur.EBrief.clEBriefBCDruckerei", Microsoft.Extensions.Logging.LogLevel.Information)

    Friend Overrides Function GetBatchProviderName() As String
        Return "BC-DirectGroup-Batch"
    End Function

    Protected Overrides Function GetBatchIDsPrefix() As String
        Return "BC-DirectGroup-"
    End Function

    Protected Overrides Function GetDefaultSftpServerHost() As String
        Return "datacenter.bc-directgroup.de"
    End Function

    Public Overrides Function GetSpoolEntryTypeName() As String
        Return GetType(clEBriefBCDruckerei).Name
    End Function

    Friend Overrides Function GetAccountConfigDialog() As Windows.Forms.Form
        Return New frmEBriefBCDruckereiAccountConfiguration
    End Function


    Public Overrides Function CreateEBriefHelperInstance(strAccountAndPassword As String) As clEBriefCommonBase.IEBriefCommonHelper
        BeginRequirePrivilege(enEBriefProviderPrivilege.Login)
        Return New clBCDruckereiHelperImpl()
    End Function

    Friend Class clBCDruckereiHelperImpl
        Inherits clEBriefSftpMitWeisszeileCommonBase.clSftpMitWeisszeileDruckereiHelperImpl
    End Class


End Class
