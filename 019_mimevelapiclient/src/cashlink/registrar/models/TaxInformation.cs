/*
 * Investor tax data: an identification number and a non-assessment certificate flag.
 */
namespace mimevel.apiclient.cashlink.registrar.models
{
    public class TaxInformation
    {
        public string tax_identification_number { get; set; }
        public bool non_assessment_certificate { get; set; }
    }
}
