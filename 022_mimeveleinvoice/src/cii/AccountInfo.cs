/*
 * Flattens a payment-means node from the parsed invoice into three strings: IBAN and account name
 * come from its creditor financial account, and BIC comes from the payee's creditor financial
 * institution.
 */
using System;

namespace mimevel.einvoice.cii
{
    [Serializable()]
    public class AccountInfo
    {
        public String Iban { get; set; }
        public String Bic { get; set; }
        public String AccountName { get; set; }

        public AccountInfo(Invoice.SpecifiedTradeSettlementPaymentMeans? account)
        {
            InitializeBasic(account);
        }

        private void InitializeBasic(Invoice.SpecifiedTradeSettlementPaymentMeans? account)
        {
            // A null payment means, or a missing sub-node, leaves the matching properties null
            // rather than failing, so IBAN and BIC can each be present without the other.
            if (!(account == null))
            {
                if (!(account.CreditorFinancialAccount == null))
                {
                    Iban = account.CreditorFinancialAccount.Iban;
                    AccountName = account.CreditorFinancialAccount.AccountName;
                }
                if (!(account.PayeeSpecifiedCreditorFinancialInstitution == null))
                {
                    Bic = account.PayeeSpecifiedCreditorFinancialInstitution.Bic;
                }
            }
        }
    }
}
