/*
 * Receives the reply to the deferred upload with id as one wrapped body element holding a long.
 */
namespace telviRio.Archiv;

[global::System.Diagnostics.DebuggerStepThroughAttribute()]
[global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
[global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
[global::System.ServiceModel.MessageContractAttribute(WrapperName="uploadDeferredWithIdResponse", WrapperNamespace="http://mw6.mimevel.de/axis/services/Archiv", IsWrapped=true)]
public class uploadDeferredWithIdResponse
{

    /// <summary>
    /// A value type, so it reads as 0 if never set; deserialization fills it from the reply element
    /// of this name.
    /// </summary>
    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=0)]
    public long uploadDeferredWithIdReturn;

    public uploadDeferredWithIdResponse()
    {
    }
    
    /// <summary>
    /// Sets the single return value directly.
    /// </summary>
    public uploadDeferredWithIdResponse(long uploadDeferredWithIdReturn)
    {
        this.uploadDeferredWithIdReturn = uploadDeferredWithIdReturn;
    }
}
