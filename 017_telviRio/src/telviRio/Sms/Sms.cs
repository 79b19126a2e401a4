namespace telviRio.Sms {

    [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://sms.soap.mimevel.com", ConfigurationName="telviRio.Sms.Sms")]
    public interface Sms {

        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(Style=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults=true, Use=System.ServiceModel.OperationFormatUse.Encoded)]
        System.Threading.Tasks.Task<telviRio.Sms.sendSMSResponse> sendSMSAsync(telviRio.Sms.sendSMSRequest request);
    }
}

namespace telviRio.Contact {

    [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://contact.soap.mimevel.com", ConfigurationName="telviRio.Contact.Contact")]
    public interface Contact {

        [System.ServiceModel.OperationContractAttribute(Action="", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(Style=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults=true, Use=System.ServiceModel.OperationFormatUse.Encoded)]
        System.Threading.Tasks.Task<telviRio.Contact.getUnreadDocCountResponse> getUnreadDocCountAsync(telviRio.Contact.getUnreadDocCountRequest request);
    }
}
