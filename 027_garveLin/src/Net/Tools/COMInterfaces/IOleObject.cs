/*
 * Declares the OLE interface a container uses to drive an embedded object. It gives the object a
 * client site, host names and monikers, activates it through DoVerb, sizes it with SIZEL extents,
 * and registers advise sinks. Because the interface is bound by vtable slot, the methods must stay
 * in this declaration order. Methods declared void turn a failing HRESULT into an exception.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using WIN32Interfaces;

namespace garveLin.Net.Tools.COMInterfaces
{
    // ReSharper disable InconsistentNaming
    // ReSharper disable MemberCanBePrivate.Global

    [ComConversionLoss]
    [Guid("00000112-0000-0000-C000-000000000046")]
    [ComImport]
    [InterfaceType(1)]
    public interface IOleObject
    {
        void SetClientSite(IOleClientSite pClientSite);

        void GetClientSite(out IOleClientSite ppClientSite);

        void SetHostNames(string szContainerApp, string szContainerObj);

        void Close(uint dwSaveOption);

        void SetMoniker(uint dwWhichMoniker, IMoniker pmk);

        void GetMoniker(uint dwAssign, uint dwWhichMoniker, out IMoniker ppmk);

        int InitFromData(IDataObject pDataObject, int fCreation, uint dwReserved);

        void GetClipboardData(uint dwReserved, out IDataObject ppDataObject);

        int DoVerb(int iVerb, MSG[] lpmsg, IOleClientSite pActiveSite, int lindex, IntPtr hWndParent, ref RECT lprcPosRect);

        int EnumVerbs(out IEnumOLEVERB ppEnumOleVerb);

        int Update();

        int IsUpToDate();

        void GetUserClassID(out Guid pClsid);


        /// <summary>
        /// The user-type text crosses as a raw IntPtr, so no string marshaling happens here and the
        /// caller deals with that memory.
        /// </summary>
        int GetUserType(uint dwFormOfType, IntPtr pszUserType);

        void SetExtent(uint dwDrawAspect, ref SIZEL pSizel);

        void GetExtent(uint dwDrawAspect, ref SIZEL pSizel);

        /// <summary>
        /// The uint written to pdwConnection is the token Unadvise takes later; keep it while the
        /// sink should stay registered.
        /// </summary>
        void Advise(IAdviseSink pAdvSink, out uint pdwConnection);

        void Unadvise(uint dwConnection);

        void EnumAdvise(out IEnumSTATDATA ppenumAdvise);

        int GetMiscStatus(uint dwAspect, out uint pdwStatus);

        void SetColorScheme(ref LOGPALETTE pLogpal);
    }

    // ReSharper restore MemberCanBePrivate.Global
    // ReSharper restore InconsistentNaming
}
