/*
 * Lists file save formats with explicit values, several written in hex and some shared by two
 * names.
 */
namespace garveLin.Net.Tools.WinWordInterop
{
    public enum WdSaveFormat
    {
        /// <summary>
        /// wdFormatDocument and wdFormatDocument97 are both 0, the two template names share 1, and
        /// the encoded and Unicode text names share 7; Enum.ToString yields one name per value, and
        /// a switch cannot case both.
        /// </summary>
        wdFormatDocument = 0,
        wdFormatDocument97 = 0,
        /// <summary>
        /// 0x10 is 16; the later hex values 0x13, 0x15, 0x16 and 0x17 are 19, 21, 22 and 23.
        /// </summary>
        wdFormatDocumentDefault = 0x10,
        wdFormatDOSText = 4,
        wdFormatDOSTextLineBreaks = 5,
        wdFormatEncodedText = 7,
        wdFormatFilteredHTML = 10,
        wdFormatFlatXML = 0x13,
        wdFormatFlatXMLMacroEnabled = 20,
        wdFormatFlatXMLTemplate = 0x15,
        wdFormatFlatXMLTemplateMacroEnabled = 0x16,
        wdFormatHTML = 8,
        wdFormatOpenDocumentText = 0x17,
        wdFormatPDF = 17,
        wdFormatRTF = 6,
        wdFormatTemplate = 1,
        wdFormatTemplate97 = 1,
        wdFormatText = 2,
        wdFormatTextLineBreaks = 3,
        wdFormatUnicodeText = 7,
        wdFormatWebArchive = 9,
        wdFormatXML = 11,
        wdFormatXMLDocument = 12,
        wdFormatXMLDocumentMacroEnabled = 13,
        wdFormatXMLTemplate = 14,
        wdFormatXMLTemplateMacroEnabled = 15,
        wdFormatXPS = 18
    }
}
