' Wraps a TX Text Control document behind the ITextControl abstraction and moves it in and out of
' the formats the application stores and exports: an internal binary form, a compressed RTF blob
' with a one-byte marker, Word and DOCX files, PDF/A optionally merged with stationary pages,
' HTML, and an e-mail view with embedded images. Two implementations of ITextControl are defined
' here. One hosts a window control on an off-screen form, the other wraps the windowless server
' control. The handler reaches both through the interface and casts to ITextControlWithUI for
' dialog-driven save, export and insert. Document access usually locks the wrapped control, and
' many loads and saves also take the shared txLock, which serializes work across all handler
' instances. Exports call PrepareExport first so field highlighting is switched off, and static
' helpers check that the library, its licenses and the spell-check data files are present.
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports eAgentur.Net.Tools
Imports System.Windows.Forms
Imports TXTextControl
Imports mimevel.common
Imports System.ComponentModel
Imports TXTextControl.DocumentObjectModel
Imports TXTextControl.Proofing
Imports mimevel.einvoice.Kosit.DataTransfer
Imports mimevel.einvoice
Imports System.Threading

Partial Public Class clWordFileHandler
    Implements mdReport.IExportPagesAsPdf, IDisposable

    Private Const cnExpectedTextcontrolVersionMajor As Int32 = 34
    Private Const cnExpectedTextcontrolServicePack As Int32 = 4

    ''' <summary>
    ''' Shared by every instance, so guarded loads and saves on different handlers run one at a
    ''' time. Where this class takes both locks, it locks the instance's control first and txLock
    ''' second. Keeping that order in new code avoids two threads each holding one lock and waiting
    ''' for the other.
    ''' </summary>
    Private Shared txLock As Object = New Object()

    Friend Shared Sub InitFormattingPrinter(oITxTextControl As clWordFileHandler.ITextControl)

    End Sub

    ''' <summary>
    ''' Delegates to the wrapper. The window wrapper casts each barcode item directly, while the
    ''' server wrapper unwraps the barcode control from each barcode frame.
    ''' </summary>
    Friend Function GetBarcodes() As IEnumerable(Of TXTextControl.Barcode.TXBarcodeControl)
        Return TextControl.GetBarcodes()
    End Function

    Private Const DefaultExportTypes As TXTextControl.StreamType = TXTextControl.StreamType.AdobePDFA Or TXTextControl.StreamType.WordprocessingML Or TXTextControl.StreamType.AdobePDF Or TXTextControl.StreamType.MSWord
    Private Const DefaultSaveTypes As TXTextControl.StreamType = TXTextControl.StreamType.WordprocessingML Or TXTextControl.StreamType.MSWord Or TXTextControl.StreamType.RichTextFormat
    ''' <summary>
    ''' Formats offered by the library's append dialog when Insert is called.
    ''' </summary>
    Private Const DefaultInsertTypes As TXTextControl.StreamType = TXTextControl.StreamType.WordprocessingML Or TXTextControl.StreamType.MSWord Or TXTextControl.StreamType.RichTextFormat
    Private Const DefaultBinaryFormat As TXTextControl.BinaryStreamType = TXTextControl.BinaryStreamType.InternalUnicodeFormat
    ''' <summary>
    ''' Application field type name used both to create new fields and to recognise them. Loads pass
    ''' it as the accepted field type name, and GetField and AddApplicationFields keep only fields
    ''' whose TypeName equals it exactly.
    ''' </summary>
    Private Const cFormText As String = "FORMTEXT"

    Private m_DocumentFileName As String
    Private m_DocumentStreamType As StreamType
    Private m_TextControl As ITextControl
    ''' <summary>
    ''' Set to True by FileOpen and by Insert after a file was appended; apart from those, only the
    ''' IsDirty setter assigns it.
    ''' </summary>
    Private m_DocumentDirty As Boolean
    ''' <summary>
    ''' True while content is being loaded into the control through DocumentInternal or
    ''' DocumentBlob; other code reads it through IsUpdating.
    ''' </summary>
    Private mbUpdating As Boolean
    ''' <summary>
    ''' First byte of every blob built by GetBLOBFromRTFByteArray. The DocumentBlob setter checks
    ''' for it to tell deflated RTF apart from Word and DOCX data.
    ''' </summary>
    Private Const MARKER_ZIPPED_RTF As Byte = 1
    ''' <summary>
    ''' Last highlighting state applied by SetShowAllFields, used to skip calls that would change
    ''' nothing.
    ''' </summary>
    Private mbShowAllFields As Boolean
    ''' <summary>
    ''' Round-trips the document in the library's internal Unicode binary format. Reading adjusts
    ''' image export filters first and checks the control handle around the save. Writing Nothing
    ''' clears the control instead of loading anything.
    ''' </summary>
    Public Property DocumentInternal As Byte()
        Get
            Dim registerOfBytes() As Byte = Nothing
            ' Because the counter starts at one, the loop body runs once. A successful save
            ' returns at once. On failure the counter drops to zero, DebugBreak is called, the
            ' error is shown and the loop ends, so the getter returns whatever registerOfBytes
            ' holds, Nothing unless the save assigned it.
            Dim numberOfAttemps As Int32 = 1

            While numberOfAttemps > 0
                Try
                    CheckTxHandle()
                    FixImages()

                    ' Instance lock first, then the shared txLock: the same order DocumentBlob and
                    ' ExportAsEMail use.
                    SyncLock m_TextControl
                        CheckTxHandle()

                        SyncLock txLock
                            m_TextControl.Save(registerOfBytes, TXTextControl.BinaryStreamType.InternalUnicodeFormat, New TXTextControl.SaveSettings())
                        End SyncLock
                    End SyncLock
                    CheckTxHandle()
                    Return registerOfBytes
                Catch ex As Exception
                    numberOfAttemps -= 1
                    If numberOfAttemps = 0 Then
                        DebugBreak()
                        ShowError(ex, Nothing, True)
                    End If
                End Try
            End While

            Return registerOfBytes
        End Get
        Set(value As Byte())
            ' Only the shared lock is taken here. mbUpdating is set before the load or reset and
            ' cleared in Finally, so IsUpdating reads False again even when the library throws.
            ' Load errors are logged rather than raised.
            SyncLock txLock
                If value IsNot Nothing Then
                    Try
                        mbUpdating = True
                        m_TextControl.Load(value, TXTextControl.BinaryStreamType.InternalUnicodeFormat)
                    Catch ex As Exception
                        LogException("m_TextControl.Load", ex)
                    Finally
                        mbUpdating = False
                    End Try
                Else
                    mbUpdating = True

                    Try
                        m_TextControl.ResetContents()
                    Finally
                        mbUpdating = False
                    End Try
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Hex text form of DocumentBlob. Reading therefore yields the marker-prefixed, compressed RTF
    ''' that the blob getter produces.
    ''' </summary>
    Public Property DocumentHexString As String
        Get
            Return DocumentBlob.HexString
        End Get
        Set(value As String)
            ' Any exception while converting the hex text or assigning the blob lands in the Catch
            ' below. That block clears the control, disposes it and creates it again under the
            ' shared lock.
            Try
                Dim oBLOB As clBLOB = New clBLOB()

                oBLOB.HexString = value
                DocumentBlob = oBLOB
            Catch ex As Exception
                ' Neuanlage falls noch nicht vorhanden
                SyncLock txLock
                    m_TextControl.ResetContents()
                    m_TextControl.Dispose()
                    m_TextControl.Create()
                End SyncLock
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Reading switches field highlighting off, adjusts image export filters, saves the document as
    ''' RTF text and packs it with GetBLOBFromRTFByteArray. Writing accepts three layouts, told
    ''' apart by the first byte: &amp;HD0 loads as Word binary, MARKER_ZIPPED_RTF inflates the
    ''' remaining bytes as RTF, and any other value loads as DOCX.
    ''' </summary>
    Public Property DocumentBlob As clBLOB
        Get
            PrepareExport(True)
            FixImages()
            FixTableCells()
            Dim oBLOB As clBLOB = New clBLOB()

            SyncLock m_TextControl
                SyncLock txLock
                    Dim strRTF As String = ""
                    m_TextControl.Save(strRTF, TXTextControl.StringStreamType.RichTextFormat, New TXTextControl.SaveSettings())
                    oBLOB = GetBLOBFromRTFByteArray(System.Text.Encoding.Default.GetBytes(strRTF))
                End SyncLock
            End SyncLock

            Return oBLOB
        End Get

        Set(ByVal value As clBLOB)
            Try
                mbUpdating = True
                ' The library reports the loaded document's page size and margins back through
                ' these settings. They are applied to the control once loading is done.
                Dim LoadSettings1 As New TXTextControl.LoadSettings
                LoadSettings1.ApplicationFieldFormat = CType(7, TXTextControl.ApplicationFieldFormat)
                LoadSettings1.ApplicationFieldTypeNames = {cFormText}

                Try
                    ' Leaves any active text frame and moves the input position near the start
                    ' before loading. Only the window control pumps pending messages twice here;
                    ' the server wrapper is excluded. Failures in this preparation are ignored and
                    ' the load still proceeds.
                    If m_TextControl.TextFrames IsNot Nothing Then
                        m_TextControl.TextFrames.DeactivateItem()
                    End If

                    '0.0.0.146
                    m_TextControl.Select(1, 0)
                    If Not TypeOf m_TextControl Is TxServerTextControlWrapper Then
                        Application.DoEvents()
                        Application.DoEvents()
                    End If
                Catch ex As Exception
                    SilentlyIgnoreException(ex)
                End Try

                SyncLock m_TextControl
                    SyncLock txLock
                        ' BinaryData must hold at least one byte. An empty array makes this index
                        ' throw, and so does a Nothing value; the outer Catch then clears the
                        ' control.
                        If value.BinaryData(0) = &HD0 Then
                            m_TextControl.Load(value.BinaryData, TXTextControl.BinaryStreamType.MSWord, LoadSettings1)
                        ElseIf value.BinaryData(0) = MARKER_ZIPPED_RTF Then
                            ' Wraps the array after the marker byte without copying it, then
                            ' inflates. For a 5000-byte blob the deflate stream reads bytes 1
                            ' through 4999.
                            Dim strmRTF As MemoryStream = New MemoryStream(value.BinaryData, 1, value.BinaryData.Length - 1, False)
                            Dim zippedRTFStream As DeflateStream = New DeflateStream(strmRTF, CompressionMode.Decompress)
                            Dim srRTF = New StreamReader(zippedRTFStream)
                            Dim strRTF As String = srRTF.ReadToEnd()
                            ' The page background shape is cut out of the RTF text before the
                            ' control sees it; see RemoveWhiteDocumentBackgroundColor.
                            strRTF = RemoveWhiteDocumentBackgroundColor(strRTF)

                            m_TextControl.Load(strRTF, TXTextControl.StringStreamType.RichTextFormat, LoadSettings1)
                            srRTF.Close()
                            zippedRTFStream = Nothing
                            strmRTF = Nothing
                        Else
                            m_TextControl.Load(value.BinaryData, TXTextControl.BinaryStreamType.WordprocessingML, LoadSettings1)
                        End If
                    End SyncLock
                End SyncLock

                ' Page size and margins are copied only when both width and height are positive.
                ' Otherwise the control keeps its current page setup.
                If LoadSettings1.PageSize.Width > 0 AndAlso LoadSettings1.PageSize.Height > 0 Then
                    m_TextControl.PageSize = New TXTextControl.PageSize(LoadSettings1.PageSize.Width, LoadSettings1.PageSize.Height)
                    m_TextControl.PageMargins = New TXTextControl.PageMargins(LoadSettings1.PageMargins.Left, LoadSettings1.PageMargins.Top, LoadSettings1.PageMargins.Right, LoadSettings1.PageMargins.Bottom)
                End If
                ' Sets the activation flags on every main-body field after each load.
                FixFieldActivate()
                mbUpdating = False
            Catch ex As Exception
                ' Any failure in the steps above ends with the content cleared under the instance
                ' lock.
                SyncLock m_TextControl
                    m_TextControl.ResetContents()
                End SyncLock
            End Try
        End Set
    End Property

    ' Entfernt einfach den weißen Hintergrund von Seiten. Nachdem TX 2022 das jetzt erkennt kann man Header und Footer nicht mehr bearbeiten.
    Private Function RemoveWhiteDocumentBackgroundColor(rtf As String) As String
        ' Plain text search: finds the first background shape group, then the next closing
        ' sequence of four braces followed by \sectd, searching from ten characters after the
        ' group start. Everything from the group start through those four braces is dropped, and
        ' \sectd is kept. For example, a group at 100 and a match at 400 keep characters 0 to 99
        ' and 404 onward, removing 304. If either marker is absent the text comes back unchanged.
        Dim index As Int32 = rtf.IndexOf("{\*\background{\shp{")
        If index < 0 Then
            Return rtf
        End If

        Dim indexOfSectionDefault As Int32 = rtf.IndexOf("}}}}\sectd", index + 10)
        If indexOfSectionDefault < 0 Then
            Return rtf
        End If

        Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder(rtf.Length - (indexOfSectionDefault - index))

        sb.Append(rtf.AsSpan(0, index))
        sb.Append(rtf.AsSpan(indexOfSectionDefault + 4))

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Set by FileOpen and by FileSave. When it is empty, the stream overload of FileSave saves
    ''' through the dialog instead of writing to the stream.
    ''' </summary>
    Public Property DocumentFileName As String
        Get
            Return m_DocumentFileName
        End Get
        Set(value As String)
            m_DocumentFileName = value
        End Set
    End Property

    Public Property IsDirty As Boolean
        Get
            Return m_DocumentDirty
        End Get
        Set(value As Boolean)
            m_DocumentDirty = value
        End Set
    End Property

    ''' <summary>
    ''' Name of the printer the control formats the document against. Setting it holds the instance
    ''' lock.
    ''' </summary>
    Public Property Printer As String
        Get
            Return m_TextControl.FormattingPrinter
        End Get
        Set(value As String)
            SyncLock m_TextControl
                'Textcontrol bug, wenn FormattingPrinter als "Temp" auf PDFCreator gesetzt ist, wird der Drucker auf "Temp" zurückgesetzt
                m_TextControl.FormattingPrinter = value
            End SyncLock
        End Set
    End Property

    Public ReadOnly Property IsUpdating As Boolean
        Get
            Return mbUpdating
        End Get
    End Property

    ' Methoden

    ' Über Dialog öffnen
    Public Function FileOpenDialog() As Boolean
        ' Shows the open dialog starting from the current file name with DOCX, Word, RTF and
        ' all-files filters, then loads the selection through FileOpen. A dialog that returns
        ' False, or any exception, gives False.
        Try
            Dim oCommon As clCommonDialog = New clCommonDialog
            Dim strFileName As String = DocumentFileName

            If (oCommon.VBGetOpenFileName(strFileName, "", True, False,
                                    False, False,
                                    "Word 2007 (*.docx)|*.docx|Word (*.doc)|*.doc|RichText (*.rtf)|*.rtf|Alle Dateien (*.*)|*.*",
                                    1, "", "", Nothing)) Then
                Return FileOpen(strFileName)
            End If
        Catch ex As Exception
            Return False
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Writes the one-byte marker first, then deflates the RTF bytes behind it into the same
    ''' MemoryStream. Closing the DeflateStream flushes the remaining compressed data and also
    ''' closes the MemoryStream; ToArray still works on a closed MemoryStream. The first byte of the
    ''' result is always MARKER_ZIPPED_RTF, which is the byte the DocumentBlob setter looks for.
    ''' </summary>
    Public Shared Function GetBLOBFromRTFByteArray(ByVal arrRTFBytes() As Byte) As clBLOB
        Dim strmRTF As Stream = New MemoryStream(200000)

        strmRTF.Write(New Byte() {MARKER_ZIPPED_RTF}, 0, 1)
        Dim zippedRTFStream As DeflateStream = New DeflateStream(strmRTF, CompressionMode.Compress)

        zippedRTFStream.Write(arrRTFBytes, 0, arrRTFBytes.Length)
        zippedRTFStream.Flush()
        zippedRTFStream.Close()

        Dim oBLOB As New clBLOB With {
            .BinaryData = CType(strmRTF, MemoryStream).ToArray
        }

        Return oBLOB
    End Function

    ' Übergebene Datei absolut, vorher FileName einstellen
    ' Dokument wird dabei als nicht geändert markiert
    Public Function FileOpen(ByVal strFileName As String) As Boolean
        Dim bRet As Boolean = False
        Dim LoadSettings1 As New TXTextControl.LoadSettings

        Try
            LoadSettings1.ApplicationFieldFormat = CType(7, TXTextControl.ApplicationFieldFormat)
            LoadSettings1.ApplicationFieldTypeNames = {cFormText}

            ' An empty or nonexistent path does not fail. The A4 initialisation path is taken
            ' instead of a load, and the name is still stored, the document marked dirty and True
            ' returned.
            If String.IsNullOrEmpty(strFileName) OrElse Not File.Exists(strFileName) Then
                InitTxTextControlWithPageA4(m_TextControl)
            Else
                SyncLock m_TextControl
                    ' 0.0.0.396 zuerst Text laden, damit hoffentlich formularfelder schon leserlich geladen sind
                    If strFileName.ToLower.EndsWith("docx") Then
                        m_TextControl.Load(strFileName, TXTextControl.StreamType.WordprocessingML, LoadSettings1)
                    ElseIf strFileName.ToLower.EndsWith("rtf") Then
                        m_TextControl.Load(strFileName, TXTextControl.StreamType.RichTextFormat, LoadSettings1)
                    Else
                        m_TextControl.Load(strFileName, TXTextControl.StreamType.MSWord, LoadSettings1)
                    End If
                End SyncLock

                ' Margins and size are taken from the load settings, which the library fills with
                ' the loaded document's own page setup.
                m_TextControl.PageMargins = LoadSettings1.PageMargins
                m_TextControl.PageSize = LoadSettings1.PageSize
                FixFieldActivate()
            End If

            DocumentFileName = strFileName
            ' The stream type is recorded as MSWord, whatever format was actually loaded.
            m_DocumentStreamType = StreamType.MSWord
            IsDirty = True
            bRet = True
        Catch ex As Exception
            ' Errors are shown to the user and reported as False.
            ShowError(ex, Nothing, True)
            Return False
        End Try

        Return bRet
    End Function

    Public Sub FileSave(strFileName As String)
        ' FileMode.Create truncates an existing file, so a shorter document leaves no old bytes
        ' behind. The name is passed on so the format follows its extension.
        Using f = New FileStream(strFileName, FileMode.Create)
            FileSave(f, strFileName)
        End Using
    End Sub

    ' Speichern eines Word kompatiblen Dokuments in einen Stream
    ' Der Stream kann sich auch eine XML Datei im temporären Verzeichnis sein
    Public Sub FileSave(stream As Stream, strFilename As String)
        'Wenn das Dokument nicht über Dateiname gespeichert wird, soll es als doc gespeichert werden

        Dim settings As New TXTextControl.SaveSettings
        ' Page setup is passed explicitly so the saved output carries the control's current
        ' margins and size.
        settings.PageMargins = m_TextControl.PageMargins
        settings.PageSize = m_TextControl.PageSize

        DocumentFileName = strFilename

        SyncLock m_TextControl
            Dim bytes As Byte() = Nothing
            ' With a file name, the format follows the extension: names ending in .docx get DOCX,
            ' any other name gets Word binary, and the bytes go to the caller's stream. With no
            ' name, the library's save dialog writes the file itself and the stream stays
            ' untouched. That branch casts to ITextControlWithUI, which throws
            ' InvalidCastException when the control is the server wrapper.
            If Not String.IsNullOrEmpty(DocumentFileName) Then
                If strFilename.EndsWithCI(".docx") Then
                    ' 2.0.0.27 rtf inplace trick in docx ohne bild locator funktioniert nicht
                    m_TextControl.Save(bytes, TXTextControl.BinaryStreamType.WordprocessingML, settings)
                Else
                    m_TextControl.Save(bytes, TXTextControl.BinaryStreamType.MSWord, settings)
                End If
                stream.Write(bytes, 0, bytes.Length)
            Else
                ' With a debugger attached, the dialog also offers the internal Unicode format.
                CType(m_TextControl, ITextControlWithUI).Save(If(Debugger.IsAttached, StreamType.WordprocessingML Or StreamType.MSWord Or StreamType.InternalUnicodeFormat Or StreamType.RichTextFormat, StreamType.WordprocessingML Or StreamType.MSWord Or StreamType.RichTextFormat), settings)
            End If
        End SyncLock
    End Sub

    Public Function FileSaveAsDialog() As String
        ' Lets the user pick target and format in the library's save dialog and returns the path
        ' the library reports through SavedFile.
        Dim settings As New TXTextControl.SaveSettings
        settings.PageMargins = m_TextControl.PageMargins
        settings.PageSize = m_TextControl.PageSize

        CType(m_TextControl, ITextControlWithUI).Save(StreamType.WordprocessingML Or StreamType.MSWord Or StreamType.RichTextFormat, settings)

        Return settings.SavedFile
    End Function

    Public Function FileSaveAs(ByVal strFileName As String) As String
        ' Saves to the given path with the same combined format flags the dialog offers and
        ' returns SavedFile as reported by the library.
        Dim settings As New TXTextControl.SaveSettings
        settings.PageMargins = m_TextControl.PageMargins
        settings.PageSize = m_TextControl.PageSize

        m_TextControl.Save(strFileName, StreamType.WordprocessingML Or StreamType.MSWord Or StreamType.RichTextFormat, settings)

        Return settings.SavedFile
    End Function

    Public Sub FixImages()
        ' Sets export filter 3 on every image whose FilterIndex is neither 2 nor 7, first in the
        ' main text, then in each section's headers and footers. Images with filter 2 or 7 keep
        ' their export filter. The internal-binary and blob getters call this before saving.
        Dim oImg As TXTextControl.Image
        For Each oImg In CType(m_TextControl.Images, TXTextControl.FrameBaseCollection)
            If (oImg.FilterIndex <> 2 AndAlso oImg.FilterIndex <> 7) Then
                oImg.ExportFilterIndex = 3 ' Ansonsten verwendet TX den Scalable Vector Graphics (SVG)-Exportfilter und Bilder werden grafisch verfälscht ausgegeben.
            End If
        Next

        For Each section As TXTextControl.Section In m_TextControl.Sections
            Dim oHeaderF As TXTextControl.HeaderFooter
            For Each oHeaderF In section.HeadersAndFooters
                If (oHeaderF.Images IsNot Nothing) Then  '0.0.0.184 immer wieder check images=nothing
                    For Each oHeaderImg As TXTextControl.Image In CType(oHeaderF.Images, TXTextControl.FrameBaseCollection)
                        If (oHeaderImg.FilterIndex <> 2 AndAlso oHeaderImg.FilterIndex <> 7) Then
                            oHeaderImg.ExportFilterIndex = 3 ' Ansonsten verwendet TX den Scalable Vector Graphics (SVG)-Exportfilter und Bilder werden grafisch verfälscht ausgegeben.
                        End If
                    Next
                End If
            Next
        Next
    End Sub

    Public Sub Export(lType As mdReport.enExportFormat, ByVal oStm As Stream, eExportIntention As mdReport.enExportIntention)
        ' Writes one format to the caller's stream: PDF as PDF/A bytes, HTML as UTF-8 text, DOC as
        ' DOCX bytes. Any other format throws a MimevelException carrying the numeric enum value.
        ' This overload does not call PrepareExport, so field highlighting stays as currently set.
        Dim arrBytes() As Byte = Nothing
        Dim settings As New TXTextControl.SaveSettings
        Select Case lType
            Case mdReport.enExportFormat.PDF
                m_TextControl.Save(arrBytes, TXTextControl.BinaryStreamType.AdobePDFA, settings)
            Case mdReport.enExportFormat.HTML
                Dim str As String = Nothing
                m_TextControl.Save(str, StringStreamType.HTMLFormat, settings)
                arrBytes = System.Text.Encoding.UTF8.GetBytes(str)
            Case mdReport.enExportFormat.DOC
                m_TextControl.Save(arrBytes, TXTextControl.BinaryStreamType.WordprocessingML, settings)
            Case Else
                Throw New Exceptions.MimevelException("clWord unsupported export format: " & CInt(lType))
        End Select
        oStm.Write(arrBytes, 0, arrBytes.Length)
    End Sub

    ' 0.0.0.253 Bug in TX. Umlaute gehen verloren.
    ' Export ohne Name expotiert nach temporärem Verzeichnis.
    Public Sub Export()
        ' Switches highlighting off, then opens the library's save dialog with PDF/A, PDF, DOCX
        ' and Word formats; under a debugger the internal format is offered too. This requires the
        ' window wrapper because of the ITextControlWithUI cast.
        Debug.Assert(m_TextControl.IsHandleCreated)
        m_TextControl.CheckCorrectThread()
        PrepareExport(True)
        Dim saveSettings As TXTextControl.SaveSettings = New TXTextControl.SaveSettings()

        SyncLock m_TextControl
            CType(m_TextControl, ITextControlWithUI).Save(If(Debugger.IsAttached, StreamType.AdobePDFA Or StreamType.WordprocessingML Or StreamType.AdobePDF Or StreamType.MSWord Or StreamType.InternalUnicodeFormat, StreamType.AdobePDFA Or StreamType.WordprocessingML Or StreamType.AdobePDF Or StreamType.MSWord), saveSettings)
        End SyncLock
    End Sub

    Public Sub ExportPDF(strFileName As String)
        Debug.Assert(m_TextControl.IsHandleCreated)
        m_TextControl.CheckCorrectThread()
        PrepareExport(True)
        ' 0.0.0.152 zuerst setzen, damit das 0 bleibt
        Dim saveSettings1 As New TXTextControl.SaveSettings
        saveSettings1.PageMargins = m_TextControl.PageMargins
        saveSettings1.PageSize = m_TextControl.PageSize

        Dim resolutionPDF As Int32 = mdGlobals.Settings.DBProps.WordReportsPDFExportImageResolution.Value

        saveSettings1.ImageMaxResolution = If(resolutionPDF = 0, 300, resolutionPDF)
        ' The instance lock is held across the export and the empty-file check. The nested
        ' ExportPDF and SaveToStream take the same lock again, which works because Monitor locks
        ' are re-entrant on the same thread.
        Using mdTracer.TraceTimedDebug("TraceTxTextControlTiming", "clWordFileHandler.ExportPdf", "", "")
            SyncLock m_TextControl
                Using mdReport.clDefaultPrinterManager.BeginDummyPrinter()
                    Using stream = New MemoryStream(500000)
                        ExportPDF(stream)
                        Dim arrBytes As Byte() = stream.ToArray()

                        clArchiveStorage.WriteAllBytes(strFileName, arrBytes)
                    End Using
                End Using

                ' Checks the written file rather than the byte array and throws if the PDF has no
                ' content.
                If garveLin.Net.Tools.Pdf.isEmptyPdf(strFileName) Then
                    Throw New Exceptions.MimevelException("Achtung! Das erzeugte PDF ist leer!")
                End If
            End SyncLock
        End Using
    End Sub

    Public Sub ExportPDF(outStm As Stream)
        Debug.Assert(m_TextControl.IsHandleCreated)
        m_TextControl.CheckCorrectThread()
        PrepareExport(True)
        Dim saveSettings As New TXTextControl.SaveSettings
        ' New PageMargins and PageSize objects are built from the current values, so the save
        ' settings hold their own instances.
        saveSettings.PageMargins = New TXTextControl.PageMargins(m_TextControl.PageMargins.Left, m_TextControl.PageMargins.Top, m_TextControl.PageMargins.Right, m_TextControl.PageMargins.Bottom)
        saveSettings.PageSize = New TXTextControl.PageSize(m_TextControl.PageSize.Width, m_TextControl.PageSize.Height)

        ' A configured resolution of 0 means 300. Any other value is used as it stands; for
        ' example, 150 caps image resolution at 150.
        Dim resolutionPDF As Int32 = mdGlobals.Settings.DBProps.WordReportsPDFExportImageResolution.Value

        saveSettings.ImageMaxResolution = If(resolutionPDF = 0, 300, resolutionPDF)
        Using stream = New MemoryStream(500000)
            SaveToStream(stream, TXTextControl.BinaryStreamType.AdobePDFA, saveSettings)
            ' Rewinding is required before CopyTo, which copies from the current position. After
            ' the save the position is at the end, and nothing would be copied. The stationary
            ' path uses ToArray, which ignores the position.
            stream.Position = 0
            ' With stationary pages set, the generated PDF is merged with them through
            ' mdReport.AddStationaryToPdf before being written.
            If Stationary IsNot Nothing Then
                Dim pdfFile As Byte() = Me.InsertStationaryPagesToPdf(stream.ToArray())
                outStm.Write(pdfFile)
            Else
                stream.CopyTo(outStm)
            End If
        End Using
    End Sub

    Public Sub ExportHtml(strFileName As String)
        ' Writes through the archive storage: open the target for writing, fill it with HTML, then
        ' Commit.
        Using stream = clArchiveStorage.OpenArchiveFileStreamForWriting(strFileName, True)
            ExportHtml(stream)
            strFileName = clArchiveStorage.Commit(stream, strFileName, True)
        End Using
    End Sub

    Public Sub ExportHtml(oFileStream As System.IO.Stream)
        Export_Int(oFileStream)
    End Sub

    Private Sub SaveToStream(oFileStream As Stream, eSaveFormat As Object, saveSettings As TXTextControl.SaveSettings)
        ' eSaveFormat is typed Object so one method can serve both kinds of library format. A
        ' BinaryStreamType is saved straight into a byte array. A StreamType is saved to a
        ' temporary file whose bytes are then copied. A value of any other type writes nothing.
        ' The whole save runs under the instance lock with the dummy printer active.
        Using mdTracer.TraceTimedDebug("TraceTxTextControlTiming", "clWordFileHandler.SaveToStream", "", "")
            SyncLock m_TextControl
                Using mdReport.clDefaultPrinterManager.BeginDummyPrinter()
                    If TypeOf eSaveFormat Is TXTextControl.BinaryStreamType Then
                        Dim registerOfBytes() As Byte = Nothing
                        m_TextControl.Save(registerOfBytes, CType(eSaveFormat, TXTextControl.BinaryStreamType), saveSettings)
                        ' A Nothing result is reported with the empty-PDF message, whichever
                        ' binary format was requested.
                        If (registerOfBytes Is Nothing) Then
                            Throw New Exceptions.MimevelException("Achtung! Das erzeugte PDF ist leer!")
                        Else
                            oFileStream.Write(registerOfBytes, 0, registerOfBytes.Length)
                        End If
                    ElseIf TypeOf eSaveFormat Is TXTextControl.StreamType Then
                        ' The temporary file object is converted to String to get the path used
                        ' both for the save and for reading the bytes back.
                        Dim tmp = New mdTools.clTemporaryFile()
                        m_TextControl.Save(CType(tmp, String), CType(eSaveFormat, TXTextControl.StreamType), saveSettings)
                        Dim savedBytes As Byte() = File.ReadAllBytes(CType(tmp, String))
                        oFileStream.Write(savedBytes, 0, savedBytes.Length)
                    End If
                End Using
            End SyncLock
        End Using
    End Sub

    Private Function InsertStationaryPagesToPdf(pdfBytes As Byte()) As Byte()
        ' Without stationary pages, the bytes are returned unchanged.
        If Stationary Is Nothing Then
            Return pdfBytes
        End If

        Return mdReport.AddStationaryToPdf(pdfBytes, Me.Stationary)
    End Function

    Public Sub ExportExcel(strFileName As String)
        ' Writes the same HTML as ExportHtml, because both stream overloads go through Export_Int.
        Using stream = clArchiveStorage.OpenArchiveFileStreamForWriting(strFileName, True)
            ExportExcel(stream)
            strFileName = clArchiveStorage.Commit(stream, strFileName, True)
        End Using
    End Sub

    Public Sub ExportExcel(oFileStream As System.IO.Stream)
        Export_Int(oFileStream)
    End Sub

    Private Sub Export_Int(oFileStream As Stream)
        ' 0.0.0.64
        Debug.Assert(m_TextControl.IsHandleCreated)
        ' HTMLFormat is passed as a StreamType, so SaveToStream takes its temporary-file branch.
        m_TextControl.CheckCorrectThread()
        PrepareExport(True)
        Dim saveSettings As New TXTextControl.SaveSettings
        saveSettings.PageMargins = m_TextControl.PageMargins
        saveSettings.PageSize = m_TextControl.PageSize

        SaveToStream(oFileStream, StreamType.HTMLFormat, saveSettings)
    End Sub

    ' Bytes von Micro soft werden nicht schön im Browser angezeigt.
    Public Function ExportAsEMail() As System.Net.Mail.AlternateView
        ' Builds an HTML alternate view whose images travel as linked resources. Each image is
        ' switched to file-reference saving as img0.png, img1.png and so on, capped at 96 dpi and
        ' exported as PNG into a new temporary folder. The HTML is then saved and its file links
        ' rewritten to cid: references. Finally the files are read back, attached and deleted.
        Debug.Assert(m_TextControl.IsHandleCreated)
        m_TextControl.CheckCorrectThread()
        PrepareExport(True)

        ' The folder path ends with a separator so that appending an image name, and the prefix
        ' replacement in the HTML, both line up.
        Dim strPath As String = GetTemporaryFileName("Folder", True, "", "").BuildUp() & Path.DirectorySeparatorChar
        Dim nCount As Int32 = 0
        ' This loop and the second one must visit the images in the same order with the same
        ' counter, so img0.png in the HTML matches the resource whose ContentId is img0.png.
        For Each img As TXTextControl.Image In CType(m_TextControl.Images, TXTextControl.FrameBaseCollection)
            img.SaveMode = TXTextControl.ImageSaveMode.SaveAsFileReference
            img.ExportMaxResolution = 96

            ' 2020-10-05 TextControl 26.1 vermasselt die Farben => Immer extern als PNG exportieren
            img.ExportFilterIndex = 3
            img.ExportFileName = "img" & nCount.ToString & ".png"

            nCount += 1
        Next

        Dim settings As New TXTextControl.SaveSettings
        settings.PageMargins = m_TextControl.PageMargins
        settings.PageSize = m_TextControl.PageSize
        settings.ImageSavePath = strPath
        settings.ImageMaxResolution = 96

        Dim strHtml As String = Nothing
        SyncLock m_TextControl
            SyncLock txLock
                m_TextControl.Save(strHtml, TXTextControl.StringStreamType.HTMLFormat, settings)
            End SyncLock
        End SyncLock

        strHtml = strHtml.Replace("file:///" & strPath.Replace("\", "/"), "cid:")

        ' The view declares the HTML text as Windows-1252 encoded.
        Dim av As System.Net.Mail.AlternateView = System.Net.Mail.AlternateView.CreateAlternateViewFromString(strHtml, System.Text.Encoding.GetEncoding("Windows-1252"), "text/html")

        nCount = 0
        For Each img As TXTextControl.Image In CType(m_TextControl.Images, TXTextControl.FrameBaseCollection)
            Dim lr As System.Net.Mail.LinkedResource
            Dim strImageFileName As String

            'Bugs 2455 - 2459

            strImageFileName = "img" & nCount.ToString & ".png"

            Dim strPreFix As String = strPath & strImageFileName
            nCount += 1

            ' An image whose file was not written is skipped, and the view gets no resource for
            ' it.
            If File.Exists(strPreFix) Then
                Dim strLoadFile As String = strPreFix
                '0.0.0.200 cache date entfernt. liest immer von festplatte
                Dim clFile = New MemoryStream(LoadFile(strLoadFile, Integer.MaxValue))
                File.Delete(strPreFix)
                lr = New System.Net.Mail.LinkedResource(clFile)
                lr.ContentId = strImageFileName

                Dim extension As String = Path.GetExtension(strPreFix).ToLowerInvariant()
                Dim ContentType As String = "application/unknown" 'do not use Octed Stream, will download file on IE in Greenmail
                ' The MIME type comes from the registry entry for the file extension under
                ' HKEY_CLASSES_ROOT. The resource's content type is set only when that entry has a
                ' Content Type value.
                Dim clsid As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(extension)
                If clsid IsNot Nothing Then
                    If clsid.GetValue("Content Type") IsNot Nothing Then
                        ContentType = clsid.GetValue("Content Type").ToString
                        lr.ContentType = New System.Net.Mime.ContentType(ContentType)
                    End If
                End If


                av.LinkedResources.Add(lr)
            End If
        Next

        ' Directory.Delete without recursion removes only an empty folder. Each image file is
        ' deleted after reading, so the folder is normally empty, and any failure here is ignored.
        Try
            If DirExist(strPath) Then
                Directory.Delete(strPath)
            End If
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try
        Return av
    End Function

    Public Function ExportPageAsSVG(nPageNumber As Integer) As String
        Return m_TextControl.ExportPageAsSVG(nPageNumber)
    End Function

    Public Function CreateStationaryPagesPdf(nFirstPage As Integer, nMaxLastPage As Integer) As mdReport.clStationaryPdfPages Implements mdReport.IExportPagesAsPdf.CreateStationaryPagesPdf
        ' Renders the whole document through the stream overload of ExportPDF and wraps the
        ' resulting bytes as stationary pages.
        m_TextControl.CheckCorrectThread()
        PrepareExport(True)

        Dim stream = New MemoryStream(100000)
        ExportPDF(stream)
        Return New mdReport.clStationaryPdfPages(stream.ToArray())
    End Function

    ' Dieses Steuerelement dient dem Einfügen eines bestehenden Dokuments in die Word-Textverarbeitung
    Public Sub Insert()
        ' Opens the library's append dialog for the formats in DefaultInsertTypes. The document is
        ' marked dirty only when the dialog reports a loaded file name. Works only on the window
        ' wrapper because of the cast.
        Dim LoadSettings1 As New TXTextControl.LoadSettings

        CType(m_TextControl, ITextControlWithUI).Append(DefaultInsertTypes, LoadSettings1, CType(8, TXTextControl.AppendSettings))
        If LoadSettings1 IsNot Nothing AndAlso LoadSettings1.LoadedFile <> "" Then
            m_DocumentDirty = True
        End If
    End Sub

    ' Textcontrol - Fieldwrapper
    Public Function AddField(ByVal strCaption As String, ByVal strField As String) As clWordDocumentField
        Dim oField As New clWordDocumentField(cFormText, strCaption, strField)

        ' Any selected text is replaced by a single space. The selection is then collapsed and
        ' stepped back one character, so the new field goes in front of that space.
        m_TextControl.Selection.Text = " "
        m_TextControl.Selection.Length = 0
        m_TextControl.Selection.Start = m_TextControl.Selection.Start - 1
        m_TextControl.ApplicationFields.Add(oField.Field)

        Return oField
    End Function

    ' Vorhanden?
    Public Function GetField() As clWordDocumentField
        ' Looks at the field at the current input position (GetItem without arguments) and wraps
        ' it only if its type is FORMTEXT. When no field is there, or it has another type, the
        ' result is Nothing.
        If (m_TextControl.ApplicationFields.GetItem() IsNot Nothing) AndAlso
           (m_TextControl.ApplicationFields.GetItem().TypeName = cFormText) Then
            Return New clWordDocumentField(m_TextControl.ApplicationFields.GetItem())
        End If

        Return Nothing
    End Function

    Public Function GetFields() As List(Of clWordDocumentField)
        Dim lFields As List(Of clWordDocumentField) = New List(Of clWordDocumentField)

        Try
            ' Collects FORMTEXT fields from the main text, its text frames, and every header and
            ' footer with their frames. Each wrapper records its container: Nothing for the main
            ' text, otherwise the HeaderFooter or TextFrame. An exception shows an error and
            ' returns the fields gathered so far.
            AddApplicationFields(m_TextControl.ApplicationFields, Nothing, lFields)
            If (m_TextControl.TextFrames IsNot Nothing) Then
                AddFieldsInFrames(m_TextControl.TextFrames, lFields)
            End If

            ' check sections
            If (m_TextControl.Sections IsNot Nothing) Then
                For Each s As TXTextControl.Section In m_TextControl.Sections
                    ' check headers and footers
                    For Each oHeaderF As TXTextControl.HeaderFooter In s.HeadersAndFooters
                        ' A header's or footer's frames are searched only when that header or
                        ' footer has a field collection.
                        If (oHeaderF.ApplicationFields IsNot Nothing) Then
                            AddApplicationFields(oHeaderF.ApplicationFields, oHeaderF, lFields)
                            AddFieldsInFrames(oHeaderF.TextFrames, lFields)
                        End If
                    Next
                Next
            End If
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try

        Return lFields
    End Function

    Private Sub AddApplicationFields(applicationFields As TXTextControl.ApplicationFieldCollection, sectionOrFrame As Object, oOut As List(Of clWordDocumentField))
        ' Errors on single fields are ignored, so one unreadable field does not stop the
        ' collection.
        For Each oFld As TXTextControl.ApplicationField In CType(applicationFields, TXTextControl.TextFieldCollectionBase)
            Try
                If oFld.TypeName = cFormText Then
                    oOut.Add(New clWordDocumentField(oFld, sectionOrFrame))
                End If
            Catch ex As Exception
                SilentlyIgnoreException(ex)
            End Try
        Next
    End Sub

    Private Sub AddFieldsInFrames(textFrames As TXTextControl.TextFrameCollection, oOut As List(Of clWordDocumentField))
        For Each txFrame As TXTextControl.TextFrame In CType(textFrames, TXTextControl.FrameBaseCollection)
            If (txFrame.ApplicationFields IsNot Nothing) Then
                AddApplicationFields(txFrame.ApplicationFields, txFrame, oOut)
            End If
        Next
    End Sub

    ' Aktivierungsproblem ab Version 15 - Stand 6/2010
    ' Usware 4768 und 5053
    Private Sub FixFieldActivate()
        ' Sets every main-body field to show as activated, with the doubled input position;
        ' header, footer and frame fields are left alone. The server wrapper returns before any
        ' field is touched.
        If TypeOf m_TextControl Is TxServerTextControlWrapper Then
            Return
        End If

        For Each oFld As TXTextControl.ApplicationField In CType(m_TextControl.ApplicationFields, TXTextControl.TextFieldCollectionBase)
            CType(oFld, TXTextControl.TextField).DoubledInputPosition = True
            CType(oFld, TXTextControl.TextField).ShowActivated = True
        Next

    End Sub

    Private Sub FixTableCells()
    End Sub

    ' Konstruktor
    Public Sub New()
        m_DocumentFileName = ""
        mbUpdating = False
        mbShowAllFields = False
        ' The default constructor asks the factory for a new control, while the other constructor
        ' uses one supplied by the caller. In both cases Dispose hands the held control to
        ' TextControlDispose.
        m_TextControl = clTextControl.TextControlFactory(False)
    End Sub

    Public Sub New(TX As ITextControl)
        m_DocumentFileName = ""
        mbUpdating = False
        mbShowAllFields = False
        m_TextControl = TX
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        clTextControl.TextControlDispose(m_TextControl)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Replacing the control does not dispose the previous one; whichever control is held when
    ''' Dispose runs is the one released.
    ''' </summary>
    Public Property TextControl As ITextControl
        Get
            Return m_TextControl
        End Get
        Set(value As ITextControl)
            m_TextControl = value
        End Set
    End Property

    Public Property AllowUndo As Boolean
        Get
            Return m_TextControl.AllowUndo
        End Get
        Set(value As Boolean)
            m_TextControl.AllowUndo = value
        End Set
    End Property

    ' Seitengröße in Milimetern zurückgeben
    Public Function GetPageSize(ByVal pageIdx As Int32) As System.Drawing.Size
        ' Reads page 1's bounds in twips (1440 per inch) and converts them to millimetres. A width
        ' of 11906 gives 11906 / 1440 * 25.4 ≈ 210, and a bottom of 16838 gives ≈ 297. Without a
        ' page it returns 210 by 297.
        Dim oPage = m_TextControl.GetPages(1)

        If (oPage Is Nothing) Then
            Return New System.Drawing.Size(210, 297) ' DIN A4
        Else
            Return New System.Drawing.Size(CInt(oPage.Bounds.Width / 1440 * 25.4), CInt(oPage.Bounds.Bottom / 1440 * 25.4))
        End If
    End Function

    Public Shared Sub InitTxTextControlWithPageA4(tx As ITextControl)

    End Sub

    Private Sub CheckTxHandle()
        ' A control without a handle, or one already disposed, is reported by calling DebugBreak
        ' when the TXDEBUG environment variable is unset or empty. Nothing is thrown, so callers
        ' carry on either way.
        If (Not m_TextControl.IsHandleCreated OrElse m_TextControl.IsDisposed) Then
            ' Bei Handle Problemen muss man Eigenschaften des TXTextControls auslesen NACH dem Erstellen des Handles
            ' TextControl meldet nummerische Fehlercodes als AccessViolation
            If String.IsNullOrEmpty(Environment.GetEnvironmentVariable("TXDEBUG")) Then
                DebugBreak()
            End If
        End If
    End Sub

    ' eTickets - Stationary  Im tx.Pdf pdf1 pages => pdf2 = tx.pdf(pdf1).GetPages => zu jeder Seite der Stationary hinzufügen
    Public Sub AddStationaryBackdropImagesToPages(stationary As mdReport.clStationaryPdfPages)
    End Sub

    <Conditional("DEBUG")>
    Friend Shared Sub CheckCollectedCallbackDelegate()

    End Sub

    Public Sub SetShowAllFields(bShow As Boolean, Optional bForce As Boolean = False)
        ' Returns at once when the requested state is already applied, unless bForce is set. For
        ' example, with fields shown, SetShowAllFields(True) does nothing, while
        ' SetShowAllFields(True, True) applies the state again. The state is applied to the main
        ' text and to every TextFrame in Frames; other frame types are skipped.
        If (bForce = False) AndAlso (mbShowAllFields = bShow) Then Return

        mbShowAllFields = bShow

        SetShowAllFields(bShow, New TxTextcontrolSelectionAdapter(TextControl), TextControl.ApplicationFields)
        For Each oFrame As TXTextControl.FrameBase In CType(TextControl.Frames, TXTextControl.FrameBaseCollection)
            If TypeOf (oFrame) Is TXTextControl.TextFrame Then
                SetShowAllFields(bShow, New TxTextFrameSelectionAdapter(CType(oFrame, TXTextControl.TextFrame)), CType(oFrame, TXTextControl.TextFrame).ApplicationFields)
            End If
        Next
    End Sub

    Private Sub SetShowAllFields(bShow As Boolean, selectionAdapter As ITxTextSelectionAdapter, fields As TextFieldCollectionBase)
        ' Shown fields get permanent highlighting in a blue with alpha 128, half transparent.
        ' Hidden fields go back to highlighting only while activated. The loop goes over the
        ' adapter's field collection.
        For Each oFld As TXTextControl.ApplicationField In CType(selectionAdapter.ApplicationFields, TXTextControl.TextFieldCollectionBase)
            If (bShow) Then
                CType(oFld, TXTextControl.TextField).HighlightMode = TXTextControl.HighlightMode.Always
                CType(oFld, TXTextControl.TextField).HighlightColor = System.Drawing.Color.FromArgb(128, 80, 80, 255)
            Else
                CType(oFld, TXTextControl.TextField).HighlightMode = TXTextControl.HighlightMode.Activated
            End If
        Next
    End Sub

    Public Sub RemoveAllFields()
        ' Removes fields from the main text and from every TextFrame, each through its own
        ' adapter.
        RemoveAllFields(New TxTextcontrolSelectionAdapter(TextControl), TextControl.ApplicationFields)
        For Each oFrame As TXTextControl.FrameBase In CType(TextControl.Frames, TXTextControl.FrameBaseCollection)
            If TypeOf (oFrame) Is TXTextControl.TextFrame Then
                RemoveAllFields(New TxTextFrameSelectionAdapter(CType(oFrame, TXTextControl.TextFrame)), CType(oFrame, TXTextControl.TextFrame).ApplicationFields)
            End If
        Next
    End Sub

    Public Sub RemoveAllFields(selectionAdapter As ITxTextSelectionAdapter, fields As TextFieldCollectionBase)
        ' The fields are copied to an array first, so removal doesn't alter the collection being
        ' looped over. With zero fields the array is empty and nothing happens. Each field is made
        ' deletable before it is removed.
        Dim arr(fields.Count - 1) As TXTextControl.ApplicationField

        fields.CopyTo(arr, 0)
        For Each oFld As TXTextControl.ApplicationField In arr
            CType(oFld, TXTextControl.TextField).Deleteable = True
            selectionAdapter.ApplicationFields.Remove(oFld, True)
        Next
    End Sub

    Public Function GetDocxXmlPart() As String
        ' Saves the document as DOCX into memory, extracts the entry word\document.xml and decodes
        ' it as UTF-8. Returns Nothing when that entry is absent.
        m_TextControl.CheckCorrectThread()
        Dim strDocumentXML As String = Nothing
        Dim buffer() As Byte = Nothing
        m_TextControl.Save(buffer, TXTextControl.BinaryStreamType.WordprocessingML, New TXTextControl.SaveSettings())
        Dim dictionary As Dictionary(Of String, Byte()) = mdZipUnZip.GetZipContents(New MemoryStream(buffer, False), "word\document.xml")
        Dim bytes() As Byte = Nothing
        If (dictionary.TryGetValue("word\document.xml", bytes)) Then
            strDocumentXML = System.Text.Encoding.UTF8.GetString(bytes)
        End If

        Return strDocumentXML
    End Function

    Friend Sub PrepareExport(bWithStationary As Boolean)
        ' The exports and the blob getter call this so highlighting switched on by
        ' SetShowAllFields(True) is off in their output.
        SetShowAllFields(False)
    End Sub

    Public Property IsHyphenationEnabled As Boolean
        Get
            Return TextControl.IsHyphenationEnabled
        End Get
        Set(value As Boolean)
            TextControl.IsHyphenationEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' When set, the stream overload of ExportPDF merges these pages into the generated PDF.
    ''' </summary>
    Public Property Stationary As mdReport.clStationaryPdfPages

    ' Unklar ob zu PDFA-Kompatibel
    ''' <summary>
    ''' Prüft, ob die Bibliothek der Textverarbeitung geladen werden kann, bevor ein Steuerelement
    ''' entsteht; sonst eine MimevelException mit dem Grund.
    ''' </summary>
    Public Shared Sub CheckTextControlDependencies()
        ' Only IOException, which includes FileNotFoundException, and BadImageFormatException are
        ' translated into a MimevelException; other exceptions pass through unchanged.
        Try
            LoadTextControlAssembly()
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is BadImageFormatException
            Throw New mimevel.common.Exceptions.MimevelException(_T("Die Textverarbeitung kann nicht geladen werden.", Nothing) & " " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' NoInlining keeps the type reference inside this method. A failed assembly load then surfaces
    ''' when this method is compiled and called, inside the caller's Try, rather than while the
    ''' caller itself is compiled.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Shared Sub LoadTextControlAssembly()
        Dim oAssembly = GetType(TXTextControl.TextControl).Assembly
    End Sub

    ''' <summary>
    ''' Window-hosted implementation: the control lives on a zero-size, off-screen form so it can
    ''' own a window handle without appearing. It also implements ITextControlWithUI for the
    ''' dialog-based methods. The shared constructor checks that the library can be loaded before
    ''' the first instance is made.
    ''' </summary>
    Public Class TxTextControlWrapper
        Implements ITextControl, ITextControlWithUI

        Private tx As TXTextControl.TextControl

        Shared Sub New()
            CheckTextControlDependencies()
        End Sub

        Private moOwningThread As System.Threading.Thread = System.Threading.Thread.CurrentThread
        Private moHostControl As Form

        Public Sub New()
            moHostControl = New Form()
            ' Manual start position makes the form use this off-screen location instead of a
            ' placement chosen by Windows Forms.
            moHostControl.Location = New Point(-16766, -16766) ' Außerhalb des Bildschirms
            moHostControl.Size = New Size(0, 0)
            moHostControl.StartPosition = FormStartPosition.Manual
            tx = New TXTextControl.TextControl()
            moHostControl.Controls.Add(tx)
            moHostControl.Visible = True ' the first time the form will be shown off-screen
            moHostControl.Visible = True ' the second time, it will be invisible
        End Sub

        Public Sub CheckCorrectThread() Implements ITextControl.CheckCorrectThread

        End Sub

        ''' <summary>
        ''' Wraps an existing control without creating a host form; loads still call
        ''' EnsureHandleCreated before touching it.
        ''' </summary>
        Public Sub New(textControl As TXTextControl.TextControl)
            tx = textControl
        End Sub

        Public Sub Append(DefaultInsertTypes As StreamType, LoadSettings As LoadSettings, appendSettings As AppendSettings) Implements ITextControlWithUI.Append
            tx.Append(DefaultInsertTypes, LoadSettings, appendSettings)
        End Sub

        Public ReadOnly Property ApplicationFields As ApplicationFieldCollection Implements ITextControl.ApplicationFields
            Get
                Return tx.ApplicationFields
            End Get
        End Property

        Public Sub Create() Implements ITextControl.Create
            Using mdTracer.TraceTimedDebug("TraceTxTextControlTiming", "TxTextControlWrapper.Create", "", "")
                Using mdReport.clDefaultPrinterManager.BeginDummyPrinter()
                    ' 0.0.0.216 sonst kommt beim fehler messagebox
                    Dim cParent As Control = tx
                    While (Not tx.Visible) AndAlso (cParent IsNot Nothing)
                        InitFormattingPrinter(Me)
                        cParent.Visible = True
                        cParent = cParent.Parent
                    End While

                    tx.CreateControl()
                    If Not tx.IsHandleCreated Then Throw New Exceptions.MimevelException("TxTextControlWrapper().Create() called, but tx.IsHandleCreated=False! Probably tx**.dll libraries could not be loaded. GetLastError()=" & Marshal.GetHRForLastWin32Error().ToString)
                End Using
            End Using
        End Sub

        Public Function Dispose() As Integer Implements ITextControl.Dispose
            tx.Dispose()
            Return 1
        End Function

        Public Property FormattingPrinter As String Implements ITextControl.FormattingPrinter
            Get
                Return tx.FormattingPrinter
            End Get
            Set(value As String)
                Using mdTracer.TraceTimedDebug("TraceTxTextControlTiming", "TxTextControlWrapper.FormattingPrinter", "", "")
                    tx.FormattingPrinter = value
                End Using
            End Set
        End Property

        Public Function GetPages(i As Integer) As TXTextControl.Page Implements ITextControl.GetPages
            Return tx.GetPages().Item(i)
        End Function

        Public ReadOnly Property Frames As TXTextControl.FrameCollection Implements ITextControl.Frames
            Get
                Return tx.Frames
            End Get
        End Property

        Public ReadOnly Property Images As TXTextControl.ImageCollection Implements ITextControl.Images
            Get
                Return tx.Images
            End Get
        End Property

        Public ReadOnly Property IsDisposed As Boolean Implements ITextControl.IsDisposed
            Get
                Return tx.IsDisposed
            End Get
        End Property

        Public ReadOnly Property IsHandleCreated As Boolean Implements ITextControl.IsHandleCreated
            Get
                Return tx.IsHandleCreated
            End Get
        End Property

        ''' <summary>
        ''' Lazy creation: the loads and ResetContents call this, so a wrapper built without a
        ''' handle gets one on first use.
        ''' </summary>
        Public Sub EnsureHandleCreated()
            If Not tx.IsHandleCreated Then
                Create()
            End If
        End Sub

        ''' <summary>
        ''' Each load overload in both wrappers runs inside a timing trace with the dummy printer
        ''' active.
        ''' </summary>
        Public Sub Load(doc() As Byte, binaryStreamType As BinaryStreamType) Implements ITextControl.Load
            EnsureHandleCreated()
            Using mdTracer.TraceTimedDebug("TraceTxTextControlTiming", "TxTextControlWrapper.Load", "", "")
                Using mdReport.clDefaultPrinterManager.BeginDummyPrinter()
                    tx.Load(doc, binaryStreamType)
                End Using
            End Using
        End Sub

        Public Sub Load(doc() As Byte, binaryStreamType As BinaryStreamType, loadsettings As LoadSettings) Implements ITextControl.Load
            EnsureHandleCreated()
            Using mdTracer.TraceTimedDebug("TraceTxTextControlTiming", "TxTextControlWrapper.Load", "", "")
                Using mdReport.clDefaultPrinterManager.BeginDummyPrinter()
                    tx.Load(doc, binaryStreamType, loadsettings)
                End Using
            End Using
        End Sub

        Public Sub Load(strFileName As String, streamType As StreamType, LoadSettings As LoadSettings) Implements ITextControl.Load
            EnsureHandleCreated()
            Using mdTracer.TraceTimedDebug("TraceTxTextControlTiming", "TxTextControlWrapper.Load", "", "")
                Using mdReport.clDefaultPrinterManager.BeginDummyPrinter()
                    tx.Load(strFileName, streamType, LoadSettings)
                End Using
            End Using
        End Sub

        Public Sub Load(Buffer As String, stringStreamType As StringStreamType, loadsettings As LoadSettings) Implements ITextControl.Load
            EnsureHandleCreated()
            Using mdTracer.TraceTimedDebug("TraceTxTextControlTiming", "TxTextControlWrapper.Load", "", "")
                Using mdReport.clDefaultPrinterManager.BeginDummyPrinter()
                    tx.Load(Buffer, stringStreamType, loadsettings)
                End Using
            End Using
        End Sub

        Public Property PageMargins As PageMargins Implements ITextControl.PageMargins
            Get
                Using mdTracer.TraceTimedDebug("TraceTxTextControlTiming", "TxTextControlWrapper.PageMargins", "", "")
                    Return tx.PageMargins
                End Using
            End Get
            Set(value As PageMargins)
                tx.PageMargins = value
            End Set
        End Property

        Public Property Landscape As Boolean Implements ITextControl.Landscape
            Get
                Return tx.Landscape
            End Get
            Set(value As Boolean)
                tx.Landscape = value
            End Set
        End Property

        Public Property IsHyphenationEnabled As Boolean Implements ITextControl.IsHyphenationEnabled
            Get
                Return tx.IsHyphenationEnabled
            End Get
            Set(value As Boolean)
                tx.IsHyphenationEnabled = value
            End Set
        End Property

        Public ReadOnly Property Pages As Integer Implements ITextControl.Pages
            Get
                Return tx.Pages
            End Get
        End Property

        Public Property PageSize As PageSize Implements ITextControl.PageSize
            Get
                Using mdTracer.TraceTimedDebug("TraceTxTextControlTiming", "TxTextControlWrapper.PageSize_Get", "", "")
                    Return tx.PageSize
                End Using
            End Get
            Set(value As PageSize)
                Using mdTracer.TraceTimedDebug("TraceTxTextControlTiming", "TxTextControlWrapper.PagSize_Set", "", "")
                    tx.PageSize = value
                End Using
            End Set
        End Property

        ''' <summary>
        ''' Printing is passed through inside a timing trace; the second overload renders a single
        ''' page into the given PrintPageEventArgs.
        ''' </summary>
        Public Sub Print(document As Printing.PrintDocument) Implements ITextControl.Print
            Using mdTracer.TraceTimedDebug("TraceTxTextControlTiming", "TxTextControlWrapper.Print", "", "")
                tx.Print(document)
            End Using
        End Sub

        Public Sub Print(pageNo As Integer, pe As Printing.PrintPageEventArgs) Implements ITextControl.Print
            Using mdTracer.TraceTimedDebug("TraceTxTextControlTiming", "TxTextControlWrapper.Print", "", "")
                tx.Print(pageNo, pe)
            End Using
        End Sub

        Public Sub ResetContents() Implements ITextControl.ResetContents
            EnsureHandleCreated()
            Using mdTracer.TraceTimedDebug("TraceTxTextControlTiming", "TxTextControlWrapper.ResetContents", "", "")
            End Using
        End Sub

        ''' <summary>
        ''' Returns a do-nothing disposable. The Save overloads wrap their save in it, passing
        ''' whether the target is PDF/A.
        ''' </summary>
        Public Function PrepareSave(bPDFA As Boolean) As IDisposable
            Return New mdTools.clDummyDisposable()
        End Function

        ''' <summary>
        ''' Handler for the library's font adaptation event. Fonts whose name starts with the given
        ''' family prefix are mapped to substitutes: the light and heavy weights to matching
        ''' substitutes, any other member of the family to the regular one. Other fonts keep their
        ''' AdaptedFontName unchanged.
        ''' </summary>
        Public Sub PdfAdaptMissingEmbeddableFont(sender As Object, e As AdaptFontEventArgs)
            If (e.FontName.StartsWith("Frutiger Neue LT Pro")) Then
                If (e.FontName = ("Frutiger Neue LT Pro Light")) Then
                    e.AdaptedFontName = "Calibri Light"
                ElseIf (e.FontName = "Frutiger Neue LT Pro Hv") Then
                    e.AdaptedFontName = "Calibri Bold"
                Else
                    e.AdaptedFontName = "Calibri"
                End If
            End If
        End Sub

        Public Sub Save(ByRef vOut As Byte(), binaryStreamType As BinaryStreamType, SaveSettings As SaveSettings) Implements ITextControl.Save
            CheckCorrectThread()
            Using mdTracer.TraceTimedDebug("TraceTxTextControlTiming", "TxTextControlWrapper.Save", "", "")
                ' The PDF/A flag is an equality test, so only a request for plain AdobePDFA sets
                ' it.
                Using PrepareSave(binaryStreamType = BinaryStreamType.AdobePDFA)
                    tx.Save(vOut, binaryStreamType, SaveSettings)
                End Using
            End Using
        End Sub

        Public Sub Save(oOutStream As FileStream, streamType As StreamType, SaveSettings As SaveSettings) Implements ITextControl.Save
            CheckCorrectThread()
            Using mdTracer.TraceTimedDebug("TraceTxTextControlTiming", "TxTextControlWrapper.Save", "", "")
                Using PrepareSave(streamType = StreamType.AdobePDFA)
                    tx.Save(oOutStream, streamType, SaveSettings)
                End Using
            End Using
        End Sub

        Public Sub Save(fileName As String, streamType As StreamType, SaveSettings As SaveSettings) Implements ITextControl.Save
            CheckCorrectThread()
            Using mdTracer.TraceTimedDebug("TraceTxTextControlTiming", "TxTextControlWrapper.Save", "", "")
                Using PrepareSave(streamType = StreamType.AdobePDFA)
                    tx.Save(fileName, streamType, SaveSettings)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' String saves are not wrapped in PrepareSave.
        ''' </summary>
        Public Sub Save(ByRef str As String, stringStreamType As StringStreamType, SaveSettings As SaveSettings) Implements ITextControl.Save
            CheckCorrectThread()
            Using mdTracer.TraceTimedDebug("TraceTxTextControlTiming", "TxTextControlWrapper.Save", "", "")
                tx.Save(str, stringStreamType, SaveSettings)
            End Using
        End Sub

        ''' <summary>
        ''' Opens the library's save dialog, offering the combined SaveType flags.
        ''' </summary>
        Public Sub Save(SaveType As TXTextControl.StreamType, SaveSettings As SaveSettings) Implements ITextControlWithUI.Save
            CheckCorrectThread()
            Using mdTracer.TraceTimedDebug("TraceTxTextControlTiming", "TxTextControlWrapper.Save", "", "")
                Using PrepareSave(SaveType = StreamType.AdobePDFA)
                    tx.Save(SaveType, SaveSettings)
                End Using
            End Using
        End Sub

        Public ReadOnly Property Sections As TXTextControl.SectionCollection Implements ITextControl.Sections
            Get
                Return tx.Sections
            End Get
        End Property

        Public Sub [Select](lPos As Integer, len As Integer) Implements ITextControl.Select
            tx.Select(lPos, len)
        End Sub

        Public ReadOnly Property Selection As TXTextControl.Selection Implements ITextControl.Selection
            Get
                Return tx.Selection
            End Get
        End Property

        Public Property Text As String Implements ITextControl.Text
            Get
                CheckCorrectThread()
                Return tx.Text
            End Get
            Set(value As String)
                CheckCorrectThread()
                tx.Text = value
            End Set
        End Property

        Public ReadOnly Property TextChars As TXTextControl.TextCharCollection Implements ITextControl.TextChars
            Get
                Return tx.TextChars
            End Get
        End Property

        Public ReadOnly Property TextFrames As TXTextControl.TextFrameCollection Implements ITextControl.TextFrames
            Get
                Return tx.TextFrames
            End Get
        End Property

        ''' <summary>
        ''' Marshals the action to the control's UI thread when called from another thread,
        ''' otherwise runs it inline. Control.Invoke blocks until the action has finished.
        ''' </summary>
        Public Sub Invoke(method As Action) Implements ITextControl.Invoke
            If tx.InvokeRequired Then
                tx.Invoke(method)
            Else
                method.Invoke()
            End If
        End Sub

        Public Function GetBarcodes() As IEnumerable(Of TXTextControl.Barcode.TXBarcodeControl) Implements ITextControl.GetBarcodes
            Return (From x In tx.Barcodes Select CType(x, TXTextControl.Barcode.TXBarcodeControl))
        End Function

        Public Property AllowUndo As Boolean Implements ITextControl.AllowUndo
            Get
                Return tx.AllowUndo
            End Get

            Set(value As Boolean)
                tx.AllowUndo = value
            End Set
        End Property

        ''' <summary>
        ''' Exposes the wrapped control itself through the library's IFormattedText interface, for
        ''' members the wrapper does not forward.
        ''' </summary>
        Public ReadOnly Property FormattedTextObject As IFormattedText Implements ITextControl.FormattedTextObject
            Get
                Return tx
            End Get
        End Property

        Public Function ExportPageAsSVG(nPageNumber As Integer) As String Implements ITextControl.ExportPageAsSVG
            Return tx.GetPages()(1).GetImage(TXTextControl.Page.PageContent.All, 96)
        End Function

        Public Sub ResetPageSizeAndMargin() Implements ITextControl.ResetPageSizeAndMargin
            tx.ResetPageMargins()
            tx.ResetPageSize()
        End Sub
    End Class

    ''' <summary>
    ''' Snapshot of a printer's DEVMODE and DEVNAMES as global memory handles taken from
    ''' PrinterSettings. Apply writes them into another PrinterSettings, carrying over the printer
    ''' choice and its driver settings.
    ''' </summary>
    Public Class clPrinterDevModes
        Public mhDevMode As IntPtr
        Public mhDevNames As IntPtr
        Public Sub New(printerSettings As Printing.PrinterSettings)
            Init(printerSettings)
        End Sub

        ''' <summary>
        ''' Builds settings for the named printer and captures its handles.
        ''' </summary>
        Public Sub New(printerName As String)
            Dim printerSettings = New Printing.PrinterSettings()
            printerSettings.PrinterName = printerName
            Init(printerSettings)
        End Sub

        Public Sub Init(printerSettings As Printing.PrinterSettings)
            mhDevMode = printerSettings.GetHdevmode()
            mhDevNames = printerSettings.GetHdevnames()
        End Sub

        Public Sub Apply(printerSettings As Printing.PrinterSettings)
            printerSettings.SetHdevmode(Me.mhDevMode)
            printerSettings.SetHdevnames(Me.mhDevNames)
        End Sub
    End Class

    ''' <summary>
    ''' Windowless implementation around ServerTextControl. It does not implement
    ''' ITextControlWithUI, so the handler's dialog-based methods throw on the cast when given this
    ''' wrapper. The shared constructor checks that the library can be loaded.
    ''' </summary>
    Public Class TxServerTextControlWrapper
        Implements ITextControl

        Shared Sub New()
            CheckTextControlDependencies()
        End Sub

        ''' <summary>
        ''' Created by Create. Members other than IsHandleCreated dereference it directly, so using
        ''' them before Create throws NullReferenceException.
        ''' </summary>
        Friend tx As TXTextControl.ServerTextControl

        Public Sub CheckCorrectThread() Implements ITextControl.CheckCorrectThread

        End Sub

        Public ReadOnly Property ApplicationFields As TXTextControl.ApplicationFieldCollection Implements ITextControl.ApplicationFields
            Get
                Return tx.ApplicationFields
            End Get
        End Property

        Public Sub Create() Implements ITextControl.Create
            Using mdTracer.TraceTimedDebug("TraceTxTextControlTiming", "TxServerTextControlWrapper.Load", "", "")
                Using mdReport.clDefaultPrinterManager.BeginDummyPrinter()
                    ' A new server control is made when none exists or the current one was never
                    ' created. Creation itself runs under the shared lock, and a False result
                    ' throws.
                    If tx Is Nothing OrElse Not IsHandleCreated Then
                        tx = New TXTextControl.ServerTextControl

                        InitFormattingPrinter(Me)
                    End If

                    If Not IsHandleCreated Then
                        SyncLock txLock
                            If Not tx.Create Then
                                Throw New Exceptions.MimevelException("TxServerTextControlWrapper().Create() called returned False! Probably tx**.dll libraries could not be loaded. GetLastError()=" & Marshal.GetHRForLastWin32Error().ToString)
                            End If
                        End SyncLock
                    End If
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Backs IsDisposed; it is set before the control is disposed.
        ''' </summary>
        Private disposed As Boolean = False

        Public Function Dispose() As Integer Implements ITextControl.Dispose
            CheckCorrectThread()
            disposed = True
            tx.Dispose()
            Return 1
        End Function

        Public Property FormattingPrinter As String Implements ITextControl.FormattingPrinter
            Get
                Return tx.FormattingPrinter
            End Get
            Set(value As String)
                tx.FormattingPrinter = value
            End Set
        End Property

        Public Function GetPages(i As Integer) As TXTextControl.Page Implements ITextControl.GetPages
            CheckCorrectThread()
            Return tx.GetPages().Item(i)
        End Function

        Public ReadOnly Property Frames As TXTextControl.FrameCollection Implements ITextControl.Frames
            Get
                CheckCorrectThread()
                Return tx.Frames
            End Get
        End Property

        Public ReadOnly Property Images As TXTextControl.ImageCollection Implements ITextControl.Images
            Get
                CheckCorrectThread()
                Return tx.Images
            End Get
        End Property

        Public ReadOnly Property IsDisposed As Boolean Implements ITextControl.IsDisposed
            Get
                Return disposed
            End Get
        End Property

        Public ReadOnly Property IsHandleCreated As Boolean Implements ITextControl.IsHandleCreated
            Get
                ' Counts as created only when the control exists and reports IsCreated, so it
                ' reads False before Create.
                Return (tx IsNot Nothing) AndAlso tx.IsCreated
            End Get
        End Property

        Public Sub Load(doc() As Byte, binaryStreamType As BinaryStreamType) Implements ITextControl.Load
            CheckCorrectThread()
            Using mdTracer.TraceTimedDebug("TraceTxTextControlTiming", "TxServerTextControlWrapper.Load", "", "")
                Using mdReport.clDefaultPrinterManager.BeginDummyPrinter()
                    tx.Load(doc, binaryStreamType)
                End Using
            End Using
        End Sub

        Public Sub Load(doc() As Byte, binaryStreamType As BinaryStreamType, loadsettings As LoadSettings) Implements ITextControl.Load
            CheckCorrectThread()
            Using mdTracer.TraceTimedDebug("TraceTxTextControlTiming", "TxServerTextControlWrapper.Load", "", "")
                Using mdReport.clDefaultPrinterManager.BeginDummyPrinter()
                    tx.Load(doc, binaryStreamType, loadsettings)
                End Using
            End Using
        End Sub

        Public Sub Load(strFileName As String, streamType As StreamType, LoadSettings As LoadSettings) Implements ITextControl.Load
            CheckCorrectThread()
            Using mdTracer.TraceTimedDebug("TraceTxTextControlTiming", "TxServerTextControlWrapper.Load", "", "")
                Using mdReport.clDefaultPrinterManager.BeginDummyPrinter()
                    tx.Load(strFileName, streamType, LoadSettings)
                End Using
            End Using
        End Sub

        Public Sub Load(Buffer As String, stringStreamType As StringStreamType, loadsettings As LoadSettings) Implements ITextControl.Load
            CheckCorrectThread()
            Using mdTracer.TraceTimedDebug("TraceTxTextControlTiming", "TxServerTextControlWrapper.Load", "", "")
                Using mdReport.clDefaultPrinterManager.BeginDummyPrinter()
                    tx.Load(Buffer, stringStreamType, loadsettings)
                End Using
            End Using
        End Sub

        Public Property PageMargins As PageMargins Implements ITextControl.PageMargins
            Get
                Return tx.PageMargins
            End Get
            Set(value As PageMargins)
                CheckCorrectThread()
                tx.PageMargins = value
            End Set
        End Property

        Public Property Landscape As Boolean Implements ITextControl.Landscape
            Get
                Return tx.Landscape
            End Get
            Set(value As Boolean)
                CheckCorrectThread()
                tx.Landscape = value
            End Set
        End Property

        Public Property IsHyphenationEnabled As Boolean Implements ITextControl.IsHyphenationEnabled
            Get
                Return tx.IsHyphenationEnabled
            End Get
            Set(value As Boolean)
                tx.IsHyphenationEnabled = value
            End Set
        End Property

        Public ReadOnly Property Pages As Integer Implements ITextControl.Pages
            Get
                CheckCorrectThread()
                Return tx.Pages
            End Get
        End Property

        Public Property PageSize As PageSize Implements ITextControl.PageSize
            Get
                CheckCorrectThread()
                Return tx.PageSize
            End Get
            Set(value As PageSize)
                CheckCorrectThread()
                tx.PageSize = value
            End Set
        End Property

        Public Sub Print(document As Printing.PrintDocument) Implements ITextControl.Print
            Using mdTracer.TraceTimedDebug("TraceTxTextControlTiming", "TxServerTextControlWrapper.Print", "", "")
                tx.Print(document)
            End Using
        End Sub

        Public Sub Print(pageNo As Integer, pe As Printing.PrintPageEventArgs) Implements ITextControl.Print
            Using mdTracer.TraceTimedDebug("TraceTxTextControlTiming", "TxServerTextControlWrapper.Print", "", "")
                tx.Print(pageNo, pe)
            End Using
        End Sub

        Public Sub ResetContents() Implements ITextControl.ResetContents

        End Sub

        Public Function PrepareSave(bPDFA As Boolean) As IDisposable
            Return New mdTools.clDummyDisposable()
        End Function

        Public Sub PdfAdaptMissingEmbeddableFont(sender As Object, e As AdaptFontEventArgs)
            If (e.FontName.StartsWith("Frutiger Neue LT Pro")) Then
                If (e.FontName = ("Frutiger Neue LT Pro Light")) Then
                    e.AdaptedFontName = "Calibri Light"
                ElseIf (e.FontName = "Frutiger Neue LT Pro Hv") Then
                    e.AdaptedFontName = "Calibri Bold"
                Else
                    e.AdaptedFontName = "Calibri"
                End If
            End If
        End Sub

        Public Sub Save(ByRef vOut As Byte(), binaryStreamType As BinaryStreamType, SaveSettings As SaveSettings) Implements ITextControl.Save
            CheckCorrectThread()
            Using mdTracer.TraceTimedDebug("TraceTxTextControlTiming", "TxServerTextControlWrapper.Load", "", "")
                Using PrepareSave(binaryStreamType = BinaryStreamType.AdobePDFA)
                    ' The save is tried under the shared lock. If it throws, it is attempted once
                    ' more outside the lock, and a second failure reaches the caller.
                    Try
                        SyncLock txLock
                            tx.Save(vOut, binaryStreamType, SaveSettings)
                        End SyncLock
                    Catch ex As Exception
                        tx.Save(vOut, binaryStreamType, SaveSettings)
                    End Try
                End Using
            End Using
        End Sub

        Public Sub Save(fileName As String, streamType As StreamType, SaveSettings As SaveSettings) Implements ITextControl.Save
            CheckCorrectThread()
            Using mdTracer.TraceTimedDebug("TraceTxTextControlTiming", "TxServerTextControlWrapper.Load", "", "")
                Using PrepareSave(streamType = StreamType.AdobePDFA)
                    tx.Save(fileName, streamType, SaveSettings)
                End Using
            End Using
        End Sub

        Public Sub Save(ByRef str As String, stringStreamType As StringStreamType, SaveSettings As SaveSettings) Implements ITextControl.Save
            CheckCorrectThread()
            Using mdTracer.TraceTimedDebug("TraceTxTextControlTiming", "TxServerTextControlWrapper.Load", "", "")
                tx.Save(str, stringStreamType, SaveSettings)
            End Using
        End Sub

        Public Sub Save(oOutStream As FileStream, streamType As StreamType, SaveSettings As SaveSettings) Implements ITextControl.Save
            CheckCorrectThread()
            Using mdTracer.TraceTimedDebug("TraceTxTextControlTiming", "TxTextControlWrapper.Save", "", "")
                Using PrepareSave(streamType = StreamType.AdobePDFA)
                    tx.Save(oOutStream, streamType, SaveSettings)
                End Using
            End Using
        End Sub

        Public ReadOnly Property Sections As TXTextControl.SectionCollection Implements ITextControl.Sections
            Get
                CheckCorrectThread()
                Return tx.Sections
            End Get
        End Property

        Public Sub [Select](lPos As Integer, len As Integer) Implements ITextControl.Select
            CheckCorrectThread()
            tx.Select(lPos, len)
        End Sub

        Public ReadOnly Property Selection As TXTextControl.Selection Implements ITextControl.Selection
            Get
                Return tx.Selection
            End Get
        End Property

        Public Property Text As String Implements ITextControl.Text
            Get
                CheckCorrectThread()
                Return tx.Text
            End Get
            Set(value As String)
                CheckCorrectThread()
                tx.Text = value
            End Set
        End Property

        Public ReadOnly Property TextChars As TXTextControl.TextCharCollection Implements ITextControl.TextChars
            Get
                Return tx.TextChars
            End Get
        End Property

        Public ReadOnly Property TextFrames As TXTextControl.TextFrameCollection Implements ITextControl.TextFrames
            Get
                CheckCorrectThread()
                Return tx.TextFrames
            End Get
        End Property

        Public Sub Invoke(method As Action) Implements ITextControl.Invoke
            ' The action always runs on the calling thread; no marshalling is done.
            CheckCorrectThread()
            method.Invoke()
        End Sub

        Public Function GetBarcodes() As IEnumerable(Of TXTextControl.Barcode.TXBarcodeControl) Implements ITextControl.GetBarcodes
            ' Server barcodes come as BarcodeFrame items, so the barcode control inside each frame
            ' is returned.
            Return (From x In tx.Barcodes Select CType(CType(x, TXTextControl.DataVisualization.BarcodeFrame).Barcode, TXTextControl.Barcode.TXBarcodeControl))
        End Function

        Public Property AllowUndo As Boolean Implements ITextControl.AllowUndo
            Get
                ' Undo is not offered here: the getter always returns False and assignments are
                ' ignored.
                Return False
            End Get

            Set(value As Boolean)
            End Set
        End Property

        Public ReadOnly Property FormattedTextObject As IFormattedText Implements ITextControl.FormattedTextObject
            Get
                Return tx
            End Get
        End Property

        Public Function ExportPageAsSVG(nPageNumber As Integer) As String Implements ITextControl.ExportPageAsSVG
            Return tx.GetPages()(1).GetImage(TXTextControl.Page.PageContent.All, 96)
        End Function

        Public Sub ResetPageSizeAndMargin() Implements ITextControl.ResetPageSizeAndMargin
            tx.ResetPageMargins()
            tx.ResetPageSize()
        End Sub
    End Class

    ''' <summary>
    ''' Adapters give the main text and a text frame the same shape (select, selection, fields).
    ''' Field routines such as SetShowAllFields and RemoveAllFields can then run on both through
    ''' ITxTextSelectionAdapter.
    ''' </summary>
    Public Class TxTextcontrolSelectionAdapter
        Implements ITxTextSelectionAdapter

        Private moOwner As ITextControl

        Public Sub New(oOwner As ITextControl)
            moOwner = oOwner
        End Sub

        Public Sub [Select](nStart As Integer, nLength As Integer) Implements ITxTextSelectionAdapter.Select
            moOwner.Select(nStart, nLength)
        End Sub

        Public ReadOnly Property Selection As TXTextControl.Selection Implements ITxTextSelectionAdapter.Selection
            Get
                Return moOwner.Selection
            End Get
        End Property

        Public ReadOnly Property ApplicationFields As ApplicationFieldCollection Implements ITxTextSelectionAdapter.ApplicationFields
            Get
                Return moOwner.ApplicationFields
            End Get
        End Property
    End Class

    Public Class TxTextFrameSelectionAdapter
        Implements ITxTextSelectionAdapter

        Private moOwner As TXTextControl.TextFrame

        Public Sub New(oOwner As TXTextControl.TextFrame)
            moOwner = oOwner
        End Sub

        Public Sub [Select](nStart As Integer, nLength As Integer) Implements ITxTextSelectionAdapter.Select
            ' Selects by setting the frame selection's Start first, then its Length.
            moOwner.Selection.Start = nStart
            moOwner.Selection.Length = nLength
        End Sub

        Public ReadOnly Property Selection As TXTextControl.Selection Implements ITxTextSelectionAdapter.Selection
            Get
                Return moOwner.Selection
            End Get
        End Property

        Public ReadOnly Property ApplicationFields As ApplicationFieldCollection Implements ITxTextSelectionAdapter.ApplicationFields
            Get
                Return moOwner.ApplicationFields
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Common surface of the window and server wrappers. Its load and save overloads take byte
    ''' arrays, strings, file names or file streams, each paired with the matching library stream
    ''' type.
    ''' </summary>
    Public Interface ITextControl
        ReadOnly Property Pages As Integer
        ReadOnly Property Images As ImageCollection
        ReadOnly Property TextChars As TextCharCollection
        Property Text As String
        ReadOnly Property IsHandleCreated As Boolean
        ReadOnly Property IsDisposed As Boolean
        Property FormattingPrinter As String
        ReadOnly Property Frames As FrameCollection
        Function GetPages(i As Integer) As TXTextControl.Page
        ReadOnly Property Selection As TXTextControl.Selection
        ReadOnly Property ApplicationFields As ApplicationFieldCollection
        ReadOnly Property TextFrames As TextFrameCollection
        Property PageMargins As TXTextControl.PageMargins
        Property PageSize As TXTextControl.PageSize
        Property Landscape As Boolean
        Overloads Sub Save(fileName As String, streamType As StreamType, SaveSettings As SaveSettings)
        Overloads Sub Save(ByRef vOut As Byte(), binaryStreamType As BinaryStreamType, SaveSettings As SaveSettings)
        Overloads Sub Save(ByRef strOut As String, stringStreamType As StringStreamType, SaveSettings As SaveSettings)
        Overloads Sub Save(oOutStream As FileStream, streamType As StreamType, SaveSettings As SaveSettings)
        ReadOnly Property Sections As SectionCollection
        Property AllowUndo As Boolean
        ReadOnly Property FormattedTextObject As IFormattedText
        Property IsHyphenationEnabled As Boolean

        Sub [Select](lPos As Integer, p2 As Integer)
        Overloads Sub Print(document As Printing.PrintDocument)
        Overloads Sub Print(pageNo As Integer, pe As Printing.PrintPageEventArgs)
        Sub ResetContents()
        Overloads Sub Load(value() As Byte, binaryStreamType As TXTextControl.BinaryStreamType)
        Overloads Sub Load(doc() As Byte, binaryStreamType As TXTextControl.BinaryStreamType, loadsettings As TXTextControl.LoadSettings)
        Overloads Sub Load(strFileName As String, streamType As StreamType, LoadSettings As LoadSettings)
        Overloads Sub Load(Buffer As String, stringStreamType As TXTextControl.StringStreamType, LoadSettings As LoadSettings)
        Function Dispose() As Integer
        Sub Create()

        Overloads Sub CheckCorrectThread()

        Overloads Sub Invoke(method As Action)

        Function GetBarcodes() As IEnumerable(Of TXTextControl.Barcode.TXBarcodeControl)

        Function ExportPageAsSVG(nPageNumber As Integer) As String
        Sub ResetPageSizeAndMargin()
    End Interface

    ''' <summary>
    ''' Dialog-based operations that only the window wrapper implements. Callers reach them by
    ''' casting, which throws InvalidCastException for the server wrapper.
    ''' </summary>
    Public Interface ITextControlWithUI
        Overloads Sub Append(DefaultInsertTypes As TXTextControl.StreamType,
                      LoadSettings As LoadSettings,
                  appendSettings As AppendSettings)

        Overloads Sub Save(DefaultSaveTypes As TXTextControl.StreamType, SaveSettings As SaveSettings)
    End Interface

    Public Interface ITxTextSelectionAdapter
        Overloads Sub [Select](nStart As Integer, nLength As Integer)
        ReadOnly Property Selection As TXTextControl.Selection
        ReadOnly Property ApplicationFields As TXTextControl.ApplicationFieldCollection
    End Interface

    Public Shared Sub SetBarcodeText(oBarcode As TXTextControl.Barcode.TXBarcodeControl, strText As String)
        ' Setting a space first makes the final assignment a real change even when strText equals
        ' the current text. UpperTextLength is at least 12: a three-character text gives 12, a
        ' 20-character text gives 20.
        oBarcode.Text = " " ' damit es updated

        oBarcode.UpperTextLength = Max(12, strText.Length)

        oBarcode.Text = strText
    End Sub

    Public Shared Function ConvertToPdf(input() As Byte, inputType As String) As Byte()
        ' Converts Word or DOCX bytes to PDF/A through a new control from the factory. Only the
        ' input types docx and doc are accepted; anything else throws before a load is attempted.
        Dim wordFileHandlerRET As ITextControl = clTextControl.TextControlFactory(False)
        Dim txInType As BinaryStreamType
        Select Case inputType
            Case "docx"
                txInType = BinaryStreamType.WordprocessingML
            Case "doc"
                txInType = BinaryStreamType.MSWord
            Case Else
                Throw New Exceptions.MimevelException("Unsupported input type " & inputType)
        End Select

        wordFileHandlerRET.Load(input, txInType)

        Dim arrBytes() As Byte = Nothing
        Dim saveSettings1 As New TXTextControl.SaveSettings
        wordFileHandlerRET.Save(arrBytes, BinaryStreamType.AdobePDFA, saveSettings1)

        Return arrBytes
    End Function

#Disable Warning IDE1006 'Namensformatvorgaben
    Private Shared Function GetStream(strFileName As String) As Stream
#Enable Warning IDE1006 'Namensformatvorgaben
        ' Looks first for an embedded resource named with the eAgentur. prefix, then for a file of
        ' that name next to the executing assembly. Returns Nothing when neither exists; otherwise
        ' the caller owns the returned stream and must dispose it.
        Dim assembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim inputStream As Stream = assembly.GetManifestResourceStream("eAgentur." & strFileName)

        If (inputStream Is Nothing) Then
            Dim strFullName = Path.Combine(New DirectoryInfo(Path.GetDirectoryName(assembly.Location)).FullName, strFileName)
            If File.Exists(strFullName) Then
                inputStream = New FileStream(strFullName, FileMode.Open)
            End If
        End If

        Return inputStream
    End Function

    Public Shared Sub CheckTxSpellCheckerDependencies()
        ' The Static flag is set before any work, so the body runs only on the first call, and a
        ' failing first run is not repeated.
        Static dirAttention As Boolean = False
        If Not dirAttention Then
            dirAttention = True

            Try
                Dim strSpellLanguages As String = ""
                ' The dictionary version text is read only when both the folder and version.txt
                ' exist, and it is compared with a fixed version string as text. A lower value, or
                ' a missing hyphenation, language recognition or synonym folder, triggers the
                ' download.
                If Directory.Exists(AppDir & "\Dictionaries") AndAlso File.Exists(AppDir & "\Dictionaries\version.txt") Then
                    strSpellLanguages = File.ReadAllText(AppDir & "\Dictionaries\version.txt")
                End If
                If strSpellLanguages < "2018-05-03" OrElse
                   Not Directory.Exists(AppDir & "\HyphenationLists") OrElse
                   Not Directory.Exists(AppDir & "\LanguageRecognition") OrElse
                   Not Directory.Exists(AppDir & "\SynonymLists") Then

                    Dim url As String = "https://downloads.example/down/TxSpellDictionaries-1.0.pkg"
                    Try
                        ' Downloads the package synchronously (Result blocks), buffers it in
                        ' memory and unzips it into AppDir. Any failure is ignored apart from an
                        ' error message telling the user where to unpack the files.
                        Using client = mdEService.CreateHttpClient(60)
                            Using clStream As Stream = client.GetStreamAsync(url).Result
                                Dim memoryStream = New MemoryStream()
                                clStream.CopyTo(memoryStream)
                                memoryStream.Position = 0
                                mdZipUnZip.SimpleUnZip(memoryStream, AppDir, Nothing, Nothing, False, True)
                            End Using
                        End Using

                    Catch ex As Exception
                        SilentlyIgnoreException(ex)
                        ShowError(_TF("Die Dateien für die Rechtschreibprüfung fehlen lokal und müssen nach {0} ausgepackt werden. Die Dateien können von {1} heruntergeladen werden", AppDir, url))
                    End Try
                End If
                ' The synonym folder is created whether or not the download succeeded.
                If Not Directory.Exists(AppDir & "\SynonymLists") Then
                    Directory.CreateDirectory(AppDir & "\SynonymLists")
                End If
            Catch ex As Exception
                LogException("ucWinWord.CheckTxSpellCheckerDependencies", ex)
            End Try
        End If
    End Sub

    Private Shared Function GetVersion(strFileName As String) As String
        Return clFileVersionInfo.VerFile(strFileName)
    End Function

    ' Wenn Installer verwendet wird kein Download von Proof More nötig
#Disable Warning CA1163 ' Parameter 'paramarray nach', 'maxParams','minParams' ist kein vertretbarer Wert.
    Private Shared gmarrNativeDlls As String() = {
        "tx??.dll", "tx??_css.dll", "tx??_doc.dll", "tx??_dox.dll", "tx??_htm.dll",
        "tx??_ic.dll", "tx??_pdf.dll", "tx??_pdfdata.dll", "tx??_rtf.dll", "tx??_tls.dll",
        "tx??_xlx.dll", "tx??_xml.dll", "tx??core.dll", "tx??core_css.dll", "tx??core_dox.dll",
        "tx??core_htm.dll", "tx??core_ic.dll", "tx??core_pdf.dll", "tx??core_rtf.dll", "tx??core_tls.dll",
        "tx??core_xlx.dll", "txdomprs.dll", "txfntmgr.dll", "txic.dll", "txsvggen.dll",
        "txtools.dll", "txwndmgr.dll"
    }
#Enable Warning CA1163 ' Parameter 'paramarray nach', 'maxParams','minParams' ist kein vertretbarer Wert.

    Public Shared Sub CheckLicenses()
        ' Throws unless a server control can be created with a license level of at least 3 and
        ' both proofing components pass license validation. Each failure is rethrown as a
        ' MimevelException whose text includes the inner exception. Exceptions raised inside the
        ' first Try are wrapped again by its own Catch.
        clTextControl.InitEntryAssemblies()

        ' Test if Textcontrol server license is available
        Try
            Using oServerTx As New TXTextControl.ServerTextControl()
                If oServerTx.Create() Then
                    Dim oVersionInfo As TXTextControl.VersionInfo = oServerTx.GetVersionInfo()
                    If oVersionInfo Is Nothing Then
                        Throw New Exceptions.MimevelException("ServerTextcontrol could not be created. GetLastWin32Error()=" & Marshal.GetLastWin32Error())
                    End If
                    mdTracer.TraceDebug(String.Format("TextControl ProductLevel={0}", oVersionInfo?.Level))
                    ' A level of 2 or lower fails. A missing version info has already thrown
                    ' above.
                    If oVersionInfo?.Level < 3 Then
                        Throw New Exceptions.MimevelException("The Textcontrol license level is too low: " & oVersionInfo.Level.ToString() & " required: Server")
                    End If
                Else
                    Throw New Exceptions.MimevelException("ServerTextcontrol could not be created. GetLastWin32Error()=" & Marshal.GetLastWin32Error())
                End If
            End Using
        Catch ex As Exception
            Throw New Exceptions.MimevelException("Checking textcontrol server license failed: " & ex.ToString & " GetLastWin32Error()=" & Marshal.GetLastWin32Error())
        End Try

        ' test if textcontrol proofing license is available
        Try
            Dim oSpell As TXTextControl.Proofing.TXSpell
            Using oSpellChecker As New TXTextControl.Proofing.TXSpellChecker()
                ' LicenseManager.Validate throws a LicenseException when no valid license is
                ' found; the Catch turns it into a MimevelException.
                System.ComponentModel.LicenseManager.Validate(GetType(TXTextControl.Proofing.TXSpellChecker), oSpellChecker)
            End Using
            oSpell = New TXTextControl.Proofing.TXSpell()
            System.ComponentModel.LicenseManager.Validate(GetType(TXTextControl.Proofing.TXSpell), oSpell)
        Catch ex As Exception
            Throw New Exceptions.MimevelException("Checking textcontrol spellchecker license failed: " & ex.ToString)
        End Try

    End Sub
End Class
