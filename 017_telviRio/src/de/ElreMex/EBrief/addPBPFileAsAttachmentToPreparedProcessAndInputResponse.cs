namespace de.ElreMex.EBrief
{
    using System.Diagnostics;
    using System.ServiceModel;
    using System.Xml.Serialization;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ServiceModel.MessageContractAttribute(WrapperName="addPBPFileAsAttachmentToPreparedProcessAndInputResponse", WrapperNamespace="http://api.ebrief.de/v095/endpoints/", IsWrapped=true)]
    public class addPBPFileAsAttachmentToPreparedProcessAndInputResponse
    {
        public addPBPFileAsAttachmentToPreparedProcessAndInputResponse()
        {
        }
    }
}
