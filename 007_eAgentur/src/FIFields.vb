''' <summary>
''' Feld-IDs der Tabelle "7Q" (crm_FI_Files) für die FieldID-Attribute von clFile, benannt nach
''' dessen Eigenschaften; die Werte entsprechen xtbl.FI.
''' </summary>
Public NotInheritable Class FIFields
    ''' <summary>
    ''' Each constant only passes on a field ID of xtbl.FI, so both always hold the same value; a
    ''' Const can only be set from a constant, so every xtbl.FI member used here is itself a
    ''' constant.
    ''' </summary>
    Public Const _ReportID As String = xtbl.FI.ReportID
    Public Const _EventID As String = xtbl.FI.EventID
    Public Const _SpoolerID As String = xtbl.FI.SpoolerID
    Public Const _CaseID As String = xtbl.FI.CaseID
    Public Const _DocumentType As String = xtbl.FI.DocumentType
    Public Const _Designation As String = xtbl.FI.Designation
    Public Const _File As String = xtbl.FI.File
    ''' <summary>
    ''' The name follows the property FileType, while the field in xtbl.FI is named DataType.
    ''' </summary>
    Public Const _FileType As String = xtbl.FI.DataType
    Public Const _FileHash As String = xtbl.FI.FileHash
    Public Const _ScanID As String = xtbl.FI.ScanID
    Public Const _ScanDate As String = xtbl.FI.ScanDate
    Public Const _DMSType As String = xtbl.FI.DMSType
    Public Const _MassRunID As String = xtbl.FI.MassRunID
    Public Const _Public As String = xtbl.FI.Public
    Public Const _Obsolete As String = xtbl.FI.Obsolete
    Public Const _TargetTable As String = xtbl.FI.TargetTable
    Public Const _TargetID As String = xtbl.FI.TargetID
    Public Const _TargetOwner As String = xtbl.FI.TargetOwner
    ''' <summary>
    ''' The name follows the property SequenceID, while the field in xtbl.FI is named Sequence.
    ''' </summary>
    Public Const _SequenceID As String = xtbl.FI.Sequence
    Public Const _Inbound As String = xtbl.FI.Inbound
    Public Const _DocumentNr As String = xtbl.FI.DocumentNr
    Public Const _Transaction As String = xtbl.FI.Transaction
    Public Const _Signed As String = xtbl.FI.Signed
    Public Const _LegalForm As String = xtbl.FI.LegalForm
    Public Const _FileSize As String = xtbl.FI.FileSize
    Public Const _Created As String = xtbl.FI.Created
    Public Const _CreatedBy As String = xtbl.FI.CreatedBy
    Public Const _ExtID As String = xtbl.FI.ExtID
    Public Const _Version As String = xtbl.FI.Version
End Class
