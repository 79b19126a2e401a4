/*
 * Total payment as a string amount, a decimals count and a currency, shaped like InvestmentAmount.
 */
namespace mimevel.apiclient.cashlink.registrar.models
{
    public class PaymentTotal
    {
        public string amount { get; set; }
        public int decimals { get; set; }
        public string currency { get; set; }
    }
}
