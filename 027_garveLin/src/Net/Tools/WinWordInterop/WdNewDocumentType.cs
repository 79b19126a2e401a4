/*
 * New-document kinds, numbered 0 to 4 by declaration order.
 */
namespace garveLin.Net.Tools.WinWordInterop
{
    public enum WdNewDocumentType
    {
        wdNewBlankDocument,
        wdNewWebPage,
        wdNewEmailMessage,
        wdNewFrameset,
        wdNewXMLDocument
    }
}
