/*
 * Client for the portal's two protokoll searches: sucheMvpProtokoll sends a criteria object and
 * receives a protocol result, and sucheMvpRueckmeldung sends a list of message ids and receives
 * the feedback found for them. Both use the XmlSerializer and unwrapped messages, so each body
 * holds one element named after its member. The client takes its binding from MvpPortal with a
 * fixed address, and its public overloads put the argument into a request and pass it through the
 * interface to the channel. The item types describe texts with a language and files with name,
 * size and type, the feedback files also carrying their content.
 */
namespace bafin.protokoll {

    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.bafin.de/mvp/protokoll/", ConfigurationName="bafin.protokoll.SucheMvpProtokoll_ext")]
    public interface SucheMvpProtokoll_ext {

        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        System.Threading.Tasks.Task<sucheMvpProtokollResponse> sucheMvpProtokollAsync(sucheMvpProtokollRequest request);

        /// <summary>
        /// Same serializer and action settings as the protocol search.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        System.Threading.Tasks.Task<sucheMvpRueckmeldungResponse> sucheMvpRueckmeldungAsync(sucheMvpRueckmeldungRequest request);
    }

    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class sucheMvpProtokollRequest {

        /// <summary>
        /// Unwrapped, so the criteria element, named suchkriterien after the member, is itself the
        /// body, in the protokoll namespace.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.bafin.de/mvp/protokoll/", Order=0)]
        public mvpProtokollSuchkriterien suchkriterien;
    }

    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class sucheMvpProtokollResponse {

        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.bafin.de/mvp/protokoll/", Order=0)]
        public mvpProtokollSuchergebnis suchergebnis;
    }

    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class sucheMvpRueckmeldungRequest {

        /// <summary>
        /// Written as a suchkriterien list holding one meldungId element per id: the ids 12 and 34
        /// give a suchkriterien element with two meldungId children, 12 and 34. IsNullable false
        /// only concerns null items, which an int array cannot hold.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.bafin.de/mvp/protokoll/", Order=0)]
        [System.Xml.Serialization.XmlArrayItemAttribute("meldungId", IsNullable=false)]
        public int[] suchkriterien;
    }

    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class sucheMvpRueckmeldungResponse {

        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://www.bafin.de/mvp/protokoll/", Order=0)]
        public mvpRueckmeldungSuchergebnis suchergebnis;
    }

    public partial class SucheMvpProtokoll_extClient : System.ServiceModel.ClientBase<SucheMvpProtokoll_ext>, SucheMvpProtokoll_ext {

        /// <summary>
        /// The argument only names the endpoint; the binding and the address are fixed.
        /// </summary>
        public SucheMvpProtokoll_extClient(EndpointConfiguration endpointConfiguration) :
                base(bafin.MvpPortal.GetBinding(), new System.ServiceModel.EndpointAddress("https://portal.mvp.bafin.de:444/services/ws/protokoll")) {
            this.Endpoint.Name = endpointConfiguration.ToString();
        }

        System.Threading.Tasks.Task<sucheMvpProtokollResponse> SucheMvpProtokoll_ext.sucheMvpProtokollAsync(sucheMvpProtokollRequest request) {
            return base.Channel.sucheMvpProtokollAsync(request);
        }

        /// <summary>
        /// Wraps the criteria in a request; the cast selects the explicit implementation that calls
        /// the channel.
        /// </summary>
        public System.Threading.Tasks.Task<sucheMvpProtokollResponse> sucheMvpProtokollAsync(mvpProtokollSuchkriterien suchkriterien) {
            return ((SucheMvpProtokoll_ext)(this)).sucheMvpProtokollAsync(new sucheMvpProtokollRequest { suchkriterien = suchkriterien });
        }

        System.Threading.Tasks.Task<sucheMvpRueckmeldungResponse> SucheMvpProtokoll_ext.sucheMvpRueckmeldungAsync(sucheMvpRueckmeldungRequest request) {
            return base.Channel.sucheMvpRueckmeldungAsync(request);
        }

        /// <summary>
        /// The id array is passed on as given; an empty array yields an empty suchkriterien
        /// element.
        /// </summary>
        public System.Threading.Tasks.Task<sucheMvpRueckmeldungResponse> sucheMvpRueckmeldungAsync(int[] suchkriterien) {
            return ((SucheMvpProtokoll_ext)(this)).sucheMvpRueckmeldungAsync(new sucheMvpRueckmeldungRequest { suchkriterien = suchkriterien });
        }

        public enum EndpointConfiguration {

            SucheMvpProtokoll_extPort,
        }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.bafin.de/mvp/protokoll/")]
    public class mvpRueckmeldungTextItem {

        /// <summary>
        /// The language attribute is written only when spracheSpecified is true; on reading, the
        /// XmlSerializer sets that flag when the attribute is present, so false means the text came
        /// without a language.
        /// </summary>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public spracheType sprache { get; set; }

        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool spracheSpecified { get; set; }

        [System.Xml.Serialization.XmlTextAttribute()]
        public string Value { get; set; }
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.bafin.de/mvp/protokoll/")]
    public class mvpRueckmeldungDateiItem {

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string name { get; set; }

        /// <summary>
        /// Same pattern: groesse is written only when groesseSpecified is true.
        /// </summary>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int groesse { get; set; }

        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool groesseSpecified { get; set; }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string typ { get; set; }

        /// <summary>
        /// The file content, carried as base64 text inside the element; name, size and type travel
        /// as its attributes.
        /// </summary>
        [System.Xml.Serialization.XmlTextAttribute(DataType="base64Binary")]
        public byte[] Value { get; set; }
    }

    /// <summary>
    /// Unlike the feedback file, a protocol file lists only its name, size and type, without
    /// content.
    /// </summary>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.bafin.de/mvp/protokoll/")]
    public class mvpProtokollDateiItem {

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string name { get; set; }

        /// <summary>
        /// No Specified flag here, so groesse is always written and reads as 0 when the attribute
        /// is missing.
        /// </summary>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int groesse { get; set; }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string typ { get; set; }
    }

    /// <summary>The languages of the portal's texts.</summary>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.bafin.de/mvp/protokoll/")]
    public enum spracheType {

        /// <summary>
        /// The member names de and en are written and read as the attribute's exact text.
        /// </summary>
        de,

        en,
    }

    // The codes of the search criteria. The portal's schema lists their values; they are not known here, so a
    // code given in the configuration is refused by Enum.Parse until its value is added.
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.bafin.de/mvp/protokoll/")]
    public enum verfahrenIdType {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.bafin.de/mvp/protokoll/")]
    public enum einreichungIdType {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.bafin.de/mvp/protokoll/")]
    public enum statusIdType {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.bafin.de/mvp/protokoll/")]
    public enum meldewegIdType {
    }
}
