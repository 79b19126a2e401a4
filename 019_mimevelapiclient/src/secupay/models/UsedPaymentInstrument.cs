/*
 * Pairs an instrument type string with bank account data that includes a purpose.
 */
namespace mimevel.apiclient.secupay.models;

public class UsedPaymentInstrument
{
    public string type { get; set; }
    public BankAccountWithPurpose data { get; set; }
}
