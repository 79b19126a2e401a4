/*
 * Packs an immediate upload with notification options into one wrapped message of thirteen ordered
 * body elements. It matches the deferred upload with id minus the delivery time, so the document
 * moves up to Order 7 and every later element shifts by one. The response returns a long.
 */
namespace telviRio.Archiv;

[global::System.Diagnostics.DebuggerStepThroughAttribute()]
[global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
[global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
[global::System.ServiceModel.MessageContractAttribute(WrapperName="uploadWithId", WrapperNamespace="http://archiv.soap.mimevel.com", IsWrapped=true)]
public class uploadWithIdRequest
{

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=0)]
    public string sender;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=1)]
    public string pass;

    /// <summary>
    /// One string holding the recipients, not an array.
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
    /// Non-nullable; an unset expiration is sent as DateTime.MinValue.
    /// </summary>
    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=6)]
    public System.DateTime expiration;

    /// <summary>
    /// Order 7 here versus 8 in the deferred form. Copying fields between the two classes must keep
    /// each class's own numbering.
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
    /// Both booleans default to false. The three text fields are sent whether or not the flags are
    /// set.
    /// </summary>
    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=11)]
    public bool sendEmail;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=12)]
    public bool sendSMS;

    public uploadWithIdRequest()
    {
    }
    
    /// <summary>
    /// Thirteen parameters in Order sequence; neighbouring strings can be swapped without a compile
    /// error.
    /// </summary>
    public uploadWithIdRequest(string sender, string pass, string recipients, string mime, string docName, string docDescription, System.DateTime expiration, byte[] document, string emailSubject, string emailBody, string smsText, bool sendEmail, bool sendSMS)
    {
        this.sender = sender;
        this.pass = pass;
        this.recipients = recipients;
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
