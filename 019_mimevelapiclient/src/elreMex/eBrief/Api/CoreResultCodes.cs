namespace elreMex.eBrief.Api
{
    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public enum CoreResultCodes
    {

        [System.Runtime.Serialization.EnumMember(Value = "None")]
        None = 0,

        [System.Runtime.Serialization.EnumMember(Value = "Ok")]
        Ok = 1,

        [System.Runtime.Serialization.EnumMember(Value = "NotFound")]
        NotFound = 2,

        [System.Runtime.Serialization.EnumMember(Value = "Conflict")]
        Conflict = 3,

        [System.Runtime.Serialization.EnumMember(Value = "Unauthorized")]
        Unauthorized = 4,

        [System.Runtime.Serialization.EnumMember(Value = "UnknownError")]
        UnknownError = 5,

        [System.Runtime.Serialization.EnumMember(Value = "BadRequest")]
        BadRequest = 6,

        [System.Runtime.Serialization.EnumMember(Value = "Forbidden")]
        Forbidden = 7,

    }

}
