/*
 * Carries the arguments of a delete call as a wrapped message. The five public fields become child
 * elements of one deleteDocument wrapper element, in their Order sequence.
 */
namespace telviRio.Archiv;

[global::System.Diagnostics.DebuggerStepThroughAttribute()]
[global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
[global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
[global::System.ServiceModel.MessageContractAttribute(WrapperName="deleteDocument", WrapperNamespace="http://archiv.soap.mimevel.com", IsWrapped=true)]
public class deleteDocumentRequest
{

    /// <summary>
    /// Namespace is empty, so each body element is written unqualified. Order fixes the element's
    /// position, so renumbering changes the wire layout.
    /// </summary>
    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=0)]
    public string soapUser;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=1)]
    public string deviantUser;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=2)]
    public string pass;

    /// <summary>
    /// A value type, so an unset documentId goes out as 0 rather than being omitted.
    /// </summary>
    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=3)]
    public long documentId;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=4)]
    public string recipient;

    public deleteDocumentRequest()
    {
    }
    
    /// <summary>
    /// Parameters follow the Order values. The four strings share a type, so swapping two of them
    /// compiles and sends the wrong values.
    /// </summary>
    public deleteDocumentRequest(string soapUser, string deviantUser, string pass, long documentId, string recipient)
    {
        this.soapUser = soapUser;
        this.deviantUser = deviantUser;
        this.pass = pass;
        this.documentId = documentId;
        this.recipient = recipient;
    }
}
