/*
 * Wrapper for one entity id, used for customer owners and authorised entities.
 */
namespace mimevel.apiclient.tangany.models
{
    public class EntityId
    {
        public string entityId { get; set; }
    }
}
