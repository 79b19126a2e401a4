/*
 * Receives the list reply as a single wrapped body element holding an array of ArchiveDocumentInfo
 * entries.
 */
namespace telviRio.Archiv;

[global::System.Diagnostics.DebuggerStepThroughAttribute()]
[global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
[global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
[global::System.ServiceModel.MessageContractAttribute(WrapperName="getUploadedDocumentListResponse", WrapperNamespace="http://mw6.mimevel.de/axis/services/Archiv", IsWrapped=true)]
public class getUploadedDocumentListResponse
{

    /// <summary>
    /// This is the only body member. It starts as null and stays so unless set, so callers should
    /// handle null as well as an empty array.
    /// </summary>
    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=0)]
    public ArchiveDocumentInfo[] getUploadedDocumentListReturn;

    public getUploadedDocumentListResponse()
    {
    }
    
    /// <summary>
    /// Stores the caller's array reference itself, so later changes to that array are visible
    /// through this field.
    /// </summary>
    public getUploadedDocumentListResponse(ArchiveDocumentInfo[] getUploadedDocumentListReturn)
    {
        this.getUploadedDocumentListReturn = getUploadedDocumentListReturn;
    }
}
