/*
 * Body for creating a card: number, expiry, cvc, holder and a nullable threeds flag.
 */
namespace mimevel.apiclient.unzer.types.card.post
{
    public class Request
    {
        public string number { get; set; }
        public string expiryDate { get; set; }
        public string cvc { get; set; }
        public bool? threeds { get; set; }
        public string cardHolder { get; set; }
    }
}
