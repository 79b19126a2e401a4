namespace elreMex.eBrief.Api
{
    [System.CodeDom.Compiler.GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
    public enum RegionType
    {

        [System.Runtime.Serialization.EnumMember(Value = "National")]
        National = 0,

        [System.Runtime.Serialization.EnumMember(Value = "International")]
        International = 1,

    }

}
