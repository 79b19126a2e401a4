/*
 * Holds mobile, email and epost values as ResultValue, so each carries its own status.
 */
namespace mimevel.apiclient.ident.postident.models
{
    public class ResultContactData {
        public ResultValue mobilePhone { get; set; }
        public ResultValue email { get; set; }
        public ResultValue epost { get; set; }
    }
}
