namespace de.ElreMex.EBrief
{
    using System.Diagnostics;
    using System.ServiceModel;
    using System.Xml.Serialization;
    


    [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ServiceModel.MessageContractAttribute(WrapperName="addPBPFileAsAttachmentToPreparedProcessAndInput", WrapperNamespace="http://api.ebrief.de/v095/endpoints/", IsWrapped=true)]
    public class addPBPFileAsAttachmentToPreparedProcessAndInput
    {
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://api.ebrief.de/v095/endpoints/", Order=0)]
        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string referenceSenderFrontend;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://api.ebrief.de/v095/endpoints/", Order=1)]
        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string codeFrontend;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://api.ebrief.de/v095/endpoints/", Order=2)]
        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string referenceCustomerNumber;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://api.ebrief.de/v095/endpoints/", Order=3)]
        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string referenceCustomer;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://api.ebrief.de/v095/endpoints/", Order=4)]
        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string referenceCustomerBranch;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://api.ebrief.de/v095/endpoints/", Order=5)]
        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string referenceCustomerUser;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://api.ebrief.de/v095/endpoints/", Order=6)]
        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string codeCustomer;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://api.ebrief.de/v095/endpoints/", Order=7)]
        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public long portalProcessJobId;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://api.ebrief.de/v095/endpoints/", Order=8)]
        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public long inputId;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://api.ebrief.de/v095/endpoints/", Order=9)]
        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string fileName;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://api.ebrief.de/v095/endpoints/", Order=10)]
        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType="base64Binary")]
        public byte[] fileAsByteArray;

        public addPBPFileAsAttachmentToPreparedProcessAndInput()
        {
        }
        
        public addPBPFileAsAttachmentToPreparedProcessAndInput(string referenceSenderFrontend, string codeFrontend, string referenceCustomerNumber, string referenceCustomer, string referenceCustomerBranch, string referenceCustomerUser, string codeCustomer, long portalProcessJobId, long inputId, string fileName, byte[] fileAsByteArray)
        {
            this.referenceSenderFrontend = referenceSenderFrontend;
            this.codeFrontend = codeFrontend;
            this.referenceCustomerNumber = referenceCustomerNumber;
            this.referenceCustomer = referenceCustomer;
            this.referenceCustomerBranch = referenceCustomerBranch;
            this.referenceCustomerUser = referenceCustomerUser;
            this.codeCustomer = codeCustomer;
            this.portalProcessJobId = portalProcessJobId;
            this.inputId = inputId;
            this.fileName = fileName;
            this.fileAsByteArray = fileAsByteArray;
        }
    }
}
