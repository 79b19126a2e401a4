/*
 * Receives the reply to the extended upload as one wrapped body element holding a long.
 */
namespace telviRio.Archiv;

[global::System.Diagnostics.DebuggerStepThroughAttribute()]
[global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
[global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
[global::System.ServiceModel.MessageContractAttribute(WrapperName="uploadExResponse", WrapperNamespace="http://mw6.mimevel.de/axis/services/Archiv", IsWrapped=true)]
public class uploadExResponse
{

    /// <summary>
    /// Reads as 0 when the field was never set, since long is a value type.
    /// </summary>
    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=0)]
    public long uploadExReturn;

    public uploadExResponse()
    {
    }
    
    /// <summary>
    /// Sets the single return value directly.
    /// </summary>
    public uploadExResponse(long uploadExReturn)
    {
        this.uploadExReturn = uploadExReturn;
    }
}
