''' <summary>
''' Form class exposing a data block and an initialization flag; neither constructor sets them, and
''' the one taking a data block shows a message box.
''' </summary>
Friend Class frmSimpleManagedForm
    Public DataBlock As clDataBlock

    Public Initialized As Boolean

    Public Sub New()

    End Sub


    Public Sub New(ByVal newDataBlock As clDataBlock)
        MsgBox(_T("", Nothing))
    End Sub
End Class
