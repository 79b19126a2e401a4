''' <summary>
''' Data explorer form over the "Main_Tags" table, titled and given its icon in the constructor
''' before Init runs, with a shared accessor that gets its instance through the singleton form
''' helper.
''' </summary>
Public Class frmFrameTag
    Inherits frmDataExplorerForm

    Public Sub New(ByVal DataBlock As clDataBlock)

        MyBase.New(DataBlock, "Main_Tags", False)

        SetTitle(_T("Hinweise und Sperren"))
        Me.Initialized = True

        Me.Icon = Drawing.Icon.FromHandle(mimevel.res.Icons.tag_32.GetHicon())

        Init()


    End Sub

    Public Overloads Shared Function GetInstance(Optional ByVal DataBlock As clDataBlock = Nothing) As frmFrameTag
        ' The optional DataBlock goes into the object array as the constructor's only argument.
        Return DirectCast(GetSingletonFormInstance(GetType(frmFrameTag), New Object() {DataBlock}, False), frmFrameTag)
    End Function


#Region "Form Event Handlers"

    Public Overrides Sub AddNewRecord(strTableID As String, Optional oDefaultValues As clRowData = Nothing)
        MyBase.AddNewRecord(strTableID, oDefaultValues)
    End Sub

#End Region

End Class
