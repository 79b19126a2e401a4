/*
 * Shapes for token issuance: both the Issuance response and the post Request add a recipient to
 * the shared issuance/burn base types.
 */
namespace mimevel.apiclient.cashlink.contract.issuance
{
    public class Issuance : IssuanceBurnBaseResponse
    {
        public string recipient { get; set; }
    }
}

namespace mimevel.apiclient.cashlink.contract.issuance.post
{
    public class Request : IssuanceBurnBaseRequest
    {
        public string recipient { get; set; }
    }
}
