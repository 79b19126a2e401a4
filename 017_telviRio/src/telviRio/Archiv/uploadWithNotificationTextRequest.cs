/*
 * Packs an immediate upload with notification texts into thirteen ordered body elements. The
 * layout matches the upload with id, except that the third field is named recipient. Its response
 * declares no body members, so the call returns no value.
 */
namespace telviRio.Archiv;

[global::System.Diagnostics.DebuggerStepThroughAttribute()]
[global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
[global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
[global::System.ServiceModel.MessageContractAttribute(WrapperName="uploadWithNotificationText", WrapperNamespace="http://archiv.soap.mimevel.com", IsWrapped=true)]
public class uploadWithNotificationTextRequest
{

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=0)]
    public string sender;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=1)]
    public string pass;

    /// <summary>
    /// Named recipient, not recipients. Element names come from field names, so renaming it changes
    /// the message.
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
    /// Non-nullable; an unset expiration is sent as DateTime.MinValue.
    /// </summary>
    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=6)]
    public System.DateTime expiration;

    /// <summary>
    /// base64Binary encoding, so every three bytes become four characters.
    /// </summary>
    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=7)]
    [global::System.Xml.Serialization.SoapElementAttribute(DataType="base64Binary")]
    public byte[] document;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=8)]
    public string emailSubject;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=9)]
    public string emailBody;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=10)]
    public string smsText;

    /// <summary>
    /// Defaults to false, like sendSMS.
    /// </summary>
    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=11)]
    public bool sendEmail;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=12)]
    public bool sendSMS;

    public uploadWithNotificationTextRequest()
    {
    }
    
    /// <summary>
    /// Assigns parameters in Order sequence; adjacent same-typed strings can be swapped without a
    /// compile error.
    /// </summary>
    public uploadWithNotificationTextRequest(string sender, string pass, string recipient, string mime, string docName, string docDescription, System.DateTime expiration, byte[] document, string emailSubject, string emailBody, string smsText, bool sendEmail, bool sendSMS)
    {
        this.sender = sender;
        this.pass = pass;
        this.recipient = recipient;
        this.mime = mime;
        this.docName = docName;
        this.docDescription = docDescription;
        this.expiration = expiration;
        this.document = document;
        this.emailSubject = emailSubject;
        this.emailBody = emailBody;
        this.smsText = smsText;
        this.sendEmail = sendEmail;
        this.sendSMS = sendSMS;
    }
}
