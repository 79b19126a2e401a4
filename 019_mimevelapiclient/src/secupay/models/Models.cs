/*
 * Plain data classes for a postal address and a bank account, nested inside container, contract,
 * contract-clone and payment models.
 */
namespace mimevel.apiclient.secupay.models
{
    public class Address
    {
        public string? type { get; set; }

        public string? street { get; set; }
        public string? street_number { get; set; }
        public string? postal_code { get; set; }
        public string? city { get; set; }

        public string? country { get; set; }

        public string? additional_address_data { get; set; }
    }

    public class BankAccount
    {
        public BankAccount()
        {
        }

        /// <summary>
        /// Sets iban, bic and owner; bankname stays null.
        /// </summary>
        public BankAccount(string iban, string bic, string owner)
        {
            this.iban = iban;
            this.bic = bic;
            this.owner = owner;
        }

        public string? iban { get; set; }
        public string? bic { get; set; }
        public string? owner { get; set; }
        public string? bankname { get; set; }
    }
}
