/*
 * Structure node kinds stored in MSODOCEXSTRUCTNODE and passed to HrBeginStructNode. Nil is -1 and
 * Para 0, and each later member is one more than the one before it, so Diagram is 35 and Max 36.
 */
namespace garveLin.Net.Tools.WinWordHosting
{
    // ReSharper disable InconsistentNaming
    // ReSharper disable IdentifierTypo
    
    public enum MSODOCEXSTRUCTTYPE
    {
        /// <summary>
        /// Nil sits below zero, so it never takes the value of a real kind.
        /// </summary>
        msodocexStructTypeNil = -1,
        /// <summary>
        /// Para is pinned to 0; every later value follows from position, so reordering or inserting
        /// members changes the integers sent to the exporter.
        /// </summary>
        msodocexStructTypePara = 0,
        msodocexStructTypeFigure,
        msodocexStructTypeArticle,
        msodocexStructTypeHeading,
        msodocexStructTypeTable,
        msodocexStructTypeTR,
        msodocexStructTypeTD,
        msodocexStructTypeTH,
        msodocexStructTypeList,
        msodocexStructTypeListItem,
        msodocexStructTypeListBody,
        msodocexStructTypeDocument,
        msodocexStructTypePage,
        msodocexStructTypeTOC,
        msodocexStructTypeTOCI,
        msodocexStructTypeExtLink,
        msodocexStructTypeIntLink,
        msodocexStructTypeFootnote,
        msodocexStructTypeEndnote,
        msodocexStructTypeTextbox,
        msodocexStructTypeHeader,
        msodocexStructTypeFooter,
        msodocexStructTypeInlineShape,
        msodocexStructTypeAnnotation,
        msodocexStructTypeSpanBlock,
        msodocexStructTypeLinkObjR,
        msodocexStructTypeArtifact,
        msodocexStructTypeSpan,
        msodocexStructTypeWorkbook,
        msodocexStructTypeWorksheet,
        msodocexStructTypeMacrosheet,
        msodocexStructTypeChartsheet,
        msodocexStructTypeDialogsheet,
        msodocexStructTypeSlide,
        msodocexStructTypeChart,
        msodocexStructTypeDiagram,
        /// <summary>
        /// Max is one past the last real kind, so it equals the count from Para to Diagram; members
        /// added after it break that count.
        /// </summary>
        msodocexStructTypeMax
    }
}
