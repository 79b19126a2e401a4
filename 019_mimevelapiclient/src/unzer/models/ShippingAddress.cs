/*
 * Holds only the shipping type.
 */
namespace mimevel.apiclient.unzer.models
{
    public class ShippingAddress
    {
        #region Properties

        public string shippingType { get; set; }

        #endregion
    }
}
