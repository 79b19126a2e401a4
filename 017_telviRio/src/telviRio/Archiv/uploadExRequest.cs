/*
 * Packs the extended upload into one wrapped message of sixteen ordered body elements. Compared
 * with the other upload requests, it sends recipients as a string array and adds deviantOwner,
 * emailFrom and a separate MIME type for the email body. It replaces the sendEmail and sendSMS
 * booleans with a single int, uploadFlags. The content bytes are base64 encoded, and the reply
 * returns a long.
 */
using System.Xml.Serialization;

namespace telviRio.Archiv;

[global::System.Diagnostics.DebuggerStepThroughAttribute()]
[global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
[global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
[global::System.ServiceModel.MessageContractAttribute(WrapperName="uploadEx", WrapperNamespace="http://archiv.soap.mimevel.com", IsWrapped=true)]
public class uploadExRequest
{

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=0)]
    public string sender;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=1)]
    public string pass;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=2)]
    public string deviantOwner;

    /// <summary>
    /// An array, so each recipient is its own element. The constructor stores the caller's array
    /// reference, so later edits to that array change what is sent.
    /// </summary>
    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=3)]
    public string[] recipients;

    /// <summary>
    /// docMimeType goes with the document bytes and emailMimeType with the email body. The other
    /// upload requests carry one field named mime instead.
    /// </summary>
    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=4)]
    public string docMimeType;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=5)]
    public string docName;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=6)]
    public string docDescription;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=7)]
    public System.DateTime expiration;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=8)]
    public System.DateTime delivery;

    /// <summary>
    /// Encoded as base64 text; for example, 6 bytes become 8 characters.
    /// </summary>
    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=9)]
    [global::System.Xml.Serialization.SoapElementAttribute(DataType="base64Binary")]
    public byte[] document;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=10)]
    public string emailFrom;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=11)]
    public string emailSubject;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=12)]
    public string emailBody;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=13)]
    public string emailMimeType;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=14)]
    public string smsText;

    /// <summary>
    /// A plain int with no named values in this class; it is sent as 0 when unset.
    /// </summary>
    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=15)]
    public int uploadFlags;

    public uploadExRequest()
    {
    }
    
    /// <summary>
    /// Sixteen positional parameters in Order sequence. With this many adjacent strings, such as
    /// emailFrom, emailSubject, emailBody and emailMimeType, a swap compiles silently.
    /// </summary>
    public uploadExRequest(string sender, string pass, string deviantOwner, string[] recipients, string docMimeType, string docName, string docDescription, System.DateTime expiration, System.DateTime delivery, byte[] document, string emailFrom, string emailSubject, string emailBody, string emailMimeType, string smsText, int uploadFlags)
    {
        this.sender = sender;
        this.pass = pass;
        this.deviantOwner = deviantOwner;
        this.recipients = recipients;
        this.docMimeType = docMimeType;
        this.docName = docName;
        this.docDescription = docDescription;
        this.expiration = expiration;
        this.delivery = delivery;
        this.document = document;
        this.emailFrom = emailFrom;
        this.emailSubject = emailSubject;
        this.emailBody = emailBody;
        this.emailMimeType = emailMimeType;
        this.smsText = smsText;
        this.uploadFlags = uploadFlags;
    }
}
