Imports eAgentur.Classes
Imports clInetTransfer
Imports System.IO
Imports System.ComponentModel
Imports System.ComponentModel.Design

Partial Public Class clSyncSystem
    Inherits BackgroundWorker
    Implements clInetTransfer.IProgress

#Region "Declarations"
    Public Enum enSyncSimpleType
        enNoSync = 0
        enImport = 1
        enExport = 2
        enHoly = 3
        enCommon = 4
    End Enum

    Public Enum enSyncType
        NoSync = 0 'no bit field for QueueItem (handle there differently)
        UploadFieldmap = 10
        Transfer = 12
        UploadDeleted = 13 'no bit field for QueueItem (handle there differently)
        Upload = 14
        Download = 15
        DownloadCommon = 16 'nur holy table
    End Enum

    ''' <summary>
    ''' Enumerates different behaviours when sync encounter invalid local file
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum enUploadLocalFileNotFoundBehaviour
        ''' <summary>
        ''' Default behaviour, only log error
        ''' </summary>
        LogError

        ''' <summary>
        ''' Always throw an exception
        ''' </summary>
        AlwaysThrowException

        ''' <summary>
        ''' Will throw exception when in batch-mode (no user interaction allowed).
        ''' Otherwise the normal "LogError" behaviour will be done
        ''' </summary>
        BatchModeOnlyThrowException

        ''' <summary>
        ''' Default behaviour, but also create an Admin notification
        ''' </summary>
        CreateAdminAndPowerUserNotification
    End Enum

    ''' <summary>
    ''' Flags for sync functions
    ''' </summary>
    ''' <remarks></remarks>
    <Flags>
    Public Enum enConflictSolvingStrategy
        ''' <summary>
        ''' Zero sets no mode bits and no additional flags. It is also the value of
        ''' MergeStrategy in a new ImportRowData.
        ''' </summary>
        enDefaultSetting = 0

        ''' <summary>
        ''' Will auto-merge if the changes are in different columns, otherwise it will throw an ConflictDetectedException
        ''' </summary>
        ''' <remarks></remarks>
        enClassic = 1
        ''' <summary>
        ''' Will skip auto-merge, if the changes are in different columns, because
        ''' auto-merge is already done with the logtable merge
        ''' </summary>
        ''' <remarks></remarks>
        enTroughLogTable = 2

        ''' <summary>
        ''' Will force dataupdate in the database, regardless if the change can be auto-merged, that means existing properties on the server maybe reset to null
        ''' </summary>
        ''' <remarks></remarks>
        enForce = 3

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        enScript = 4

        ''' <summary>
        ''' The low byte holds exactly one mode (0 to 4), compared by equality after masking.
        ''' The modes are not single bits: enForce = 3 equals enClassic Or enTroughLogTable, so
        ''' HasFlag(enClassic) is also true for enForce. Example: enForce Or enSmartMerge =
        ''' &amp;H203, And ModeMask = 3.
        ''' </summary>
        ModeMask = &HFF
        enPreferServerChanges = &H100
        enSmartMerge = &H200
        ''' <summary>
        ''' The high byte holds flags that may be combined freely. Example: &amp;H203 And
        ''' AdditionalFlagsMask = &amp;H200 (enSmartMerge).
        ''' </summary>
        AdditionalFlagsMask = &HFF00


    End Enum

    Friend Delegate Sub ImportRowFunction(oDataBlock As clDataBlock, oImportRowData As ImportRowData)

    ''' <summary>
    ''' Represents a holy table with value and getrecordmode. Exclusive intended for import/download row function.
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerDisplay("ImportRowData id={Row.Identifier.FullID} row={Row}")>
    Friend Structure ImportRowData
        Public Row As clRowData
        Public ServerDeleted As Boolean
        Public HolyTable As Boolean
        Public MergeStrategy As enConflictSolvingStrategy

        ''' <summary>
        ''' Stays Nothing unless it is assigned, because the fields of a new structure are
        ''' zeroed.
        ''' </summary>
        Public AlternativeImportDataFunction As ImportRowFunction
    End Structure

#End Region

End Class
