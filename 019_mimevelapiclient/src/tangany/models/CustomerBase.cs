/*
 * Fields shared by customer requests and responses: id, owner, authorised entities and contracts.
 */
using System.Collections.Generic;

namespace mimevel.apiclient.tangany.models
{
    public abstract class CustomerBase
    {
        public string id { get; set; }
        public EntityId owner { get; set; }
        public List<EntityId> authorized { get; set; }
        public List<Contract> contracts { get; set; }
    }
}
