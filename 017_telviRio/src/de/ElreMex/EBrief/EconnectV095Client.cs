namespace de.ElreMex.EBrief {
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    public class EconnectV095Client : System.ServiceModel.ClientBase<EconnectV095>, EconnectV095 {
        
        public enum EndpointConfiguration {
            
            EconnectV095Port,
        }
        
        public EconnectV095Client() : 
                base(GetDefaultBinding(), GetDefaultEndpointAddress()) {
            this.Endpoint.Name = EndpointConfiguration.EconnectV095Port.ToString();
        }
        
        public EconnectV095Client(EndpointConfiguration endpointConfiguration) : 
                base(GetBindingForEndpoint(endpointConfiguration), GetEndpointAddress(endpointConfiguration)) {
            this.Endpoint.Name = endpointConfiguration.ToString();
        }
        
        public EconnectV095Client(EndpointConfiguration endpointConfiguration, string remoteAddress) : 
                base(GetBindingForEndpoint(endpointConfiguration), new System.ServiceModel.EndpointAddress(remoteAddress)) {
            this.Endpoint.Name = endpointConfiguration.ToString();
        }
        
        public EconnectV095Client(EndpointConfiguration endpointConfiguration, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(GetBindingForEndpoint(endpointConfiguration), remoteAddress) {
            this.Endpoint.Name = endpointConfiguration.ToString();
        }
        
        public EconnectV095Client(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<findPortalProcessJobIdsByPBPInputIdResponse> EconnectV095.findPortalProcessJobIdsByPBPInputIdAsync(findPortalProcessJobIdsByPBPInputId request) {
            return base.Channel.findPortalProcessJobIdsByPBPInputIdAsync(request);
        }
        
        public System.Threading.Tasks.Task<findPortalProcessJobIdsByPBPInputIdResponse> findPortalProcessJobIdsByPBPInputIdAsync(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, long pbpInputId) {
            findPortalProcessJobIdsByPBPInputId inValue = new findPortalProcessJobIdsByPBPInputId();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.referenceCustomerNumber = referenceCustomerNumber;
            inValue.referenceCustomer = referenceCustomer;
            inValue.referenceCustomerBranch = referenceCustomerBranch;
            inValue.referenceCustomerUser = referenceCustomerUser;
            inValue.codeCustomer = codeCustomer;
            inValue.pbpInputId = pbpInputId;
            return ((EconnectV095)(this)).findPortalProcessJobIdsByPBPInputIdAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<commitProcessResponse> EconnectV095.commitProcessAsync(commitProcess request) {
            return base.Channel.commitProcessAsync(request);
        }
        
        public System.Threading.Tasks.Task<commitProcessResponse> commitProcessAsync(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, long portalProcessJobId, bool rollback) {
            commitProcess inValue = new commitProcess();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.referenceCustomerNumber = referenceCustomerNumber;
            inValue.referenceCustomer = referenceCustomer;
            inValue.referenceCustomerBranch = referenceCustomerBranch;
            inValue.referenceCustomerUser = referenceCustomerUser;
            inValue.codeCustomer = codeCustomer;
            inValue.portalProcessJobId = portalProcessJobId;
            inValue.rollback = rollback;
            return ((EconnectV095)(this)).commitProcessAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<addPBPInputSingleFileToPreparedProcessResponse> EconnectV095.addPBPInputSingleFileToPreparedProcessAsync(addPBPInputSingleFileToPreparedProcess request) {
            return base.Channel.addPBPInputSingleFileToPreparedProcessAsync(request);
        }
        
        public System.Threading.Tasks.Task<addPBPInputSingleFileToPreparedProcessResponse> addPBPInputSingleFileToPreparedProcessAsync(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, long portalProcessJobId, string[] customerAttributes, string fileName, byte[] fileAsByteArray) {
            addPBPInputSingleFileToPreparedProcess inValue = new addPBPInputSingleFileToPreparedProcess();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.referenceCustomerNumber = referenceCustomerNumber;
            inValue.referenceCustomer = referenceCustomer;
            inValue.referenceCustomerBranch = referenceCustomerBranch;
            inValue.referenceCustomerUser = referenceCustomerUser;
            inValue.codeCustomer = codeCustomer;
            inValue.portalProcessJobId = portalProcessJobId;
            inValue.customerAttributes = customerAttributes;
            inValue.fileName = fileName;
            inValue.fileAsByteArray = fileAsByteArray;
            return ((EconnectV095)(this)).addPBPInputSingleFileToPreparedProcessAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<getPortalDocumentErrorImageFileByPortalDocumentIdResponse> EconnectV095.getPortalDocumentErrorImageFileByPortalDocumentIdAsync(getPortalDocumentErrorImageFileByPortalDocumentId request) {
            return base.Channel.getPortalDocumentErrorImageFileByPortalDocumentIdAsync(request);
        }
        
        public System.Threading.Tasks.Task<getPortalDocumentErrorImageFileByPortalDocumentIdResponse> getPortalDocumentErrorImageFileByPortalDocumentIdAsync(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, long portalDocumentId) {
            getPortalDocumentErrorImageFileByPortalDocumentId inValue = new getPortalDocumentErrorImageFileByPortalDocumentId();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.referenceCustomerNumber = referenceCustomerNumber;
            inValue.referenceCustomer = referenceCustomer;
            inValue.referenceCustomerBranch = referenceCustomerBranch;
            inValue.referenceCustomerUser = referenceCustomerUser;
            inValue.codeCustomer = codeCustomer;
            inValue.portalDocumentId = portalDocumentId;
            return ((EconnectV095)(this)).getPortalDocumentErrorImageFileByPortalDocumentIdAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<getPortalProcessJobByIdResponse> EconnectV095.getPortalProcessJobByIdAsync(getPortalProcessJobById request) {
            return base.Channel.getPortalProcessJobByIdAsync(request);
        }
        
        public System.Threading.Tasks.Task<getPortalProcessJobByIdResponse> getPortalProcessJobByIdAsync(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, long portalProcessJobId) {
            getPortalProcessJobById inValue = new getPortalProcessJobById();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.referenceCustomerNumber = referenceCustomerNumber;
            inValue.referenceCustomer = referenceCustomer;
            inValue.referenceCustomerBranch = referenceCustomerBranch;
            inValue.referenceCustomerUser = referenceCustomerUser;
            inValue.codeCustomer = codeCustomer;
            inValue.portalProcessJobId = portalProcessJobId;
            return ((EconnectV095)(this)).getPortalProcessJobByIdAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<addPBPFileAsLetterPaperToPreparedProcessAndInputResponse> EconnectV095.addPBPFileAsLetterPaperToPreparedProcessAndInputAsync(addPBPFileAsLetterPaperToPreparedProcessAndInput request) {
            return base.Channel.addPBPFileAsLetterPaperToPreparedProcessAndInputAsync(request);
        }
        
        public System.Threading.Tasks.Task<addPBPFileAsLetterPaperToPreparedProcessAndInputResponse> addPBPFileAsLetterPaperToPreparedProcessAndInputAsync(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, long portalProcessJobId, long inputId, string fileName, byte[] fileAsByteArray) {
            addPBPFileAsLetterPaperToPreparedProcessAndInput inValue = new addPBPFileAsLetterPaperToPreparedProcessAndInput();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.referenceCustomerNumber = referenceCustomerNumber;
            inValue.referenceCustomer = referenceCustomer;
            inValue.referenceCustomerBranch = referenceCustomerBranch;
            inValue.referenceCustomerUser = referenceCustomerUser;
            inValue.codeCustomer = codeCustomer;
            inValue.portalProcessJobId = portalProcessJobId;
            inValue.inputId = inputId;
            inValue.fileName = fileName;
            inValue.fileAsByteArray = fileAsByteArray;
            return ((EconnectV095)(this)).addPBPFileAsLetterPaperToPreparedProcessAndInputAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<addPBPFileAsLetterPaperToPreparedProcessResponse> EconnectV095.addPBPFileAsLetterPaperToPreparedProcessAsync(addPBPFileAsLetterPaperToPreparedProcess request) {
            return base.Channel.addPBPFileAsLetterPaperToPreparedProcessAsync(request);
        }
        
        public System.Threading.Tasks.Task<addPBPFileAsLetterPaperToPreparedProcessResponse> addPBPFileAsLetterPaperToPreparedProcessAsync(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, long portalProcessJobId, string fileName, byte[] fileAsByteArray) {
            addPBPFileAsLetterPaperToPreparedProcess inValue = new addPBPFileAsLetterPaperToPreparedProcess();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.referenceCustomerNumber = referenceCustomerNumber;
            inValue.referenceCustomer = referenceCustomer;
            inValue.referenceCustomerBranch = referenceCustomerBranch;
            inValue.referenceCustomerUser = referenceCustomerUser;
            inValue.codeCustomer = codeCustomer;
            inValue.portalProcessJobId = portalProcessJobId;
            inValue.fileName = fileName;
            inValue.fileAsByteArray = fileAsByteArray;
            return ((EconnectV095)(this)).addPBPFileAsLetterPaperToPreparedProcessAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<setPortalDocumentStatusCodeByPortalProcessJobIdAndPortalDocumentStatusCodeResponse> EconnectV095.setPortalDocumentStatusCodeByPortalProcessJobIdAndPortalDocumentStatusCodeAsync(setPortalDocumentStatusCodeByPortalProcessJobIdAndPortalDocumentStatusCode request) {
            return base.Channel.setPortalDocumentStatusCodeByPortalProcessJobIdAndPortalDocumentStatusCodeAsync(request);
        }
        
        public System.Threading.Tasks.Task<setPortalDocumentStatusCodeByPortalProcessJobIdAndPortalDocumentStatusCodeResponse> setPortalDocumentStatusCodeByPortalProcessJobIdAndPortalDocumentStatusCodeAsync(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, long portalProcessJobId, string currentPortalDocumentStatusCode, string portalDocumentStatusCode) {
            setPortalDocumentStatusCodeByPortalProcessJobIdAndPortalDocumentStatusCode inValue = new setPortalDocumentStatusCodeByPortalProcessJobIdAndPortalDocumentStatusCode();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.referenceCustomerNumber = referenceCustomerNumber;
            inValue.referenceCustomer = referenceCustomer;
            inValue.referenceCustomerBranch = referenceCustomerBranch;
            inValue.referenceCustomerUser = referenceCustomerUser;
            inValue.codeCustomer = codeCustomer;
            inValue.portalProcessJobId = portalProcessJobId;
            inValue.currentPortalDocumentStatusCode = currentPortalDocumentStatusCode;
            inValue.portalDocumentStatusCode = portalDocumentStatusCode;
            return ((EconnectV095)(this)).setPortalDocumentStatusCodeByPortalProcessJobIdAndPortalDocumentStatusCodeAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<setPortalProcessJobStatusCodeByPortalProcessJobIdResponse> EconnectV095.setPortalProcessJobStatusCodeByPortalProcessJobIdAsync(setPortalProcessJobStatusCodeByPortalProcessJobId request) {
            return base.Channel.setPortalProcessJobStatusCodeByPortalProcessJobIdAsync(request);
        }
        
        public System.Threading.Tasks.Task<setPortalProcessJobStatusCodeByPortalProcessJobIdResponse> setPortalProcessJobStatusCodeByPortalProcessJobIdAsync(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, long portalProcessJobId, string portalProcessJobStatusCode) {
            setPortalProcessJobStatusCodeByPortalProcessJobId inValue = new setPortalProcessJobStatusCodeByPortalProcessJobId();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.referenceCustomerNumber = referenceCustomerNumber;
            inValue.referenceCustomer = referenceCustomer;
            inValue.referenceCustomerBranch = referenceCustomerBranch;
            inValue.referenceCustomerUser = referenceCustomerUser;
            inValue.codeCustomer = codeCustomer;
            inValue.portalProcessJobId = portalProcessJobId;
            inValue.portalProcessJobStatusCode = portalProcessJobStatusCode;
            return ((EconnectV095)(this)).setPortalProcessJobStatusCodeByPortalProcessJobIdAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<addPBPFileAsAttachmentToPreparedProcessAndInputResponse> EconnectV095.addPBPFileAsAttachmentToPreparedProcessAndInputAsync(addPBPFileAsAttachmentToPreparedProcessAndInput request) {
            return base.Channel.addPBPFileAsAttachmentToPreparedProcessAndInputAsync(request);
        }
        
        public System.Threading.Tasks.Task<addPBPFileAsAttachmentToPreparedProcessAndInputResponse> addPBPFileAsAttachmentToPreparedProcessAndInputAsync(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, long portalProcessJobId, long inputId, string fileName, byte[] fileAsByteArray) {
            addPBPFileAsAttachmentToPreparedProcessAndInput inValue = new addPBPFileAsAttachmentToPreparedProcessAndInput();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.referenceCustomerNumber = referenceCustomerNumber;
            inValue.referenceCustomer = referenceCustomer;
            inValue.referenceCustomerBranch = referenceCustomerBranch;
            inValue.referenceCustomerUser = referenceCustomerUser;
            inValue.codeCustomer = codeCustomer;
            inValue.portalProcessJobId = portalProcessJobId;
            inValue.inputId = inputId;
            inValue.fileName = fileName;
            inValue.fileAsByteArray = fileAsByteArray;
            return ((EconnectV095)(this)).addPBPFileAsAttachmentToPreparedProcessAndInputAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<getPortalDocumentBinaryWithMarksByPortalDocumentIdResponse> EconnectV095.getPortalDocumentBinaryWithMarksByPortalDocumentIdAsync(getPortalDocumentBinaryWithMarksByPortalDocumentId request) {
            return base.Channel.getPortalDocumentBinaryWithMarksByPortalDocumentIdAsync(request);
        }
        
        public System.Threading.Tasks.Task<getPortalDocumentBinaryWithMarksByPortalDocumentIdResponse> getPortalDocumentBinaryWithMarksByPortalDocumentIdAsync(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, long portalDocumentId) {
            getPortalDocumentBinaryWithMarksByPortalDocumentId inValue = new getPortalDocumentBinaryWithMarksByPortalDocumentId();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.referenceCustomerNumber = referenceCustomerNumber;
            inValue.referenceCustomer = referenceCustomer;
            inValue.referenceCustomerBranch = referenceCustomerBranch;
            inValue.referenceCustomerUser = referenceCustomerUser;
            inValue.codeCustomer = codeCustomer;
            inValue.portalDocumentId = portalDocumentId;
            return ((EconnectV095)(this)).getPortalDocumentBinaryWithMarksByPortalDocumentIdAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<getPortalDocumentErrorImageBinaryByPortalDocumentIdResponse> EconnectV095.getPortalDocumentErrorImageBinaryByPortalDocumentIdAsync(getPortalDocumentErrorImageBinaryByPortalDocumentId request) {
            return base.Channel.getPortalDocumentErrorImageBinaryByPortalDocumentIdAsync(request);
        }
        
        public System.Threading.Tasks.Task<getPortalDocumentErrorImageBinaryByPortalDocumentIdResponse> getPortalDocumentErrorImageBinaryByPortalDocumentIdAsync(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, long portalDocumentId) {
            getPortalDocumentErrorImageBinaryByPortalDocumentId inValue = new getPortalDocumentErrorImageBinaryByPortalDocumentId();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.referenceCustomerNumber = referenceCustomerNumber;
            inValue.referenceCustomer = referenceCustomer;
            inValue.referenceCustomerBranch = referenceCustomerBranch;
            inValue.referenceCustomerUser = referenceCustomerUser;
            inValue.codeCustomer = codeCustomer;
            inValue.portalDocumentId = portalDocumentId;
            return ((EconnectV095)(this)).getPortalDocumentErrorImageBinaryByPortalDocumentIdAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<findPortalProcessJobCustomerAttributesByPortalProcessJobIdResponse> EconnectV095.findPortalProcessJobCustomerAttributesByPortalProcessJobIdAsync(findPortalProcessJobCustomerAttributesByPortalProcessJobId request) {
            return base.Channel.findPortalProcessJobCustomerAttributesByPortalProcessJobIdAsync(request);
        }
        
        public System.Threading.Tasks.Task<findPortalProcessJobCustomerAttributesByPortalProcessJobIdResponse> findPortalProcessJobCustomerAttributesByPortalProcessJobIdAsync(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, long portalProcessJobId) {
            findPortalProcessJobCustomerAttributesByPortalProcessJobId inValue = new findPortalProcessJobCustomerAttributesByPortalProcessJobId();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.referenceCustomerNumber = referenceCustomerNumber;
            inValue.referenceCustomer = referenceCustomer;
            inValue.referenceCustomerBranch = referenceCustomerBranch;
            inValue.referenceCustomerUser = referenceCustomerUser;
            inValue.codeCustomer = codeCustomer;
            inValue.portalProcessJobId = portalProcessJobId;
            return ((EconnectV095)(this)).findPortalProcessJobCustomerAttributesByPortalProcessJobIdAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<getPortalDocumentCollectionByPortalProcessJobIdResponse> EconnectV095.getPortalDocumentCollectionByPortalProcessJobIdAsync(getPortalDocumentCollectionByPortalProcessJobId request) {
            return base.Channel.getPortalDocumentCollectionByPortalProcessJobIdAsync(request);
        }
        
        public System.Threading.Tasks.Task<getPortalDocumentCollectionByPortalProcessJobIdResponse> getPortalDocumentCollectionByPortalProcessJobIdAsync(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, long portalProcessJobId) {
            getPortalDocumentCollectionByPortalProcessJobId inValue = new getPortalDocumentCollectionByPortalProcessJobId();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.referenceCustomerNumber = referenceCustomerNumber;
            inValue.referenceCustomer = referenceCustomer;
            inValue.referenceCustomerBranch = referenceCustomerBranch;
            inValue.referenceCustomerUser = referenceCustomerUser;
            inValue.codeCustomer = codeCustomer;
            inValue.portalProcessJobId = portalProcessJobId;
            return ((EconnectV095)(this)).getPortalDocumentCollectionByPortalProcessJobIdAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<getPortalDocumentAddressImageFileByPortalDocumentIdResponse> EconnectV095.getPortalDocumentAddressImageFileByPortalDocumentIdAsync(getPortalDocumentAddressImageFileByPortalDocumentId request) {
            return base.Channel.getPortalDocumentAddressImageFileByPortalDocumentIdAsync(request);
        }
        
        public System.Threading.Tasks.Task<getPortalDocumentAddressImageFileByPortalDocumentIdResponse> getPortalDocumentAddressImageFileByPortalDocumentIdAsync(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, long portalDocumentId) {
            getPortalDocumentAddressImageFileByPortalDocumentId inValue = new getPortalDocumentAddressImageFileByPortalDocumentId();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.referenceCustomerNumber = referenceCustomerNumber;
            inValue.referenceCustomer = referenceCustomer;
            inValue.referenceCustomerBranch = referenceCustomerBranch;
            inValue.referenceCustomerUser = referenceCustomerUser;
            inValue.codeCustomer = codeCustomer;
            inValue.portalDocumentId = portalDocumentId;
            return ((EconnectV095)(this)).getPortalDocumentAddressImageFileByPortalDocumentIdAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<getPortalProcessJobStatisticByPortalProcessJobIdResponse> EconnectV095.getPortalProcessJobStatisticByPortalProcessJobIdAsync(getPortalProcessJobStatisticByPortalProcessJobId request) {
            return base.Channel.getPortalProcessJobStatisticByPortalProcessJobIdAsync(request);
        }
        
        public System.Threading.Tasks.Task<getPortalProcessJobStatisticByPortalProcessJobIdResponse> getPortalProcessJobStatisticByPortalProcessJobIdAsync(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, long portalProcessJobId) {
            getPortalProcessJobStatisticByPortalProcessJobId inValue = new getPortalProcessJobStatisticByPortalProcessJobId();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.referenceCustomerNumber = referenceCustomerNumber;
            inValue.referenceCustomer = referenceCustomer;
            inValue.referenceCustomerBranch = referenceCustomerBranch;
            inValue.referenceCustomerUser = referenceCustomerUser;
            inValue.codeCustomer = codeCustomer;
            inValue.portalProcessJobId = portalProcessJobId;
            return ((EconnectV095)(this)).getPortalProcessJobStatisticByPortalProcessJobIdAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<getPortalDocumentBinaryByPortalDocumentIdResponse> EconnectV095.getPortalDocumentBinaryByPortalDocumentIdAsync(getPortalDocumentBinaryByPortalDocumentId request) {
            return base.Channel.getPortalDocumentBinaryByPortalDocumentIdAsync(request);
        }
        
        public System.Threading.Tasks.Task<getPortalDocumentBinaryByPortalDocumentIdResponse> getPortalDocumentBinaryByPortalDocumentIdAsync(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, long portalDocumentId) {
            getPortalDocumentBinaryByPortalDocumentId inValue = new getPortalDocumentBinaryByPortalDocumentId();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.referenceCustomerNumber = referenceCustomerNumber;
            inValue.referenceCustomer = referenceCustomer;
            inValue.referenceCustomerBranch = referenceCustomerBranch;
            inValue.referenceCustomerUser = referenceCustomerUser;
            inValue.codeCustomer = codeCustomer;
            inValue.portalDocumentId = portalDocumentId;
            return ((EconnectV095)(this)).getPortalDocumentBinaryByPortalDocumentIdAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<findPortalDocumentArticleInformationByPortalProcessJobIdResponse> EconnectV095.findPortalDocumentArticleInformationByPortalProcessJobIdAsync(findPortalDocumentArticleInformationByPortalProcessJobId request) {
            return base.Channel.findPortalDocumentArticleInformationByPortalProcessJobIdAsync(request);
        }
        
        public System.Threading.Tasks.Task<findPortalDocumentArticleInformationByPortalProcessJobIdResponse> findPortalDocumentArticleInformationByPortalProcessJobIdAsync(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, long portalProcessJobId) {
            findPortalDocumentArticleInformationByPortalProcessJobId inValue = new findPortalDocumentArticleInformationByPortalProcessJobId();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.referenceCustomerNumber = referenceCustomerNumber;
            inValue.referenceCustomer = referenceCustomer;
            inValue.referenceCustomerBranch = referenceCustomerBranch;
            inValue.referenceCustomerUser = referenceCustomerUser;
            inValue.codeCustomer = codeCustomer;
            inValue.portalProcessJobId = portalProcessJobId;
            return ((EconnectV095)(this)).findPortalDocumentArticleInformationByPortalProcessJobIdAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<prepareProcessResponse> EconnectV095.prepareProcessAsync(prepareProcess request) {
            return base.Channel.prepareProcessAsync(request);
        }
        
        public System.Threading.Tasks.Task<prepareProcessResponse> prepareProcessAsync(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, string[] customerAttributes) {
            prepareProcess inValue = new prepareProcess();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.referenceCustomerNumber = referenceCustomerNumber;
            inValue.referenceCustomer = referenceCustomer;
            inValue.referenceCustomerBranch = referenceCustomerBranch;
            inValue.referenceCustomerUser = referenceCustomerUser;
            inValue.codeCustomer = codeCustomer;
            inValue.customerAttributes = customerAttributes;
            return ((EconnectV095)(this)).prepareProcessAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<getPortalDocumentByIdResponse> EconnectV095.getPortalDocumentByIdAsync(getPortalDocumentById request) {
            return base.Channel.getPortalDocumentByIdAsync(request);
        }
        
        public System.Threading.Tasks.Task<getPortalDocumentByIdResponse> getPortalDocumentByIdAsync(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, long portalDocumentId) {
            getPortalDocumentById inValue = new getPortalDocumentById();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.referenceCustomerNumber = referenceCustomerNumber;
            inValue.referenceCustomer = referenceCustomer;
            inValue.referenceCustomerBranch = referenceCustomerBranch;
            inValue.referenceCustomerUser = referenceCustomerUser;
            inValue.codeCustomer = codeCustomer;
            inValue.portalDocumentId = portalDocumentId;
            return ((EconnectV095)(this)).getPortalDocumentByIdAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<setPortalDocumentStatusCodeByPortalProcessJobIdAndPortalDocumentIdResponse> EconnectV095.setPortalDocumentStatusCodeByPortalProcessJobIdAndPortalDocumentIdAsync(setPortalDocumentStatusCodeByPortalProcessJobIdAndPortalDocumentId request) {
            return base.Channel.setPortalDocumentStatusCodeByPortalProcessJobIdAndPortalDocumentIdAsync(request);
        }
        
        public System.Threading.Tasks.Task<setPortalDocumentStatusCodeByPortalProcessJobIdAndPortalDocumentIdResponse> setPortalDocumentStatusCodeByPortalProcessJobIdAndPortalDocumentIdAsync(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, long portalProcessJobId, long portalDocumentId, string portalDocumentStatusCode) {
            setPortalDocumentStatusCodeByPortalProcessJobIdAndPortalDocumentId inValue = new setPortalDocumentStatusCodeByPortalProcessJobIdAndPortalDocumentId();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.referenceCustomerNumber = referenceCustomerNumber;
            inValue.referenceCustomer = referenceCustomer;
            inValue.referenceCustomerBranch = referenceCustomerBranch;
            inValue.referenceCustomerUser = referenceCustomerUser;
            inValue.codeCustomer = codeCustomer;
            inValue.portalProcessJobId = portalProcessJobId;
            inValue.portalDocumentId = portalDocumentId;
            inValue.portalDocumentStatusCode = portalDocumentStatusCode;
            return ((EconnectV095)(this)).setPortalDocumentStatusCodeByPortalProcessJobIdAndPortalDocumentIdAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<getNewFileIdentifierByExtensionResponse> EconnectV095.getNewFileIdentifierByExtensionAsync(getNewFileIdentifierByExtension request) {
            return base.Channel.getNewFileIdentifierByExtensionAsync(request);
        }
        
        public System.Threading.Tasks.Task<getNewFileIdentifierByExtensionResponse> getNewFileIdentifierByExtensionAsync(string referenceSenderFrontend, string codeFrontend, string fileExtension) {
            getNewFileIdentifierByExtension inValue = new getNewFileIdentifierByExtension();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.fileExtension = fileExtension;
            return ((EconnectV095)(this)).getNewFileIdentifierByExtensionAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<getPortalDocumentFileByPortalDocumentIdResponse> EconnectV095.getPortalDocumentFileByPortalDocumentIdAsync(getPortalDocumentFileByPortalDocumentId request) {
            return base.Channel.getPortalDocumentFileByPortalDocumentIdAsync(request);
        }
        
        public System.Threading.Tasks.Task<getPortalDocumentFileByPortalDocumentIdResponse> getPortalDocumentFileByPortalDocumentIdAsync(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, long portalDocumentId) {
            getPortalDocumentFileByPortalDocumentId inValue = new getPortalDocumentFileByPortalDocumentId();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.referenceCustomerNumber = referenceCustomerNumber;
            inValue.referenceCustomer = referenceCustomer;
            inValue.referenceCustomerBranch = referenceCustomerBranch;
            inValue.referenceCustomerUser = referenceCustomerUser;
            inValue.codeCustomer = codeCustomer;
            inValue.portalDocumentId = portalDocumentId;
            return ((EconnectV095)(this)).getPortalDocumentFileByPortalDocumentIdAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<getPortalDocumentImageBinaryWithMarksByPortalDocumentIdResponse> EconnectV095.getPortalDocumentImageBinaryWithMarksByPortalDocumentIdAsync(getPortalDocumentImageBinaryWithMarksByPortalDocumentId request) {
            return base.Channel.getPortalDocumentImageBinaryWithMarksByPortalDocumentIdAsync(request);
        }
        
        public System.Threading.Tasks.Task<getPortalDocumentImageBinaryWithMarksByPortalDocumentIdResponse> getPortalDocumentImageBinaryWithMarksByPortalDocumentIdAsync(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, long portalDocumentId) {
            getPortalDocumentImageBinaryWithMarksByPortalDocumentId inValue = new getPortalDocumentImageBinaryWithMarksByPortalDocumentId();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.referenceCustomerNumber = referenceCustomerNumber;
            inValue.referenceCustomer = referenceCustomer;
            inValue.referenceCustomerBranch = referenceCustomerBranch;
            inValue.referenceCustomerUser = referenceCustomerUser;
            inValue.codeCustomer = codeCustomer;
            inValue.portalDocumentId = portalDocumentId;
            return ((EconnectV095)(this)).getPortalDocumentImageBinaryWithMarksByPortalDocumentIdAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<getPortalDocumentFileWithMarksByPortalDocumentIdResponse> EconnectV095.getPortalDocumentFileWithMarksByPortalDocumentIdAsync(getPortalDocumentFileWithMarksByPortalDocumentId request) {
            return base.Channel.getPortalDocumentFileWithMarksByPortalDocumentIdAsync(request);
        }
        
        public System.Threading.Tasks.Task<getPortalDocumentFileWithMarksByPortalDocumentIdResponse> getPortalDocumentFileWithMarksByPortalDocumentIdAsync(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, long portalDocumentId) {
            getPortalDocumentFileWithMarksByPortalDocumentId inValue = new getPortalDocumentFileWithMarksByPortalDocumentId();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.referenceCustomerNumber = referenceCustomerNumber;
            inValue.referenceCustomer = referenceCustomer;
            inValue.referenceCustomerBranch = referenceCustomerBranch;
            inValue.referenceCustomerUser = referenceCustomerUser;
            inValue.codeCustomer = codeCustomer;
            inValue.portalDocumentId = portalDocumentId;
            return ((EconnectV095)(this)).getPortalDocumentFileWithMarksByPortalDocumentIdAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<addPBPInputFileSplitOnFixedPageToPreparedProcessResponse> EconnectV095.addPBPInputFileSplitOnFixedPageToPreparedProcessAsync(addPBPInputFileSplitOnFixedPageToPreparedProcess request) {
            return base.Channel.addPBPInputFileSplitOnFixedPageToPreparedProcessAsync(request);
        }
        
        public System.Threading.Tasks.Task<addPBPInputFileSplitOnFixedPageToPreparedProcessResponse> addPBPInputFileSplitOnFixedPageToPreparedProcessAsync(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, long portalProcessJobId, string[] customerAttributes, string fileName, byte[] fileAsByteArray, int pagesPerDocument) {
            addPBPInputFileSplitOnFixedPageToPreparedProcess inValue = new addPBPInputFileSplitOnFixedPageToPreparedProcess();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.referenceCustomerNumber = referenceCustomerNumber;
            inValue.referenceCustomer = referenceCustomer;
            inValue.referenceCustomerBranch = referenceCustomerBranch;
            inValue.referenceCustomerUser = referenceCustomerUser;
            inValue.codeCustomer = codeCustomer;
            inValue.portalProcessJobId = portalProcessJobId;
            inValue.customerAttributes = customerAttributes;
            inValue.fileName = fileName;
            inValue.fileAsByteArray = fileAsByteArray;
            inValue.pagesPerDocument = pagesPerDocument;
            return ((EconnectV095)(this)).addPBPInputFileSplitOnFixedPageToPreparedProcessAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<getPortalProcessJobStatusCodeByPortalProcessJobIdResponse> EconnectV095.getPortalProcessJobStatusCodeByPortalProcessJobIdAsync(getPortalProcessJobStatusCodeByPortalProcessJobId request) {
            return base.Channel.getPortalProcessJobStatusCodeByPortalProcessJobIdAsync(request);
        }
        
        public System.Threading.Tasks.Task<getPortalProcessJobStatusCodeByPortalProcessJobIdResponse> getPortalProcessJobStatusCodeByPortalProcessJobIdAsync(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, long portalProcessJobId) {
            getPortalProcessJobStatusCodeByPortalProcessJobId inValue = new getPortalProcessJobStatusCodeByPortalProcessJobId();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.referenceCustomerNumber = referenceCustomerNumber;
            inValue.referenceCustomer = referenceCustomer;
            inValue.referenceCustomerBranch = referenceCustomerBranch;
            inValue.referenceCustomerUser = referenceCustomerUser;
            inValue.codeCustomer = codeCustomer;
            inValue.portalProcessJobId = portalProcessJobId;
            return ((EconnectV095)(this)).getPortalProcessJobStatusCodeByPortalProcessJobIdAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<getNumberOfPagesLogicalByPortalProcessJobIdResponse> EconnectV095.getNumberOfPagesLogicalByPortalProcessJobIdAsync(getNumberOfPagesLogicalByPortalProcessJobId request) {
            return base.Channel.getNumberOfPagesLogicalByPortalProcessJobIdAsync(request);
        }
        
        public System.Threading.Tasks.Task<getNumberOfPagesLogicalByPortalProcessJobIdResponse> getNumberOfPagesLogicalByPortalProcessJobIdAsync(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, long portalProcessJobId) {
            getNumberOfPagesLogicalByPortalProcessJobId inValue = new getNumberOfPagesLogicalByPortalProcessJobId();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.referenceCustomerNumber = referenceCustomerNumber;
            inValue.referenceCustomer = referenceCustomer;
            inValue.referenceCustomerBranch = referenceCustomerBranch;
            inValue.referenceCustomerUser = referenceCustomerUser;
            inValue.codeCustomer = codeCustomer;
            inValue.portalProcessJobId = portalProcessJobId;
            return ((EconnectV095)(this)).getNumberOfPagesLogicalByPortalProcessJobIdAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<setPortalDocumentStatusCodeByPortalProcessJobIdAndPortalDocumentIdsResponse> EconnectV095.setPortalDocumentStatusCodeByPortalProcessJobIdAndPortalDocumentIdsAsync(setPortalDocumentStatusCodeByPortalProcessJobIdAndPortalDocumentIds request) {
            return base.Channel.setPortalDocumentStatusCodeByPortalProcessJobIdAndPortalDocumentIdsAsync(request);
        }
        
        public System.Threading.Tasks.Task<setPortalDocumentStatusCodeByPortalProcessJobIdAndPortalDocumentIdsResponse> setPortalDocumentStatusCodeByPortalProcessJobIdAndPortalDocumentIdsAsync(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, long portalProcessJobId, long[] portalDocumentIds, string portalDocumentStatusCode) {
            setPortalDocumentStatusCodeByPortalProcessJobIdAndPortalDocumentIds inValue = new setPortalDocumentStatusCodeByPortalProcessJobIdAndPortalDocumentIds();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.referenceCustomerNumber = referenceCustomerNumber;
            inValue.referenceCustomer = referenceCustomer;
            inValue.referenceCustomerBranch = referenceCustomerBranch;
            inValue.referenceCustomerUser = referenceCustomerUser;
            inValue.codeCustomer = codeCustomer;
            inValue.portalProcessJobId = portalProcessJobId;
            inValue.portalDocumentIds = portalDocumentIds;
            inValue.portalDocumentStatusCode = portalDocumentStatusCode;
            return ((EconnectV095)(this)).setPortalDocumentStatusCodeByPortalProcessJobIdAndPortalDocumentIdsAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<getPortalDocumentImageFileWithMarksByPortalDocumentIdResponse> EconnectV095.getPortalDocumentImageFileWithMarksByPortalDocumentIdAsync(getPortalDocumentImageFileWithMarksByPortalDocumentId request) {
            return base.Channel.getPortalDocumentImageFileWithMarksByPortalDocumentIdAsync(request);
        }
        
        public System.Threading.Tasks.Task<getPortalDocumentImageFileWithMarksByPortalDocumentIdResponse> getPortalDocumentImageFileWithMarksByPortalDocumentIdAsync(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, long portalDocumentId) {
            getPortalDocumentImageFileWithMarksByPortalDocumentId inValue = new getPortalDocumentImageFileWithMarksByPortalDocumentId();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.referenceCustomerNumber = referenceCustomerNumber;
            inValue.referenceCustomer = referenceCustomer;
            inValue.referenceCustomerBranch = referenceCustomerBranch;
            inValue.referenceCustomerUser = referenceCustomerUser;
            inValue.codeCustomer = codeCustomer;
            inValue.portalDocumentId = portalDocumentId;
            return ((EconnectV095)(this)).getPortalDocumentImageFileWithMarksByPortalDocumentIdAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<findPortalDocumentIdsByPBPInputIdResponse> EconnectV095.findPortalDocumentIdsByPBPInputIdAsync(findPortalDocumentIdsByPBPInputId request) {
            return base.Channel.findPortalDocumentIdsByPBPInputIdAsync(request);
        }
        
        public System.Threading.Tasks.Task<findPortalDocumentIdsByPBPInputIdResponse> findPortalDocumentIdsByPBPInputIdAsync(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, long pbpInputId) {
            findPortalDocumentIdsByPBPInputId inValue = new findPortalDocumentIdsByPBPInputId();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.referenceCustomerNumber = referenceCustomerNumber;
            inValue.referenceCustomer = referenceCustomer;
            inValue.referenceCustomerBranch = referenceCustomerBranch;
            inValue.referenceCustomerUser = referenceCustomerUser;
            inValue.codeCustomer = codeCustomer;
            inValue.pbpInputId = pbpInputId;
            return ((EconnectV095)(this)).findPortalDocumentIdsByPBPInputIdAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<addPBPInputCsvTemplateToPreparedProcessResponse> EconnectV095.addPBPInputCsvTemplateToPreparedProcessAsync(addPBPInputCsvTemplateToPreparedProcess request) {
            return base.Channel.addPBPInputCsvTemplateToPreparedProcessAsync(request);
        }
        
        public System.Threading.Tasks.Task<addPBPInputCsvTemplateToPreparedProcessResponse> addPBPInputCsvTemplateToPreparedProcessAsync(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, long portalProcessJobId, string[] customerAttributes, string fileNameTemplate, byte[] fileTemplateAsByteArray, string fileNameCsv, byte[] fileCsvAsByteArray) {
            addPBPInputCsvTemplateToPreparedProcess inValue = new addPBPInputCsvTemplateToPreparedProcess();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.referenceCustomerNumber = referenceCustomerNumber;
            inValue.referenceCustomer = referenceCustomer;
            inValue.referenceCustomerBranch = referenceCustomerBranch;
            inValue.referenceCustomerUser = referenceCustomerUser;
            inValue.codeCustomer = codeCustomer;
            inValue.portalProcessJobId = portalProcessJobId;
            inValue.customerAttributes = customerAttributes;
            inValue.fileNameTemplate = fileNameTemplate;
            inValue.fileTemplateAsByteArray = fileTemplateAsByteArray;
            inValue.fileNameCsv = fileNameCsv;
            inValue.fileCsvAsByteArray = fileCsvAsByteArray;
            return ((EconnectV095)(this)).addPBPInputCsvTemplateToPreparedProcessAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<addPBPFileAsAttachmentToPreparedProcessResponse> EconnectV095.addPBPFileAsAttachmentToPreparedProcessAsync(addPBPFileAsAttachmentToPreparedProcess request) {
            return base.Channel.addPBPFileAsAttachmentToPreparedProcessAsync(request);
        }
        
        public System.Threading.Tasks.Task<addPBPFileAsAttachmentToPreparedProcessResponse> addPBPFileAsAttachmentToPreparedProcessAsync(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, long portalProcessJobId, string fileName, byte[] fileAsByteArray) {
            addPBPFileAsAttachmentToPreparedProcess inValue = new addPBPFileAsAttachmentToPreparedProcess();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.referenceCustomerNumber = referenceCustomerNumber;
            inValue.referenceCustomer = referenceCustomer;
            inValue.referenceCustomerBranch = referenceCustomerBranch;
            inValue.referenceCustomerUser = referenceCustomerUser;
            inValue.codeCustomer = codeCustomer;
            inValue.portalProcessJobId = portalProcessJobId;
            inValue.fileName = fileName;
            inValue.fileAsByteArray = fileAsByteArray;
            return ((EconnectV095)(this)).addPBPFileAsAttachmentToPreparedProcessAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<setPortalProcessJobCustomerAttributeByPortalProcessJobIdResponse> EconnectV095.setPortalProcessJobCustomerAttributeByPortalProcessJobIdAsync(setPortalProcessJobCustomerAttributeByPortalProcessJobId request) {
            return base.Channel.setPortalProcessJobCustomerAttributeByPortalProcessJobIdAsync(request);
        }
        
        public System.Threading.Tasks.Task<setPortalProcessJobCustomerAttributeByPortalProcessJobIdResponse> setPortalProcessJobCustomerAttributeByPortalProcessJobIdAsync(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, long portalProcessJobId, string customerAttribute, string customerAttributeValue) {
            setPortalProcessJobCustomerAttributeByPortalProcessJobId inValue = new setPortalProcessJobCustomerAttributeByPortalProcessJobId();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.referenceCustomerNumber = referenceCustomerNumber;
            inValue.referenceCustomer = referenceCustomer;
            inValue.referenceCustomerBranch = referenceCustomerBranch;
            inValue.referenceCustomerUser = referenceCustomerUser;
            inValue.codeCustomer = codeCustomer;
            inValue.portalProcessJobId = portalProcessJobId;
            inValue.customerAttribute = customerAttribute;
            inValue.customerAttributeValue = customerAttributeValue;
            return ((EconnectV095)(this)).setPortalProcessJobCustomerAttributeByPortalProcessJobIdAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<getPortalDocumentAddressImageBinaryByPortalDocumentIdResponse> EconnectV095.getPortalDocumentAddressImageBinaryByPortalDocumentIdAsync(getPortalDocumentAddressImageBinaryByPortalDocumentId request) {
            return base.Channel.getPortalDocumentAddressImageBinaryByPortalDocumentIdAsync(request);
        }
        
        public System.Threading.Tasks.Task<getPortalDocumentAddressImageBinaryByPortalDocumentIdResponse> getPortalDocumentAddressImageBinaryByPortalDocumentIdAsync(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, long portalDocumentId) {
            getPortalDocumentAddressImageBinaryByPortalDocumentId inValue = new getPortalDocumentAddressImageBinaryByPortalDocumentId();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.referenceCustomerNumber = referenceCustomerNumber;
            inValue.referenceCustomer = referenceCustomer;
            inValue.referenceCustomerBranch = referenceCustomerBranch;
            inValue.referenceCustomerUser = referenceCustomerUser;
            inValue.codeCustomer = codeCustomer;
            inValue.portalDocumentId = portalDocumentId;
            return ((EconnectV095)(this)).getPortalDocumentAddressImageBinaryByPortalDocumentIdAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<getNumberOfDocumentsByPortalProcessJobIdResponse> EconnectV095.getNumberOfDocumentsByPortalProcessJobIdAsync(getNumberOfDocumentsByPortalProcessJobId request) {
            return base.Channel.getNumberOfDocumentsByPortalProcessJobIdAsync(request);
        }
        
        public System.Threading.Tasks.Task<getNumberOfDocumentsByPortalProcessJobIdResponse> getNumberOfDocumentsByPortalProcessJobIdAsync(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, long portalProcessJobId) {
            getNumberOfDocumentsByPortalProcessJobId inValue = new getNumberOfDocumentsByPortalProcessJobId();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.referenceCustomerNumber = referenceCustomerNumber;
            inValue.referenceCustomer = referenceCustomer;
            inValue.referenceCustomerBranch = referenceCustomerBranch;
            inValue.referenceCustomerUser = referenceCustomerUser;
            inValue.codeCustomer = codeCustomer;
            inValue.portalProcessJobId = portalProcessJobId;
            return ((EconnectV095)(this)).getNumberOfDocumentsByPortalProcessJobIdAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<addPBPInputFileSplitOnMarkToPreparedProcessResponse> EconnectV095.addPBPInputFileSplitOnMarkToPreparedProcessAsync(addPBPInputFileSplitOnMarkToPreparedProcess request) {
            return base.Channel.addPBPInputFileSplitOnMarkToPreparedProcessAsync(request);
        }
        
        public System.Threading.Tasks.Task<addPBPInputFileSplitOnMarkToPreparedProcessResponse> addPBPInputFileSplitOnMarkToPreparedProcessAsync(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, long portalProcessJobId, string[] customerAttributes, string fileName, byte[] fileAsByteArray, string textMark) {
            addPBPInputFileSplitOnMarkToPreparedProcess inValue = new addPBPInputFileSplitOnMarkToPreparedProcess();
            inValue.referenceSenderFrontend = referenceSenderFrontend;
            inValue.codeFrontend = codeFrontend;
            inValue.referenceCustomerNumber = referenceCustomerNumber;
            inValue.referenceCustomer = referenceCustomer;
            inValue.referenceCustomerBranch = referenceCustomerBranch;
            inValue.referenceCustomerUser = referenceCustomerUser;
            inValue.codeCustomer = codeCustomer;
            inValue.portalProcessJobId = portalProcessJobId;
            inValue.customerAttributes = customerAttributes;
            inValue.fileName = fileName;
            inValue.fileAsByteArray = fileAsByteArray;
            inValue.textMark = textMark;
            return ((EconnectV095)(this)).addPBPInputFileSplitOnMarkToPreparedProcessAsync(inValue);
        }
        
        private static System.ServiceModel.Channels.Binding GetBindingForEndpoint(EndpointConfiguration endpointConfiguration) {
            if ((endpointConfiguration == EndpointConfiguration.EconnectV095Port)) {
                System.ServiceModel.BasicHttpsBinding result = new System.ServiceModel.BasicHttpsBinding();
                result.MaxBufferSize = int.MaxValue;
                result.ReaderQuotas = System.Xml.XmlDictionaryReaderQuotas.Max;
                result.MaxReceivedMessageSize = int.MaxValue;
                result.AllowCookies = true;
                result.Security.Mode = System.ServiceModel.BasicHttpsSecurityMode.Transport;
                return result;
            }
            throw new System.InvalidOperationException(string.Format("Es wurde kein Endpunkt mit dem Namen \"{0}\" gefunden.", endpointConfiguration));
        }
        
        private static System.ServiceModel.EndpointAddress GetEndpointAddress(EndpointConfiguration endpointConfiguration) {
            if ((endpointConfiguration == EndpointConfiguration.EconnectV095Port)) {
                return new System.ServiceModel.EndpointAddress("https://api.ebrief.de/API095");
            }
            throw new System.InvalidOperationException(string.Format("Es wurde kein Endpunkt mit dem Namen \"{0}\" gefunden.", endpointConfiguration));
        }
        
        private static System.ServiceModel.Channels.Binding GetDefaultBinding() {
            return EconnectV095Client.GetBindingForEndpoint(EconnectV095Client.EndpointConfiguration.EconnectV095Port);
        }
        
        private static System.ServiceModel.EndpointAddress GetDefaultEndpointAddress() {
            return EconnectV095Client.GetEndpointAddress(EconnectV095Client.EndpointConfiguration.EconnectV095Port);
        }
    }
}
