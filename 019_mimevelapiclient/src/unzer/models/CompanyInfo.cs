/*
 * Company details: registration type and number, function, sector, company type, and the owner as
 * a nested OwnerObject.
 */
namespace mimevel.apiclient.unzer.models
{
    public class CompanyInfo
    {
        #region Properties

        public string registrationType { get; set; }
        public string commercialRegisterNumber { get; set; }
        public string function { get; set; }
        public string commercialSector { get; set; }
        public string companyType { get; set; }
        public OwnerObject owner { get; set; }

        #endregion
    }
}
