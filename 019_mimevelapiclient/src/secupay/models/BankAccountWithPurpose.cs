/*
 * Adds a purpose string to BankAccount; UsedPaymentInstrument holds one as data.
 */
namespace mimevel.apiclient.secupay.models;
public class BankAccountWithPurpose : BankAccount
{
    public string purpose { get; set; }
}
