/*
 * Create result that adds to the inherited id and method; recurring is a plain bool, so a missing
 * value reads as false.
 */
using mimevel.apiclient.unzer.models;

namespace mimevel.apiclient.unzer.types.sofort.post
{
    public class Response : CreatePaymentResponse
    {
        #region Properties

        public bool recurring { get; set; }
        public GeoLocation geoLocation { get; set; }

        #endregion
    }
}
