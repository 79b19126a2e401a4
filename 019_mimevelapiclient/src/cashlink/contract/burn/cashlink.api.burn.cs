/*
 * Request and response shapes for burning tokens; each adds a holder to the shared issuance/burn
 * base types.
 */
namespace mimevel.apiclient.cashlink.contract.burn
{
    public class Burn : IssuanceBurnBaseResponse
    {
        public string holder { get; set; }
    }
}

namespace mimevel.apiclient.cashlink.contract.burn.post
{
    public class Request : IssuanceBurnBaseRequest
    {
        public string holder { get; set; }
    }
}
