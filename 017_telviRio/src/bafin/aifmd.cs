/*
 * Client side of the portal's two report uploads, one for an AIFM report and one for an AIF
 * report. Each call sends an unwrapped SOAP message whose single body element carries the file
 * name, the customer reference and the file content, and gets back a body holding the receipt.
 * MVP_aifmdClient takes its binding from MvpPortal and a fixed address. Its public overloads pack
 * the three values into a request and go through the interface to the channel.
 */
namespace bafin.aifmd {

    [System.ServiceModel.ServiceContractAttribute(Namespace="http://www.bafin.de/mvp/aifmd/", ConfigurationName="bafin.aifmd.MVP_aifmd")]
    public interface MVP_aifmd {

        /// <summary>
        /// The SOAP action is sent empty, and ReplyAction "*" accepts a reply with any action.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        System.Threading.Tasks.Task<submitAIFMResponse> submitAIFMAsync(submitAIFMRequest request);

        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        System.Threading.Tasks.Task<submitAIFResponse> submitAIFAsync(submitAIFRequest request);
    }

    /// <summary>
    /// IsWrapped false adds no wrapper, so the Body member's element "submitAIFM" is the whole SOAP
    /// body.
    /// </summary>
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class submitAIFMRequest {

        [System.ServiceModel.MessageBodyMemberAttribute(Name="submitAIFM", Namespace="http://www.bafin.de/mvp/aifmd/", Order=0)]
        public submitAIFMRequestBody Body;
    }

    /// <summary>
    /// The DataContractSerializer writes the members in Order, so the elements go out as in,
    /// kundenreferenz, datei; the byte array is written as base64 text.
    /// </summary>
    [System.Runtime.Serialization.DataContractAttribute(Namespace="http://www.bafin.de/mvp/aifmd/")]
    public class submitAIFMRequestBody {

        [System.Runtime.Serialization.DataMemberAttribute(Order=0)]
        public aifmdAifmInType @in;

        [System.Runtime.Serialization.DataMemberAttribute(Order=1)]
        public string kundenreferenz;

        [System.Runtime.Serialization.DataMemberAttribute(Order=2)]
        public byte[] datei;
    }

    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class submitAIFMResponse {

        [System.ServiceModel.MessageBodyMemberAttribute(Name="submitAIFMResponse", Namespace="http://www.bafin.de/mvp/aifmd/", Order=0)]
        public submitAIFMResponseBody Body;
    }

    [System.Runtime.Serialization.DataContractAttribute(Namespace="http://www.bafin.de/mvp/aifmd/")]
    public class submitAIFMResponseBody {

        /// <summary>
        /// EmitDefaultValue false only keeps a null receipt from being written; when a reply lacks
        /// the element, the field stays null on reading.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue=false, Order=0)]
        public aifmdOutType @out;
    }

    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class submitAIFRequest {

        [System.ServiceModel.MessageBodyMemberAttribute(Name="submitAIF", Namespace="http://www.bafin.de/mvp/aifmd/", Order=0)]
        public submitAIFRequestBody Body;
    }

    [System.Runtime.Serialization.DataContractAttribute(Namespace="http://www.bafin.de/mvp/aifmd/")]
    public class submitAIFRequestBody {

        [System.Runtime.Serialization.DataMemberAttribute(Order=0)]
        public aifmdAifInType @in;

        [System.Runtime.Serialization.DataMemberAttribute(Order=1)]
        public string kundenreferenz;

        [System.Runtime.Serialization.DataMemberAttribute(Order=2)]
        public byte[] datei;
    }

    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    public class submitAIFResponse {

        [System.ServiceModel.MessageBodyMemberAttribute(Name="submitAIFResponse", Namespace="http://www.bafin.de/mvp/aifmd/", Order=0)]
        public submitAIFResponseBody Body;
    }

    [System.Runtime.Serialization.DataContractAttribute(Namespace="http://www.bafin.de/mvp/aifmd/")]
    public class submitAIFResponseBody {

        /// <summary>
        /// Read like the AIFM response: null when the reply carries no receipt.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue=false, Order=0)]
        public aifmdOutType @out;
    }

    /// <summary>The file name of an AIFM report.</summary>
    [System.Runtime.Serialization.DataContractAttribute(Namespace="http://www.bafin.de/mvp/aifmd/")]
    public class aifmdAifmInType {

        [System.Runtime.Serialization.DataMemberAttribute(Order=0)]
        public string dateiname { get; set; }
    }

    /// <summary>The file name of an AIF report.</summary>
    [System.Runtime.Serialization.DataContractAttribute(Namespace="http://www.bafin.de/mvp/aifmd/")]
    public class aifmdAifInType {

        [System.Runtime.Serialization.DataMemberAttribute(Order=0)]
        public string dateiname { get; set; }
    }

    /// <summary>The portal's receipt of a report: when it was received, its id and the customer reference.</summary>
    [System.Runtime.Serialization.DataContractAttribute(Namespace="http://www.bafin.de/mvp/aifmd/")]
    public class aifmdOutType {

        [System.Runtime.Serialization.DataMemberAttribute(Order=0)]
        public System.DateTime meldezeitpunkt { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute(Order=1)]
        public long meldungsId { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute(Order=2)]
        public string kundenreferenz { get; set; }
    }

    public partial class MVP_aifmdClient : System.ServiceModel.ClientBase<MVP_aifmd>, MVP_aifmd {

        /// <summary>
        /// The argument only names the endpoint; the binding and the address are the same whatever
        /// value is passed, and the enum has a single member.
        /// </summary>
        public MVP_aifmdClient(EndpointConfiguration endpointConfiguration) :
                base(bafin.MvpPortal.GetBinding(), new System.ServiceModel.EndpointAddress("https://portal.mvp.bafin.de:444/services/ws/aifmd")) {
            this.Endpoint.Name = endpointConfiguration.ToString();
        }

        /// <summary>
        /// Explicit interface implementation: it hands the prepared request straight to the WCF
        /// channel.
        /// </summary>
        System.Threading.Tasks.Task<submitAIFMResponse> MVP_aifmd.submitAIFMAsync(submitAIFMRequest request) {
            return base.Channel.submitAIFMAsync(request);
        }

        /// <summary>
        /// Wraps the three values in request and body objects; the cast to MVP_aifmd is needed to
        /// reach the explicit implementation, because this public overload takes other parameters.
        /// </summary>
        public System.Threading.Tasks.Task<submitAIFMResponse> submitAIFMAsync(aifmdAifmInType @in, string kundenreferenz, byte[] datei) {
            return ((MVP_aifmd)(this)).submitAIFMAsync(new submitAIFMRequest { Body = new submitAIFMRequestBody { @in = @in, kundenreferenz = kundenreferenz, datei = datei } });
        }

        /// <summary>
        /// Same path as the AIFM upload, for the AIF request types.
        /// </summary>
        System.Threading.Tasks.Task<submitAIFResponse> MVP_aifmd.submitAIFAsync(submitAIFRequest request) {
            return base.Channel.submitAIFAsync(request);
        }

        /// <summary>
        /// Builds submitAIFRequest the same way, for example from a file name, a customer reference
        /// and the file's bytes.
        /// </summary>
        public System.Threading.Tasks.Task<submitAIFResponse> submitAIFAsync(aifmdAifInType @in, string kundenreferenz, byte[] datei) {
            return ((MVP_aifmd)(this)).submitAIFAsync(new submitAIFRequest { Body = new submitAIFRequestBody { @in = @in, kundenreferenz = kundenreferenz, datei = datei } });
        }

        /// <summary>
        /// Its member name becomes the endpoint's name through ToString.
        /// </summary>
        public enum EndpointConfiguration {

            MVP_aifmdPort,
        }
    }
}
