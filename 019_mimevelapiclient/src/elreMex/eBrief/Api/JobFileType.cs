namespace elreMex.eBrief.Api
{
    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public enum JobFileType
    {

        [System.Runtime.Serialization.EnumMember(Value = "SingleFile")]
        SingleFile = 0,

        [System.Runtime.Serialization.EnumMember(Value = "Attachment")]
        Attachment = 1,

        [System.Runtime.Serialization.EnumMember(Value = "SplitOnMark")]
        SplitOnMark = 2,

        [System.Runtime.Serialization.EnumMember(Value = "SplitOnFixedPage")]
        SplitOnFixedPage = 3,

    }

}
