/*
 * Checked identity values for a signer, each a ResultValue. The address is nested as ResultAddress
 * rather than models.Address.
 */
namespace mimevel.apiclient.ident.postident.models
{
    public class ResultIdentityData {
        public ResultValue firstName { get; set; }
        public ResultValue lastName { get; set; }
        public ResultValue birthDate { get; set; }
        public ResultValue birthPlace { get; set; }
        public ResultValue nationality { get; set; }
        public ResultAddress address { get; set; }
    }
}
