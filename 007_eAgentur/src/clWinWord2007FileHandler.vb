' Connects a hosted Word editor control with a binary document buffer (clBLOB) for saving, field
' handling, printing and e-mail export. The buffer and the editor are separate. The getter of
' DocumentHexString copies the editor's current content into the buffer. File saves, GetFields and
' DocumentInternal work on the buffer alone. Members that use the editor need a control, either
' from the constructor that takes one or from WinWord2007Ctl, because the parameterless
' constructor leaves it unset.
Imports System.Net.Mail
Imports System.IO
Imports Veldevik.Syntax
Imports eAgentur.DotNet35
Imports eAgentur.Net.Tools.DocXTools
Imports eAgentur.Net.Tools.WinWordHosting
Imports eAgentur.xtbl

Public Class clWinWord2007FileHandler
    Private Const DefaultSaveTypes = "Word (*.docx)|.docx|Word (*.rtf)|.rtf|Word (*.doc)|.doc"
    Private Const DefaultInsertTypes = "Word (*.docx)|.docx|Word (*.rtf)|.rtf|Word (*.doc)|.doc"

    Private m_DocumentFileName As String = ""
    Private m_WordEditor As WordHostingAppFrame
    ''' <summary>
    ''' Only stored and exposed through IsDirty; nothing here sets it from editor changes.
    ''' </summary>
    Private m_DocumentDirty As Boolean
    ''' <summary>
    ''' True while the setter of DocumentHexString loads a new hex string; callers read it through
    ''' IsUpdating.
    ''' </summary>
    Private mbUpdating As Boolean = False

    Private oDocumentBlob As New clBLOB

    Public Property DocumentHexString() As String
        Get
            Dim array As Byte() = Nothing
            ' Saves the editor content into a new byte array and stores it in the buffer before
            ' converting, so every read also overwrites the buffer.
            m_WordEditor.Save(array, False)
            oDocumentBlob.BinaryData = array
            Return oDocumentBlob.HexString
        End Get
        Set(value As String)
            Try
                mbUpdating = True
                ' Only the buffer is replaced; the editor is not reloaded here, and conversion
                ' errors are swallowed.
                oDocumentBlob.HexString = value
                mbUpdating = False
            Catch ex As Exception
                SilentlyIgnoreException(ex)
            End Try

        End Set
    End Property

    Public Property DocumentFileName() As String
        Get
            Return m_DocumentFileName
        End Get
        Set(value As String)
            m_DocumentFileName = value
        End Set
    End Property

    Public Property IsDirty() As Boolean
        Get
            Return m_DocumentDirty
        End Get
        Set(value As Boolean)
            m_DocumentDirty = value
        End Set
    End Property

    Public ReadOnly Property IsUpdating() As Boolean
        Get
            Return mbUpdating
        End Get
    End Property

    Public Property DocumentInternal() As Byte()
        Get
            Return oDocumentBlob.BinaryData
        End Get
        Set(value As Byte())
            oDocumentBlob.BinaryData = value
        End Set
    End Property

    Public Property DocumentBlob() As clBLOB
        Get
            Return oDocumentBlob
        End Get
        Set
            oDocumentBlob = Value
        End Set
    End Property

    Public ReadOnly Property GetSelectedField As clWinWord2007DocumentField
        Get

            Dim field = m_WordEditor.GetSelectedField
            If field Is Nothing Then
                Return Nothing
            Else
                Return New clWinWord2007DocumentField(field)
            End If
        End Get
    End Property

    Public Function FileOpenDialog() As Boolean
        Try
            Dim oFileDialog As New clCommonDialog
            ' The dialog starts from the current file name and writes the chosen path back into
            ' this local copy, not into DocumentFileName. Cancelling, or any exception, yields
            ' False.
            Dim filePathRef = DocumentFileName
            If oFileDialog.VBGetOpenFileName(filePathRef, "", True, False, False, False, "Word (*.doc)|*.doc|Word 2007 (*.docx)|*.docx|Alle Dateien (*.*)|*.*", 1, "", "", Nothing) Then
                Return FileOpen(filePathRef)
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Function FileOpen(strFileName As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' The given name is stored even when it is empty. An empty name falls back to the save-as
    ''' dialog, whose chosen path is not stored in DocumentFileName.
    ''' </summary>
    Public Sub FileSave(strFileName As String)
        DocumentFileName = strFileName
        If Not String.IsNullOrEmpty(DocumentFileName) Then
            DocumentBlob.SaveFile(DocumentFileName)
        Else
            FileSaveAsDialog()
        End If
    End Sub

    Public Function FileSaveAsDialog() As String
        Dim strFileName As String = GetSaveName(DefaultInsertTypes)
        ' Nothing means the user cancelled, and then nothing is written.
        If strFileName Is Nothing Then Return Nothing
        DocumentBlob.SaveFile(strFileName)
        Return strFileName
    End Function

    Public Function FileSaveAs(strFileName As String) As String
        DocumentBlob.SaveFile(strFileName)
        Return strFileName
    End Function

    Public Function ExportAsEMail(doc As clBLOB) As AlternateView
        ' Builds a folder path from a temporary name plus a separator. Creation failures are
        ' ignored, so the later MHT write fails if the folder is missing.
        Dim strTemp As String = GetTemporaryFileName("Folder", True, "", "").BuildUp & Path.DirectorySeparatorChar

        Try
            Directory.CreateDirectory(strTemp)
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try

        Dim strMHTFile As String = strTemp & "EMail.mht"
        ' The document is converted to an MHT file on disk, read back and parsed into MIME parts.
        CreateMHTML(doc.Stream, strMHTFile)
        Dim strMHTContent As String = Nothing
        Using oSR As New StreamReader(strMHTFile)
            strMHTContent = oSR.ReadToEnd
        End Using
        Dim oDoc As New clMimeDocument
        oDoc.ParseMHT(strMHTContent)
        Dim index = oDoc.FindPartIndex("header.htm")
        ' The part named header.htm is dropped, when present, before the remaining parts become
        ' the mail view.
        If index <> -1 Then oDoc.RemovePart(index)
        Dim oResult = clHTMLReport.CreateEMailFromMHTDocument(oDoc)
        Return oResult
    End Function

    Public Function AddField(strCaption As String, strField As String) As clWinWord2007DocumentField
        Dim oField As New clWinWord2007DocumentField(strCaption, strField)
        ' The wrapper takes both its name and its formula from strField, and its display text from
        ' strCaption.
        m_WordEditor.InsertField(oField.Field)
        Return oField
    End Function

    Public Sub UpdateCurrentField(strFriendlyName As String, strFieldName As String)
        Dim oField As New clWinWord2007DocumentField(strFriendlyName, strFieldName)
        m_WordEditor.UpdateCurrentField(oField.Field)
    End Sub

    Public Function GetFields() As List(Of clWinWord2007DocumentField)
        Dim lstRetVal As New List(Of clWinWord2007DocumentField)

        Try


            ' Fields are read from the buffer's stream, not from the editor, so edits appear only
            ' after the buffer has been refreshed.
            For Each oField In GetAllFields(oDocumentBlob.Stream)
                lstRetVal.Add(New clWinWord2007DocumentField(oField))
            Next
            Return lstRetVal
        Catch ex As Exception
            ' On error the message is shown and Nothing is returned rather than an empty list, so
            ' callers must check for Nothing.
            ShowError(ex, Nothing, True)
        End Try
        Return Nothing
    End Function

    Public Sub New()

    End Sub

    Public Sub New(ucword As WordHostingAppFrame)
        m_WordEditor = ucword
    End Sub

    Public Property WinWord2007Ctl() As WordHostingAppFrame
        Get
            Return m_WordEditor
        End Get
        Set(value As WordHostingAppFrame)
            m_WordEditor = value
        End Set
    End Property

    Private Function GetSaveName(ByVal saveTypes As String) As String
        Dim dlg As SaveFileDialog = New SaveFileDialog
        dlg.Filter = saveTypes

        ' Returns Nothing for any dialog result other than OK.
        Return If(dlg.ShowDialog(GetMainForm) = DialogResult.OK, dlg.FileName, Nothing)
    End Function

    Public Sub Print(strPrinter As String, lFirstPages As Integer)
        m_WordEditor.Print(strPrinter, False, False, lFirstPages)
    End Sub
End Class
