/*
 * One amount and wallet pair in a trigger body; the amount is kept as a string.
 */
namespace mimevel.apiclient.tangany.models
{
    public class TransactionItem
    {
        public string amount { get; set; }
        public string wallet { get; set; }
    }
}
