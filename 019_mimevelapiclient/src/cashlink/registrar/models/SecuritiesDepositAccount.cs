/*
 * Securities deposit account of an investor: holder name, account number and BIC.
 */
namespace mimevel.apiclient.cashlink.registrar.models
{
    public class SecuritiesDepositAccount
    {
        public string account_holder { get; set; }
        public string account_number { get; set; }
        public string bic { get; set; }
    }
}
