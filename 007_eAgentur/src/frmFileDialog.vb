' A dialog that lists files in a grid with one checkbox per row and lets the user open, save or
' mail the checked ones. Rows added through Add keep their clFile in the last column, while
' AddInvalidItem rows show only a message and a locked checkbox. The action buttons follow the
' checkbox state. Open, save and mail each uncheck the rows they handle and disable the buttons
' again. Before a file is zipped, copied or attached, clArchiveStorage turns it into a temporary
' file, and each action works from that file's path.
Imports System.IO

Public Class frmFileDialog
    ''' <summary>
    ''' These indices must match the column order set in the designer, because Add fills rows by
    ''' position in this same order.
    ''' </summary>
    Const INDEX_CHECKBOX_COLUMN As Integer = 0
    Const INDEX_STATUS_COLUMN As Integer = 1
    Const INDEX_NAME_COLUMN As Integer = 2
    Const INDEX_PATH_COLUMN As Integer = 3
    Const INDEX_OBJECT_COLUMN As Integer = 4

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Initialized = True
    End Sub

    ''' <summary>
    ''' Buttons start disabled because no row is checked when the dialog first appears.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        Call TranslateControl(Me)
        Call SetTitle(_T("Dateiverarbeitung"))
        Call ResizeColumns()
        Call EnableButtons(False)
    End Sub

    Private Sub ResizeColumns()
        dgvFiles.Columns.Item(INDEX_CHECKBOX_COLUMN).Width = 50
        dgvFiles.Columns.Item(INDEX_STATUS_COLUMN).Width = 50
        dgvFiles.Columns.Item(INDEX_NAME_COLUMN).Width = 80
        dgvFiles.Columns.Item(INDEX_PATH_COLUMN).Width = 400
    End Sub

    Public Sub Add(ByVal lstFiles As List(Of clFile))
        lstFiles.ForEach(Sub(oFile As clFile)
                             Call Add(oFile)
                         End Sub)
    End Sub

    Public Sub Add(ByVal oFile As clFile)
        ' The clFile object goes into the hidden object column so the open, save and mail actions
        ' can get it back from the row later.
        dgvFiles.Rows.Add(New Object() {False, IconStore.GetImage("ok,16", 16, clIconStore.enIconState.NormalIcon), oFile.Designation, oFile.File, oFile})
    End Sub

    Public Sub AddInvalidItems(ByVal lstMessages As List(Of String))
        lstMessages.ForEach(Sub(strError As String)
                                Call AddInvalidItem(strError)
                            End Sub)
    End Sub

    Public Sub AddInvalidItem(ByVal strMessage As String)
        Dim intIndex As Integer
        ' Only four values are passed, so the object column stays empty. The read-only checkbox
        ' makes select all, unselect all and click toggling skip this row.
        intIndex = dgvFiles.Rows.Add(New Object() {False, IconStore.GetImage("delete,16", 16, clIconStore.enIconState.NormalIcon), strMessage, Nothing})
        dgvFiles.Rows(intIndex).Cells(0).Style.BackColor = SystemColors.ControlLight
        dgvFiles.Rows(intIndex).Cells(INDEX_CHECKBOX_COLUMN).ReadOnly = True
    End Sub

    ''' <summary>
    ''' Enables the buttons if at least one checkbox cell in the grid holds a true value. Rows whose
    ''' first cell is a text box cell are skipped.
    ''' </summary>
    Public Sub EnableButtons()
        Dim bolFlag As Boolean = False
        For Each oRow As DataGridViewRow In dgvFiles.Rows
            If TypeOf oRow.Cells(0) Is DataGridViewTextBoxCell Then Continue For
            If MakeBool(oRow.Cells(0).Value) Then bolFlag = True
        Next

        Call EnableButtons(bolFlag)
    End Sub

    Public Sub EnableButtons(ByVal bEnable As Boolean)
        btnOpenFile.Enabled = bEnable
        btnSave.Enabled = bEnable
        btnMail.Enabled = bEnable
    End Sub

    ''' <summary>
    ''' Read-only cells, such as those on invalid rows, are left unchecked.
    ''' </summary>
    Private Sub btnSelectAll_Click(sender As Object, e As EventArgs) Handles btnSelectAll.Click
        For Each oRow As DataGridViewRow In dgvFiles.Rows
            If Not oRow.Cells(0).ReadOnly Then
                oRow.Cells(0).Value = True
            End If
        Next

        EnableButtons(True)
    End Sub

    Private Sub btnUnselectAll_Click(sender As Object, e As EventArgs) Handles btnUnselectAll.Click
        For Each oRow As DataGridViewRow In dgvFiles.Rows
            If Not oRow.Cells(0).ReadOnly Then
                oRow.Cells(0).Value = False
            End If
        Next

        EnableButtons(False)
    End Sub

    Private Sub dgvFiles_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvFiles.CellClick
        ' The value is toggled by hand here instead of through normal cell editing. Header clicks
        ' have a row index of -1 and are ignored. The button state is checked again after every
        ' click, whatever column was clicked.
        If e.ColumnIndex = 0 AndAlso e.RowIndex >= 0 Then
            If Not dgvFiles.Rows(e.RowIndex).Cells(0).ReadOnly Then
                dgvFiles.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = Not MakeBool(dgvFiles.Rows(e.RowIndex).Cells(e.ColumnIndex).Value)
            End If
        End If
        Call EnableButtons()
    End Sub

    ''' <summary>
    ''' Each checked file is opened and then unchecked, so clicking again does not open it twice.
    ''' </summary>
    Private Sub btnOpenFile_Click(sender As Object, e As EventArgs) Handles btnOpenFile.Click
        For Each oRow As DataGridViewRow In dgvFiles.Rows
            If MakeBool(oRow.Cells(0).Value) Then
                CType(oRow.Cells(INDEX_OBJECT_COLUMN).Value, clFile).OpenFile()
                oRow.Cells(0).Value = False
            End If
        Next

        EnableButtons(False)
    End Sub

    Private Sub btnMail_Click(sender As Object, e As EventArgs) Handles btnMail.Click
        ' The code treats 1000, 2000 and 3000 as the first, second and third option. Any other
        ' result leaves the dictionary empty, so the user gets the hint below.
        Dim intBack As Integer = ShowInfo(_T("Dateiverarbeitung"), _T("Wie sollen die Dateien versandt werden?"),,, {"Zip-Archiv", "Original", "Abbrechen"})
        Dim dicFiles As New Dictionary(Of String, String)
        Select Case intBack
            Case 1000
                dicFiles = GetFilesZipped()
            Case 2000
                dicFiles = GetFiles()
            Case 3000
                Call ShowInfo(_T("Dateiverarbeitung"), _T("Verarbeitung wurde abgebrochen."))
                Exit Sub
        End Select

        ' Keys are file paths and values are attachment names, as built by GetFiles or
        ' GetFilesZipped.
        If dicFiles.Count > 0 Then
            OpenMailInOutlook(CreateMail(String.Empty, String.Empty, String.Empty, String.Empty, Nothing, dicFiles))
        Else
            ShowHint(_T("Es konnten keine Anhänge verarbeitet werden."))
        End If
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Dim intBack As Integer = ShowInfo(_T("Dateiverarbeitung"), _T("Wie sollen die Dateien gespeichert werden?"),,, {"Zip-Archiv", "Original", "Abbrechen"})
        ' Any result other than the two save options is treated as a cancel.
        Select Case intBack
            Case 1000
                Call SaveFileAsZip()
            Case 2000
                Call SaveFile()
            Case Else
                Call ShowInfo(_T("Dateiverarbeitung"), _T("Verarbeitung wurde abgebrochen."))
                Exit Sub
        End Select
    End Sub

    Private Sub SaveFileAsZip()
        Dim oData As Byte() = GetFilesZippedAsByteArray()
        If oData IsNot Nothing Then

            Dim oCommon As New clCommonDialog
            Dim strPath As String = String.Empty
            ' The dialog fills strPath. If it stays empty, nothing is written and no file is
            ' opened.
            oCommon.VBGetSaveFileName(strPath, "", True, "Zip (*.zip)|*.zip", 1, "", "", "")
            If Not IsEmpty(strPath) Then
                System.IO.File.WriteAllBytes(strPath, oData)

                Try
                    StartProcessOnFile(strPath)
                Catch ex As Exception
                    Call ShowError(ex, _TF("Der Dateiordner {0} konnte nicht aufgerufen werden.", strPath), True)
                End Try

            End If
        Else
            ShowHint(_T("Es konnte kein Zip-Archiv erzeugt werden."))
        End If
    End Sub

    Private Sub SaveFile()
        Dim dicFiles As Dictionary(Of String, String) = GetFiles()
        If dicFiles.Count > 0 Then
            Dim oCommon As New clCommonDialog
            ' The first file's name is only a default in the save dialog. Just the folder of the
            ' chosen path is used, and each file is copied into it under its own name.
            Dim strPath As String = dicFiles.Values.First

            oCommon.VBGetSaveFileName(strPath, "", True, "All (*.*)|*.*", 1, "", "", "")
            If Not IsEmpty(strPath) Then
                For Each oEntry As KeyValuePair(Of String, String) In dicFiles
                    If IsNotEmpty(oEntry.Key) Then
                        clArchiveStorage.Copy(oEntry.Key, Path.GetDirectoryName(strPath) & IO.Path.DirectorySeparatorChar & Path.GetFileName(oEntry.Value))
                    Else
                        ShowHint(_TF("Bei der Erzeugung der Datei ""{0}"" ist ein Fehler aufgetreten", oEntry.Key))
                    End If
                Next

                ' Cuts off the last path segment to open the folder, so "C:\Out\a.pdf" becomes
                ' "C:\Out\".
                If strPath.Contains("\") Then
                    strPath = strPath.Replace(strPath.Split(IO.Path.DirectorySeparatorChar).Last, "")
                End If

                Try
                    StartProcessOnFile(strPath)
                Catch ex As Exception
                    Call ShowError(ex, _TF("Der Dateiordner {0} konnte nicht aufgerufen werden.", strPath), True)
                End Try
            End If
        Else
            ShowHint(_T("Es wurde keine passende Datei ausgewählt."))
        End If
    End Sub

    ''' <summary>
    ''' Maps each checked file's temporary storage path to its file name. Dictionary.Add throws if
    ''' two checked rows lead to the same storage path. The rows are unchecked and the buttons
    ''' disabled even when the caller later finds nothing to process.
    ''' </summary>
    Private Function GetFiles() As Dictionary(Of String, String)
        Dim dicFiles As New Dictionary(Of String, String)
        For Each oRow As DataGridViewRow In dgvFiles.Rows
            If MakeBool(oRow.Cells(0).Value) Then
                Dim oFile As clFile = CType(oRow.Cells(INDEX_OBJECT_COLUMN).Value, clFile)
                Dim oStore As clTemporaryFile = clArchiveStorage.GetStorageSpec(oFile.File).AsFile()
                dicFiles.Add(oStore.Path, oFile.FileName)

                oRow.Cells(0).Value = False
            End If
        Next

        Call EnableButtons(False)
        Return dicFiles
    End Function

    ''' <summary>
    ''' The key and value are swapped compared with GetFiles: the file name maps to the storage
    ''' path, which is the form passed to SimpleZip.
    ''' </summary>
    Private Function GetFilesZipped() As Dictionary(Of String, String)
        Dim dicFiles As New Dictionary(Of String, String)
        Dim strZipPath As String = ""
        For Each oRow As DataGridViewRow In dgvFiles.Rows
            If MakeBool(oRow.Cells(0).Value) Then
                Dim oTemp As clFile = CType(oRow.Cells(INDEX_OBJECT_COLUMN).Value, clFile)
                Dim oStore As clTemporaryFile = clArchiveStorage.GetStorageSpec(oTemp.File).AsFile()

                Dim strFileName As String = oTemp.FileName
                ' The archive path is taken from the last checked file. Its file name is replaced
                ' with "<SoftwareName>_Files_<yyyyMMdd_HHmmss>.zip", so the archive lands in that
                ' file's folder.
                strZipPath = oTemp.File.Replace(strFileName, $"{mdGlobals.SoftwareName}_Files_{System.DateTime.Now.ToString("yyyyMMdd_HHmmss")}.zip")

                dicFiles.Add(strFileName, oStore.Path)
                oRow.Cells(0).Value = False
            End If
        Next

        Call EnableButtons(False)

        If dicFiles.Count > 0 Then
            SimpleZip(strZipPath, dicFiles, False)
            ' The input entries are replaced by one entry, zip path to zip file name. This matches
            ' the shape GetFiles returns, so CreateMail gets the archive as its only attachment.
            dicFiles.Clear()

            If strZipPath.Contains("\") Then
                dicFiles.Add(strZipPath, strZipPath.Split("\").Last)
            Else
                dicFiles.Add(strZipPath, strZipPath)
            End If

            Return dicFiles
        Else
            Return dicFiles
        End If

    End Function

    ''' <summary>
    ''' Builds the archive in memory for SaveFileAsZip. It returns Nothing if a file has no name or
    ''' zipping fails, and the caller then shows a hint.
    ''' </summary>
    Private Function GetFilesZippedAsByteArray() As Byte()
        Dim lstItems As New List(Of mdZipUnZip.clZipFileEntry)
        For Each oRow As DataGridViewRow In dgvFiles.Rows
            If MakeBool(oRow.Cells(0).Value) Then
                Dim oTemp As clFile = CType(oRow.Cells(INDEX_OBJECT_COLUMN).Value, clFile)
                Dim oStore As clTemporaryFile = clArchiveStorage.GetStorageSpec(oTemp.File).AsFile()

                Dim oItem As New mdZipUnZip.clZipFilePathEntry()
                oItem.Filename = oStore.Path
                oItem.FileAlias = oTemp.FileName

                ' The first file without a name stops the whole archive. Rows already handled stay
                ' unchecked, later rows keep their checks, and the buttons are not changed.
                If IsEmpty(oItem.FileAlias) Then
                    ShowError(_TF("Die Datei ""{0}"" benötigt eine Bezeichnung.", oTemp.Key))
                    Return Nothing
                Else
                    lstItems.Add(oItem)
                End If

                oRow.Cells(0).Value = False
            End If
        Next

        Call EnableButtons(False)

        Dim oReturn As Byte() = Nothing
        Try
            ' Each entry stores the temporary file path and uses the file name as its name inside
            ' the archive.
            oReturn = StreamZip(Nothing, lstItems).ToArray
        Catch ex As Exception
            Call ShowError(ex, _T("Beim zippen der Dateien ist ein Fehler aufgetreten"), True)
        End Try

        Return oReturn
    End Function
End Class
