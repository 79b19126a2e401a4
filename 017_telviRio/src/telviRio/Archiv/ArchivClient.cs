#pragma warning disable 1591

namespace telviRio.Archiv {
    
    
    [System.Diagnostics.DebuggerStepThrough()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
    public partial class ArchivClient : System.ServiceModel.ClientBase<Archiv>, Archiv {

        /// <summary>
        /// Implement this partial method to configure the service endpoint.
        /// </summary>
        /// <param name="serviceEndpoint">The endpoint to configure.</param>
        /// <param name="clientCredentials">The client credentials.</param>
        static partial void ConfigureEndpoint(System.ServiceModel.Description.ServiceEndpoint serviceEndpoint, System.ServiceModel.Description.ClientCredentials clientCredentials);

        public ArchivClient() : 
                base(ArchivClient.GetDefaultBinding(), ArchivClient.GetDefaultEndpointAddress()) {
            this.Endpoint.Name = EndpointConfiguration.Archiv.ToString();
            ConfigureEndpoint(this.Endpoint, this.ClientCredentials);
        }
        
        public ArchivClient(EndpointConfiguration endpointConfiguration) : 
                base(ArchivClient.GetBindingForEndpoint(endpointConfiguration), ArchivClient.GetEndpointAddress(endpointConfiguration)) {
            this.Endpoint.Name = endpointConfiguration.ToString();
            ConfigureEndpoint(this.Endpoint, this.ClientCredentials);
        }
        
        public ArchivClient(EndpointConfiguration endpointConfiguration, string remoteAddress) : 
                base(ArchivClient.GetBindingForEndpoint(endpointConfiguration), new System.ServiceModel.EndpointAddress(remoteAddress)) {
            this.Endpoint.Name = endpointConfiguration.ToString();
            ConfigureEndpoint(this.Endpoint, this.ClientCredentials);
        }
        
        public ArchivClient(EndpointConfiguration endpointConfiguration, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(ArchivClient.GetBindingForEndpoint(endpointConfiguration), remoteAddress) {
            this.Endpoint.Name = endpointConfiguration.ToString();
            ConfigureEndpoint(this.Endpoint, this.ClientCredentials);
        }
        
        public ArchivClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<telviRio.Archiv.uploadExResponse> telviRio.Archiv.Archiv.uploadExAsync(telviRio.Archiv.uploadExRequest request) {
            return base.Channel.uploadExAsync(request);
        }
        
        public System.Threading.Tasks.Task<telviRio.Archiv.uploadExResponse> uploadExAsync(string sender, string pass, string deviantOwner, string[] recipients, string docMimeType, string docName, string docDescription, System.DateTime expiration, System.DateTime delivery, byte[] document, string emailFrom, string emailSubject, string emailBody, string emailMimeType, string smsText, int uploadFlags) {
            telviRio.Archiv.uploadExRequest inValue = new telviRio.Archiv.uploadExRequest();
            inValue.sender = sender;
            inValue.pass = pass;
            inValue.deviantOwner = deviantOwner;
            inValue.recipients = recipients;
            inValue.docMimeType = docMimeType;
            inValue.docName = docName;
            inValue.docDescription = docDescription;
            inValue.expiration = expiration;
            inValue.delivery = delivery;
            inValue.document = document;
            inValue.emailFrom = emailFrom;
            inValue.emailSubject = emailSubject;
            inValue.emailBody = emailBody;
            inValue.emailMimeType = emailMimeType;
            inValue.smsText = smsText;
            inValue.uploadFlags = uploadFlags;
            return ((telviRio.Archiv.Archiv)(this)).uploadExAsync(inValue);
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<telviRio.Archiv.deleteDocumentResponse> telviRio.Archiv.Archiv.deleteDocumentAsync(telviRio.Archiv.deleteDocumentRequest request) {
            return base.Channel.deleteDocumentAsync(request);
        }
        
        public System.Threading.Tasks.Task<telviRio.Archiv.deleteDocumentResponse> deleteDocumentAsync(string soapUser, string deviantUser, string pass, long documentId, string recipient) {
            telviRio.Archiv.deleteDocumentRequest inValue = new telviRio.Archiv.deleteDocumentRequest();
            inValue.soapUser = soapUser;
            inValue.deviantUser = deviantUser;
            inValue.pass = pass;
            inValue.documentId = documentId;
            inValue.recipient = recipient;
            return ((telviRio.Archiv.Archiv)(this)).deleteDocumentAsync(inValue);
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<telviRio.Archiv.getUploadedDocumentListResponse> telviRio.Archiv.Archiv.getUploadedDocumentListAsync(telviRio.Archiv.getUploadedDocumentListRequest request) {
            return base.Channel.getUploadedDocumentListAsync(request);
        }
        
        public System.Threading.Tasks.Task<telviRio.Archiv.getUploadedDocumentListResponse> getUploadedDocumentListAsync(string soapUser, string deviantUser, string pass, System.DateTime from, System.DateTime to, string recipientFilter, string subjectFilter, string descriptionFilter) {
            telviRio.Archiv.getUploadedDocumentListRequest inValue = new telviRio.Archiv.getUploadedDocumentListRequest();
            inValue.soapUser = soapUser;
            inValue.deviantUser = deviantUser;
            inValue.pass = pass;
            inValue.from = from;
            inValue.to = to;
            inValue.recipientFilter = recipientFilter;
            inValue.subjectFilter = subjectFilter;
            inValue.descriptionFilter = descriptionFilter;
            return ((telviRio.Archiv.Archiv)(this)).getUploadedDocumentListAsync(inValue);
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<telviRio.Archiv.uploadResponse> telviRio.Archiv.Archiv.uploadAsync(telviRio.Archiv.uploadRequest request) {
            return base.Channel.uploadAsync(request);
        }
        
        public System.Threading.Tasks.Task<telviRio.Archiv.uploadResponse> uploadAsync(string sender, string pass, string recipient, string mime, string docName, string docDescription, System.DateTime expiration, byte[] document) {
            telviRio.Archiv.uploadRequest inValue = new telviRio.Archiv.uploadRequest();
            inValue.sender = sender;
            inValue.pass = pass;
            inValue.recipient = recipient;
            inValue.mime = mime;
            inValue.docName = docName;
            inValue.docDescription = docDescription;
            inValue.expiration = expiration;
            inValue.document = document;
            return ((telviRio.Archiv.Archiv)(this)).uploadAsync(inValue);
        }
        
        private static System.ServiceModel.Channels.Binding GetBindingForEndpoint(EndpointConfiguration endpointConfiguration) {
            if ((endpointConfiguration == EndpointConfiguration.Archiv)) {
                System.ServiceModel.BasicHttpsBinding result = new System.ServiceModel.BasicHttpsBinding();
                result.MaxBufferSize = int.MaxValue;
                result.ReaderQuotas = System.Xml.XmlDictionaryReaderQuotas.Max;
                result.MaxReceivedMessageSize = 2147483647;
                result.AllowCookies = true;
                return result;
            }
            throw new System.InvalidOperationException(string.Format("Es wurde kein Endpunkt mit dem Namen \"{0}\" gefunden.", endpointConfiguration));
        }
        
        private static System.ServiceModel.EndpointAddress GetEndpointAddress(EndpointConfiguration endpointConfiguration) {
            if ((endpointConfiguration == EndpointConfiguration.Archiv)) {
                return new System.ServiceModel.EndpointAddress("http://mw6.mimevel.example/axis/services/Archiv");
            }
            throw new System.InvalidOperationException(string.Format("Es wurde kein Endpunkt mit dem Namen \"{0}\" gefunden.", endpointConfiguration));
        }
        
        private static System.ServiceModel.Channels.Binding GetDefaultBinding() {
            return ArchivClient.GetBindingForEndpoint(EndpointConfiguration.Archiv);
        }
        
        private static System.ServiceModel.EndpointAddress GetDefaultEndpointAddress() {
            return ArchivClient.GetEndpointAddress(EndpointConfiguration.Archiv);
        }
        
        public enum EndpointConfiguration {
            
            Archiv,
        }
    }
}
namespace bafin.protokoll {
    
    
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.bafin.de/mvp/protokoll/")]
    [System.Diagnostics.DebuggerStepThrough()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    public class mvpProtokollSuchkriterien : object {
        
        private System.Nullable<int>[] meldungIdField;
        
        private System.Nullable<System.DateTime> meldezeitpunktVonField;
        
        private bool meldezeitpunktVonFieldSpecified;
        
        private System.Nullable<System.DateTime> meldezeitpunktBisField;
        
        private bool meldezeitpunktBisFieldSpecified;
        
        private System.Nullable<verfahrenIdType>[] verfahrenIdField;
        
        private string[] haftungsgeberIdField;
        
        private System.Nullable<einreichungIdType>[] einreichungIdField;
        
        private System.Nullable<statusIdType>[] statusIdField;
        
        private System.Nullable<meldewegIdType>[] meldewegIdField;
        
        private string[] dateinameField;
        
        private string[] kundenreferenzField;
        
        [System.Xml.Serialization.XmlElementAttribute("meldungId", IsNullable=true, Order=0)]
        public System.Nullable<int>[] meldungId {
            get {
                return this.meldungIdField;
            }
            set {
                this.meldungIdField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(IsNullable=true, Order=1)]
        public System.Nullable<System.DateTime> meldezeitpunktVon {
            get {
                return this.meldezeitpunktVonField;
            }
            set {
                this.meldezeitpunktVonField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool meldezeitpunktVonSpecified {
            get {
                return this.meldezeitpunktVonFieldSpecified;
            }
            set {
                this.meldezeitpunktVonFieldSpecified = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(IsNullable=true, Order=2)]
        public System.Nullable<System.DateTime> meldezeitpunktBis {
            get {
                return this.meldezeitpunktBisField;
            }
            set {
                this.meldezeitpunktBisField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool meldezeitpunktBisSpecified {
            get {
                return this.meldezeitpunktBisFieldSpecified;
            }
            set {
                this.meldezeitpunktBisFieldSpecified = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("verfahrenId", IsNullable=true, Order=3)]
        public System.Nullable<verfahrenIdType>[] verfahrenId {
            get {
                return this.verfahrenIdField;
            }
            set {
                this.verfahrenIdField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("haftungsgeberId", IsNullable=true, Order=4)]
        public string[] haftungsgeberId {
            get {
                return this.haftungsgeberIdField;
            }
            set {
                this.haftungsgeberIdField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("einreichungId", IsNullable=true, Order=5)]
        public System.Nullable<einreichungIdType>[] einreichungId {
            get {
                return this.einreichungIdField;
            }
            set {
                this.einreichungIdField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("statusId", IsNullable=true, Order=6)]
        public System.Nullable<statusIdType>[] statusId {
            get {
                return this.statusIdField;
            }
            set {
                this.statusIdField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("meldewegId", IsNullable=true, Order=7)]
        public System.Nullable<meldewegIdType>[] meldewegId {
            get {
                return this.meldewegIdField;
            }
            set {
                this.meldewegIdField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("dateiname", IsNullable=true, Order=8)]
        public string[] dateiname {
            get {
                return this.dateinameField;
            }
            set {
                this.dateinameField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("kundenreferenz", IsNullable=true, Order=9)]
        public string[] kundenreferenz {
            get {
                return this.kundenreferenzField;
            }
            set {
                this.kundenreferenzField = value;
            }
        }
    }

    
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.bafin.de/mvp/protokoll/")]
    [System.Diagnostics.DebuggerStepThrough()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    public class mvpRueckmeldung : object {
        
        private mvpRueckmeldungTextItem[] textField;
        
        private mvpRueckmeldungDateiItem dateiField;
        
        private int meldungIdField;
        
        private bool meldungIdFieldSpecified;
        
        [System.Xml.Serialization.XmlElementAttribute("text", Order=0)]
        public mvpRueckmeldungTextItem[] text {
            get {
                return this.textField;
            }
            set {
                this.textField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public mvpRueckmeldungDateiItem datei {
            get {
                return this.dateiField;
            }
            set {
                this.dateiField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int meldungId {
            get {
                return this.meldungIdField;
            }
            set {
                this.meldungIdField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool meldungIdSpecified {
            get {
                return this.meldungIdFieldSpecified;
            }
            set {
                this.meldungIdFieldSpecified = value;
            }
        }
    }

    
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.bafin.de/mvp/protokoll/")]
    [System.Diagnostics.DebuggerStepThrough()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    public class mvpRueckmeldungSuchergebnis : object {
        
        private int[] suchkriterienField;
        
        private mvpRueckmeldung[] rueckmeldungField;
        
        private System.DateTime zeitstempelField;
        
        private bool zeitstempelFieldSpecified;
        
        private string uidField;
        
        [System.Xml.Serialization.XmlArrayAttribute(Order=0)]
        [System.Xml.Serialization.XmlArrayItemAttribute("meldungId", IsNullable=false)]
        public int[] suchkriterien {
            get {
                return this.suchkriterienField;
            }
            set {
                this.suchkriterienField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("rueckmeldung", Order=1)]
        public mvpRueckmeldung[] rueckmeldung {
            get {
                return this.rueckmeldungField;
            }
            set {
                this.rueckmeldungField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public System.DateTime zeitstempel {
            get {
                return this.zeitstempelField;
            }
            set {
                this.zeitstempelField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool zeitstempelSpecified {
            get {
                return this.zeitstempelFieldSpecified;
            }
            set {
                this.zeitstempelFieldSpecified = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string uid {
            get {
                return this.uidField;
            }
            set {
                this.uidField = value;
            }
        }
    }

    
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.bafin.de/mvp/protokoll/")]
    [System.Diagnostics.DebuggerStepThrough()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    public class bezeichnungenType : object {
        
        private string verfahrenField;
        
        private string haftungsgeberField;
        
        private string einreichungField;
        
        private string statusField;
        
        private string meldewegField;
        
        private spracheType spracheField;
        
        private bool spracheFieldSpecified;
        
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public string verfahren {
            get {
                return this.verfahrenField;
            }
            set {
                this.verfahrenField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public string haftungsgeber {
            get {
                return this.haftungsgeberField;
            }
            set {
                this.haftungsgeberField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=2)]
        public string einreichung {
            get {
                return this.einreichungField;
            }
            set {
                this.einreichungField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=3)]
        public string status {
            get {
                return this.statusField;
            }
            set {
                this.statusField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=4)]
        public string meldeweg {
            get {
                return this.meldewegField;
            }
            set {
                this.meldewegField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public spracheType sprache {
            get {
                return this.spracheField;
            }
            set {
                this.spracheField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool spracheSpecified {
            get {
                return this.spracheFieldSpecified;
            }
            set {
                this.spracheFieldSpecified = value;
            }
        }
    }

    
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.bafin.de/mvp/protokoll/")]
    [System.Diagnostics.DebuggerStepThrough()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    public class mvpProtokollRueckmeldung : object {
        
        private mvpRueckmeldungTextItem[] textField;
        
        private mvpProtokollDateiItem dateiField;
        
        [System.Xml.Serialization.XmlElementAttribute("text", Order=0)]
        public mvpRueckmeldungTextItem[] text {
            get {
                return this.textField;
            }
            set {
                this.textField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public mvpProtokollDateiItem datei {
            get {
                return this.dateiField;
            }
            set {
                this.dateiField = value;
            }
        }
    }

    
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.bafin.de/mvp/protokoll/")]
    [System.Diagnostics.DebuggerStepThrough()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    public class mvpProtokollItem : object {
        
        private System.DateTime meldezeitpunktField;
        
        private string verfahrenIdField;
        
        private string haftungsgeberIdField;
        
        private string einreichungIdField;
        
        private string statusIdField;
        
        private string meldewegIdField;
        
        private string dateinameField;
        
        private string kundenreferenzField;
        
        private mvpProtokollRueckmeldung rueckmeldungField;
        
        private bezeichnungenType[] bezeichnungenField;
        
        private int meldungIdField;
        
        private bool meldungIdFieldSpecified;
        
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public System.DateTime meldezeitpunkt {
            get {
                return this.meldezeitpunktField;
            }
            set {
                this.meldezeitpunktField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=1)]
        public string verfahrenId {
            get {
                return this.verfahrenIdField;
            }
            set {
                this.verfahrenIdField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=2)]
        public string haftungsgeberId {
            get {
                return this.haftungsgeberIdField;
            }
            set {
                this.haftungsgeberIdField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=3)]
        public string einreichungId {
            get {
                return this.einreichungIdField;
            }
            set {
                this.einreichungIdField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=4)]
        public string statusId {
            get {
                return this.statusIdField;
            }
            set {
                this.statusIdField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=5)]
        public string meldewegId {
            get {
                return this.meldewegIdField;
            }
            set {
                this.meldewegIdField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=6)]
        public string dateiname {
            get {
                return this.dateinameField;
            }
            set {
                this.dateinameField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=7)]
        public string kundenreferenz {
            get {
                return this.kundenreferenzField;
            }
            set {
                this.kundenreferenzField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=8)]
        public mvpProtokollRueckmeldung rueckmeldung {
            get {
                return this.rueckmeldungField;
            }
            set {
                this.rueckmeldungField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("bezeichnungen", Order=9)]
        public bezeichnungenType[] bezeichnungen {
            get {
                return this.bezeichnungenField;
            }
            set {
                this.bezeichnungenField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int meldungId {
            get {
                return this.meldungIdField;
            }
            set {
                this.meldungIdField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool meldungIdSpecified {
            get {
                return this.meldungIdFieldSpecified;
            }
            set {
                this.meldungIdFieldSpecified = value;
            }
        }
    }

    
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.bafin.de/mvp/protokoll/")]
    [System.Diagnostics.DebuggerStepThrough()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.1.0")]
    public class mvpProtokollSuchergebnis : object {
        
        private mvpProtokollSuchkriterien suchkriterienField;
        
        private mvpProtokollItem[] meldungField;
        
        private System.DateTime zeitstempelField;
        
        private bool zeitstempelFieldSpecified;
        
        private string uidField;
        
        private bool eingeschraenktField;
        
        private bool eingeschraenktFieldSpecified;
        
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public mvpProtokollSuchkriterien suchkriterien {
            get {
                return this.suchkriterienField;
            }
            set {
                this.suchkriterienField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("meldung", Order=1)]
        public mvpProtokollItem[] meldung {
            get {
                return this.meldungField;
            }
            set {
                this.meldungField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public System.DateTime zeitstempel {
            get {
                return this.zeitstempelField;
            }
            set {
                this.zeitstempelField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool zeitstempelSpecified {
            get {
                return this.zeitstempelFieldSpecified;
            }
            set {
                this.zeitstempelFieldSpecified = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string uid {
            get {
                return this.uidField;
            }
            set {
                this.uidField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public bool eingeschraenkt {
            get {
                return this.eingeschraenktField;
            }
            set {
                this.eingeschraenktField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool eingeschraenktSpecified {
            get {
                return this.eingeschraenktFieldSpecified;
            }
            set {
                this.eingeschraenktFieldSpecified = value;
            }
        }
    }
}

#pragma warning restore 1591
