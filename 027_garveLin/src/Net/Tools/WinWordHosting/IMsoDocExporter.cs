/*
 * Declares an IUnknown exporter interface whose methods bind by vtable slot, so their order here
 * must not change. A document file is named with HrCreateDoc and configured through output
 * options. It is filled with pages from enhanced metafile handles, metadata strings and dates,
 * outline nodes and nested structure nodes, then closed with HrFinalize.
 */
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using FILETIME = System.Runtime.InteropServices.ComTypes.FILETIME;

namespace garveLin.Net.Tools.WinWordHosting
{
    /// <summary>
    /// MsoDocExporter interface
    /// Defined in msodocex.idl
    /// </summary>
    [ComVisible(true), Guid("000CDA00-0000-0000-C000-000000000046"),
        InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IMsoDocExporter
    {
        void HrCreateDoc(string wzDocExFile);
        void SetOutputOption(MSODOCEXOPTION docexoption, uint dwVal);
        void GetOutputOption(MSODOCEXOPTION docexoption, out uint pdwVal);
        void HrAddPageFromEmf(nint hemf);
        void HrAddDocumentMetadataString(MSODOCEXMETADATA metadataType, string pwchValue);
        void HrAddDocumentMetadataDate(MSODOCEXMETADATA metadataType, [In] ref FILETIME pftLocalTime);
        void HrSetDefaultLcid(uint lcid);
        void HrAddOutlineNode(int idNodeParent, [In] ref MSODOCEXOUTLINENODE pNode);
        /// <summary>
        /// The page-break array and its count travel as raw pointers, so the caller allocates and
        /// reads that memory; only the bool is marshaled.
        /// </summary>
        void HrGetPageBreaks(nint rgdytfPageBreaks, nint pcchPageBreaks, bool pfCanTrustLastBreakIsEndOfDocument);
        void HrSetPageHeightForPagination(float dytfPageHeight);
        void HrFinalize();
        void HrBeginStructNode(int idNodeParent, int iSortOrder, [In] ref MSODOCEXSTRUCTNODE pdesn, bool fNoEndNode);
        void HrEndStructNode();
        void EnableCancel(IMsoDocExCancel pdec);
        void SetDocExporterSite(nint pDocExporterSite);
    }
}
