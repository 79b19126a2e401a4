/*
 * Option identifiers for SetOutputOption and GetOutputOption, numbered by position from zero:
 * msodocexMetaOptionIntent is 0 and msodocexOptionPdfAlwaysExportTextAsGlyphs is 13. Inserting or
 * reordering members changes the integers the exporter receives.
 */
namespace garveLin.Net.Tools.WinWordHosting
{
    public enum MSODOCEXOPTION
    {
        msodocexMetaOptionIntent = 0,
        msodocexOptionTargetDPIColor,
        msodocexOptionThresholdDPIColor,
        msodocexOptionTargetDPIOneBit,
        msodocexOptionThresholdDPIOneBit,
        msodocexOptionJPEGCompressionRate,
        msodocexOptionEmbedFonts,
        msodocexOptionSubsetFonts,
        msodocexOptionOutlineMissingFonts,
        msodocexOptionRestrictToPDFv1pt4,
        msodocexOptionEmbedSafeFonts,
        msodocexOptionSet,
        msodocexOptionPdfAFullConformance,
        msodocexOptionPdfAlwaysExportTextAsGlyphs,
    }
}
