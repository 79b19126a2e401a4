/*
 * Client for searching the metadata of messages in the portal's inbox. The XmlSerializer handles
 * both messages: the request wraps a filter in a searchMessageMetadata element, and the response
 * wraps a result holding one metadata record per message, each with texts in one or more
 * languages. Unlike the other clients of the portal, MvpPostfach_extClient has only a
 * parameterless constructor and always names its endpoint after the single enum member. Optional
 * filter values follow the XmlSerializer's Specified pattern.
 */
namespace bafin.inbox {

    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.bafin.de/mvp/inbox/", ConfigurationName="bafin.inbox.MvpPostfach_ext")]
    public interface MvpPostfach_ext {

        /// <summary>
        /// XmlSerializerFormat makes the XmlSerializer, not the DataContractSerializer, write and
        /// read these messages, and SupportFaults extends that to SOAP fault details.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        System.Threading.Tasks.Task<searchMessageMetadataResponse> searchMessageMetadataAsync(searchMessageMetadataRequest request);
    }

    /// <summary>
    /// IsWrapped true: the body is a searchMessageMetadata element in the inbox namespace, with the
    /// members inside it.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(WrapperName="searchMessageMetadata", WrapperNamespace="http://www.bafin.de/mvp/inbox/", IsWrapped=true)]
    public class searchMessageMetadataRequest {

        /// <summary>
        /// Namespace "" writes the filter element without a namespace, unlike the wrapper around
        /// it.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=0)]
        public searchMessageMetadataFilterType filter;
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName="searchMessageMetadataResponse", WrapperNamespace="http://www.bafin.de/mvp/inbox/", IsWrapped=true)]
    public class searchMessageMetadataResponse {

        /// <summary>
        /// Also unqualified: the result is read from an element in no namespace inside the response
        /// wrapper.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="", Order=0)]
        public searchMessageMetadataResultType result;
    }

    public partial class MvpPostfach_extClient : System.ServiceModel.ClientBase<MvpPostfach_ext>, MvpPostfach_ext {

        /// <summary>
        /// Takes its binding from MvpPortal and a fixed address; no endpoint can be chosen.
        /// </summary>
        public MvpPostfach_extClient() :
                base(bafin.MvpPortal.GetBinding(), new System.ServiceModel.EndpointAddress("https://portal.mvp.bafin.de:444/services/ws/inbox")) {
            this.Endpoint.Name = EndpointConfiguration.MvpPostfach_extPort.ToString();
        }

        System.Threading.Tasks.Task<searchMessageMetadataResponse> MvpPostfach_ext.searchMessageMetadataAsync(searchMessageMetadataRequest request) {
            return base.Channel.searchMessageMetadataAsync(request);
        }

        /// <summary>
        /// Wraps the filter in a request and casts to the interface to call the explicit
        /// implementation, which passes it to the channel.
        /// </summary>
        public System.Threading.Tasks.Task<searchMessageMetadataResponse> searchMessageMetadataAsync(searchMessageMetadataFilterType filter) {
            return ((MvpPostfach_ext)(this)).searchMessageMetadataAsync(new searchMessageMetadataRequest { filter = filter });
        }

        public enum EndpointConfiguration {

            MvpPostfach_extPort,
        }
    }

    /// <summary>
    /// The search filter: each value is sent only when its Specified flag is set, each list only when it is not null.
    /// </summary>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.bafin.de/mvp/inbox/")]
    public class searchMessageMetadataFilterType {

        /// <summary>
        /// Order gives the element sequence of the filter: the four dates, the read flag, then the
        /// six lists.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public System.DateTime messageDateFrom { get; set; }

        /// <summary>
        /// XmlIgnore keeps the flag itself out of the XML; the serializer only consults it to
        /// decide whether messageDateFrom is written.
        /// </summary>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool messageDateFromSpecified { get; set; }

        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public System.DateTime messageDateTo { get; set; }

        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool messageDateToSpecified { get; set; }

        [System.Xml.Serialization.XmlElementAttribute(Order=2)]
        public System.DateTime validUntilFrom { get; set; }

        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool validUntilFromSpecified { get; set; }

        [System.Xml.Serialization.XmlElementAttribute(Order=3)]
        public System.DateTime validUntilTo { get; set; }

        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool validUntilToSpecified { get; set; }

        /// <summary>
        /// read false with readSpecified true sends a read element with the value false, which is a
        /// different filter from leaving the element out.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute(Order=4)]
        public bool read { get; set; }

        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool readSpecified { get; set; }

        /// <summary>
        /// XmlElement on an array writes one categoryId element per entry directly in the filter,
        /// without an enclosing list element; an empty array therefore writes nothing, just like
        /// null.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute("categoryId", Order=5)]
        public categoryIdType[] categoryId { get; set; }

        [System.Xml.Serialization.XmlElementAttribute("specialisedProcedureId", Order=6)]
        public specialisedProcedureIdType[] specialisedProcedureId { get; set; }

        [System.Xml.Serialization.XmlElementAttribute("entitySubjectToNotificationId", Order=7)]
        public string[] entitySubjectToNotificationId { get; set; }

        /// <summary>
        /// Same repeated form: messageId set to "a" and "b" gives two messageId elements.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute("messageId", Order=8)]
        public string[] messageId { get; set; }

        [System.Xml.Serialization.XmlElementAttribute("unit", Order=9)]
        public string[] unit { get; set; }

        [System.Xml.Serialization.XmlElementAttribute("reportingChannelId", Order=10)]
        public reportingChannelIdType[] reportingChannelId { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.bafin.de/mvp/inbox/")]
    public class searchMessageMetadataResultType {

        /// <summary>
        /// One messageMetadata element per message found, read in document order.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute("messageMetadata", Order=0)]
        public messageMetadataType[] messageMetadata { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.bafin.de/mvp/inbox/")]
    public class messageMetadataType {

        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public string messageId { get; set; }

        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public System.DateTime messageDate { get; set; }

        /// <summary>
        /// Repeated per language; each entry is the subject in one language, named by its language
        /// attribute.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute("messageSubject", Order=2)]
        public i18nTextType[] messageSubject { get; set; }

        [System.Xml.Serialization.XmlElementAttribute("contentMetadata", Order=3)]
        public contentMetadataType[] contentMetadata { get; set; }

        [System.Xml.Serialization.XmlElementAttribute("attachmentMetadata", Order=4)]
        public attachmentMetadataType[] attachmentMetadata { get; set; }

        [System.Xml.Serialization.XmlElementAttribute("descriptions", Order=5)]
        public descriptionType[] descriptions { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.bafin.de/mvp/inbox/")]
    public class i18nTextType {

        /// <summary>
        /// The language is written as an attribute of the element, the text as the element's
        /// content.
        /// </summary>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string language { get; set; }

        [System.Xml.Serialization.XmlTextAttribute()]
        public string Value { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.bafin.de/mvp/inbox/")]
    public class contentMetadataType {

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string language { get; set; }

        /// <summary>
        /// A value type without a Specified flag, so it is read as 0 when the element is missing.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public int size { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.bafin.de/mvp/inbox/")]
    public class attachmentMetadataType {

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string language { get; set; }

        /// <summary>
        /// Name, type and size of one attachment, in that order, for the language given in the
        /// attribute.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public string name { get; set; }

        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public string type { get; set; }

        [System.Xml.Serialization.XmlElementAttribute(Order=2)]
        public int size { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.bafin.de/mvp/inbox/")]
    public class descriptionType {

        /// <summary>
        /// The four text fields belong to the language in this attribute; a record can carry one
        /// entry per language.
        /// </summary>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string language { get; set; }

        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public string category { get; set; }

        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public string specialisedProcedure { get; set; }

        [System.Xml.Serialization.XmlElementAttribute(Order=2)]
        public string entitySubjectToNotification { get; set; }

        [System.Xml.Serialization.XmlElementAttribute(Order=3)]
        public string reportingChannel { get; set; }
    }

    // The codes of the filter lists. The portal's schema lists their values; they are not known here, so a code
    // given in the configuration is refused by Enum.Parse until its value is added.
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.bafin.de/mvp/inbox/")]
    public enum categoryIdType {
    }

    /// <summary>
    /// Element type of the filter's specialisedProcedureId list.
    /// </summary>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.bafin.de/mvp/inbox/")]
    public enum specialisedProcedureIdType {
    }

    /// <summary>
    /// Element type of the filter's reportingChannelId list.
    /// </summary>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.bafin.de/mvp/inbox/")]
    public enum reportingChannelIdType {
    }
}
