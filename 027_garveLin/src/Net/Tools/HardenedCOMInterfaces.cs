/*
 * Mirrors the native COM interfaces and structures a .NET host uses to embed OLE document objects
 * in place. These cover a message filter for reentrant calls, document and view control, in-place
 * site, frame and object contracts, command routing and enumerators. Each ComImport interface is
 * matched to its native counterpart by its Guid. Because each derives from IUnknown only, its
 * methods bind to vtable slots in declaration order, so inherited IOleWindow methods are repeated
 * first and no method may be reordered, added or removed. PreserveSig methods return the raw
 * HRESULT; the others throw on failure.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Windows.Forms;

using WIN32Interfaces;

namespace garveLin.Net.Tools
{
    namespace COM
    {
        /// <summary>
        /// COM calls into a registered filter while the apartment waits or receives calls.
        /// HandleInComingCall answers with a SERVERCALL code, RetryRejectedCall with -1 to cancel
        /// or a retry delay in milliseconds, and MessagePending with a PENDINGMSG code.
        /// </summary>
        [ComImport,
         ComConversionLoss,
         Guid("00000016-0000-0000-C000-000000000046"),
         InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
        public interface IMessageFilter
        {
            [MethodImpl(MethodImplOptions.InternalCall),
            PreserveSig]

            int HandleInComingCall([In] uint dwCallType,
             [In] IntPtr htaskCaller,
             [In] uint dwTickCount,
             [In, MarshalAs(UnmanagedType.LPArray)] INTERFACEINFO[] lpInterfaceInfo);
            [MethodImpl(MethodImplOptions.InternalCall),
            PreserveSig]

            int RetryRejectedCall([In] IntPtr htaskCallee,
             [In] uint dwTickCount,
             [In] uint dwRejectType);


            [MethodImpl(MethodImplOptions.InternalCall),
            PreserveSig]
            int MessagePending([In] IntPtr htaskCallee,
             [In] uint dwTickCount,
             [In] uint dwPendingType);

        }

        /// <summary>
        /// Describes the call being filtered: the target object, the interface id and the number of
        /// the method being invoked on it.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack=4)]
        public struct INTERFACEINFO
        {
            [MarshalAs(UnmanagedType.IUnknown)]
            public object punk;
            public Guid iid;
            public ushort wMethod;
        }


    }

    namespace COMInterfaces
    {
        #region IOLEDocument stuff

        /// <summary>
        /// OLECMDERR values are the HRESULTs an IOleCommandTarget returns for unsupported commands,
        /// missing help or unknown groups; MSOCMDERR_E_UNKNOWNGROUP shares the OLECMDERR value, and
        /// MSOCMDEXECOPT_SHOWHELP is passed as nCmdexecopt.
        /// </summary>
        public enum Constants
        {
            OLECMDERR_E_NOTSUPPORTED = (-2147221248),
            OLECMDERR_E_NOHELP = (-2147221246),
            OLECMDERR_E_UNKNOWNGROUP = (-2147221244),

            MSOCMDERR_E_UNKNOWNGROUP = (-2147221244),
            MSOCMDTEXTF_NONE = 0,
            MSOCMDEXECOPT_SHOWHELP = 3,
        }

        /// <summary>
        /// Splits a 64-bit count of 100-nanosecond intervals since 1601 into halves; for example
        /// High 1 and Low 0 combine as ((ulong)1 &lt;&lt; 32) | 0 = 4294967296 intervals.
        /// </summary>
        [ComVisible(true)]
        [StructLayout(LayoutKind.Sequential)]
        [ComConversionLoss]
        public struct FILETIME
        {
            public uint DateTimeLow;
            public uint DateTimeHigh;
        }


        [ComImport,
        Guid("b722bcca-4e68-101b-a2bc-00aa00404770"),
        InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
        interface IContinueCallback
        {
            void FContinue();
            void FContinuePrinting(int nCntPrinted, int nCurPage, string pwszPrintStatus);
        }

        [ComImport,
         InterfaceType(ComInterfaceType.InterfaceIsIUnknown),
         Guid("00000104-0000-0000-C000-000000000046")]
        public interface IEnumOLEVERB
        {
            void Clone(out IEnumOLEVERB ppEnum);
            /// <summary>
            /// Fills at most celt entries of a caller-supplied array, which must be at least that
            /// long, and reports in pceltFetched how many were actually filled.
            /// </summary>
            int Next(uint celt, OLEVERB[] rgelt, out uint pceltFetched);
            int Reset();
            int Skip(uint celt);
        }

        [ComImport,
         Guid("B722BCC8-4E68-101B-A2BC-00AA00404770"),
         InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
        public interface IEnumOleDocumentViews
        {
            void Clone(out IEnumOleDocumentViews ppEnum);

            int Next(uint cViews, IOleDocumentView[] rgpView, out uint pcFetched);

            int Reset();

            int Skip(uint cViews);
        }


        [ComImport]
        [Guid("B722BCCB-4E68-101B-A2BC-00AA00404770")]
        [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]

        public interface IOleCommandTarget
        {
            /// <summary>
            /// pGuidCmdGroup points to the command-group Guid, with IntPtr.Zero selecting the
            /// standard group; SizeParamIndex = 1 ties the length of prgCmds to cCmds, and In, Out
            /// copies the status flags back into the array.
            /// </summary>
            [PreserveSig]
            int QueryStatus(IntPtr pGuidCmdGroup, uint cCmds, [MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 1), In, Out] OLECMD[] prgCmds, IntPtr pCmdText);
            /// <summary>
            /// pvaIn and pvaOut are raw VARIANT pointers that may be IntPtr.Zero; the result is
            /// S_OK or an OLECMDERR code from Constants.
            /// </summary>
            [PreserveSig]
            int Exec(IntPtr pguidCmdGroup, uint nCmdID, uint nCmdexecopt, IntPtr pvaIn, IntPtr pvaOut);

        }


        [ComImport,
        InterfaceType(ComInterfaceType.InterfaceIsIUnknown),
        Guid("0000011B-0000-0000-C000-000000000046")]
        public interface IOleContainer
        {
            void ParseDisplayName(
                  System.Runtime.InteropServices.ComTypes.IBindCtx pbc,
                  string pszDisplayName,
                  out uint pchEaten,
                  out System.Runtime.InteropServices.ComTypes.IMoniker ppmkOut);

            void EnumObjects(
                uint grfFlags, out IEnumUnknown ppEnum);

            void LockContainer(int fLock);

        }

        [ComImport,
        Guid("b722bcc5-4e68-101b-a2bc-00aa00404770"),
        InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
        public interface IOleDocument
        {
            /// <summary>
            /// pstm may carry saved view state to restore into the new view, and dwReserved is
            /// passed as zero.
            /// </summary>
            void CreateView(IOleInPlaceSite pIPSite, System.Runtime.InteropServices.ComTypes.IStream pstm, uint dwReserved, out IOleDocumentView ppView);




            void GetDocMiscStatus(out uint pdwStatus);

            /// <summary>
            /// A document with a single view may return that view in ppView instead of an
            /// enumerator.
            /// </summary>
            void EnumViews(out IEnumOleDocumentViews ppEnum, out IOleDocumentView ppView);

        }

        [ComImport,
        Guid("B722BCC7-4E68-101B-A2BC-00AA00404770"),
        InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
        public interface IOleDocumentSite
        {
            /// <summary>
            /// The document calls this on its site to have a view activated; null asks the site to
            /// create the views it needs.
            /// </summary>
            void ActivateMe(IOleDocumentView pViewToActivate);

        }

        /// <summary>
        /// Under the document-object protocol a view gets its site through SetInPlaceSite, is sized
        /// with SetRect, then shown and UI-activated. It is torn down in reverse order, ending with
        /// CloseView(0) and a null site.
        /// </summary>
        [ComImport,
        Guid("B722BCC6-4E68-101B-A2BC-00AA00404770"),
        InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
        public interface IOleDocumentView
        {
            void SetInPlaceSite(IOleInPlaceSite pIPSite);
            void GetInPlaceSite(out IOleInPlaceSite ppIPSite);
            void GetDocument([MarshalAs(UnmanagedType.IDispatch)] out object ppunk);
            void SetRect(ref RECT prcView);
            void GetRect(ref RECT prcView);
            void SetRectComplex(ref RECT prcView, ref RECT prcHScroll, ref RECT prcVScroll, ref RECT prcSizeBox);
            void Show(int fShow);
            void UIActivate([MarshalAs(UnmanagedType.Bool)] bool fUIActivate);
            void Open();
            void CloseView(uint dwReserved);
            void SaveViewState(System.Runtime.InteropServices.ComTypes.IStream pstm);
            void ApplyViewState(System.Runtime.InteropServices.ComTypes.IStream pstm);
            void Clone(IOleInPlaceSite pIPSiteNew, out IOleDocumentView ppViewNew);
        }



        #endregion


        #region IOleInPlaceSite stuff
        [ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown),
        Guid("00000117-0000-0000-C000-000000000046")]
        public interface IOleInPlaceActiveObject
        {
            void GetWindow(out IntPtr phwnd);

            [PreserveSig]
            int ContextSensitiveHelp(int fEnterMode);
            int TranslateAccelerator(ref MSG lpmsg);
            void OnFrameWindowActivate(int fActivate);
            void OnDocWindowActivate(int fActivate);
            void ResizeBorder(ref RECT prcBorder, IOleInPlaceUIWindow pUIWindow, int fFrameWindow);
            void EnableModeless(int fEnable);
        }


        [ComImport,
        InterfaceType(ComInterfaceType.InterfaceIsIUnknown),
        Guid("00000113-0000-0000-C000-000000000046")]
        public interface IOleInPlaceObject
        {
            void GetWindow(out IntPtr phwnd);
            [PreserveSig]
            int ContextSensitiveHelp(int fEnterMode);
            void InPlaceDeactivate();
            void UIDeactivate();
            /// <summary>
            /// lprcPosRect is where the object is placed and lprcClipRect is its visible part, both
            /// in the container window's client coordinates.
            /// </summary>
            void SetObjectRects(ref RECT lprcPosRect, ref RECT lprcClipRect);
            void ReactivateAndUndo();
        }
        /// <summary>
        /// Lets the object negotiate toolbar border space and merge its menus into the container's
        /// shared menu; InsertMenus fills lpMenuWidths with the container's group counts.
        /// </summary>
        [ComImport,
        InterfaceType(ComInterfaceType.InterfaceIsIUnknown),
        ComConversionLoss,
        Guid("00000116-0000-0000-C000-000000000046")]
        public interface IOleInPlaceFrame
        {
            void GetWindow(out IntPtr phwnd);
            [PreserveSig]
            int ContextSensitiveHelp(int fEnterMode);
            void GetBorder(ref RECT lprectBorder);
            void RequestBorderSpace([In] ref RECT pborderwidths);
            void SetBorderSpace([In] ref RECT pborderwidths);
            void SetActiveObject([In, MarshalAs(UnmanagedType.Interface)]
             object activatedObject,
             string pszObjName);
            void InsertMenus(IntPtr hmenuShared,
             ref OLEMENUGROUPWIDTHS lpMenuWidths);
            void SetMenu(IntPtr hmenuShared, IntPtr HOLEMENU,
            IntPtr hwndActiveObject);
            void RemoveMenus(IntPtr hmenuShared);
            void SetStatusText(string pszStatusText);
            void EnableModeless(int fEnable);
            int TranslateAccelerator(ref MSG lpmsg, ushort wID);
        }
        #endregion
        /// <summary>
        /// ComVisible lets a managed class implement this site and hand it to CreateView or
        /// SetInPlaceSite, after which the object calls back into it.
        /// </summary>
        [ComImport,
        InterfaceType(ComInterfaceType.InterfaceIsIUnknown),
        ComVisible(true),
        Guid("00000119-0000-0000-C000-000000000046")]
        public interface IOleInPlaceSite
        {
            void GetWindow(out IntPtr phwnd);
            [PreserveSig]
            int ContextSensitiveHelp(int fEnterMode);
            void CanInPlaceActivate();
            void OnInPlaceActivate();
            void OnUIActivate();
            /// <summary>
            /// The site returns its frame, an optional document window, the object's position and
            /// clip rectangles, and the frame's accelerator info.
            /// </summary>
            void GetWindowContext(out IOleInPlaceFrame ppFrame,
              out IOleInPlaceUIWindow ppDoc,
              out RECT lprcPosRect,
              out RECT lprcClipRect,
              out OLEINPLACEFRAMEINFO lpFrameInfo);
            void Scroll(SIZE scrollExtant);
            void OnUIDeactivate(int fUndoable);
            void OnInPlaceDeactivate();
            void DiscardUndoState();
            void DeactivateAndUndo();
            [PreserveSig]
            int OnPosRectChange(ref RECT lprcPosRect);
        }


        [ComImport,
        Guid("00000100-0000-0000-C000-000000000046"),
        InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
        public interface IEnumUnknown
        {
            void Clone(out IEnumUnknown ppEnum);

            int Next(uint celt,
            object[] rgelt, out uint pceltFetched);

            int Reset();

            int Skip(uint celt);
        }


    }
}
