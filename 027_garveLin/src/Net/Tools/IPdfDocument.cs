using System.Drawing;

namespace garveLin.Net.Tools;

public interface IPdfDocument
{

    int PageCount { get; }
    /// <summary>
    /// The array lists existing page numbers in the order they should appear in the result.
    /// </summary>
    void ReorganizePages(int[] originalPageNumbers);
    /// <summary>
    /// adds new pages to the PDF-Document by appending and importing pages from a PDF-file.
    /// </summary>
    /// <param name="pdf">byte-array containing the content of a valid PDF file</param>
    void AddPagesFromPdf(byte[] pdf);
    /// <summary>
    /// adds new pages to the PDF-Document by appending and importing selected pages from a PDF-file.
    /// </summary>
    /// <param name="pdf">byte-array containing the content of a valid PDF file</param>
    /// <param name="pageNumbers">page-numbers of the pages, which are to be imported</param>
    void AddPagesFromPdf(byte[] pdf, int[] pageNumbers);
    void AddNewPage(SizeF pageSize);

    /// <summary>
    /// Pages come in two kinds: importable pages are read-only, and writable pages take edits.
    /// </summary>
    ReadonlyImportablePdfPage GetImportablePdfPage(int pageNo);
    WritablePdfPage Page(int pageNo);
    /// <summary>
    /// This returns a page whose drawing goes under the existing content rather than over it.
    /// </summary>
    WritablePdfPage GetUnderContentWritablePage(int pageNo);

}
