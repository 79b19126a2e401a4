/*
 * Ids that tie a payment to its customer, type, payment, metadata, trace, basket and pay page;
 * authorize requests, responses and payment records all share this shape.
 */
namespace mimevel.apiclient.unzer.models
{
    public class ResourcesModel
    {
        #region Properties

        public string customerId { get; set; }
        public string typeId { get; set; }
        public string paymentId { get; set; }
        public string metadataId { get; set; }
        public string traceId { get; set; }
        public string basketId { get; set; }
        public string payPageId { get; set; }
        #endregion
    }
}
