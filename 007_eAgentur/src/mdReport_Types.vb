Option Compare Text

Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.IO
Imports eAgentur.Net.Tools
Imports mimevel.common.csharp

Partial Public Module mdReport

    ''' <summary>
    '''   Parameter Cache, used for With-Button-Settings History
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ReportParameterCache
        ''' <summary>
        ''' Section names use the default comparer and are case-sensitive. Keys inside a section
        ''' compare case-insensitively.
        ''' </summary>
        Private moCacheStore As New Dictionary(Of String, Dictionary(Of String, Object))
        Public Sub New()
        End Sub

        ''' <summary>
        '''   Add a value to the cache
        ''' </summary>
        ''' <param name="strKey">
        '''   Key for the value
        ''' </param>
        ''' <param name="strSection">
        '''   Cache section
        ''' </param>
        ''' <param name="oValue">
        '''   Value
        ''' </param>
        ''' <remarks>
        ''' </remarks>
        Public Sub Add(strKey As String, strSection As String, oValue As Object)

            SyncLock (moCacheStore)
                strSection = MakeSection(strSection)

                If Not moCacheStore.ContainsKey(strSection) Then
                    moCacheStore.Add(strSection, New Dictionary(Of String, Object)(StringComparer.CurrentCultureIgnoreCase))
                End If

                ' An existing key in the section is overwritten.
                moCacheStore(strSection)(strKey) = oValue
            End SyncLock


        End Sub

        ''' <summary>
        '''   Gets the Value for the given key and section
        ''' </summary>
        ''' <param name="strKey">
        '''   Key of the Value
        ''' </param>
        ''' <param name="strSection">
        '''   Cache Section
        ''' </param>
        ''' <returns>
        '''   Object (or Nothing if not found)
        ''' </returns>
        ''' <remarks>
        ''' </remarks>
        Public Function Item(strKey As String, Optional strSection As String = Nothing) As Object


            ' SyncLock is reentrant, so the nested ContainsKey call on the same thread does not
            ' block.
            SyncLock (moCacheStore)
                If Not ContainsKey(strKey, strSection) Then
                    Return Nothing
                Else
                    Return moCacheStore(MakeSection(strSection))(strKey)
                End If
            End SyncLock

        End Function

        ''' <summary>
        '''   Gets whether a given key and section
        '''   exists in the cache store.
        ''' </summary>
        ''' <param name="strKey">
        '''   Key to lookup in cache
        ''' </param>
        ''' <param name="strSection">
        '''   Section to look in.
        '''   (empty string if not given)
        ''' </param>
        ''' <returns>
        '''   True if the key can be found in the
        '''   given cache section.
        ''' </returns>
        ''' <remarks>
        ''' </remarks>
        Public Function ContainsKey(strKey As String, Optional strSection As String = Nothing) As Boolean
            SyncLock moCacheStore

                strSection = MakeSection(strSection)

                Return (moCacheStore.ContainsKey(strSection) AndAlso moCacheStore(strSection).ContainsKey(strKey))

            End SyncLock
        End Function

        ''' <summary>
        '''   Makes a section for the given name (trims string!)
        ''' </summary>
        ''' <param name="strSection">
        '''   Name of the section to create.
        '''   (NOTE Will be trimmed before creating the section)
        ''' </param>
        ''' <returns>
        '''   Section name without leading and trailing whitespace.
        '''   (If the input string was empty, a default value will be used "DEFAULT_SECTION")
        ''' </returns>
        ''' <remarks>
        ''' </remarks>
        Private Function MakeSection(strSection As String) As String
            strSection = Trim(strSection)
            ' Nothing, empty and whitespace-only section names all map to DEFAULT_SECTION.
            If String.IsNullOrEmpty(strSection) Then
                Return "DEFAULT_SECTION"
            Else
                Return strSection
            End If
        End Function

        ''' <summary>
        '''   Builds a new array for the given params
        ''' </summary>
        ''' <param name="arrParams">
        '''   (intermediate array for params)
        ''' </param>
        ''' <returns>
        '''   Array of objects for cache
        ''' </returns>
        ''' <remarks>
        ''' </remarks>
        Public Shared Function MakeParameterArray(ParamArray arrParams() As Object) As Object()
            Return arrParams
        End Function

        ''' <summary>
        '''   Gets whether this cache store is emtpy
        ''' </summary>
        ''' <value>
        '''   True if there are no entries.
        ''' </value>
        ''' <remarks>
        ''' </remarks>
        Public ReadOnly Property IsEmpty As Boolean
            Get
                ' Counts sections, but sections are created only by Add, so this also means no
                ' entries.
                Return (moCacheStore.Count = 0)
            End Get
        End Property
    End Class

    ''' <summary>
    '''   Seiten eines Briefpapiers als PDF, mit Zwischenspeicher
    ''' </summary>
    Public Class clStationaryPdfPages
        Implements IDisposable

        Private moLastAccess As DateTime = Nothing
        ''' <summary>
        ''' Starts at 1 for the creator. The cache holds one more reference, and every GetCached hit
        ''' adds one. Each holder calls Dispose once, and resources are released when the count
        ''' reaches 0.
        ''' </summary>
        Private mnRefCnt As Integer = 1
        Private pdfBytes As Byte() = Nothing
        Private moStationaryPdf As garveLin.Net.Tools.Pdf = Nothing
        Private moPageImages As Image() = Nothing

        Private Shared gmCache As New Dictionary(Of String, clStationaryPdfPages)
        ''' <summary>
        ''' The default lifetime is 300000 ms, five minutes. The STATIONARY_TTL debug flag overrides
        ''' it and must then be an integer number of milliseconds.
        ''' </summary>
        Private Shared ReadOnly TTLms As Integer = Integer.Parse(Coalesce(GetDebugFlag("STATIONARY_TTL"), "300000"))

        Public Sub New()
        End Sub

        Public Sub New(pdfBytes As Byte())
            Me.pdfBytes = pdfBytes
            ' Keeps the bytes and opens the PDF once; both are used until full disposal.
            moStationaryPdf = New garveLin.Net.Tools.Pdf(pdfBytes)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                ' Needs the byte-array constructor; an instance made with the empty constructor
                ' has no document.
                Return moStationaryPdf.PageCount
            End Get
        End Property

        Public Function GetPdfBytes() As Byte()
            Return pdfBytes
        End Function

        ''' <summary>
        ''' Each call renders the page anew at the given resolution; nothing is kept.
        ''' </summary>
        Public Function GetImage(pageIndex As Integer, dpi As Integer) As Image
            Return clPDFReport.CreatePageImages(pdfBytes, pageIndex, pageIndex, dpi)(0)
        End Function

        Friend Shared Function MakeKey(DataBlock As clDataBlock, strReportId As String) As String
            Dim strStationaryWhere As String = MakeText(DataBlock.GetDom("90004", enDOMFunction.DOMFirst, New clRowIdentifier(strReportId, xtbl.RE.Table.DefaultOwner, xtbl.RE.Table), False))
            ' Without a stationary filter, the report ID alone is the key. A filter not referring
            ' to the product key field makes the item uncacheable. Otherwise the parsed filter is
            ' appended, so each product gets its own entry.
            If String.IsNullOrEmpty(strStationaryWhere) Then
                Return strReportId
            ElseIf Not strStationaryWhere.Contains(xtbl.PR.Table.KeyField.FieldID) Then
                Return Nothing
            Else
                Return strReportId & clDataEngine.ParseWhereClause(DataBlock, strStationaryWhere)
            End If
        End Function

        Friend Shared Function GetCached(oDataBlock As clDataBlock, strKey As String) As clStationaryPdfPages
            ' A Nothing or empty key means the item is never cached.
            If String.IsNullOrEmpty(strKey) Then Return Nothing

            Dim oItem As clStationaryPdfPages = Nothing
            SyncLock gmCache
                If gmCache.TryGetValue(strKey, oItem) Then
                    ' Each hit renews the lifetime, so entries expire only after being unused, and
                    ' it adds a reference for the caller.
                    If DateTime.Now.Subtract(oItem.moLastAccess).TotalMilliseconds < TTLms Then
                        oItem.moLastAccess = DateTime.Now
                        oItem.AddRef()
                    Else
                        ' An expired entry is dropped and the cache's reference released. Holders
                        ' that still use it keep a valid object.
                        gmCache.Remove(strKey)
                        oItem.Dispose()
                        Return Nothing
                    End If
                End If
            End SyncLock
            Return oItem
        End Function

        Friend ReadOnly Property Pdf As Byte()
            Get
                Return pdfBytes
            End Get
        End Property

        Friend Shared Sub AddToCache(oDataBlock As clDataBlock, strKey As String, oItem As clStationaryPdfPages)
            ' Items with a Nothing or empty key are not added.
            If Not String.IsNullOrEmpty(strKey) Then
                SyncLock gmCache
                    Dim nMaxEntries As Integer = Settings.DBProps.MaxStationaryCacheEntries.Value
                    ' A full cache is reduced to one below the limit to make room. Example: limit
                    ' 5 with 5 entries keeps at most 4 before the add.
                    If gmCache.Count > nMaxEntries - 1 Then
                        ExpireCache(nMaxEntries - 1)
                    End If
                    oItem.moLastAccess = DateTime.Now
                    ' A replaced entry loses the cache's reference.
                    If gmCache.ContainsKey(strKey) Then
                        gmCache(strKey).Dispose()
                    End If
                    ' This is the cache's own reference; the caller keeps the one it already held.
                    oItem.AddRef()
                    gmCache.AddOrSet(strKey, oItem)
                End SyncLock
            End If
        End Sub

        Private Sub AddRef()
            Threading.Interlocked.Increment(mnRefCnt)
        End Sub

        Public Shared Sub ExpireCache(nNumItemsToKeep As Integer)
            Try
                ' Negative counts are treated as 0.
                nNumItemsToKeep = Math.Max(0, nNumItemsToKeep)
                Dim strOldestKey As String = Nothing
                Dim dtOldest As DateTime = DateTime.Now
                SyncLock gmCache
                    ' Bounds the number of passes, so entries still in use cannot keep the loop
                    ' running.
                    Dim nMaxLoops As Integer = gmCache.Count - nNumItemsToKeep
                    Do
                        For Each strKey As String In gmCache.Keys.ToArray()
                            Dim oItem As clStationaryPdfPages = gmCache(strKey)
                            ' Only entries held by the cache alone, with count 1 or less, may be
                            ' removed. Expired ones go at once; of the rest, the oldest found is
                            ' removed per pass.
                            If oItem.mnRefCnt <= 1 Then
                                If DateTime.Now.Subtract(oItem.moLastAccess).TotalMilliseconds > TTLms Then
                                    gmCache.Remove(strKey)
                                    oItem.Dispose()
                                ElseIf oItem.moLastAccess < dtOldest Then
                                    dtOldest = oItem.moLastAccess
                                    strOldestKey = strKey
                                End If
                            End If
                        Next

                        If strOldestKey IsNot Nothing Then
                            Dim oOldest As clStationaryPdfPages = Nothing
                            If gmCache.TryGetValue(strOldestKey, oOldest) Then
                                gmCache.Remove(strOldestKey)
                                oOldest.Dispose()
                            End If
                        End If
                        nMaxLoops -= 1
                    Loop While gmCache.Count > nNumItemsToKeep AndAlso nMaxLoops > 0
                End SyncLock
            Catch ex As Exception
                ' Errors are logged and not rethrown, so the add that called this still proceeds.
                LogException("mdReport.clStationaryPdfPages.ExpireCache", ex)
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Threading.Interlocked.Decrement(mnRefCnt)
            ' The PDF and page images are released only when the last reference is gone.
            If mnRefCnt = 0 Then DisposeFull()
            GC.SuppressFinalize(Me)
        End Sub

        Public Sub DisposeFull()
            If moStationaryPdf IsNot Nothing Then moStationaryPdf.Dispose()
            If moPageImages IsNot Nothing Then
                For Each oImage As Image In moPageImages
                    oImage.Dispose()
                Next
                moPageImages = Nothing
            End If
            moStationaryPdf = Nothing
        End Sub

        Friend Sub DrawToGraphics(oGfx As Graphics, pageNumber As Integer, dpi As Integer, paperSize As PaperSize)
            ' Page images are rendered once, at the resolution of the first call, and reused
            ' whatever dpi later calls pass.
            If moPageImages Is Nothing Then
                moPageImages = clPDFReport.CreatePageImages(pdfBytes, 1, moStationaryPdf.PageCount, dpi)
            End If
            Dim nIndex As Integer = GetStationaryIndexFromPageNumber(pageNumber)
            If nIndex >= 0 AndAlso nIndex < moPageImages.Length Then
                ' The image is stretched to the full paper size.
                oGfx.DrawImage(moPageImages(nIndex), 0, 0, paperSize.Width, paperSize.Height)
            End If
        End Sub

        Default Public ReadOnly Property Item(pageIndex As Integer) As ReadonlyImportablePdfPage
            Get
                ' pageIndex is 0-based, while PDF page numbers start at 1.
                Return moStationaryPdf.GetImportablePdfPage(pageIndex + 1)
            End Get
        End Property

        Private Function GetStationaryIndexFromPageNumber(pageNumber As Integer) As Integer
            Dim nIndex As Integer = GetStationaryVirtualIndexFromPageNumber(pageNumber)
            ' Pages beyond the stationary's count use its last page. Example: with a two-page
            ' stationary, page 5 maps to virtual index 2 and is limited to 1.
            If nIndex < Count Then Return nIndex
            Return Count - 1
        End Function

        ''' <summary>
        '''   Erste Seite, gerade Folgeseiten, ungerade Folgeseiten
        ''' </summary>
        Private Shared Function GetStationaryVirtualIndexFromPageNumber(nPage As Integer) As Integer
            ' Page 1 maps to 0, even pages to 1, and odd pages from 3 on to 2.
            If nPage = 1 Then
                Return 0
            ElseIf nPage Mod 2 = 0 Then
                Return 1
            Else
                Return 2
            End If
        End Function

        Friend Function GetImportablePage(pageno As Integer) As ReadonlyImportablePdfPage
            Return Me.Item(GetStationaryIndexFromPageNumber(pageno))
        End Function
    End Class

    ''' <summary>
    '''   Seiten eines Berichts als Metafiles; Dispose gibt alle frei
    ''' </summary>
    Public Class clPageMetafiles
        Inherits List(Of Drawing.Imaging.Metafile)
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each oMetafile In Me
                oMetafile.Dispose()
            Next
            Clear()
        End Sub
    End Class

    Public Interface IExportPageAsEMF
        Function CreatePageMetafiles(nFirstPage As Integer, nMaxLastPage As Integer) As clPageMetafiles
    End Interface

    ''' <summary>
    '''   Beinhaltet die Ergebnisse des Druckvorgangs
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Class clDocumentExportMetaInformation

        ''' <summary>
        '''   Die Dateigröße eines Exports
        ''' </summary>
        ''' <remarks></remarks>
        Public Property FileSize As Long

        ''' <summary>
        '''   Anzahl der Exportierten Seiten
        ''' </summary>
        ''' <remarks></remarks>
        Public Property PageCount As Integer

        Public Sub New()

        End Sub

        Public Sub New(nFileSize As Long, nPageCount As Integer)

            Me.FileSize = nFileSize
            Me.PageCount = nPageCount

        End Sub

    End Class

    ''' <remarks>
    '''   Trick for locking access to the default printer
    '''   based on http://www.codeproject.com/KB/dotnet/defaultprinter.aspx
    ''' </remarks>
    Public Class clDefaultPrinterManager
        Friend Shared gstrDefaultPrinterWinDeviceName As String = Nothing
        Private Shared gstrCurrentDefaultPrinter As String = Nothing
        Private Shared mnLockCount As Integer = 0


        ''' <summary>Disable the current default printer until the returned IDisposable is disposed</summary>
        Public Shared Function BeginDummyPrinter() As IDisposable
            ' The token is created disabled, so disposing it does nothing and the default printer
            ' stays as it is.
            Return New clRestoreToken(False) 'TEMP Disable for now
        End Function

        Public Sub New()
        End Sub

        Private Class clRestoreToken
            Implements IDisposable

            Private disposedValue As Boolean

            Public Sub New(bEnable As Boolean)
                ' A disabled token counts as already disposed.
                If Not bEnable Then
                    disposedValue = True
                End If
            End Sub

            Protected Overridable Sub Dispose(disposing As Boolean)
                If Not Me.disposedValue Then
                    If disposing Then
                        RestoreDefaultPrinter()
                    End If
                End If
                Me.disposedValue = True
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
                Dispose(True)
            End Sub
        End Class

        Private Shared Sub RestoreDefaultPrinter()
        End Sub

        Public Shared Function GetDefaultPrinterName() As String
            If gstrDefaultPrinterWinDeviceName Is Nothing Then
                ' A new PrinterSettings starts with the Windows default printer. The name is read
                ' once and kept for the rest of the process.
                gstrDefaultPrinterWinDeviceName = New System.Drawing.Printing.PrinterSettings().PrinterName
            End If
            Return gstrDefaultPrinterWinDeviceName
        End Function

    End Class

    ''' <summary>
    '''   Basisklasse für Berichte
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public MustInherit Class clReportBase
        Inherits clManagedClass
        Implements IReport

        Protected FileSize As Long
        Protected PageCount As Integer

        ''' <summary>
        '''   Name, Vorlage, Abfrage und Bedingung des Berichts (Felder 90001 bis 90004)
        ''' </summary>
        Public ReportName As String
        Public TemplateFile As String
        Public QueryString As String
        Public WhereClause As String

        Protected moJob As clPrintJob
        Protected moFillBasis As clRowData
        Protected mstrSQL As String
        Protected moData As DataTable
        Protected mbDataEmpty As Boolean

        ''' <summary>
        '''   Ob die Berichtsabfrage keine Zeilen geliefert hat
        ''' </summary>
        Public MustOverride ReadOnly Property DataEmpty() As Boolean

        ''' <summary>
        '''   Die von diesem Bericht anbietbaren Formate
        ''' </summary>
        Public MustOverride ReadOnly Property AvailableExportFormats() As enExportFormat() Implements IReport.AvailableExportFormats

        ''' <summary>
        '''   Typ des Berichts
        ''' </summary>
        ''' <value>
        '''   Berichtstyp
        ''' </value>
        ''' <remarks>
        ''' </remarks>
        Public MustOverride ReadOnly Property ReportType() As enReportType

        ''' <summary>
        '''   Liefert Informationen über die gerenderte Datei
        ''' </summary>
        Public ReadOnly Property DocumentExportMetaInformation() As clDocumentExportMetaInformation Implements IReport.DocumentExportMetaInformation
            Get
                ' A snapshot of FileSize and PageCount as the derived report has set them.
                Return New clDocumentExportMetaInformation(FileSize, PageCount)
            End Get
        End Property

        ''' <summary>
        '''   Destruktion der Berichtsobjekte nach Druck
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        Public MustOverride Sub DisposeObjects() Implements IReport.DisposeObjects
        Public MustOverride Function Print(strPrinter As String, lFirstPages As Integer) As Boolean Implements IReport.Print

        Public MustOverride Function RunReport() As Boolean Implements IReport.RunReport

        ''' <summary>
        '''   Verschiebt den Bericht in einen Dateistream
        ''' </summary>
        ''' <param name="lType">
        '''   Exporttyp
        ''' </param>
        ''' <param name="oStream">
        '''   Datenstrom
        ''' </param>
        ''' <param name="eExportIntention"></param>
        ''' <remarks></remarks>
        Public MustOverride Sub Export(lType As enExportFormat, oStream As Stream, eExportIntention As enExportIntention) Implements IReport.Export

        Public MustOverride Function ExportAsEMail() As System.Net.Mail.AlternateView Implements IReport.ExportAsEMail
        Public MustOverride Function GetImage() As Drawing.Bitmap Implements IReport.GetImage

        Protected Sub New()
        End Sub

        ''' <summary>
        '''   Create a new instance with the given parameters
        ''' </summary>
        ''' <param name="oDataBlock">
        '''   Datnblock
        ''' </param>
        ''' <remarks>
        ''' </remarks>
        Public Sub New(oDataBlock As clDataBlock)
            MyBase.New(oDataBlock)
        End Sub

        ''' <summary>
        '''   Baut den Datei-Dateinamen anhand der Endung zusammen
        ''' </summary>
        ''' <param name="lType">
        '''   Dateiendung
        ''' </param>
        ''' <param name="strFN">
        '''   Dateiname
        ''' </param>
        ''' <returns>
        '''   Zusammengebauter Dateiname
        ''' </returns>
        ''' <remarks></remarks>
        Public Overridable Function MakeExportFilename(lType As enExportFormat, strFN As String) As String Implements IReport.MakeExportFilename
            Dim fin As New clFileName
            Dim strSuffix = clPrintJob.GetExportSuffix(lType, ReportType)
            ' An empty name gives a temporary file with the suffix for this format and report
            ' type. Otherwise only the extension is replaced.
            If strFN = "" Then
                fin = GetTemporaryFileName(strSuffix, False)
            Else
                fin.SplitUp(strFN)
                fin.Extension = strSuffix
            End If

            Return fin.BuildUp()
        End Function

    End Class

    ''' <summary>
    '''   Enthält zusätzliche Informationen, die für die Berichtsausgabe erforderlich sind
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Interface IDataAccessor
        Default ReadOnly Property Item(name As String) As Object
    End Interface

    ''' <summary>
    '''   Options for archiving reports
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    <Flags()> Public Enum enArchiveOptions As Integer

        '''<summary>Als Öffentlich archivieren</summary>
        <Description("Öffentlich")> enAo_EventPublic = 1

        '''<summary>Als Nicht Öffentlich archivieren</summary>
        <Description("Nicht Öffentlich")> enAo_NoPublic = 2

        '''<summary>Nicht archivieren</summary>
        <Description("Nicht archivieren")> enAo_NoArchive = 4

        '''<summary>Dateianhänge einzeln archivieren</summary>
        <Description("Dateianhänge einzeln archivieren")> enAo_ArchiveAttachementFile = 8

        '''<summary>Berichtsanhänge einzeln archivieren</summary>
        <Description("Berichtsanhänge einzeln archivieren (Betrifft nur den Versand durch ixbeRen/dalmeRia/mimevelLive)")> enAo_AttachmentReports = 16
    End Enum

    ''' <summary>
    '''   Berichtstyp
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Enum enReportType As Integer

        '''<summary>Berichts-Designer</summary>
        <Description("Report (sektionsbasiert)")> enRT_ActiveReports = 0

        '''<summary>Integriertes Word</summary>
        <Description("Integriertes Word")> enRT_Word = 1

        '''<summary>Abfrage-Ergebnis</summary>
        <Description("Datentabelle")> enRT_Query = 2

        '''<summary>PDF-Merge</summary>
        <Description("PDF Formular")> enRT_PDFMerge = 3

        '''<summary>HTML-Merge</summary>
        <Description("HTML")> enRT_HTMLMerge = 4

        '''<summary>MetaReports</summary>
        <Description("Kombi-Dokument")> enRT_MetaReport = 5

        '''<summary>Einfaches Word-Merge(rtf)</summary>
        <Description("Externe Word-Vorlage")> enRT_SimpleRtfOrDocx = 6

        '''<summary>A2A (Adressaufkleber)</summary>
        <Description("A2A")> enRT_A2A = 7

        '''<summary>AR-Kopie ( Ausgabeteil )</summary>
        <Description("Report (seitenbasiert)")> enRT_ActivePageReports = 8

        '''<summary>Auswahlbericht</summary>
        <Description("Variantenauswahl")> enRT_SelectReport = 9

        '''<summary>ePortalContent Bericht</summary>
        <Description("Web-Content")> enRT_StaticWebCustomerContent = 10

        '''<summary>Abfrage-Ergebnis (Designer)</summary>
        <Description("Abfrage")> enRT_SavedQueryDesigner = 11

        '''<summary>Externe Premium Dokument-Vorlage</summary>
        <Description("OutputPro Dokument-Vorlage")> enRT_OutputProTemplate = 12

        '''<summary>Externe Premium Daten-Abfragen</summary>
        <Description("OutputPro Daten-Abfrage")> enRT_OutputProQuery = 13

        '''<summary>Eigenes Word (kein docx-Export); no caller creates this type, its original value is unknown.</summary>
        enRT_UserWord = 14
    End Enum

    ''' <summary>
    '''   Art des Berichts
    ''' </summary>
    Public Enum enReportKind As Integer

        '''<summary>Vorratsbericht</summary>
        <Description("Allgemeiner Bericht")> enRK_GenerallyReport = 0

        '''<summary>Unterbericht</summary>
        <Description("Unterbericht")> enRK_SubReport = 1

        '''<summary>Spezialbericht</summary>
        <Description("Spezieller Bericht")> enRK_SpecialReport = 2

        ''' <summary>
        ''' GetReportCategoriesByKind has no case for this kind and returns an empty list.
        ''' </summary>
        <Description("Beleg")> enRK_Receipt = 3
    End Enum

    ''' <summary>
    '''   Die Kategorie eines Berichts (Flags!)
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    <Flags()> Public Enum enReportCategory

        ''' <summary>Allgemeiner Bericht</summary>
        <Description("Allgemeiner Bericht (Standardwert)")> enRC_None = 2 ^ 30

        ''' <summary>Bericht bei ausgewähltem Kunden anzeigen</summary>
        <Description("Bericht bei ausgewähltem Kunden anzeigen")> enRC_Customer = 1

        ''' <summary>Bericht bei ausgewähltem Vertrag anzeigen</summary>
        <Description("Bericht bei ausgewähltem Vertrag anzeigen")> enRC_Contract = 2

        ''' <summary>Bericht bei ausgewähltem Mitarbeiter anzeigen</summary>
        <Description("Bericht bei ausgewähltem Mitarbeiter anzeigen")> enRC_Carer = 4

        ''' <summary>Bericht bei ausgewähltem Interessenten anzeigen</summary>
        <Description("Bericht bei ausgewähltem Interessenten anzeigen")> enRC_Prospect = 8

        '''<summary>Allgemeiner Bericht? Immer in Favoriten anzeigen</summary>
        <Description("Allgemeiner Bericht - immer in Favoriten anzeigen")> enRC_GeneralFavorite = 16

        ''' <summary>
        '''   Allgemeine Berichte mit konkretel Anbindung werden auch in Favoriten
        '''   gelistet, bspw. Briefe.
        ''' </summary>
        <Description("Allgemeiner Bericht - bei ausgewähltem Datensatz in Favoriten anzeigen")> enRC_SpecialFavorite = 32

        '''<summary>Kopfzeile</summary>
        <Description("Kopfzeile")> enRC_Header = 64

        '''<summary>Fußzeile</summary>
        <Description("Fußzeile")> enRC_Footer = 128

        '''<summary>Provisionsabrechnungsbericht</summary>
        <Description("Provisionsabrechnung")> enRC_Provision = 256

        '''<summary>Provisionsliste</summary>
        <Description("Provisionsliste")> enRC_ProvisionList = 512

        '''<summary>Sollstellungsliste</summary>
        <Description("Sollstellungsliste")> enRC_DebitList = 1024

        '''<summary>Kontoauszug</summary>
        <Description("Kontoauszug")> enRC_AccountBalance = 2048

        '''<summary>Charge</summary>
        <Description("Berechnungen Einzelschreiben")> enRC_Charge = 4096

        '''<summary>ChargeList</summary>
        <Description("Berechnungen Listen")> enRC_ChargeList = 8192

        '''<summary>Konsistenz prüfen</summary>
        <Description("Konsistenzprüfung")> enRC_ConsistencyCheck = 16384

        '''<summary>Verteiler</summary>
        <Description("Verteiler für Kampagnen")> enRC_DistributionList = 32768

        '''<summary>Begleitzettel Zahlungsverkehr</summary>
        <Description("Begleitzettel Zahlungsverkehr")> enRC_PaymentFile = 65536

        '''<summary>Bericht für Massendruck verwendbar?</summary>
        <Description("Verwendung für Massendruck erlauben")> enRC_AllowMassPrint = 131072

        '''<summary>Verwendung als E-Mail erlaubt?</summary>
        <Description("Versand als E-Mail erlauben")> enRC_AllowSendAsMail = 262144

        '''<summary>Begleitzettel Buchhaltungsexport</summary>
        <Description("Begleitzettel Buchhaltungsexport")> enRC_TransactionsExport = 524288

        '''<summary>Web Pdf</summary>
        <Description("Web Pdf")> enRC_WebPdfForm = 2 ^ 20

        '''<summary>Briefpapier</summary>
        <Description("Briefpapier")> enRC_Stationary = 2 ^ 21

        <Description("Bericht bei ausgewählter Beteiligung anzeigen")> enRC_Share = 2 ^ 23

        '''<summary>Marktetingcoupon</summary>
        <Description("Marketing Coupon")> enRC_MarketingCoupon = 2 ^ 24

        '''<summary>Veranstaltungs-Rückläufer</summary>
        <Description("Veranstaltungs Rückläufer")> enRC_ConventionReturn = 2 ^ 25

        '''<summary>Vorgangsbearbeitung</summary>
        <Description("Vorgangsbearbeitung")> enRC_CaseProcessing = 2 ^ 26

        '''<summary>Meldewesen Hauptbericht</summary>
        <Description("Meldewesen Hauptbericht")> enRC_ReportingMainReport = 2 ^ 27

        '''<summary>OutputPro Berichte</summary>
        <Description("Serienbriefvorlage")> enRC_OutputProReport = 2 ^ 28
        <Description("Provisionsdruck Ausgang")> enRC_PrintOutput = 2 ^ 22
        <Description("Provisionsdruck Eingang")> enRC_PrintInput = 2 ^ 29
    End Enum

    ''' <summary>
    '''   Drucken Optionen
    ''' </summary>
    ''' <remarks></remarks>
    <Flags()> Public Enum enPrintOptions As Integer

        ''' <summary>Farbig drucken</summary>
        <Description("Farbig")> enAo_AttachmentReports = 2

        '''<summary>Duplex drucken</summary>
        <Description("Duplex")> enPo_Duplex = 4

        '''<summary>Spezieller Drucker</summary>
        <Description("Spezieller Drucker:")> enPo_SpecialDrucker = 8

        '''<summary>Keinen Barcode drucken</summary>
        <Description("Keinen Barcode drucken")> enPo_NoBarcodePrinter = 16

        '''<summary>eBrief Sofortdruck</summary>
        <Description("eBrief Sofortdruck")> enAo_Colour = 32

        <Description("Immer speziellen Drucker verwenden")> enPo_EventPublic = 64
    End Enum

    '''<summary>Drucken Optionen</summary>
    <Flags()> Public Enum enPrintFlags As Integer
        ''' <summary>
        ''' These values match enPrintOptions bit for bit.
        ''' </summary>
        Color = 2
        Duplex = 4
        UseSpecificPrinter = 8
        DontPrintDMSBarcode = 16
        EBriefImmediateUploadAndCommit = 32
        AlwaysUseSpecificPrinter = 64
        ''' <summary>Leerseite nach jedem Datensatz (Duplex): the next free bits; no caller shows their original values.</summary>
        BlankPageAfterEachRecord = 128
        ''' <summary>Leere Rückseite nach dem Kopie-Anschreiben.</summary>
        EmptySideAfterCCCover = 256
    End Enum

    ''' <summary>
    '''   Export-Formate
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Enum enExportFormat As Integer

        '''<summary>PDF</summary>
        <Description("PDF")> PDF = 0

        '''<summary>DOC Word</summary>
        <Description("DOC Word")> DOC = 1

        '''<summary>XLS</summary>
        <Description("XLS")> XLS = 2

        '''<summary>HTML</summary>
        <Description("HTML")> HTML = 3

        '''<summary>TIFF Bild</summary>
        <Description("TIFF Bild")> TIFF = 4

        '''<summary>MAIL</summary>
        <Description("HTML E-Mail")> MAIL = 5

        '''<summary>CSV</summary>
        <Description("CSV")> CSV = 6

        '''<summary>XLSX</summary>
        <Description("XLSX Excel")> XLSX = 7

    End Enum

    ''' <summary>
    '''   Was der Bericht exporteren soll
    ''' </summary>
    ''' <remarks>Die Abstammung des Berichts macht oft einen Unterschied, ob lesbarer Text im Dokument steht.</remarks>
    Public Enum enExportIntention

        ''' <summary>Drucken</summary>
        Printing
        ''' <summary>Berichts-Ausgabe, Masseschreiben-Ausgabe</summary>
        Saving
        ''' <summary>Archivierung (auch bei der Ausgabe)</summary>
        Archiving
    End Enum

End Module
