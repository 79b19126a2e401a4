/*
 * Receives the reply to the upload with id as one wrapped body element holding a long.
 */
namespace telviRio.Archiv;

[global::System.Diagnostics.DebuggerStepThroughAttribute()]
[global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
[global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
[global::System.ServiceModel.MessageContractAttribute(WrapperName="uploadWithIdResponse", WrapperNamespace="http://mw6.mimevel.de/axis/services/Archiv", IsWrapped=true)]
public class uploadWithIdResponse
{

    /// <summary>
    /// Defaults to 0 when not set, since long is a value type. The element name on the wire is
    /// taken from this field name.
    /// </summary>
    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=0)]
    public long uploadWithIdReturn;

    public uploadWithIdResponse()
    {
    }
    
    /// <summary>
    /// Sets the return value directly.
    /// </summary>
    public uploadWithIdResponse(long uploadWithIdReturn)
    {
        this.uploadWithIdReturn = uploadWithIdReturn;
    }
}
