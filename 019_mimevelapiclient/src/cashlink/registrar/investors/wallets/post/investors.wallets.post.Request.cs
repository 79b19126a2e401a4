/*
 * Wallet creation body that holds only the wallet address.
 */
namespace mimevel.apiclient.cashlink.registrar.investors.wallets.post
{
    public class Request
    {
        public string address { get; set; }
    }
}
