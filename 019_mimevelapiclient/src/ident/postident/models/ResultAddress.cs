/*
 * An address made of checked values. Unlike get.AddressResult, it has no appendix field.
 */
namespace mimevel.apiclient.ident.postident.models
{
    public class ResultAddress {
        public ResultValue streetAddress { get; set; }
        public ResultValue postalCode { get; set; }
        public ResultValue city { get; set; }
        public ResultValue country { get; set; }
    }
}
