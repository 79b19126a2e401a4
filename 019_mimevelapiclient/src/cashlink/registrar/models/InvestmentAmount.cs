/*
 * Money value held as a string amount, a decimals count and a currency.
 */
namespace mimevel.apiclient.cashlink.registrar.models
{
    public class InvestmentAmount
    {
        public string amount { get; set; }
        public int decimals { get; set; }
        public string currency { get; set; }
    }
}
