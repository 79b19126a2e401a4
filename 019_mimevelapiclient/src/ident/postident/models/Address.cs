/*
 * A postal address made of plain strings, pre-created by the identification and signing request
 * classes that contain it.
 */
namespace mimevel.apiclient.ident.postident.models {
    public class Address {
        public string streetAddress { get; set; }
        public string appendix { get; set; }
        public string postalCode { get; set; }
        public string city { get; set; }
        public string country { get; set; }
    }
}
