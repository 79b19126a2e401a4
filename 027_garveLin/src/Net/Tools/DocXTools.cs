/*
 * Converts and edits Word documents in two ways: it drives Word through COM to export PDF/XPS or
 * to save as HTML, MHTML and DOCX, and it opens the .docx package directly to read, fill or adjust
 * legacy text form fields and to replace a barcode image. COM work runs on one Word.Application
 * per managed thread, cached in a static map. Documents opened for export are queued on that
 * thread's entry and closed in batches. Stream inputs are first copied to temporary .docx files
 * because Word opens files by path. The package side is a visitor chain: ParseDocXFile loads
 * word/document.xml, ParseDocXFileRunnables walks its runs and tracks field begin/separate/end
 * markers, and the concrete visitors react to field result runs and write the XML back unless the
 * document was opened read-only.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Xml;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Drawing;
using System.IO.Packaging;
using System.Threading;
using garveLin.Net.Tools.WinWordInterop;
using garveLin.Net.Tools.WinWordHosting;
using System.IO;
using Microsoft.Win32;


namespace garveLin.Net.Tools
{
    /// <summary>
    /// Static entry points; the nested types share the static per-thread Word cache and
    /// MaxDeferredClosedWordDocuments.
    /// </summary>
    public class DocXTools
    {

        #region Word API

        /// <summary>
        /// Cache for the registry probe: null until the first read, then it holds the result for
        /// the rest of the process.
        /// </summary>
        static bool? isWord2007orNewerInstalled = null;
        public static bool IsWord2007orNewerInstalled
        {
            get
            {
                if (isWord2007orNewerInstalled != null) return isWord2007orNewerInstalled.Value;               

                // Defaults to false, so a missing CurVer key is reported as no suitable Word
                // installed.
                isWord2007orNewerInstalled = false;
                RegistryKey hKey = Registry.ClassesRoot.OpenSubKey("Word.Document\\CurVer");
                if (hKey != null)
                {
                    string genuineDocVersion = (string)hKey.GetValue(null);
                    var genuineDocVersionMajorNumber = 0;
                    // The key's default value is a ProgID such as "Word.Document.12". Splitting on
                    // dots gives ["Word","Document","12"], so the third element is the major
                    // version. A non-numeric part makes TryParse leave 0, giving false.
                    int.TryParse(genuineDocVersion.Split('.')[2], out genuineDocVersionMajorNumber);
                    // Example: "Word.Document.12" gives 12 >= 12, so true; "Word.Document.11"
                    // gives false.
                    isWord2007orNewerInstalled = genuineDocVersionMajorNumber >= 12;
                }
                return isWord2007orNewerInstalled.Value;
            }
        }

        /// <summary>
        /// Exports a file on disk without going through createNewWordDocForThread. It creates a
        /// bare Word.Document COM object, loads the file through IPersistFile and exports it with
        /// the given numeric format code. The document is then handed to the current thread's
        /// ThreadLocalWordApp for deferred closing, so the method expects this thread to already
        /// have an entry in threadToWinWordAppInstanceMap; GetThreadLocalWordApp returns null
        /// otherwise.
        /// </summary>
        public static void CreatePrintDocFromWord(string docPath, string resultPdfPath, int exportFormat)
        {
            Type type = ProgIdTypes.GetTypeFromProgID("Word.Document");
            dynamic wordDoc = null;
            try
            {
                wordDoc = Activator.CreateInstance(type);
                (wordDoc as System.Runtime.InteropServices.ComTypes.IPersistFile).Load(docPath, 0);

                // Arguments follow Word's positional ExportAsFixedFormat order: output path and
                // format first, then open-after-export false, followed by the remaining export
                // options.
                wordDoc.ExportAsFixedFormat(resultPdfPath, exportFormat, false, 0, 0, 1, 1, 0, false, true, 0, true, true, false);
                //the base application.Quit() quits the thread active first winword app objekt the first call returns therefore 
                //the Word App instance isn't killed unless a later diposal is called. This is what we want in our thread pool model
                GetThreadLocalWordApp().AddClosedDocument(wordDoc);
            }
            catch (System.Runtime.InteropServices.COMException ex)
            {
                // COM failures are rewrapped with both paths in the message, and the COM exception
                // is kept as InnerException.
                throw new System.ApplicationException("Unable to create pdf/xps for document " + docPath + " to " + resultPdfPath + " reason: " + ex.Message, ex);
            }
        }

        /// <summary>
        /// Quits a Word.Application and drops its runtime callable wrapper. Each step swallows its
        /// own exceptions, so the release still runs when Quit fails.
        /// </summary>
        static void safeQuitAndReleaseWordApp(dynamic wordApp)
        {
            try
            {
                wordApp.Quit();
            }
            catch { }

            try
            {
                if (Marshal.IsComObject(wordApp))
                    Marshal.FinalReleaseComObject(wordApp);
            }
            catch { }
        }

        /// <summary>
        /// Batch size for deferred document closing. When a thread's queue reaches this count (25
        /// by default), all queued documents are closed at once. The field is public and static, so
        /// changing it affects every thread.
        /// </summary>
        public static int MaxDeferredClosedWordDocuments = 25;
        /// <summary>
        /// A per-thread Word instance plus the documents opened on it whose Close is postponed.
        /// Entries are created by getWinWordAppForThread and disposed by getWinWordAppForThread,
        /// CurrentThread_ThreadExit and ReleaseCachedWordApps.
        /// </summary>
        public class ThreadLocalWordApp : IDisposable
        {
            public dynamic WordApp;
            public List<dynamic> closedDocuments = new List<dynamic>();

            /// <summary>
            /// Order matters here: queued documents are closed while their application is still
            /// alive, and only then is the app quit and released. Any exception is swallowed, so
            /// disposal never throws.
            /// </summary>
            public void Dispose()
            {
                try
                {
                    CloseDocuments();
                    safeQuitAndReleaseWordApp(WordApp);
                }
                catch { }
            }

            /// <summary>
            /// Needs to be called from the thread instance of the ThreadLocalWordApp object
            /// </summary>
            void CloseDocuments()
            {
                // Locks the list itself, the same object AddClosedDocument locks, so an add and a
                // batch close do not interleave on the list.
                lock (closedDocuments)
                {
                    try
                    {

                        foreach (var o in closedDocuments)
                            safeCloseWordDoc(o);
                    }
                    catch {  }

                    // The list is cleared even after an error, so the queue always starts empty
                    // again.
                    closedDocuments.Clear();
                }
            }

            /// <summary>
            /// Queues a document instead of closing it now. Example with the default of 25: the
            /// 25th addition triggers CloseDocuments, which closes all 25 and empties the list. A
            /// null document may be queued; safeCloseWordDoc ignores it.
            /// </summary>
            internal void AddClosedDocument(dynamic objWordDoc)
            {
                lock (closedDocuments)
                    closedDocuments.Add(objWordDoc);

                if (closedDocuments.Count >= MaxDeferredClosedWordDocuments)
                {
                    CloseDocuments();
                }
            }
        }


        /// <summary>
        /// Maps a managed thread id to that thread's Word instance. Every access in this class
        /// locks the dictionary object itself. An entry can be null after a failed instance was
        /// disposed and before a new one is stored.
        /// </summary>
        public static Dictionary<int, ThreadLocalWordApp> threadToWinWordAppInstanceMap = new Dictionary<int, ThreadLocalWordApp>();

        /// <summary>
        /// Returns the calling thread's Word.Application, creating one on first use. The old entry
        /// is disposed, set to null and replaced by a fresh instance under the same key in two
        /// cases: when disposeOldInstance is true, or when reading the cached wrapper throws
        /// InvalidComObjectException or COMException. The whole check-and-create runs under the map
        /// lock.
        /// </summary>
        private static object getWinWordAppForThread(bool disposeOldInstance)
        {
            var threadID = Thread.CurrentThread.ManagedThreadId;
            lock(threadToWinWordAppInstanceMap)
            {
                //retrievee already cached instance
                if (threadToWinWordAppInstanceMap.ContainsKey(threadID))
                {
                    if (!disposeOldInstance)
                    {
                        var threadLocalWordApp = threadToWinWordAppInstanceMap[threadID];
                        try
                        {
                            // On success the method returns here and never reaches the creation
                            // code.
                            return threadLocalWordApp.WordApp as _Application;
                        }
                        catch (InvalidComObjectException)
                        {
                            try { threadToWinWordAppInstanceMap[threadID].Dispose(); } catch { }
                            // The key stays in the map with a null value; the creation code below
                            // then overwrites it rather than adding the key again.
                            threadToWinWordAppInstanceMap[threadID] = null; 
                        }
                        catch (COMException)
                        {
                            try { threadToWinWordAppInstanceMap[threadID].Dispose(); } catch { }
                            threadToWinWordAppInstanceMap[threadID] = null; 
                        }
                    }
                    else
                    {
                        try { threadToWinWordAppInstanceMap[threadID].Dispose(); } catch { }
                        threadToWinWordAppInstanceMap[threadID] = null; 
                    }
                }

                //create instance otherwise
                try
                {
                    // Registers a thread-exit hook only when the thread is wrapped by
                    // MimevelThreadWrapper, so that thread's instance is disposed and removed when
                    // it ends. Other threads keep their entry until ReleaseCachedWordApps runs.
                    if (MimevelThreadWrapper.CurrentThread != null)
                        MimevelThreadWrapper.CurrentThread.ThreadExit += new MimevelThreadWrapper.ThreadExitHandler(CurrentThread_ThreadExit);

                    var wordAppType = ProgIdTypes.GetTypeFromProgID("Word.Application");
                    var newApp = Activator.CreateInstance(wordAppType);
                    // ContainsKey is true here when an old entry was nulled above. That is why the
                    // indexer is used in that case, because Add would throw on the existing key.
                    if (threadToWinWordAppInstanceMap.ContainsKey(threadID))
                        threadToWinWordAppInstanceMap[threadID] = new ThreadLocalWordApp() {WordApp = newApp };
                    else
                        threadToWinWordAppInstanceMap.Add(threadID, new ThreadLocalWordApp {WordApp = newApp});
                    return newApp;
                }
                catch (COMException ex)
                {
                    // COM errors during creation become an ApplicationException, with the COM
                    // error as the inner exception.
                    throw new ApplicationException("Unable to create word app", ex);
                }
            }
        }

        /// <summary>
        /// Looks up the calling thread's entry without creating one. It returns null when this
        /// thread never created a Word app, or the null left behind when a failed instance was
        /// replaced.
        /// </summary>
        private static ThreadLocalWordApp GetThreadLocalWordApp()
        {
            var threadID = Thread.CurrentThread.ManagedThreadId;
            lock (threadToWinWordAppInstanceMap)
            {
                if (threadToWinWordAppInstanceMap.ContainsKey(threadID))
                    return threadToWinWordAppInstanceMap[threadID];
                return null;
            }
        }

        /// <summary>
        /// ThreadExit handler. It reads the current thread's id, so it relies on being raised on
        /// the exiting thread itself; it then disposes and removes that thread's entry.
        /// </summary>
        static void CurrentThread_ThreadExit(object sender)
        {
            var threadID = Thread.CurrentThread.ManagedThreadId;
            lock (threadToWinWordAppInstanceMap)
            {
                //retrievee already cached instance
                if (threadToWinWordAppInstanceMap.ContainsKey(threadID))
                {
                    threadToWinWordAppInstanceMap[threadID].Dispose();
                    threadToWinWordAppInstanceMap.Remove(threadID);
                }
            }
        }

        /// <summary>
        /// USE only on Winword application objects retrieved with getWinWordAppForThread
        /// </summary>
        /// <param name="docPath"></param>
        /// <returns></returns>
        private static object createNewWordDocForThread(string docPath)
        {
            // Opens docPath on the calling thread's Word instance. A dead instance is detected at
            // two points, and each time it is replaced once through getWinWordAppForThread(true):
            // when reading Documents fails with the HRESULT below, and when Open fails with a
            // TargetInvocationException wrapping any COMException. A second failure after the
            // retry reaches the caller.
            var winWordApp = getWinWordAppForThread(false);
            Documents docs = null;
            try
            {
                docs = (winWordApp as _Application).Documents;
            }
            catch (COMException ex)
            {
                //Die RPC-Serveranwendung ist nicht verfügbar. (Ausnahme von HRESULT: 0x800706BA)
                if (ex.ErrorCode == -2147023174)
                {
                    // -2147023174 is 0x800706BA read as a signed 32-bit int (0x800706BA minus
                    // 2^32), the HRESULT named in the comment above. Any other COM error is
                    // rethrown unchanged.
                    winWordApp = getWinWordAppForThread(true);
                    docs = (winWordApp as _Application).Documents;
                }
                else
                    throw;
            }

            try
            {
                // Failures of Open are caught as TargetInvocationException. The single retry below
                // happens only when its InnerException is a COMException; otherwise the exception
                // is rethrown.
                return OpenFileInSpecifiedDocsCollection(docPath, docs);
            }
            catch (TargetInvocationException ex)
            {
                //Die RPC-Serveranwendung ist nicht verfügbar. (Ausnahme von HRESULT: 0x800706BA)
                if (ex.InnerException is COMException)
                {
                    winWordApp = getWinWordAppForThread(true);
                    docs = (winWordApp as _Application).Documents;
                    return OpenFileInSpecifiedDocsCollection(docPath, docs);
                }
                else
                    throw;
            }
        }

        private static object OpenFileInSpecifiedDocsCollection(string docPath, Documents docs)
        {
            // Calls Documents.Open late-bound with Word's positional parameters:
            // ConfirmConversions false, ReadOnly true, AddToRecentFiles false, Revert true and
            // Visible false, with passwords, format and encoding left as Type.Missing. Because the
            // document is opened read-only, SaveAs callers write to a different path.
            return ((dynamic)docs).Open(docPath, false, true, false, Type.Missing, Type.Missing, true, Type.Missing, Type.Missing, Type.Missing, Type.Missing, false);
        }

        /// <summary>
        /// Must be called whenever word apps are cached from the same thread (context) 
        /// the word api is beeing called on in extreme environments like revision server/client
        /// </summary>
        public static void ReleaseCachedWordApps()
        {
            // Disposes the cached instance of every thread, including each one's queued documents,
            // and empties the map. Later calls to getWinWordAppForThread on any thread then create
            // fresh instances.
            lock (threadToWinWordAppInstanceMap)
            {
                foreach (var app in threadToWinWordAppInstanceMap.Values)
                {
                    try
                    {
                        app.Dispose();
                    }
                    catch (COMException)
                    {                        
                    }
                }
                threadToWinWordAppInstanceMap.Clear();
            }
        }
    

        /// <summary>
        /// caller must delete like (using (TemporaryFile tempWord = DocXTools.GetTemporaryDocXFile(new FileStream("d:\\blub.docx", FileMode.Open))) { ... })
        /// </summary>
        /// <param name="wordDocStm"></param>
        /// <param name="pageNo"></param>
        /// <returns></returns>
        public static TemporaryFile CreateXPSFromWord(Stream wordDocStm, int pageNo)
        {
            // The input stream is copied to a temporary .docx that is disposed when this method
            // returns. The XPS temporary file is returned undisposed, and the caller disposes it.
            using (TemporaryFile tempWord = GetTemporaryDocXFile(wordDocStm))
            {
                TemporaryFile tempPdf = TemporaryFile.CreateByExt("xps");            
                CreateXPSOrPdfFromWord(tempWord.FileName, tempPdf.FileName, pageNo, WdExportFormat.wdExportFormatXPS);
                return tempPdf;
            }
        }

        public static void CreatePDFFromWord(Stream wordDocStm, string resultPdfPath, int pageNo)
        {
            using (TemporaryFile tempWord = GetTemporaryDocXFile(wordDocStm))
            {
                CreateXPSOrPdfFromWord(tempWord.FileName, resultPdfPath, pageNo, WdExportFormat.wdExportFormatPDF);
            }
        }

        public static void CreatePDFFromWord(Stream wordDocStm, Stream resultPdfStream, int pageNo)
        {           
            // Exports into a temporary .pdf path first, then copies the finished file into
            // resultPdfStream; the temporary file is disposed afterwards.
            using (TemporaryFile tempPdf = TemporaryFile.CreateByExt("pdf"))
            {
                CreatePDFFromWord(wordDocStm, tempPdf.FileName, pageNo);
                tempPdf.CopyTo(resultPdfStream);
            }
        }

        public static void CreateXPSOrPdfFromWord(string docPath, string resultPath, int pageNo,
                                                  WdExportFormat format)
        {
            // Opening and exporting run on the thread-local Word instance. The finally block
            // queues the document for deferred closing even when the export throws. If opening
            // itself failed, null is queued, which safeCloseWordDoc later ignores.
            dynamic wordDoc = null;
            try
            {
                wordDoc = createNewWordDocForThread(docPath);
                // True only for PDF. It is passed as the fourteenth positional argument of
                // ExportAsFixedFormat, so XPS exports get false there.
                bool includeDocProps = format == WdExportFormat.wdExportFormatPDF;
                wordDoc.ExportAsFixedFormat(resultPath, (int) format, false, 0, 0, 1, 1, 0, false, true, 0, true, true, includeDocProps, Type.Missing);
            }
            finally
            {
                // Once createNewWordDocForThread has obtained the app, this thread's entry exists,
                // so the lookup finds it.
                GetThreadLocalWordApp().AddClosedDocument(wordDoc);
            }
        }

        protected static TemporaryFile GetTemporaryDocXFile(Stream wordDocStm)
        {
            // Creates a new temporary .docx and fills it from wordDocStm, starting at position 0
            // because StreamTools.Copy rewinds the source, so the stream must be seekable.
            // FileMode.CreateNew makes the write fail if a file of that name already exists. The
            // file stream is closed before the TemporaryFile is returned, so Word can open the
            // file.
            var temp = TemporaryFile.CreateByExt("docx");
            using (var fs = new FileStream(temp.FileName, FileMode.CreateNew, FileAccess.Write, FileShare.None))
            {
                StreamTools.Copy(wordDocStm, fs);
            }
            return temp;
        }
        #endregion

        #region SaveAs HTML and DOCX

        /// <summary>
        /// The three path overloads share the private SaveAs and differ only in the WdSaveFormat
        /// they pass.
        /// </summary>
        public static void CreateHtml(Stream wordDocStm, string htmlDocPath)
        {
            // Aus irgendeinem Grund generiert Word für Html-Docs leere Dateien wenn ein Grafikobjekt platziert wurde und das Objektrahmenformat mit nur Zeichen fließen gesetzt wird, der Default 'mit Text fließen' wäre uns aber viel lieber.
            SaveAs(wordDocStm, htmlDocPath, WdSaveFormat.wdFormatFilteredHTML);
        }

        public static void CreateMHTML(Stream wordDocStm, string htmlDocPath)
        {
            SaveAs(wordDocStm, htmlDocPath, WdSaveFormat.wdFormatWebArchive);
        }

        public static void CreateDocX(Stream wordDocStm, string docXDocPath)
        {
            SaveAs(wordDocStm, docXDocPath, WdSaveFormat.wdFormatDocument);
        }

        private static void SaveAs(Stream wordDocStm, string outputDocPath, WdSaveFormat format)
        {
            // Opens a temporary copy of the input on the thread-local Word instance and calls the
            // document's SaveAs late-bound, passing an en-US culture to InvokeMember. winWordApp
            // holds the document returned by createNewWordDocForThread, not the application.
            // Unlike the export path, the document is closed right away in finally instead of
            // being queued.
            using (TemporaryFile tempWord = GetTemporaryDocXFile(wordDocStm))
            {
                object winWordApp = null;
                try
                {
                    winWordApp = createNewWordDocForThread(tempWord.FileName);
                    // Positional SaveAs arguments: output path, the format as int, then
                    // AddToRecentFiles false, ReadOnlyRecommended false and EmbedTrueTypeFonts
                    // false; the rest are Type.Missing.
                    winWordApp.GetType().InvokeMember("SaveAs", BindingFlags.InvokeMethod, null, winWordApp, new object[] { outputDocPath, (int)format, System.Type.Missing, System.Type.Missing, false,
                    System.Type.Missing, false, false, System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing }, CultureInfo.GetCultureInfo("en-US"));
                }
                finally
                {
                    safeCloseWordDoc(winWordApp);
                }
            }
        }

        public static void CreateHtml(Stream wordDocStm, Stream htmlDocOutStm)
        {
            SaveAs(wordDocStm, htmlDocOutStm, WdSaveFormat.wdFormatFilteredHTML);
        }

        public static void CreateMHTML(Stream wordDocStm, Stream mhtmlDocOutStm)
        {
            SaveAs(wordDocStm, mhtmlDocOutStm, WdSaveFormat.wdFormatWebArchive);
        }

        public static void CreateDocX(Stream wordDocStm, Stream docXDocOutStm)
        {
            SaveAs(wordDocStm, docXDocOutStm, WdSaveFormat.wdFormatDocument);
        }

        private static void SaveAs(Stream wordDocStm, Stream outputDocStm, WdSaveFormat format)
        {
            // Word only writes to a path, so the output goes to a temporary file that is then
            // copied into outputDocStm. GetTemporaryDocXFile supplies that path; it also copies
            // outputDocStm's current content into the file (rewinding outputDocStm), and Word's
            // SaveAs then replaces that content.
            using (TemporaryFile tempOutput = GetTemporaryDocXFile(outputDocStm))
            {
                SaveAs(wordDocStm, tempOutput.FileName, format);
                tempOutput.CopyTo(outputDocStm);
            }
        }

        /// <summary>
        /// Closes the document without saving (SaveChanges 0) and releases its wrapper. Null is
        /// ignored and every exception is swallowed, so calls from finally blocks never throw.
        /// </summary>
        static void safeCloseWordDoc(dynamic objWordDoc)
        {
            try
            {
                if (objWordDoc != null)
                {
                    objWordDoc.Close(0, Type.Missing, Type.Missing);
                    Marshal.FinalReleaseComObject(objWordDoc);
                }
            }
            catch { }
        }

        #endregion

        #region QMS (fillin form functions)

        /// <summary>
        /// Writes a copy of the input to outputDocumentPath, overwriting any existing file, and
        /// fills that copy's text form fields from fieldsWithValues. The input file is left as it
        /// was.
        /// </summary>
        public static void CreateFilledWordDoc(string inputDocumentPath,
                 List<WinWord2007DocumentFieldDescription> fieldsWithValues, string outputDocumentPath)
        {
            DocXTools.CreateFilledWordDocVisitor.Execute(inputDocumentPath, fieldsWithValues, outputDocumentPath);
        }


        /// <summary>
        /// Copies stmIn into stmOut from stmIn's start, then edits stmOut in place. stmOut must be
        /// readable, writable and seekable, because the package is reopened on it from position 0.
        /// </summary>
        public static void CreateFilledWordDoc(Stream stmIn, List<WinWord2007DocumentFieldDescription> fieldsWithValues, Stream stmOut)
        {
            DocXTools.CreateFilledWordDocVisitor.Execute(stmIn, fieldsWithValues, stmOut);
        }

        /// <summary>
        /// Edits the file in place, moving each text form field's format into a statusText entry
        /// (see FixDataBindingField).
        /// </summary>
        public static void ConvertARWordDocToWordDocX(string inputDocumentPath)
        {
            DocXTools.ConvertARWordDocToWordDocXVisitor.Execute(inputDocumentPath);
        }

        public static void ConvertARWordDocToWordDocX(Stream stm)
        {
            DocXTools.ConvertARWordDocToWordDocXVisitor.Execute(stm);
        }



        /// <summary>
        /// Replaces the image of the first drawing described as 'DMSBarcode' with barCode as PNG,
        /// writing back into stm.
        /// </summary>
        public static void UpdateDMSBarcodeObject(Stream stm, Bitmap barCode)
        {
            DocXTools.UpdateDMSBarcodeObjectVisitor.Execute(stm, barCode);
        }




        static void AssertNull(XmlNode node)
        {
        }

        /// <summary>
        /// Parses read-only and returns one description per result run of a text form field, in
        /// document order.
        /// </summary>
        public static List<WinWord2007DocumentFieldDescription> GetAllFields(Stream stm)
        {
            List<WinWord2007DocumentFieldDescription> fields = new List<WinWord2007DocumentFieldDescription>();
            DocXTools.GetFieldListDocXVisitor.Execute(stm, fields);
            return fields;
        }

        public static List<WinWord2007DocumentFieldDescription> GetAllFields(string path)
        {
            List<WinWord2007DocumentFieldDescription> fields = new List<WinWord2007DocumentFieldDescription>();
            DocXTools.GetFieldListDocXVisitor.Execute(path, fields);
            return fields;
        }

        /// <summary>
        /// The filling visitor. Its base call runs ConvertARWordDocToWordDocXVisitor's handler,
        /// which increments the counter and calls FixDataBindingField. The override then calls
        /// FixDataBindingField again, which changes nothing the second time because the format
        /// element is gone and statusText exists.
        /// </summary>
        class CreateFilledWordDocVisitor : DocXTools.ConvertARWordDocToWordDocXVisitor
        {
            List<WinWord2007DocumentFieldDescription> fieldsWithValues;
            CreateFilledWordDocVisitor(List<WinWord2007DocumentFieldDescription> fieldsWithValues)
            {
                this.fieldsWithValues = fieldsWithValues;

            }
            internal static void Execute(string inputDocumentPath, List<WinWord2007DocumentFieldDescription> fieldsWithValues, string outputDocumentPath)
            {
                var visitor = new CreateFilledWordDocVisitor(fieldsWithValues);
                // The output file is then opened read-write, so the filled XML is saved back into
                // the copy.
                File.Copy(inputDocumentPath, outputDocumentPath, true);
                visitor.EnumerateDoc(outputDocumentPath, false);
            }

            internal static void Execute(Stream inputDocumentPath, List<WinWord2007DocumentFieldDescription> fieldsWithValues, Stream outputDocumentPath)
            {
                var visitor = new CreateFilledWordDocVisitor(fieldsWithValues);
                StreamTools.Copy(inputDocumentPath, outputDocumentPath);
                visitor.EnumerateDoc(outputDocumentPath, false);
            }

            protected override void OnFieldTextContents(System.Xml.XmlNode runnableNode)
            {
                base.OnFieldTextContents(runnableNode);
                // currentFieldId has just been incremented by the base call, so it is 1-based: the
                // first field result run reads index 0, the second index 1. Result runs of every
                // field count, including fields that are not text inputs, so fieldsWithValues must
                // line up with all result runs in document order; an index past its end throws.
                WinWord2007DocumentFieldDescription value = fieldsWithValues[currentFieldId - 1];
                XmlNode formField = fldCharNodeBegin.SelectSingleNode("w:ffData/w:textInput", ns);
                if (formField == null)
                    return;                

                if (value.Text == null)
                {
                    XmlNode node = fldCharNodeBegin.ParentNode;
                    // For a null Text, the code inspects the run five siblings after the begin
                    // run. The counter starts at 5 and the loop advances once per successful
                    // check, five steps in all, stopping early at the end of the paragraph.
                    var stepsToNextPossiblyChangeNode = 5;
                    for (; node != null && stepsToNextPossiblyChangeNode-- > 0; node = node.NextSibling)
                    {

                    }
                    if (node != null && node.Name == "w:r")
                    {
                        XmlNode text = node.SelectSingleNode("w:t", ns);
                        if (text != null)
                        {
                            if (!String.IsNullOrEmpty(text.Value) && text.Value.StartsWith(" "))
                            {
                                text.Value = text.Value.Substring(1);
                            }
                        }
                    }
                }

                // Must run before the statusText lookup below, because it creates the statusText
                // element when the field has none.
                FixDataBindingField(formField);

                XmlNode statusNode = formField.ParentNode.SelectSingleNode("w:statusText", ns);
               
                if (statusNode.Attributes["w:val"].Value != null)
                {
                    XmlNode n = fldCharNodeBegin.SelectSingleNode("w:ffData/w:textInput/w:default", ns);
                    // The value is written to two places: the field's default text in ffData and
                    // the visible text of the current result run.
                    n.Attributes["w:val"].Value = value.Text;
                    runnableNode.SelectSingleNode("w:t", ns).InnerText = value.Text;
                }
            }
        }

        /// <summary>
        /// In-place conversion visitor, opened read-write so the rewritten XML is saved back into
        /// the same file or stream. The handler runs once per result run, so a field with several
        /// runs is handled several times, which FixDataBindingField tolerates.
        /// </summary>
        internal class ConvertARWordDocToWordDocXVisitor : DocXTools.DocXFileFields
        {

            internal static void Execute(string inputDocumentPath)
            {
                DocXTools.ConvertARWordDocToWordDocXVisitor visitor = new DocXTools.ConvertARWordDocToWordDocXVisitor();
                visitor.EnumerateDoc(inputDocumentPath, false);
            }

            internal static void Execute(Stream stmInputDocument)
            {
                DocXTools.ConvertARWordDocToWordDocXVisitor visitor = new DocXTools.ConvertARWordDocToWordDocXVisitor();
                visitor.EnumerateDoc(stmInputDocument, false);
            }

            protected override void OnFieldTextContents(System.Xml.XmlNode runnableNode)
            {
                base.OnFieldTextContents(runnableNode);
                XmlNode formField = fldCharNodeBegin.SelectSingleNode("w:ffData/w:textInput", ns);                
                if (formField == null)
                    return;

                FixDataBindingField(formField);                
            }
        }

        /// <summary>
        /// Opened read-only, so the changes FixDataBindingField makes affect only the in-memory XML
        /// used while reading and are not written back; for example, the statusText it creates
        /// supplies Formula.
        /// </summary>
        internal class GetFieldListDocXVisitor : DocXTools.DocXFileFields
        {
            List<WinWord2007DocumentFieldDescription> list;
            
            internal static void Execute(string inputDocumentPath, List<WinWord2007DocumentFieldDescription> list)
            {
                GetFieldListDocXVisitor visitor = new GetFieldListDocXVisitor();
                visitor.list = list;
                visitor.EnumerateDoc(inputDocumentPath, true);
            }

            internal static void Execute(Stream stm, List<WinWord2007DocumentFieldDescription> list)
            {
                GetFieldListDocXVisitor visitor = new GetFieldListDocXVisitor();
                visitor.list = list;
                visitor.EnumerateDoc(stm, true);
            }
            protected override void OnFieldTextContents(System.Xml.XmlNode runnableNode)
            {
                base.OnFieldTextContents(runnableNode);
                XmlNode formField = fldCharNodeBegin.SelectSingleNode("w:ffData/w:textInput", ns);
               
                if (formField == null)
                    return;
                FixDataBindingField(formField);

                WinWord2007DocumentFieldDescription field = new WinWord2007DocumentFieldDescription();
                // id is the running counter over all field result runs, so ids can skip numbers
                // where result runs of non-text-input fields were counted.
                field.id = currentFieldId;

                XmlNode statusNode = formField.ParentNode.SelectSingleNode("w:statusText", ns);
                if(statusNode != null)
                    field.Formula = statusNode.Attributes["w:val"].Value;
                XmlNode defaultTextNode = formField.SelectSingleNode("w:default", ns);
                if (defaultTextNode != null)
                {
                    field.DefaultText = defaultTextNode.Attributes["w:val"].Value;
                    // Text first falls back to the default text, then is replaced by the run's own
                    // text.
                    field.Text = field.DefaultText;
                }
                if (runnableNode != null)
                {
                    field.Text = runnableNode.InnerText;
                }
                XmlNode nameNode = formField.ParentNode.SelectSingleNode("w:name", ns);
                if (nameNode != null)
                {
                    field.Name = nameNode.Attributes["w:val"].Value;
                }

                list.Add(field);                
            }
        }

        internal class UpdateDMSBarcodeObjectVisitor : DocXTools.ParseDocXFile
        {
            Bitmap barCode;
            internal static void Execute(Stream stm, Bitmap barCode)
            {
                UpdateDMSBarcodeObjectVisitor visitor = new UpdateDMSBarcodeObjectVisitor();
                visitor.barCode = barCode;
                visitor.EnumerateDoc(stm, false);
            }

            protected override void InternalEnumerateDoc(Package package, XmlDocument doc)
            {
                // Only the first match is updated; further drawings with the same description are
                // left as they are.
                var barCodeImages = doc.SelectNodes("//wp:docPr[@descr='DMSBarcode']", ns);
                if (barCodeImages.Count > 0)
                {
                    try
                    {
                        // From docPr the path goes to the sibling a:graphic and reads the r:embed
                        // relationship id of the picture's blip.
                        var rId = barCodeImages[0].SelectSingleNode("../a:graphic/a:graphicData/pic:pic/pic:blipFill/a:blip", ns).Attributes["r:embed"].Value;
                        // Relationship ids belong to the part that uses them, so the id is looked
                        // up among word/document.xml's relationships. The relative target is then
                        // resolved against that part's URI, e.g. media/image1.png becomes
                        // /word/media/image1.png.
                        PackagePart pp1 = package.GetPart(PackUriHelper.CreatePartUri(new Uri("word/document.xml", UriKind.Relative)));
                        var targetUri = pp1.GetRelationship(rId).TargetUri;


                        PackagePart pp = package.GetPart(PackUriHelper.ResolvePartUri(PackUriHelper.CreatePartUri(new Uri("word/document.xml", UriKind.Relative)), targetUri));
                        // Only PNG parts are replaced, because the bitmap is always saved as PNG
                        // and the part's content type is not changed.
                        if (pp.ContentType != "image/png")
                        {  
                            throw new NotSupportedException("Der QMSBarcode-Platzhalter muss ein PNG sein!");
                        }
                        // FileMode.Create truncates the existing image part before the new PNG is
                        // written.
                        using (Stream s = pp.GetStream(FileMode.Create, FileAccess.Write))
                        {
                            barCode.Save(s, System.Drawing.Imaging.ImageFormat.Png);
                            s.Flush();
                            s.Close();
                        }
                    }
                    catch (Exception ex)
                    {
                        // Every error here, including the PNG check, is shown in a message box
                        // instead of propagating, and the document XML is still written back
                        // afterwards.
                        System.Windows.Forms.MessageBox.Show("Fehler in UpdateDMSBarcodeObjectVisitor:"+ex.ToString());
                    }
                }
            }
        }

        internal class StreamTools
        {
            /// <summary>
            /// Copies from the input's start (the position is reset to 0, so the input must be
            /// seekable) to the output's current position, in 4096-byte chunks, until Read returns
            /// 0. The output position is left at the end of the written data.
            /// </summary>
            public static void Copy(Stream inputDocumentPath, Stream outputDocumentPath)
            {
                inputDocumentPath.Position = 0;
                byte[] bytes = new byte[4096];
                while (true)
                {
                    int count = inputDocumentPath.Read(bytes, 0, bytes.Length);
                    if (count == 0) break;                    
                    outputDocumentPath.Write(bytes, 0, count);
                }
            }
        }

        #region Helper Classes


        /// <summary>
        /// Template for the visitors: EnumerateDoc handles the package and XML plumbing, and a
        /// subclass only implements InternalEnumerateDoc. ns and doc are instance fields set during
        /// EnumerateDoc, so helpers such as FixDataBindingField work only while a parse is in
        /// progress, and one instance must not parse two documents at once.
        /// </summary>
        internal abstract class ParseDocXFile
        {            

            protected string nsW = "http://schemas.openxmlformats.org/wordprocessingml/2006/main";
            protected string nsWP = "http://schemas.openxmlformats.org/drawingml/2006/wordprocessingDrawing";
            protected string nsA = "http://schemas.openxmlformats.org/drawingml/2006/main";
            protected string nsPIC = "http://schemas.openxmlformats.org/drawingml/2006/picture";

            protected XmlNamespaceManager ns;
            protected XmlDocument doc;

            /// <summary>
            /// Method adds mostly namespaces and then calls InternalEnumerateDoc to do the actual work.            
            /// </summary>
            public void EnumerateDoc(string docPath, bool openReadonly)
            {
                // The file is opened read-only or read-write to match openReadonly, and the file
                // stream is disposed after the package is closed.
                using (Stream s = new FileStream(docPath, FileMode.Open, openReadonly ? FileAccess.Read : FileAccess.ReadWrite))
                    EnumerateDoc(s, openReadonly);
            }

            /// <summary>
            /// Method adds mostly namespaces and then calls InternalEnumerateDoc to do the actual work.            
            /// </summary>
            public void EnumerateDoc(Stream docStm, bool openReadonly)
            {
                // Rewinds, so callers can pass a stream they have just written, as the Execute
                // methods do after copying.
                docStm.Position = 0;
                using (Package package = Package.Open(docStm, FileMode.Open, openReadonly ? FileAccess.Read : FileAccess.ReadWrite))
                {
                    // Every visitor works only on the main document part word/document.xml;
                    // headers, footers and other parts are not visited.
                    Uri documentUri = PackUriHelper.CreatePartUri(new Uri("word/document.xml", UriKind.Relative));
                    using (Stream s = package.GetPart(documentUri).GetStream(FileMode.Open, openReadonly ? FileAccess.Read : FileAccess.ReadWrite))                    
                    {
                        XmlTextReader xtr = new XmlTextReader(s);
                        // DTD processing is prohibited and no resolver is set, so a DOCTYPE
                        // declaration makes the load fail and no external resources are fetched.
                        xtr.DtdProcessing = DtdProcessing.Prohibit;
                        xtr.XmlResolver = null;
                        // The namespace manager shares the reader's name table, and the four
                        // prefixes are the ones the visitors' XPath expressions use.
                        ns = new XmlNamespaceManager(xtr.NameTable);
                        ns.AddNamespace("w", nsW);
                        ns.AddNamespace("wp", nsWP);
                        ns.AddNamespace("a", nsA);
                        ns.AddNamespace("pic", nsPIC);
                        doc = new XmlDocument();
                        doc.Load(xtr);
                        InternalEnumerateDoc(package, doc);
                        if (!openReadonly)
                        {
                            s.Position = 0;
                            // Truncation matters: the reserialized XML can be shorter than the
                            // original, and without SetLength(0) stale bytes of the old XML would
                            // remain after the new content.
                            s.SetLength(0);
                            doc.Save(s);
                        }
                        s.Close();
                    }
                    // Flush commits the changed part into the package before Close; in read-only
                    // mode nothing is written.
                    if (!openReadonly)
                        package.Flush();
                    package.Close();
                }
            }
            /// <summary>
            /// Actual Work on a parse DOcM/docX instance happens here
            /// </summary>
            protected abstract void InternalEnumerateDoc(Package package, XmlDocument doc);
        }

        /// <summary>
        /// Walks the runs and classifies them against complex-field markers; subclasses override
        /// the empty hooks.
        /// </summary>
        internal class ParseDocXFileRunnables : DocXTools.ParseDocXFile
        {
            protected XmlNode fldCharNodeBegin;
            protected XmlNode fldCharNodeSeparate;
            
            protected override void InternalEnumerateDoc(Package package, XmlDocument doc)
            {
                // descendant::w:p/w:r selects only runs that are direct children of a paragraph,
                // so runs nested in other wrappers, such as hyperlinks, are not visited.
                foreach (XmlNode n in doc.DocumentElement.SelectNodes("descendant::w:p/w:r", ns))
                {
                    // OnRunnableNode sees every selected run before any field classification.
                    OnRunnableNode(n);
                    XmlNode fldCharNode = n.SelectSingleNode("w:fldChar", ns);
                    if (fldCharNode != null)
                    {
                        XmlAttribute xa = fldCharNode.Attributes["w:fldCharType"];
                        if (xa != null)
                        {
                            string vals = xa.Value;
                            if (vals == "begin")
                            {
                                AssertNull(fldCharNodeBegin);
                                // Remembers the fldChar of the field start; subclasses read its
                                // w:ffData through fldCharNodeBegin.
                                fldCharNodeBegin = fldCharNode;
                            }
                            else if (vals == "separate")
                            {
                                if (fldCharNodeBegin == null)
                                    AssertNull(fldCharNodeSeparate);
                                fldCharNodeSeparate = fldCharNode;
                            }
                            else if (vals == "end")
                            {
                                if (fldCharNodeBegin == null || fldCharNodeSeparate == null)
                                    fldCharNodeBegin = null;
                                // separate is cleared on every end marker, so result runs stop
                                // being reported until the next separate marker.
                                fldCharNodeSeparate = null;
                            }
                            // OnFieldChar is called for each typed marker after the state update,
                            // so a handler already sees the new begin/separate state.
                            OnFieldChar(n, fldCharNode, vals);
                        }
                    }
                    else if (fldCharNodeBegin != null && fldCharNodeSeparate != null)
                    {
                    // A run without fldChar after a separate marker and before its end is field
                    // result text.
                    OnFieldTextContents(n);
                    }
                }
            }

            protected virtual void OnFieldTextContents(XmlNode runnableNode)
            {
            }

            protected virtual void OnFieldChar(XmlNode runnableNode, XmlNode fldCharNode, string fldCharType)
            {
            }                                    

            protected virtual void OnRunnableNode(XmlNode runnableNode)
            {
            }
        }

        internal class DocXFileFields : DocXTools.ParseDocXFileRunnables
        {
            /// <summary>
            /// Counts field result runs in document order. It starts at 0 and is incremented before
            /// subclasses read it, so the first result run has id 1.
            /// </summary>
            protected int currentFieldId;
            protected override void OnFieldTextContents(XmlNode runnableNode)
            {
                currentFieldId++;
            }
            /// <summary>
            /// Huge BUG: if not set via 'editor' .docx files are not recognized as fields by word 2007.
            /// </summary>
            /// <param name="formfieldDataTextInputNode"></param>
            protected void FixDataBindingField(XmlNode formfieldDataTextInputNode)
            {
                // Moves the w:format value of a text input into a w:statusText element on the
                // enclosing w:ffData. Example: a textInput with <w:format w:val="X"/> and no
                // statusText ends up without the format element and with statusText w:type="text"
                // w:val="X". If statusText already exists, format is still removed and its value
                // is not kept. A second call changes nothing, because it finds neither a format
                // element nor a missing statusText.
                string format = null;
                XmlNode formatNode = formfieldDataTextInputNode.SelectSingleNode("w:format", ns);
                if (formatNode != null)
                {
                    format = formatNode.Attributes["w:val"].Value;

                    //we move format to statustext
                    formfieldDataTextInputNode.RemoveChild(formatNode);
                }
                XmlNode statusNode = formfieldDataTextInputNode.ParentNode.SelectSingleNode("w:statusText", ns);
                if (statusNode == null)
                {
                    // The element gets the w namespace URI but no prefix, while both attributes
                    // are created with the w prefix and namespace. When there was no format
                    // element, w:val is set from null.
                    statusNode = doc.CreateElement("statusText", nsW);
                    formfieldDataTextInputNode.ParentNode.AppendChild(statusNode);
                    XmlAttribute attr = doc.CreateAttribute("w:type", nsW);
                    attr.Value = "text";
                    statusNode.Attributes.Append(attr);
                    attr = doc.CreateAttribute("w:val", nsW);
                    attr.Value = format;
                    statusNode.Attributes.Append(attr);
                }
            }
        }

             

        #endregion
#endregion
    }
}
