using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.Xml.Serialization;

namespace telviRio.Sms {
    [GeneratedCode("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
    [DebuggerStepThrough()]
    [EditorBrowsable(EditorBrowsableState.Advanced)]
    [MessageContractAttribute(WrapperName="relaySMS", WrapperNamespace="http://sms.soap.mimevel.com", IsWrapped=true)]
    public class relaySMSRequest {
        
        [MessageBodyMemberAttribute(Namespace="", Order=0)]
        public string user;
        
        [MessageBodyMemberAttribute(Namespace="", Order=1)]
        public string pass;
        
        [MessageBodyMemberAttribute(Namespace="", Order=2)]
        public string asUser;

        [MessageBodyMemberAttribute(Namespace="", Order=3)]
        public string[] recipients;
        
        [MessageBodyMemberAttribute(Namespace="", Order=4)]
        public string message;
        
        public relaySMSRequest() {
        }
        
        public relaySMSRequest(string user, string pass, string asUser, string[] recipients, string message) {
            this.user = user;
            this.pass = pass;
            this.asUser = asUser;
            this.recipients = recipients;
            this.message = message;
        }
    }
    
    [GeneratedCode("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
    [DebuggerStepThrough()]
    [EditorBrowsable(EditorBrowsableState.Advanced)]
    [MessageContractAttribute(WrapperName="relaySMSResponse", WrapperNamespace="http://mw6.mimevel.de/axis/services/Sms", IsWrapped=true)]
    public class relaySMSResponse {
        
        [MessageBodyMemberAttribute(Namespace="", Order=0)]
        public string[] relaySMSReturn;
        
        public relaySMSResponse() {
        }
        
        public relaySMSResponse(string[] relaySMSReturn) {
            this.relaySMSReturn = relaySMSReturn;
        }
    }
    
    [GeneratedCode("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
    [DebuggerStepThrough()]
    [EditorBrowsable(EditorBrowsableState.Advanced)]
    [MessageContractAttribute(WrapperName="sendSMS", WrapperNamespace="http://sms.soap.mimevel.com", IsWrapped=true)]
    public class sendSMSRequest {
        
        [MessageBodyMemberAttribute(Namespace="", Order=0)]
        public string user;
        
        [MessageBodyMemberAttribute(Namespace="", Order=1)]
        public string pass;

        [MessageBodyMemberAttribute(Namespace="", Order=2)]
        public string[] recipients;
        
        [MessageBodyMemberAttribute(Namespace="", Order=3)]
        public string message;
        
        public sendSMSRequest() {
        }
        
        public sendSMSRequest(string user, string pass, string[] recipients, string message) {
            this.user = user;
            this.pass = pass;
            this.recipients = recipients;
            this.message = message;
        }
    }
    
    [GeneratedCode("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
    [DebuggerStepThrough()]
    [EditorBrowsable(EditorBrowsableState.Advanced)]
    [MessageContractAttribute(WrapperName="sendSMSResponse", WrapperNamespace="http://mw6.mimevel.de/axis/services/Sms", IsWrapped=true)]
    public class sendSMSResponse {
        
        [MessageBodyMemberAttribute(Namespace="", Order=0)]
        public string[] sendSMSReturn;
        
        public sendSMSResponse() {
        }
        
        public sendSMSResponse(string[] sendSMSReturn) {
            this.sendSMSReturn = sendSMSReturn;
        }
    }
    
    [GeneratedCode("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
    [DebuggerStepThrough()]
    public class SmsClient : ClientBase<Sms>, Sms {
        
        public SmsClient() : 
                base(SmsClient.GetDefaultBinding(), SmsClient.GetDefaultEndpointAddress()) {
            this.Endpoint.Name = EndpointConfiguration.Sms.ToString();
        }
        
        public SmsClient(EndpointConfiguration endpointConfiguration) : 
                base(SmsClient.GetBindingForEndpoint(endpointConfiguration), SmsClient.GetEndpointAddress(endpointConfiguration)) {
            this.Endpoint.Name = endpointConfiguration.ToString();
        }
        
        public SmsClient(EndpointConfiguration endpointConfiguration, string remoteAddress) : 
                base(SmsClient.GetBindingForEndpoint(endpointConfiguration), new EndpointAddress(remoteAddress)) {
            this.Endpoint.Name = endpointConfiguration.ToString();
        }
        
        public SmsClient(EndpointConfiguration endpointConfiguration, EndpointAddress remoteAddress) : 
                base(SmsClient.GetBindingForEndpoint(endpointConfiguration), remoteAddress) {
            this.Endpoint.Name = endpointConfiguration.ToString();
        }
        
        public SmsClient(Binding binding, EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }

        [EditorBrowsable(EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<sendSMSResponse> Sms.sendSMSAsync(sendSMSRequest request) {
            return base.Channel.sendSMSAsync(request);
        }
        public System.Threading.Tasks.Task<sendSMSResponse> sendSMSAsync(string user, string pass, string[] recipients, string message) {
            sendSMSRequest inValue = new sendSMSRequest();
            inValue.user = user;
            inValue.pass = pass;
            inValue.recipients = recipients;
            inValue.message = message;
            return ((Sms)(this)).sendSMSAsync(inValue);
        }
        
        private static Binding GetBindingForEndpoint(EndpointConfiguration endpointConfiguration) {
            if ((endpointConfiguration == EndpointConfiguration.Sms)) {
                BasicHttpsBinding result = new BasicHttpsBinding();
                result.MaxBufferSize = int.MaxValue;
                result.ReaderQuotas = System.Xml.XmlDictionaryReaderQuotas.Max;
                result.MaxReceivedMessageSize = 2147483647;
                result.AllowCookies = true;
                return result;
            }
            throw new InvalidOperationException(string.Format("Es wurde kein Endpunkt mit dem Namen \"{0}\" gefunden.", endpointConfiguration));
        }
        
        private static EndpointAddress GetEndpointAddress(EndpointConfiguration endpointConfiguration) {
            if ((endpointConfiguration == EndpointConfiguration.Sms)) {
                return new EndpointAddress("http://mw6.mimevel.de/axis/services/Sms");
            }
            throw new InvalidOperationException(string.Format("Es wurde kein Endpunkt mit dem Namen \"{0}\" gefunden.", endpointConfiguration));
        }
        
        private static Binding GetDefaultBinding() {
            return SmsClient.GetBindingForEndpoint(EndpointConfiguration.Sms);
        }
        
        private static EndpointAddress GetDefaultEndpointAddress() {
            return SmsClient.GetEndpointAddress(EndpointConfiguration.Sms);
        }
        
        public enum EndpointConfiguration {
            
            Sms,
        }
    }
}

namespace telviRio.Contact {
    [GeneratedCode("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
    [DebuggerStepThrough()]
    [EditorBrowsable(EditorBrowsableState.Advanced)]
    [MessageContractAttribute(WrapperName="createOrEditContact", WrapperNamespace="http://contact.soap.mimevel.com", IsWrapped=true)]
    public class createOrEditContactRequest {
        
        [MessageBodyMemberAttribute(Namespace="", Order=0)]
        public string user;
        
        [MessageBodyMemberAttribute(Namespace="", Order=1)]
        public string pass;
        
        [MessageBodyMemberAttribute(Namespace="", Order=2)]
        public string contact;
        
        [MessageBodyMemberAttribute(Namespace="", Order=3)]
        public string login;
        
        [MessageBodyMemberAttribute(Namespace="", Order=4)]
        public string contactPassword;
        
        [MessageBodyMemberAttribute(Namespace="", Order=5)]
        public string title;
        
        [MessageBodyMemberAttribute(Namespace="", Order=6)]
        public string forename;
        
        [MessageBodyMemberAttribute(Namespace="", Order=7)]
        public string surname;
        
        [MessageBodyMemberAttribute(Namespace="", Order=8)]
        public string street;
        
        [MessageBodyMemberAttribute(Namespace="", Order=9)]
        public string city;
        
        [MessageBodyMemberAttribute(Namespace="", Order=10)]
        public string zip;
        
        [MessageBodyMemberAttribute(Namespace="", Order=11)]
        public string phone;
        
        [MessageBodyMemberAttribute(Namespace="", Order=12)]
        public string mobile;
        
        [MessageBodyMemberAttribute(Namespace="", Order=13)]
        public string email;
        
        public createOrEditContactRequest() {
        }
        
        public createOrEditContactRequest(string user, string pass, string contact, string login, string contactPassword, string title, string forename, string surname, string street, string city, string zip, string phone, string mobile, string email) {
            this.user = user;
            this.pass = pass;
            this.contact = contact;
            this.login = login;
            this.contactPassword = contactPassword;
            this.title = title;
            this.forename = forename;
            this.surname = surname;
            this.street = street;
            this.city = city;
            this.zip = zip;
            this.phone = phone;
            this.mobile = mobile;
            this.email = email;
        }
    }
    
    [GeneratedCode("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
    [DebuggerStepThrough()]
    [EditorBrowsable(EditorBrowsableState.Advanced)]
    [MessageContractAttribute(WrapperName="createOrEditContactResponse", WrapperNamespace="http://mw6.mimevel.de/axis/services/Contact", IsWrapped=true)]
    public class createOrEditContactResponse {
        
        public createOrEditContactResponse() {
        }
    }
    
    [GeneratedCode("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
    [DebuggerStepThrough()]
    [EditorBrowsable(EditorBrowsableState.Advanced)]
    [MessageContractAttribute(WrapperName="getUnreadDocCount", WrapperNamespace="http://contact.soap.mimevel.com", IsWrapped=true)]
    public class getUnreadDocCountRequest {
        
        [MessageBodyMemberAttribute(Namespace="", Order=0)]
        public string user;
        
        [MessageBodyMemberAttribute(Namespace="", Order=1)]
        public string pass;
        
        [MessageBodyMemberAttribute(Namespace="", Order=2)]
        public string contact;
        
        public getUnreadDocCountRequest() {
        }
        
        public getUnreadDocCountRequest(string user, string pass, string contact) {
            this.user = user;
            this.pass = pass;
            this.contact = contact;
        }
    }
    
    [GeneratedCode("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
    [DebuggerStepThrough()]
    [EditorBrowsable(EditorBrowsableState.Advanced)]
    [MessageContractAttribute(WrapperName="getUnreadDocCountResponse", WrapperNamespace="http://mw6.mimevel.de/axis/services/Contact", IsWrapped=true)]
    public class getUnreadDocCountResponse {
        
        [MessageBodyMemberAttribute(Namespace="", Order=0)]
        public int getUnreadDocCountReturn;
        
        public getUnreadDocCountResponse() {
        }
        
        public getUnreadDocCountResponse(int getUnreadDocCountReturn) {
            this.getUnreadDocCountReturn = getUnreadDocCountReturn;
        }
    }
    
    [GeneratedCode("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
    [DebuggerStepThrough()]
    [EditorBrowsable(EditorBrowsableState.Advanced)]
    [MessageContractAttribute(WrapperName="exist", WrapperNamespace="http://contact.soap.mimevel.com", IsWrapped=true)]
    public class existRequest {
        
        [MessageBodyMemberAttribute(Namespace="", Order=0)]
        public string user;
        
        [MessageBodyMemberAttribute(Namespace="", Order=1)]
        public string pass;
        
        [MessageBodyMemberAttribute(Namespace="", Order=2)]
        public string contactId;
        
        public existRequest() {
        }
        
        public existRequest(string user, string pass, string contactId) {
            this.user = user;
            this.pass = pass;
            this.contactId = contactId;
        }
    }
    
    [GeneratedCode("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
    [DebuggerStepThrough()]
    [EditorBrowsable(EditorBrowsableState.Advanced)]
    [MessageContractAttribute(WrapperName="existResponse", WrapperNamespace="http://mw6.mimevel.de/axis/services/Contact", IsWrapped=true)]
    public class existResponse {
        
        [MessageBodyMemberAttribute(Namespace="", Order=0)]
        public bool existReturn;
        
        public existResponse() {
        }
        
        public existResponse(bool existReturn) {
            this.existReturn = existReturn;
        }
    }
    
    [GeneratedCode("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
    [DebuggerStepThrough()]
    [SoapTypeAttribute(Namespace="http://soap.mimevel.com")]
    public class ContactBean {
        
        private string cityField;
        
        private string emailField;
        
        private string forenameField;
        
        private string idField;
        
        private string loginField;
        
        private string mobileField;
        
        private string ownerField;
        
        private string phoneField;
        
        private string pwdField;
        
        private string streetField;
        
        private string surnameField;
        
        private string titleField;
        
        private string zipField;
        
        [SoapElementAttribute(IsNullable=true)]
        public string city {
            get {
                return this.cityField;
            }
            set {
                this.cityField = value;
            }
        }
        
        [SoapElementAttribute(IsNullable=true)]
        public string email {
            get {
                return this.emailField;
            }
            set {
                this.emailField = value;
            }
        }
        
        [SoapElementAttribute(IsNullable=true)]
        public string forename {
            get {
                return this.forenameField;
            }
            set {
                this.forenameField = value;
            }
        }
        
        [SoapElementAttribute(IsNullable=true)]
        public string id {
            get {
                return this.idField;
            }
            set {
                this.idField = value;
            }
        }
        
        [SoapElementAttribute(IsNullable=true)]
        public string login {
            get {
                return this.loginField;
            }
            set {
                this.loginField = value;
            }
        }
        
        [SoapElementAttribute(IsNullable=true)]
        public string mobile {
            get {
                return this.mobileField;
            }
            set {
                this.mobileField = value;
            }
        }
        
        [SoapElementAttribute(IsNullable=true)]
        public string owner {
            get {
                return this.ownerField;
            }
            set {
                this.ownerField = value;
            }
        }
        
        [SoapElementAttribute(IsNullable=true)]
        public string phone {
            get {
                return this.phoneField;
            }
            set {
                this.phoneField = value;
            }
        }
        
        [SoapElementAttribute(IsNullable=true)]
        public string pwd {
            get {
                return this.pwdField;
            }
            set {
                this.pwdField = value;
            }
        }
        
        [SoapElementAttribute(IsNullable=true)]
        public string street {
            get {
                return this.streetField;
            }
            set {
                this.streetField = value;
            }
        }
        
        [SoapElementAttribute(IsNullable=true)]
        public string surname {
            get {
                return this.surnameField;
            }
            set {
                this.surnameField = value;
            }
        }
        
        [SoapElementAttribute(IsNullable=true)]
        public string title {
            get {
                return this.titleField;
            }
            set {
                this.titleField = value;
            }
        }
        
        [SoapElementAttribute(IsNullable=true)]
        public string zip {
            get {
                return this.zipField;
            }
            set {
                this.zipField = value;
            }
        }
    }

    [GeneratedCode("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
    [DebuggerStepThrough()]
    [EditorBrowsable(EditorBrowsableState.Advanced)]
    [MessageContractAttribute(WrapperName="getContact", WrapperNamespace="http://contact.soap.mimevel.com", IsWrapped=true)]
    public class getContactRequest {
        
        [MessageBodyMemberAttribute(Namespace="", Order=0)]
        public string user;
        
        [MessageBodyMemberAttribute(Namespace="", Order=1)]
        public string pass;
        
        [MessageBodyMemberAttribute(Namespace="", Order=2)]
        public string contact;
        
        public getContactRequest() {
        }
        
        public getContactRequest(string user, string pass, string contact) {
            this.user = user;
            this.pass = pass;
            this.contact = contact;
        }
    }
    
    [GeneratedCode("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
    [DebuggerStepThrough()]
    [EditorBrowsable(EditorBrowsableState.Advanced)]
    [MessageContractAttribute(WrapperName="getContactResponse", WrapperNamespace="http://mw6.mimevel.de/axis/services/Contact", IsWrapped=true)]
    public class getContactResponse {
        
        [MessageBodyMemberAttribute(Namespace="", Order=0)]
        public ContactBean getContactReturn;
        
        public getContactResponse() {
        }
        
        public getContactResponse(ContactBean getContactReturn) {
            this.getContactReturn = getContactReturn;
        }
    }
    
    [GeneratedCode("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
    [DebuggerStepThrough()]
    [EditorBrowsable(EditorBrowsableState.Advanced)]
    [MessageContractAttribute(WrapperName="getAllContacts", WrapperNamespace="http://contact.soap.mimevel.com", IsWrapped=true)]
    public class getAllContactsRequest {
        
        [MessageBodyMemberAttribute(Namespace="", Order=0)]
        public string user;
        
        [MessageBodyMemberAttribute(Namespace="", Order=1)]
        public string pass;
        
        public getAllContactsRequest() {
        }
        
        public getAllContactsRequest(string user, string pass) {
            this.user = user;
            this.pass = pass;
        }
    }
    
    [GeneratedCode("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
    [DebuggerStepThrough()]
    [EditorBrowsable(EditorBrowsableState.Advanced)]
    [MessageContractAttribute(WrapperName="getAllContactsResponse", WrapperNamespace="http://mw6.mimevel.de/axis/services/Contact", IsWrapped=true)]
    public class getAllContactsResponse {
        
        [MessageBodyMemberAttribute(Namespace="", Order=0)]
        public ContactBean[] getAllContactsReturn;
        
        public getAllContactsResponse() {
        }
        
        public getAllContactsResponse(ContactBean[] getAllContactsReturn) {
            this.getAllContactsReturn = getAllContactsReturn;
        }
    }
    
    [GeneratedCode("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
    [DebuggerStepThrough()]
    [EditorBrowsable(EditorBrowsableState.Advanced)]
    [MessageContractAttribute(WrapperName="delete", WrapperNamespace="http://contact.soap.mimevel.com", IsWrapped=true)]
    public class deleteRequest {
        
        [MessageBodyMemberAttribute(Namespace="", Order=0)]
        public string user;
        
        [MessageBodyMemberAttribute(Namespace="", Order=1)]
        public string pass;
        
        [MessageBodyMemberAttribute(Namespace="", Order=2)]
        public string contact;
        
        public deleteRequest() {
        }
        
        public deleteRequest(string user, string pass, string contact) {
            this.user = user;
            this.pass = pass;
            this.contact = contact;
        }
    }
    
    [GeneratedCode("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
    [DebuggerStepThrough()]
    [EditorBrowsable(EditorBrowsableState.Advanced)]
    [MessageContractAttribute(WrapperName="deleteResponse", WrapperNamespace="http://mw6.mimevel.de/axis/services/Contact", IsWrapped=true)]
    public class deleteResponse {
        
        public deleteResponse() {
        }
    }
    
    [GeneratedCode("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
    [DebuggerStepThrough()]
    public class ContactClient : ClientBase<Contact>, Contact {
        
        public ContactClient() : 
                base(ContactClient.GetDefaultBinding(), ContactClient.GetDefaultEndpointAddress()) {
            this.Endpoint.Name = EndpointConfiguration.Contact.ToString();
        }
        
        public ContactClient(EndpointConfiguration endpointConfiguration) : 
                base(ContactClient.GetBindingForEndpoint(endpointConfiguration), ContactClient.GetEndpointAddress(endpointConfiguration)) {
            this.Endpoint.Name = endpointConfiguration.ToString();
        }
        
        public ContactClient(EndpointConfiguration endpointConfiguration, string remoteAddress) : 
                base(ContactClient.GetBindingForEndpoint(endpointConfiguration), new EndpointAddress(remoteAddress)) {
            this.Endpoint.Name = endpointConfiguration.ToString();
        }
        
        public ContactClient(EndpointConfiguration endpointConfiguration, EndpointAddress remoteAddress) : 
                base(ContactClient.GetBindingForEndpoint(endpointConfiguration), remoteAddress) {
            this.Endpoint.Name = endpointConfiguration.ToString();
        }
        
        public ContactClient(Binding binding, EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        [EditorBrowsable(EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<getUnreadDocCountResponse> Contact.getUnreadDocCountAsync(getUnreadDocCountRequest request) {
            return base.Channel.getUnreadDocCountAsync(request);
        }
        public System.Threading.Tasks.Task<getUnreadDocCountResponse> getUnreadDocCountAsync(string user, string pass, string contact) {
            getUnreadDocCountRequest inValue = new getUnreadDocCountRequest();
            inValue.user = user;
            inValue.pass = pass;
            inValue.contact = contact;
            return ((Contact)(this)).getUnreadDocCountAsync(inValue);
        }
        
        private static Binding GetBindingForEndpoint(EndpointConfiguration endpointConfiguration) {
            if ((endpointConfiguration == EndpointConfiguration.Contact)) {
                BasicHttpsBinding result = new BasicHttpsBinding();
                result.MaxBufferSize = int.MaxValue;
                result.ReaderQuotas = System.Xml.XmlDictionaryReaderQuotas.Max;
                result.MaxReceivedMessageSize = 2147483647;
                result.AllowCookies = true;
                return result;
            }
            throw new InvalidOperationException(string.Format("Es wurde kein Endpunkt mit dem Namen \"{0}\" gefunden.", endpointConfiguration));
        }
        
        private static EndpointAddress GetEndpointAddress(EndpointConfiguration endpointConfiguration) {
            if ((endpointConfiguration == EndpointConfiguration.Contact)) {
                return new EndpointAddress("http://mw6.mimevel.de/axis/services/Contact");
            }
            throw new InvalidOperationException(string.Format("Es wurde kein Endpunkt mit dem Namen \"{0}\" gefunden.", endpointConfiguration));
        }
        
        private static Binding GetDefaultBinding() {
            return ContactClient.GetBindingForEndpoint(EndpointConfiguration.Contact);
        }
        
        private static EndpointAddress GetDefaultEndpointAddress() {
            return ContactClient.GetEndpointAddress(EndpointConfiguration.Contact);
        }
        
        public enum EndpointConfiguration {
            
            Contact,
        }
    }
}

namespace telviRio.Archiv {
    [GeneratedCode("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
    [DebuggerStepThrough()]
    [EditorBrowsable(EditorBrowsableState.Advanced)]
    [MessageContractAttribute(WrapperName="uploadDeferred", WrapperNamespace="http://archiv.soap.mimevel.com", IsWrapped=true)]
    public class uploadDeferredRequest {
        
        [MessageBodyMemberAttribute(Namespace="", Order=0)]
        public string sender;
        
        [MessageBodyMemberAttribute(Namespace="", Order=1)]
        public string pass;
        
        [MessageBodyMemberAttribute(Namespace="", Order=2)]
        public string recipient;
        
        [MessageBodyMemberAttribute(Namespace="", Order=3)]
        public string mime;
        
        [MessageBodyMemberAttribute(Namespace="", Order=4)]
        public string docName;
        
        [MessageBodyMemberAttribute(Namespace="", Order=5)]
        public string docDescription;
        
        [MessageBodyMemberAttribute(Namespace="", Order=6)]
        public System.DateTime expiration;
        
        [MessageBodyMemberAttribute(Namespace="", Order=7)]
        public System.DateTime delivery;
        
        [MessageBodyMemberAttribute(Namespace="", Order=8)]
        [SoapElementAttribute(DataType="base64Binary")]
        public byte[] document;
        
        public uploadDeferredRequest() {
        }
        
        public uploadDeferredRequest(string sender, string pass, string recipient, string mime, string docName, string docDescription, System.DateTime expiration, System.DateTime delivery, byte[] document) {
            this.sender = sender;
            this.pass = pass;
            this.recipient = recipient;
            this.mime = mime;
            this.docName = docName;
            this.docDescription = docDescription;
            this.expiration = expiration;
            this.delivery = delivery;
            this.document = document;
        }
    }
    
    [GeneratedCode("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
    [DebuggerStepThrough()]
    [EditorBrowsable(EditorBrowsableState.Advanced)]
    [MessageContractAttribute(WrapperName="uploadDeferredResponse", WrapperNamespace="http://mw6.mimevel.de/axis/services/Archiv", IsWrapped=true)]
    public class uploadDeferredResponse {
        
        public uploadDeferredResponse() {
        }
    }
}
