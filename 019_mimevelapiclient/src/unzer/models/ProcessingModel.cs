/*
 * Processing identifiers of a transaction: a unique id and a short id.
 */
namespace mimevel.apiclient.unzer.models
{
    public class ProcessingModel
    {
        #region Properties

        public string uniqueId { get; set; }
        public string shortId { get; set; }
        #endregion
    }
}
