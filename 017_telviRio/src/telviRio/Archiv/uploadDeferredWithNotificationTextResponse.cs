/*
 * Represents the reply to the deferred upload with notification text as an empty wrapped message.
 * It has no body members, so unlike the id variants it returns no value.
 */
namespace telviRio.Archiv;

[global::System.Diagnostics.DebuggerStepThroughAttribute()]
[global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.0.3")]
[global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
[global::System.ServiceModel.MessageContractAttribute(WrapperName="uploadDeferredWithNotificationTextResponse", WrapperNamespace="http://mw6.mimevel.de/axis/services/Archiv", IsWrapped=true)]
public class uploadDeferredWithNotificationTextResponse
{
    public uploadDeferredWithNotificationTextResponse()
    {
    }
}
