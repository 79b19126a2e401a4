/*
 * Payment instructions for an investment: a payment code and a bank account.
 */
namespace mimevel.apiclient.cashlink.registrar.models
{
    public class PaymentDetails
    {
        public string payment_code { get; set; }
        public BankAccount bank_account { get; set; }
    }
}
