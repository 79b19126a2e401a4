''' <summary>
''' Data explorer window built from the "Main_Cases" configuration and obtained through GetInstance.
''' The toolbar and record creation are left to the base class.
''' </summary>
Public Class frmFrameCase
    Inherits frmDataExplorerForm
    Friend btnDefault As ucToolbar.ucNewButton

    Public Sub New(DataBlock As clDataBlock)
        MyBase.New(DataBlock, "Main_Cases")

        SetTitle(_T(""))

        Icon = mimevel.res.Instances.Icon("kanban")
        ' Here Initialized is set before Init, the reverse of the order in frmFrameBeschwerdebuch.
        Initialized = True
        Init()
    End Sub

    ''' <summary>
    ''' Passes the form type and the data block to mdForm.GetSingletonFormInstance and casts the
    ''' result.
    ''' </summary>
    Public Shared Shadows Function GetInstance(Optional DataBlock As clDataBlock = Nothing) As frmFrameCase
        Return DirectCast(mdForm.GetSingletonFormInstance(GetType(frmFrameCase), New Object() {DataBlock}, False), frmFrameCase)
    End Function

    Public Overrides Sub AddNewRecord(strTableID As String, Optional oDefaultValues As clRowData = Nothing)
        MyBase.AddNewRecord(strTableID, oDefaultValues)

    End Sub


    Protected Overrides Sub InitToolbar()
        MyBase.InitToolbar()

        ' Standardvorgänge sind nicht mehr nötig, da das über das Setup automatisch geladen wird
    End Sub

    Private Sub AddSpecialCases()
        'goto ribbonbar to configure
    End Sub

    Public Sub mnuLoadDefaultCaseTypes(sender As Object)
        AddSpecialCases()
    End Sub
End Class
