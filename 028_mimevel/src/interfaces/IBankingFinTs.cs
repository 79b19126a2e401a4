/*
 * Contract for fetching MT940 statement data for one account, returned as a string.
 */
namespace mimevel.interfaces
{
    public interface IBankingFinTs
    {
        string FetchMt940(string strFileToSubmit, string strTraceFile, string CertificateFile, string Password, string Account_IBAN, string Account_BIC, string Account_FintsAccountCurrency);
    }
}
