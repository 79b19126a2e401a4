/*
 * Packs a deferred upload with notification texts into one wrapped message of fourteen ordered
 * body elements. The layout matches the deferred upload with id, except that the third element is
 * named recipient. Its response declares no body members, so this call returns no value.
 */
namespace telviRio.Archiv;

[global::System.Diagnostics.DebuggerStepThroughAttribute()]
[global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
[global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
[global::System.ServiceModel.MessageContractAttribute(WrapperName="uploadDeferredWithNotificationText", WrapperNamespace="http://archiv.soap.mimevel.com", IsWrapped=true)]
public class uploadDeferredWithNotificationTextRequest
{

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=0)]
    public string sender;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=1)]
    public string pass;

    /// <summary>
    /// Named recipient here, while the deferred upload with id uses recipients. The element name on
    /// the wire follows the field name, so the two are not interchangeable.
    /// </summary>
    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=2)]
    public string recipient;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=3)]
    public string mime;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=4)]
    public string docName;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=5)]
    public string docDescription;

    /// <summary>
    /// expiration and delivery are non-nullable DateTime values; an unset one is sent as
    /// DateTime.MinValue.
    /// </summary>
    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=6)]
    public System.DateTime expiration;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=7)]
    public System.DateTime delivery;

    /// <summary>
    /// Written as base64 text, so the encoded element is about four thirds the size of the raw
    /// bytes. For example, 300 bytes become 400 characters.
    /// </summary>
    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=8)]
    [global::System.Xml.Serialization.SoapElementAttribute(DataType="base64Binary")]
    public byte[] document;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=9)]
    public string emailSubject;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=10)]
    public string emailBody;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=11)]
    public string smsText;

    /// <summary>
    /// Defaults to false, like sendSMS. The flags travel alongside the texts, and this class does
    /// not clear a text when its flag is false.
    /// </summary>
    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=12)]
    public bool sendEmail;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=13)]
    public bool sendSMS;

    public uploadDeferredWithNotificationTextRequest()
    {
    }
    
    /// <summary>
    /// Fourteen parameters are matched by position to the Order values. expiration and delivery
    /// share a type, as do the many string arguments, so the compiler does not catch an argument
    /// mix-up.
    /// </summary>
    public uploadDeferredWithNotificationTextRequest(string sender, string pass, string recipient, string mime, string docName, string docDescription, System.DateTime expiration, System.DateTime delivery, byte[] document, string emailSubject, string emailBody, string smsText, bool sendEmail, bool sendSMS)
    {
        this.sender = sender;
        this.pass = pass;
        this.recipient = recipient;
        this.mime = mime;
        this.docName = docName;
        this.docDescription = docDescription;
        this.expiration = expiration;
        this.delivery = delivery;
        this.document = document;
        this.emailSubject = emailSubject;
        this.emailBody = emailBody;
        this.smsText = smsText;
        this.sendEmail = sendEmail;
        this.sendSMS = sendSMS;
    }
}
