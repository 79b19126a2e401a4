/*
 * Packs the basic upload into one wrapped message of eight ordered body elements: sender, pass,
 * one recipient, the MIME type, name, description, expiration and the document bytes. It has no
 * delivery time and no notification fields, and its response declares no body members.
 */
namespace telviRio.Archiv;

[global::System.Diagnostics.DebuggerStepThroughAttribute()]
[global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
[global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
[global::System.ServiceModel.MessageContractAttribute(WrapperName="upload", WrapperNamespace="http://archiv.soap.mimevel.com", IsWrapped=true)]
public class uploadRequest
{

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=0)]
    public string sender;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=1)]
    public string pass;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=2)]
    public string recipient;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=3)]
    public string mime;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=4)]
    public string docName;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=5)]
    public string docDescription;

    /// <summary>
    /// Non-nullable, so an unset expiration is sent as DateTime.MinValue.
    /// </summary>
    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=6)]
    public System.DateTime expiration;

    /// <summary>
    /// The last body element, written as base64 text.
    /// </summary>
    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=7)]
    [global::System.Xml.Serialization.SoapElementAttribute(DataType="base64Binary")]
    public byte[] document;

    public uploadRequest()
    {
    }
    
    /// <summary>
    /// Parameters match the Order values. mime, docName and docDescription are adjacent strings, so
    /// swapping them still compiles.
    /// </summary>
    public uploadRequest(string sender, string pass, string recipient, string mime, string docName, string docDescription, System.DateTime expiration, byte[] document)
    {
        this.sender = sender;
        this.pass = pass;
        this.recipient = recipient;
        this.mime = mime;
        this.docName = docName;
        this.docDescription = docDescription;
        this.expiration = expiration;
        this.document = document;
    }
}
