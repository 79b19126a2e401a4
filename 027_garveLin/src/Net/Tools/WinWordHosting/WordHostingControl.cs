/*
 * Hosts a Word document as an embedded OLE document object inside a Windows Forms control, and
 * then drives that document through Word's automation objects. Opening a document copies it into a
 * temporary compound storage and creates the document object from that storage. CreateDocObject
 * then connects the object to this control as its client site. ShowDocWindow activates it in
 * place, and Word calls back into the site interfaces implemented here to get windows, rectangles
 * and the view. Teardown in PrepareForReuse and CloseDocWindow reverses these steps and releases
 * every COM reference. The helpers for form fields, the barcode picture, printing and PDF export
 * all need a document and mostly an active view.
 */
using garveLin.Net.Tools.COM;
using garveLin.Net.Tools.COMInterfaces;
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Threading;
using System.Windows.Forms;
using mimevel.common.Exceptions;
using _Application = garveLin.Net.Tools.WinWordInterop._Application;
using _Document = garveLin.Net.Tools.WinWordInterop._Document;
using TextInput = garveLin.Net.Tools.WinWordInterop.TextInput;
using VariableType = garveLin.Net.Tools.WinWordInterop.VariableType;
using WdExportCreateBookmarks = garveLin.Net.Tools.WinWordInterop.WdExportCreateBookmarks;
using WdExportFormat = garveLin.Net.Tools.WinWordInterop.WdExportFormat;
using WdExportItem = garveLin.Net.Tools.WinWordInterop.WdExportItem;
using WdExportOptimizeFor = garveLin.Net.Tools.WinWordInterop.WdExportOptimizeFor;
using WdExportRange = garveLin.Net.Tools.WinWordInterop.WdExportRange;
using WdFieldType = garveLin.Net.Tools.WinWordInterop.WdFieldType;
using WdPrintRange = garveLin.Net.Tools.WinWordInterop.WdPrintRange;
using WdProtectionType = garveLin.Net.Tools.WinWordInterop.WdProtectionType;
using WdTextFormFieldType = garveLin.Net.Tools.WinWordInterop.WdTextFormFieldType;
using WdWordDialog = garveLin.Net.Tools.WinWordInterop.WdWordDialog;

namespace garveLin.Net.Tools.WinWordHosting
{
  /// <summary>
  /// Acts as client site, document site, in-place site and UI window for one hosted document at a
  /// time; most site callbacks that the host does not support throw or return the same failure code
  /// as NotImpl, so Word falls back to its own behaviour.
  /// </summary>
  internal class WordHostingControl : Control, IOleDocumentSite, IOleCommandTarget, IContinueCallback, IOleInPlaceSite, IOleClientSite, IOleContainer, IOleInPlaceUIWindow, IOleWindow, IAdviseSink, IRibbonExtensibility
  {
    /// <summary>
    /// Holds whatever view Word passes into ActivateMe, including the non-null case in which _pdocv
    /// is not set.
    /// </summary>
    private IOleDocumentView wordOleDocView;
    /// <summary>
    /// The hosted document object; null means no document is loaded, and CreateNewDocObject refuses
    /// to create a second one while it is set.
    /// </summary>
    private IOleObject _poleobj = (IOleObject)null;
    private IOleDocumentView _pdocv = (IOleDocumentView)null;
    private IOleCommandTarget _pcmdt = (IOleCommandTarget)null;
    private IOleInPlaceObject _pipobj = (IOleInPlaceObject)null;
    /// <summary>
    /// Temporary compound file created with DELETEONRELEASE and no name, so it disappears once the
    /// final reference is released in PrepareForReuse.
    /// </summary>
    private IStorage _pstgfile = (IStorage)null;
    private IBindCtx _pbctx = (IBindCtx)null;
    private IntPtr _hwndDoc = IntPtr.Zero;
    private IntPtr _frameWindowHandle = (IntPtr)0;
    /// <summary>
    /// File moniker of the opened file; when it is set, CreateNewDocObject loads from the storage
    /// instead of initializing a new document, and SaveDocObject saves back to its display name.
    /// </summary>
    private IMoniker? _pmkfile = (IMoniker)null;
    /// <summary>
    /// Connection token from Advise, needed by Unadvise during teardown.
    /// </summary>
    private uint _dwAdviseTok = 0;
    private WordHostingAppFrame parentFrame;
    private string? docName;
    private bool _fVisible = false;
    private bool _fDisconnected = false;
    private const int FEX_ACCELCOUNT = 4;
    /// <summary>
    /// Ensures only one deferred resize is queued while the parent form's activation lock is held.
    /// </summary>
    private bool deferredSizeChangedPending;

    public WordHostingControl()
    {
    }

    public event EventHandler RequestSave;

    internal void SetParent(WordHostingAppFrame wordHostingAppFrame)
    {
      this.parentFrame = wordHostingAppFrame;
    }

    /// <summary>
    /// The control's window handle becomes the in-place window handed to Word, so activation and
    /// GetWindow only work after this has run.
    /// </summary>
    protected override void OnHandleCreated(EventArgs e)
    {
      base.OnHandleCreated(e);
      this._hwndDoc = this.Handle;
      if (this.parentFrame != null)
        this._frameWindowHandle = this.parentFrame.Handle;
    }

    /// <summary>
    /// Throws ArgumentException for a null or empty path.
    /// </summary>
    public bool OpenWordDoc(string pbstrFile, bool showDocumentWindow)
    {
      if (string.IsNullOrEmpty(pbstrFile))
        throw new ArgumentException();
      OLE.CreateBindCtx(0U, out this._pbctx);
      // Files with a .docx extension are first passed through DocXTools before the moniker binds
      // to them.
      if (Path.GetExtension(pbstrFile).ToLower() == ".docx")
        DocXTools.ConvertARWordDocToWordDocX(pbstrFile);
      OLE.CreateFileMoniker(pbstrFile, out this._pmkfile);
      Guid rclsid;
      object ppvResult;
      Guid riidResult = typeof (IPersistStorage).GUID;
      // Binding the file moniker yields Word's persistence object for the file, and its contents
      // are then saved into a fresh temporary storage, so the hosted object works on that copy.
      this._pmkfile.BindToObject(this._pbctx, (IMoniker?) null, ref riidResult, out ppvResult);
      IPersistStorage pobj = ppvResult as IPersistStorage;
      OLE.StgCreateDocfile((string) null, OLE.STGM.TRANSACTED | OLE.STGM.READWRITE | OLE.STGM.SHARE_EXCLUSIVE | OLE.STGM.DELETEONRELEASE | OLE.STGM.CREATE, 0U, out this._pstgfile);
      pobj.GetClassID(out rclsid);
      pobj.Save(this._pstgfile, false);
      this.SaveDocTitle(pbstrFile);
      // Because _pmkfile is now set, CreateNewDocObject loads from the storage filled above.
      bool documentObject = this.CreateNewDocObject(rclsid, showDocumentWindow);
      try
      {
        // Opening through the moniker can add the file to Word's recent files; if the first entry
        // is exactly this path (compared case-sensitively as folder plus backslash plus name), it
        // is removed, and any automation failure here is ignored.
        if (this._poleobj is _Document poleobj && poleobj.Application.RecentFiles.Count > 0)
        {
          WinWordInterop.RecentFile recentFile = poleobj.Application.RecentFiles[1];
          string path = recentFile.Path;
          string name = recentFile.Name;
          if (path + "\\" + name == pbstrFile)
            recentFile.Delete();
        }
      }
      catch
      {
      }
      return documentObject;
    }

    public bool OpenWordDoc(Stream stm, bool showDocumentWindow)
    {
      OLE.CreateBindCtx(0U, out this._pbctx);
      // A new Word document is created by ProgID and its empty state is written into the temporary
      // storage; if no moniker is held, CreateNewDocObject then initializes a new document on it.
      IPersistStorage instance = Activator.CreateInstance(Type.GetTypeFromProgID("Word.Document")) as IPersistStorage;
      OLE.StgCreateDocfile((string) null, OLE.STGM.TRANSACTED | OLE.STGM.READWRITE | OLE.STGM.SHARE_EXCLUSIVE | OLE.STGM.DELETEONRELEASE | OLE.STGM.CREATE, 0U, out this._pstgfile);
      instance.GetClassID(out Guid rclsid);
      instance.Save(this._pstgfile, false);
      this.SaveDocTitle("garveLin Report");
      return this.CreateNewDocObject(rclsid, showDocumentWindow);
    }

    /// <summary>
    /// Keeps only the file name part, for example "C:\\a\\b.doc" becomes "b.doc"; this name is
    /// passed to SetHostNames.
    /// </summary>
    private void SaveDocTitle(string? docTitle) => this.docName = Path.GetFileName(docTitle);

    /// <summary>
    /// Returns false without side effects if a document object already exists; otherwise it creates
    /// the object by class id and loads it, then connects it and optionally shows it, and the
    /// &amp;&amp; chain stops at the first step that fails.
    /// </summary>
    public bool CreateNewDocObject(Guid rclsid, bool showDocWindow)
    {
      IPersistStorage instance = (IPersistStorage) null;
      if (this._poleobj != null)
        return false;
      object docObject = Activator.CreateInstance(Type.GetTypeFromCLSID(rclsid));
      if (docObject is IPersistStorage persistStorage)
      {
        if (this._pmkfile != null)
          persistStorage.Load(this._pstgfile);
        else
          persistStorage.InitNew(this._pstgfile);
        // Objects without IPersistStorage are loaded through IPersistFile from the moniker's
        // display name instead.
        persistStorage = (IPersistStorage) null;
      }
      else
      {
        string ppszFileName = (string) null;
        this._pmkfile.GetDisplayName(this._pbctx, (IMoniker) null, out ppszFileName);
        (docObject as IPersistFile).Load(ppszFileName, 0);
      }
      return this.CreateDocObject(docObject) && (!showDocWindow || this.ShowDocWindow());
    }

    /// <summary>
    /// Returns false if the object is not an IOleObject, and otherwise runs it, makes this control
    /// its client site, locks it running, names the host and document, and subscribes this control
    /// to its change notifications.
    /// </summary>
    public bool CreateDocObject(object punkDocument)
    {
      object obj = punkDocument;
      this._poleobj = obj as IOleObject;
      obj = (object) null;
      if (this._poleobj == null)
        return false;
      OLE.OleRun(this._poleobj);
      this._poleobj.SetClientSite((IOleClientSite) this);
      OLE.OleLockRunning(this._poleobj, true, false);
      this._poleobj.SetHostNames("Reportix Berichtseditor", this.docName);
      this._poleobj.Advise((IAdviseSink) this, out this._dwAdviseTok);
      return true;
    }

    /// <summary>
    /// In-place activation happens only once per document, guarded by the cached in-place object,
    /// and the visibility flag keeps Visible from being set again.
    /// </summary>
    private bool ShowDocWindow()
    {
      if (this._poleobj != null && this._pipobj == null)
        this.IPActivateView();
      if (!this._fVisible)
      {
        this.Visible = true;
        this._fVisible = true;
      }
      this.Update();
      this.UpdateTitleBar();
      return true;
    }

    private void UpdateTitleBar()
    {
    }

    /// <summary>
    /// Throws when the control has no window handle yet, because Word needs a parent window.
    /// </summary>
    private void IPActivateView()
    {
      garveLin.Net.Tools.COMInterfaces.RECT rcView;
      this.Cursor = Cursors.WaitCursor;
      if (this._hwndDoc == IntPtr.Zero)
        throw new ApplicationException("IPActivateView: _hwndDoc=0!");
      if (this._poleobj != null && this._pdocv == null)
      {
        rcView = new garveLin.Net.Tools.COMInterfaces.RECT();
        rcView.right = this.Width;
        rcView.bottom = this.Height;
        // Parent form activation stays locked while the activation verb runs, and it is unlocked
        // afterwards in the same method.
        this.parentFrame._LockTopLevelParentFormActivated();
        var cot = new COMMessageFilter();
        cot.InvokeAsyncCallToCOMObject(() =>
        {
          garveLin.Net.Tools.COMInterfaces.RECT rect;
          try
          {
            rect = rcView;
            // Asks the object to activate with verb -5 in the control's client rectangle; during
            // this call Word calls back into GetWindowContext, OnInPlaceActivate and ActivateMe.
            this._poleobj.DoVerb(-5, null, (IOleClientSite) this, 0, this._hwndDoc, ref rect);
          }
          catch (COMException ex)
          {
            // Only this specific COM error triggers a retry with verb -1; any other exception is
            // swallowed and leaves the document inactive.
            if (ex.ErrorCode == -2147221119)
            {
              rect = rcView;
              this._poleobj.DoVerb(-1, null, (IOleClientSite) this, -1, this._hwndDoc, ref rect);
            }
          }
          catch
          {
          }
          return;
        });        
        this.parentFrame._UnlockTopLevelParentFormActivated();
      }
      this.Cursor = Cursors.Arrow;
    }

    /// <summary>
    /// Saves only when a file moniker exists, because the target path comes from its display name;
    /// returns false when there is no document, no path, or the save throws.
    /// </summary>
    public bool SaveDocObject()
    {
      if (this._poleobj == null)
        return false;
      string ppszFileName = (string) null;
      try
      {
        if (this._pmkfile != null)
          this._pmkfile.GetDisplayName(this._pbctx, (IMoniker) null, out ppszFileName);
        if (ppszFileName != null)
        {
          (this._poleobj as IPersistFile).Save(ppszFileName, true);
          if (this._pmkfile == null)
          {
            OLE.CreateFileMoniker(ppszFileName, out this._pmkfile);
            this.SaveDocTitle(ppszFileName);
            this.UpdateTitleBar();
          }
          return true;
        }
      }
      catch
      {
      }
      return false;
    }

    /// <summary>
    /// Saves the document under a new path, then replaces the moniker so that later SaveDocObject
    /// calls write to that path; any exception yields false.
    /// </summary>
    public bool SaveAs(string bstrFileName)
    {
      if (this._poleobj == null)
        return false;
      try
      {
        (this._poleobj as IPersistFile).Save(bstrFileName, true);
        this._pmkfile = (IMoniker) null;
        OLE.CreateFileMoniker(bstrFileName, out this._pmkfile);
        this.SaveDocTitle(bstrFileName);
        this.UpdateTitleBar();
        return true;
      }
      catch
      {
      }
      return false;
    }

    /// <summary>
    /// Returns the control to an empty state while keeping its window, so another document can be
    /// opened afterwards.
    /// </summary>
    public void PrepareForReuse()
    {
      if (this._pdocv != null)
        this.IPDeactivateView();
      this.Visible = false;
      if (this._poleobj != null)
      {
        (this._poleobj as IPersistStorage).HandsOffStorage();
        IOleObject poleobj = this._poleobj;
        // The field is cleared before detaching, so any callback that arrives during teardown
        // finds no document.
        this._poleobj = (IOleObject) null;
        poleobj.SetClientSite((IOleClientSite) null);
        poleobj.Unadvise(this._dwAdviseTok);
        try
        {
          _Document instance = poleobj as _Document;
          // Close is called late-bound with false, which closes without saving; failures are
          // ignored so that teardown continues.
          instance.GetType().InvokeMember("Close", BindingFlags.InvokeMethod, (Binder) null, (object) instance, new object[1]
          {
            (object) false
          });
        }
        catch
        {
        }
        OLE.OleLockRunning(poleobj, false, true);
        if (poleobj != null)
          Marshal.FinalReleaseComObject((object) poleobj);
        poleobj = (IOleObject) null;
      }
      // Releasing the temporary storage deletes its backing file, and the bind context and moniker
      // are released next.
      if (this._pstgfile != null)
        Marshal.FinalReleaseComObject((object) this._pstgfile);
      this._pstgfile = (IStorage) null;
      if (this._pmkfile != null)
        Marshal.FinalReleaseComObject((object) this._pmkfile);
      this._pmkfile = (IMoniker) null;
      if (this._pbctx != null)
        Marshal.FinalReleaseComObject((object) this._pbctx);
      this._pbctx = (IBindCtx) null;
    }

    /// <summary>
    /// Besides full teardown, clears the window handle so GetWindow throws from now on, and
    /// disconnects this site from COM only once; the forced collection runs pending finalizers on
    /// released wrappers.
    /// </summary>
    public bool CloseDocWindow()
    {
      this.PrepareForReuse();
      this._hwndDoc = IntPtr.Zero;
      if (!this._fDisconnected)
      {
        this._fDisconnected = true;
        OLE.CoDisconnectObject((object) this, 0U);
      }
      GC.Collect();
      GC.WaitForPendingFinalizers();
      return true;
    }

    /// <summary>
    /// Fields are nulled before each call so that reentrant callbacks see the view as gone, and
    /// each step has its own try so a failure in one does not skip the following ones.
    /// </summary>
    private void IPDeactivateView()
    {
      this._pcmdt = (IOleCommandTarget) null;
      if (this._pdocv != null)
      {
        IOleDocumentView pdocv = this._pdocv;
        this._pdocv = (IOleDocumentView) null;
        try
        {
          pdocv.UIActivate(false);
        }
        catch
        {
        }
        if (this._pipobj != null)
        {
          IOleInPlaceObject pipobj = this._pipobj;
          this._pipobj = (IOleInPlaceObject) null;
          try
          {
            pipobj.InPlaceDeactivate();
          }
          catch
          {
          }
          pipobj = (IOleInPlaceObject) null;
        }
        try
        {
          pdocv.Show(0);
        }
        catch
        {
        }
        try
        {
          pdocv.CloseView(0U);
        }
        catch
        {
        }
        try
        {
          pdocv.SetInPlaceSite((IOleInPlaceSite) null);
        }
        catch
        {
        }
        pdocv = (IOleDocumentView) null;
      }
    }

    /// <summary>
    /// Word calls this through IOleDocumentSite: a view that Word supplies only receives this
    /// control as its in-place site and is stored, without being shown.
    /// </summary>
    public void ActivateMe(IOleDocumentView pViewToActivate)
    {
      garveLin.Net.Tools.COMInterfaces.RECT rc = new();
      this.wordOleDocView = pViewToActivate; 
      rc.right = this.Width;
      rc.bottom = this.Height;
      if (pViewToActivate != null)
      {
        pViewToActivate.SetInPlaceSite((IOleInPlaceSite) this);        
        this.wordOleDocView = pViewToActivate;

        return;
      }

      { 
        // With no view supplied, one is created from the document, and a document without
        // IOleDocument makes ReturnE_FAIL throw.
        IOleDocument? pOleDoc = this._poleobj as IOleDocument;
        if (pOleDoc == null)
          this.ReturnE_FAIL();
        
        pOleDoc.CreateView((IOleInPlaceSite) this, (IStream) null, 0U, out pViewToActivate);
      }

      // The view and its command target are cached, so _pdocv being non-null is what other methods
      // use to tell that the view is active.
      this._pdocv = pViewToActivate;
      this._pcmdt = this._pdocv as IOleCommandTarget;

      _pdocv.UIActivate(true);

      var cot = new COMMessageFilter();
      cot.InvokeAsyncCallToCOMObject(() =>
      { 
        // The rectangle covers the whole control from the origin, for example 800 by 600 gives
        // right 800 and bottom 600.
        var v = rc;
        this._pdocv.SetRect(ref v);
      });
      
      
      this._pdocv.Show(-1);
    }

    public void CanInPlaceActivate()
    {
    }

    public int ContextSensitiveHelp(int fEnterMode)
    {
      return -2147467263;
    }

    public void DeactivateAndUndo()
    {
    }

    public void DiscardUndoState()
    {
    }

    /// <summary>
    /// Throws when there is no window handle, which is the case before handle creation and after
    /// CloseDocWindow.
    /// </summary>
    public void GetWindow(out nint phwnd)
    {
      if (this._hwndDoc == IntPtr.Zero)
        throw new ApplicationException("IOleInPlaceSite: _hwndDoc=0!");
      phwnd = this._hwndDoc;
    }

    /// <summary>
    /// Position and clip rectangles are both the control's full client area, the frame is the
    /// parent frame, and no accelerators are shared.
    /// </summary>
    public void GetWindowContext(
      out IOleInPlaceFrame ppFrame,
      out IOleInPlaceUIWindow ppDoc,
      out garveLin.Net.Tools.COMInterfaces.RECT lprcPosRect,
      out garveLin.Net.Tools.COMInterfaces.RECT lprcClipRect,
      out OLEINPLACEFRAMEINFO lpFrameInfo)
    {
      ppDoc = (IOleInPlaceUIWindow) this;
      ppFrame = (IOleInPlaceFrame) this.parentFrame;
      lprcPosRect = new garveLin.Net.Tools.COMInterfaces.RECT();
      lprcPosRect.right = this.Width;
      lprcPosRect.bottom = this.Height;
      lprcClipRect = lprcPosRect;
      lpFrameInfo = new OLEINPLACEFRAMEINFO();
      lpFrameInfo.cb = (uint) Marshal.SizeOf(typeof (OLEINPLACEFRAMEINFO));
      lpFrameInfo.fMDIApp = 0;
      lpFrameInfo.hwndFrame = this._frameWindowHandle;
      lpFrameInfo.haccel = IntPtr.Zero;
      lpFrameInfo.cAccelEntries = 0U;
    }

    /// <summary>
    /// Caches the in-place object so that ShowDocWindow skips reactivation and IPDeactivateView can
    /// deactivate it.
    /// </summary>
    public void OnInPlaceActivate()
    {
      this._pipobj = this._poleobj as IOleInPlaceObject;
    }

    public void OnInPlaceDeactivate()
    {
    }

    public int OnPosRectChange(ref garveLin.Net.Tools.COMInterfaces.RECT lprcPosRect)
    {
      return -2147467263;
    }

    public void OnUIActivate()
    {
    }

    /// <summary>
    /// Clears the border space and menu that Word may have set on the parent frame, but only while
    /// that frame still has a window.
    /// </summary>
    public void OnUIDeactivate(int fUndoable)
    {
      garveLin.Net.Tools.COMInterfaces.RECT pborderspace = new garveLin.Net.Tools.COMInterfaces.RECT();
      if (this.parentFrame.IsHandleCreated)
      {
        this.parentFrame.SetBorderSpace(ref pborderspace);
        this.parentFrame.SetMenu(IntPtr.Zero, IntPtr.Zero, IntPtr.Zero);
      }
    }

    public void Scroll(SIZE scrollExtant) => this.NotImpl();

    public void FContinue() => this.NotImpl();

    public void FContinuePrinting(int nCntPrinted, int nCurPage, string pwszPrintStatus) => this.NotImpl();

    public int GetContainer(out IOleContainer ppContainer)
    {
      ppContainer = (IOleContainer) null;
      return -2147483644;
    }

    public int GetMoniker(uint dwAssign, uint dwWhichMoniker, out IMoniker? ppmk)
    {
      ppmk = null;
      return -2147467263;
    }

    public void OnShowWindow(int fShow) => this.NotImpl();

    public void RequestNewObjectLayout() => this.NotImpl();

    /// <summary>
    /// Word asks the site to save; the request is only passed on as the RequestSave event, and
    /// nothing happens when there are no subscribers.
    /// </summary>
    public void SaveObject()
    {
      if (this.RequestSave == null)
        return;
      this.RequestSave((object) this, EventArgs.Empty);
    }

    public void ShowObject() => Trace.WriteLine(nameof(ShowObject));

    public void EnumObjects(uint grfFlags, out IEnumUnknown ppEnum)
    {
      ppEnum = null;
      this.NotImpl();
    }

    public void LockContainer(int fLock) => this.NotImpl();

    public void ParseDisplayName(IBindCtx pbc, string pszDisplayName, out uint pchEaten, out IMoniker ppmkOut)
    {
      pchEaten = 0U;
      ppmkOut = null;
      this.NotImpl();
    }

    /// <summary>
    /// Both command-target methods return the NotImpl failure code, so the container handles no
    /// commands.
    /// </summary>
    public int QueryStatus(IntPtr pGuidCmdGroup, uint cCmds, OLECMD[] prgCmds, IntPtr pCmdText)
    {
      return -2147467263;
    }

    public int Exec(
      IntPtr pguidCmdGroup,
      uint nCmdID,
      uint nCmdexecopt,
      IntPtr pvaIn,
      IntPtr pvaOut)
    {
      return -2147467263;
    }

    public void OnClose()
    {
    }

    public void OnDataChange(ref FORMATETC pFormatetc, ref STGMEDIUM pStgmed) => this.NotImpl();

    public void OnRename(IMoniker pmk)
    {
    }

    public void OnSave()
    {
    }

    public void OnViewChange(int dwAspect, int lindex)
    {
    }

    /// <summary>
    /// Throws a COMException, which interop turns into that HRESULT for the calling COM object.
    /// </summary>
    private void NotImpl()
    {
      throw new COMException((string) null, -2147467263);
    }

    private void ReturnE_FAIL()
    {
      throw new COMException((string) null, -2147467259);
    }

    public void GetBorder(ref garveLin.Net.Tools.COMInterfaces.RECT lprectBorder)
    {
    }

    public void RequestBorderSpace(ref garveLin.Net.Tools.COMInterfaces.RECT pborderwidths)
    {
    }

    public void SetActiveObject(object pActiveObject, string pszObjName) => this._pipobj = pActiveObject as IOleInPlaceObject;

    public void SetBorderSpace(ref garveLin.Net.Tools.COMInterfaces.RECT pborderwidths)
    {
    }

    /// <summary>
    /// Each call takes one activation lock and releases it in finally, so the count stays balanced;
    /// a count above 1 means activation is already locked elsewhere.
    /// </summary>
    protected override void OnSizeChanged(EventArgs e)
    {
      base.OnSizeChanged(e);
      try
      {
        // Real resize events are deferred while locked; the deferred call passes EventArgs.Empty,
        // which skips this branch and applies the size.
        if (this.parentFrame != null && this.parentFrame._LockTopLevelParentFormActivated() > 1 && e != EventArgs.Empty)
        {
          if (!this.deferredSizeChangedPending)
          {
            this.deferredSizeChangedPending = true;
            // For example, a resize during activation queues a single retry after 100 ms, and
            // further resizes before then are absorbed by the pending flag.
            DeferredAction.Start((ThreadStart) (() => this.OnSizeChanged(EventArgs.Empty)), 100);
          }
        }
        else
        {
          this.deferredSizeChangedPending = false;
          if (this._pdocv != null)
          {
            garveLin.Net.Tools.COMInterfaces.RECT rc = new garveLin.Net.Tools.COMInterfaces.RECT();
            rc.right = this.Width;
            rc.bottom = this.Height;
            // Resizes an active view to the full control, for example 1024 by 768.
            this._pdocv.SetRect(ref rc);
          }
        }
      }
      finally
      {
        this.parentFrame?._UnlockTopLevelParentFormActivated();
      }
    }

    internal void InsertField(string fieldName, string defaultText, string formula)
    {
      // Requires an active view; the document lookup happens before the try, so without a view it
      // throws instead of being ignored.
      this._pdocv.GetDocument(out object documentObject);
      _Document document = documentObject as _Document;
      WinWordInterop.Range range = document.Application.Selection.Range;
      try
      {
        // A text form field is added at the selection, named after fieldName, with the formula
        // kept in its status text.
        WinWordInterop.FormField field = document.FormFields.Add(range, WdFieldType.wdFieldFormTextInput);
        field.Name = fieldName;
        // Empty default text falls back to the field name, so "Total" with "" shows "Total".
        if (string.IsNullOrEmpty(defaultText))
          defaultText = fieldName;
        field.TextInput.EditType(WdTextFormFieldType.wdRegularText, (object)defaultText, Type.Missing, (object)false);
        field.StatusText = formula;
      }
      catch
      {
      }
    }

    /// <summary>
    /// Replaces the selected field by deleting it and inserting a new one at the current selection;
    /// when exactly one field cannot be found, it does nothing.
    /// </summary>
    internal void UpdateCurrentField(string fieldName, string defaultText, string formula)
    {
      WinWordInterop.FormField selectedField = this._GetSelectedField();
      if (selectedField == null)
        return;
      selectedField.Delete();
      this.InsertField(fieldName, defaultText, formula);
    }

    /// <summary>
    /// Looks at fields in the selection, then in the first word of the selection; returns the field
    /// only when exactly one is found (index 1 is the first, Word collections being 1-based), and
    /// null for none, several or any error.
    /// </summary>
    internal WinWordInterop.FormField _GetSelectedField()
    {
      try
      {
        this._pdocv.GetDocument(out object documentObject);
        _Document document = documentObject as _Document;
        WinWordInterop.Selection selection = document.Application.Selection;
        WinWordInterop.FormFields formFields = selection.FormFields;
        int count = formFields.Count;
        if (count == 0)
        {
          formFields = selection.Words.First.FormFields;
          count = formFields.Count;
        }
        if (count > 1)
          return (WinWordInterop.FormField) null;
        return count == 0 ? (WinWordInterop.FormField) null : formFields.GetItem((object) 1);
      }
      catch
      {
          // ignored
      }
      return (WinWordInterop.FormField) null;
    }

    /// <summary>
    /// Returns null unless the selected field is a text input field; if reading the type throws,
    /// the wrapper built before the check is still returned.
    /// </summary>
    internal WinWord2007DocumentField GetSelectedField()
    {
      WinWord2007DocumentField selectedField = (WinWord2007DocumentField) null;
      try
      {
        WinWordInterop.FormField field = this._GetSelectedField();
        if (field == null)
          return (WinWord2007DocumentField) null;
        selectedField = new WinWord2007DocumentField(field);
        if (field.Type != WdFieldType.wdFieldFormTextInput)
          return (WinWord2007DocumentField) null;
      }
      catch
      {
          // ignored
      }
      return selectedField;
    }

    internal void InsertQRBarcodePlaceholderImage()
    {
      try
      {
        this._pdocv.GetDocument(out object documentObject);
        object shapes = (documentObject as _Document).Shapes;
        // The placeholder picture is an embedded resource of the entry assembly and is written to
        // a temporary png, because AddPicture takes a file path.
        Stream manifestResourceStream = Assembly.GetEntryAssembly().GetManifestResourceStream("garveLin.qr-barcode-platzhalter.png");
        byte[] imageBytes = new byte[manifestResourceStream.Length];
        manifestResourceStream.Read(imageBytes, 0, imageBytes.Length);
        using (TemporaryFile temporaryFile = TemporaryFile.CreateByExt("png"))
        {
          File.WriteAllBytes(temporaryFile.FileName, imageBytes);
          // Arguments are file, not linked, saved with the document, then left 465, top 705, width
          // 45 and height 45, so the picture is embedded and does not depend on the temporary
          // file.
          object shape = shapes.GetType().InvokeMember("AddPicture", BindingFlags.InvokeMethod | BindingFlags.Instance, (Binder) null, shapes, new object[8]{ temporaryFile.FileName, false, true, 465, 705, 45, 45, Type.Missing});
          object wrapFormat = shape.GetType().InvokeMember("WrapFormat", BindingFlags.GetProperty | BindingFlags.Instance, (Binder) null, shape, new object[0]);
          // Wrap type and relative vertical position are set late-bound to the value 3, and the
          // alternative text tags the shape as the barcode placeholder; any failure in this method
          // is ignored.
          wrapFormat.GetType().InvokeMember("Type", BindingFlags.SetProperty | BindingFlags.Instance, (Binder) null, wrapFormat, new object[1]{ 3 });
          shape.GetType().InvokeMember("RelativeVerticalPosition", BindingFlags.SetProperty | BindingFlags.Instance, (Binder) null, shape, new object[1]{ 3 });
          shape.GetType().InvokeMember("AlternativeText", BindingFlags.SetProperty | BindingFlags.Instance, (Binder) null, shape, new object[1]
          {
            (object) "DMSBarcode"
          });
        }
      }
        catch
        {
        }
    }

    /// <summary>
    /// Throws when no Word document is hosted.
    /// </summary>
    internal void Print(
      string strRealPrinterName,
      bool bDuplex,
      bool bColor,
      int lFirstPages)
    {
      if (!(this._poleobj is _Document poleobj))
        throw new MimevelException("WordHostingControl.Print failed because document=null");
      _Application application = poleobj.Application;
      // The printer is switched through the print setup dialog with DoNotSetAsSysDefault, so the
      // system default printer stays unchanged.
      if (application.ActivePrinter != strRealPrinterName)
      {
          dynamic dialog = application.Dialogs.Item(WdWordDialog.wdDialogFilePrintSetup);
          dialog.Printer = strRealPrinterName;
          dialog.DoNotSetAsSysDefault = true;
          dialog.Execute();
      }
      // Printing needs an active view, so one is activated first if missing.
      if (this._pdocv == null)
        this.IPActivateView();
      dynamic document = poleobj;
      // Prints in the foreground; lFirstPages of 1 sets the range value to 1 and From and To to
      // "1", and any other value, for example 2, prints all pages.
      document.PrintOut(false, false, lFirstPages == 1 ? (object) 1 : (object) WdPrintRange.wdPrintAllPages, Type.Missing, lFirstPages == 1 ? (object) "1" : Type.Missing, lFirstPages == 1 ? (object) "1" : Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing);
    }

    /// <summary>
    /// Throws when no Word document is hosted; otherwise exports the whole document to a random
    /// temporary .pdf, reads it into memory and deletes the file.
    /// </summary>
    internal byte[] CreatePdf()
    {
      if (!(this._poleobj is _Document poleobj))
        throw new MimevelException("WordHostingControl.CreatePdf failed because document=null");
      string tempFileName = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
      string pdfFileName = tempFileName + ".pdf";
      WdExportFormat ExportFormat = WdExportFormat.wdExportFormatPDF;
      bool OpenAfterExport = false;
      WdExportOptimizeFor OptimizeFor = WdExportOptimizeFor.wdExportOptimizeForPrint;
      WdExportRange Range = WdExportRange.wdExportAllDocument;
      int From = 1;
      int To = 1;
      WdExportItem Item = WdExportItem.wdExportDocumentContent;
      bool IncludeDocProps = false;
      bool KeepIRM = true;
      WdExportCreateBookmarks CreateBookmarks = WdExportCreateBookmarks.wdExportCreateWordBookmarks;
      bool DocStructureTags = true;
      bool BitmapMissingFonts = true;
      bool UseISO19005_1 = false;
      object Missing = Type.Missing;
      poleobj.ExportAsFixedFormat(pdfFileName, ExportFormat, OpenAfterExport, OptimizeFor, Range, From, To, Item, IncludeDocProps, KeepIRM, CreateBookmarks, DocStructureTags, BitmapMissingFonts, UseISO19005_1, ref Missing);
      byte[] pdfBytes = File.ReadAllBytes(pdfFileName);
      File.Delete(pdfFileName);
      return pdfBytes;
    }

    /// <summary>
    /// Returns a fixed ribbon definition with one custom tab, one group and one large button whose
    /// onAction names the callback, whatever RibbonID is.
    /// </summary>
    public string GetCustomUI(string RibbonID) => "<customUI xmlns=\"http://schemas.microsoft.com/office/2006/01/customui\" ><ribbon><tabs><tab id=\"CustomTab\" label=\"My Tab\"><group id=\"SampleGroup\" label=\"Sample Group\"><button id=\"Button\" label=\"Insert Company Name\" size=\"large\" onAction=\"InsertCompanyName\" /></group ></tab></tabs></ribbon></customUI>";
  }
}
