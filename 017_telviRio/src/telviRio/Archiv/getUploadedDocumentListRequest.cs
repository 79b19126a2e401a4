/*
 * Packs the arguments of a document list query into a wrapped message of eight ordered body
 * elements: the soapUser, deviantUser and pass strings, a from/to date pair and three text
 * filters. The matching response is the ArchiveDocumentInfo array holder.
 */
namespace telviRio.Archiv;

[global::System.Diagnostics.DebuggerStepThroughAttribute()]
[global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
[global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
[global::System.ServiceModel.MessageContractAttribute(WrapperName="getUploadedDocumentList", WrapperNamespace="http://archiv.soap.mimevel.com", IsWrapped=true)]
public class getUploadedDocumentListRequest
{

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=0)]
    public string soapUser;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=1)]
    public string deviantUser;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=2)]
    public string pass;

    /// <summary>
    /// from and to are non-nullable DateTime values. Leaving one unset sends DateTime.MinValue
    /// (0001-01-01) rather than omitting that bound.
    /// </summary>
    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=3)]
    public System.DateTime from;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=4)]
    public System.DateTime to;

    /// <summary>
    /// The filters are plain strings passed through unchanged. This class does not trim, validate
    /// or default them.
    /// </summary>
    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=5)]
    public string recipientFilter;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=6)]
    public string subjectFilter;

    [global::System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=7)]
    public string descriptionFilter;

    public getUploadedDocumentListRequest()
    {
    }
    
    /// <summary>
    /// Assigns each parameter to its field in Order sequence. Nothing here checks that from is not
    /// later than to.
    /// </summary>
    public getUploadedDocumentListRequest(string soapUser, string deviantUser, string pass, System.DateTime from, System.DateTime to, string recipientFilter, string subjectFilter, string descriptionFilter)
    {
        this.soapUser = soapUser;
        this.deviantUser = deviantUser;
        this.pass = pass;
        this.from = from;
        this.to = to;
        this.recipientFilter = recipientFilter;
        this.subjectFilter = subjectFilter;
        this.descriptionFilter = descriptionFilter;
    }
}
