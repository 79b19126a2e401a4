/*
 * Packs an upload that names both an expiration and a delivery time into one wrapped message of
 * fourteen ordered body elements. The content travels as a byte array encoded as base64Binary,
 * followed by the email and SMS texts and two boolean flags. The matching response returns a long.
 */
namespace telviRio.Archiv;

[global::System.Diagnostics.DebuggerStepThroughAttribute()]
[global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
[global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
[global::System.ServiceModel.MessageContractAttribute(WrapperName="uploadDeferredWithId", WrapperNamespace="http://archiv.soap.mimevel.com", IsWrapped=true)]
public class uploadDeferredWithIdRequest
{

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=0)]
    public string sender;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=1)]
    public string pass;

    /// <summary>
    /// Recipients are passed as a single string, unlike the string array used by the uploadEx
    /// request. This class defines no separator for several recipients.
    /// </summary>
    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=2)]
    public string recipients;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=3)]
    public string mime;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=4)]
    public string docName;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=5)]
    public string docDescription;

    /// <summary>
    /// Both DateTime fields are non-nullable, so an unset value is serialized as DateTime.MinValue
    /// instead of being omitted.
    /// </summary>
    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=6)]
    public System.DateTime expiration;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=7)]
    public System.DateTime delivery;

    /// <summary>
    /// DataType base64Binary tells the SOAP serializer to write these bytes as base64 text. For
    /// example, the three bytes 0x01 0x02 0x03 become the four characters AQID.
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
    /// Both flags default to false, so they go out as false unless set. emailSubject, emailBody and
    /// smsText are sent whatever the flags are.
    /// </summary>
    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=12)]
    public bool sendEmail;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=13)]
    public bool sendSMS;

    public uploadDeferredWithIdRequest()
    {
    }
    
    /// <summary>
    /// Parameters follow the Order values exactly. expiration comes before delivery and both are
    /// DateTime, so swapping them compiles unnoticed.
    /// </summary>
    public uploadDeferredWithIdRequest(string sender, string pass, string recipients, string mime, string docName, string docDescription, System.DateTime expiration, System.DateTime delivery, byte[] document, string emailSubject, string emailBody, string smsText, bool sendEmail, bool sendSMS)
    {
        this.sender = sender;
        this.pass = pass;
        this.recipients = recipients;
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
