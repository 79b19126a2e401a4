/*
 * Investor profile that combines natural or legal person details with bank, communication, tax and
 * securities account data. Its DateTime and bool fields are non-nullable, so when the class is
 * reused as a create or update body they hold DateTime.MinValue or false unless set.
 */
using System;

namespace mimevel.apiclient.cashlink.registrar.models
{
    public class Investor
    {
        public string id { get; set; }
        public string investor_type { get; set; }
        public DateTime account_setup_accepted_at { get; set; }
        public NaturalPerson natural_person { get; set; }
        public bool is_beneficiary { get; set; }
        public bool pep_status { get; set; }
        public BankAccount bank_account { get; set; }
        public Communication communication { get; set; }
        public TaxInformation tax_information { get; set; }
        public SecuritiesDepositAccount securities_deposit_account { get; set; }
        public LegalPerson legal_person { get; set; }
    }
}
