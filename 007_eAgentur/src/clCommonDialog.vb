''' <summary>
''' Wraps the Windows Forms color, font, open-file, folder and save-file dialogs in simple
''' functions. Each call creates a fresh dialog, copies its optional arguments onto the dialog's
''' properties and shows it modally. The Boolean functions return True only when the user confirms
''' with OK, and the file functions pass the chosen path or paths back through a ByRef argument. The
''' folder picker instead returns its path directly.
''' </summary>
Public Class clCommonDialog

    Public Function VBChooseColor(ByVal Color As Integer) As Boolean
        Dim objColor As New ColorDialog

        If objColor.ShowDialog() = DialogResult.OK Then
            Color = ColorTranslator.ToOle(objColor.Color)
            VBChooseColor = True
        Else
            Color = -1
            VBChooseColor = False
        End If

    End Function

    Public Function VBChooseFont(ByVal CurFont As Font) As Boolean
        Dim objFont As New FontDialog

        If objFont.ShowDialog() = DialogResult.OK Then
            CurFont = objFont.Font
            VBChooseFont = True
        Else
            VBChooseFont = False
        End If
    End Function

    ''' <summary>
    ''' Only FileName, the first selected file, is passed back even when MultiSelect is True;
    ''' VBGetOpenFileNames returns every selection. On cancel strReturnFileName is left as it was.
    ''' </summary>
    Public Function VBGetOpenFileName(ByRef strReturnFileName As String, Optional ByVal Dummy0 As String = "", Optional ByVal FileMustExist As Boolean = True, Optional ByVal MultiSelect As Boolean = False, Optional ByVal Dummy1 As Boolean = False, Optional ByVal Dummy2 As Boolean = False, Optional ByVal strFilter As String = "", Optional ByVal Dummy3 As Integer = 1, Optional ByVal InitDir As String = "", Optional ByVal DlgTitle As String = "", Optional ByVal EventSink As Object = Nothing) As Boolean
        Dim opfile As New OpenFileDialog

        ' CheckFileExists makes the dialog itself refuse names of files that do not exist.
        opfile.CheckFileExists = FileMustExist
        opfile.Multiselect = MultiSelect
        opfile.InitialDirectory = InitDir
        opfile.Title = DlgTitle
        opfile.Filter = strFilter

        If (opfile.ShowDialog() = DialogResult.OK) Then
            strReturnFileName = opfile.FileName
            VBGetOpenFileName = True
        Else
            VBGetOpenFileName = False
        End If

    End Function

    ''' <summary>
    ''' Passes back the whole FileNames array, which holds a single entry when MultiSelect is False;
    ''' the ByRef array is not touched on cancel.
    ''' </summary>
    Public Function VBGetOpenFileNames(ByRef arrReturnFileNames As String(), Optional ByVal Dummy0 As String = "", Optional ByVal FileMustExist As Boolean = True, Optional ByVal MultiSelect As Boolean = False, Optional ByVal Dummy1 As Boolean = False, Optional ByVal Dummy2 As Boolean = False, Optional ByVal strFilter As String = "", Optional ByVal Dummy3 As Integer = 1, Optional ByVal InitDir As String = "", Optional ByVal DlgTitle As String = "", Optional ByVal EventSink As Object = Nothing) As Boolean
        Dim opfile As New OpenFileDialog

        opfile.CheckFileExists = FileMustExist
        opfile.Multiselect = MultiSelect
        opfile.InitialDirectory = InitDir
        opfile.Title = DlgTitle
        opfile.Filter = strFilter

        If opfile.ShowDialog() = DialogResult.OK Then
            arrReturnFileNames = opfile.FileNames
            VBGetOpenFileNames = True
        Else
            VBGetOpenFileNames = False
        End If

    End Function

    ''' <summary>
    ''' The dialog result is not checked, so a cancelled dialog still returns SelectedPath: the root
    ''' folder set below if it was applied, otherwise whatever the dialog holds.
    ''' </summary>
    Public Function VBGetOpenFolderName(Optional ByVal strCaption As String = "", Optional ByVal strRootFolder As String = "") As String
        Dim ofld As New FolderBrowserDialog

        If IsNotEmpty(strCaption) Then ofld.Description = strCaption
        ' The root is applied only when it exists on disk, so a missing path leaves the dialog at
        ' its default start location.
        If IsNotEmpty(strRootFolder) AndAlso IO.Directory.Exists(strRootFolder) Then ofld.SelectedPath = strRootFolder

        ofld.ShowDialog()
        Return ofld.SelectedPath
    End Function

    ''' <summary>
    ''' strReturnFileName is both input and output: it seeds the dialog's file name, receives the
    ''' chosen path on OK and is cleared on cancel. The default filter pattern matches every file.
    ''' </summary>
    Public Function VBGetSaveFileName(ByRef strReturnFileName As String, Optional ByVal Dummy0 As String = "", Optional ByVal OverWritePrompt As Boolean = True, Optional ByVal FileTypeFilter As String = "All (*.*)| *.*", Optional ByVal Dummy1 As Integer = 1, Optional ByVal InitDir As String = "", Optional ByVal DlgTitle As String = "", Optional ByVal DefaultExt As String = "") As Boolean
        Dim opfile As New SaveFileDialog

        opfile.OverwritePrompt = OverWritePrompt
        opfile.Filter = FileTypeFilter
        opfile.InitialDirectory = InitDir
        opfile.Title = DlgTitle
        ' The dialog appends DefaultExt when the user types a name without an extension.
        opfile.DefaultExt = DefaultExt
        opfile.FileName = strReturnFileName

        If opfile.ShowDialog() = DialogResult.OK Then
            strReturnFileName = opfile.FileName
            VBGetSaveFileName = True
        Else
            strReturnFileName = ""
            VBGetSaveFileName = False
        End If

    End Function

End Class
