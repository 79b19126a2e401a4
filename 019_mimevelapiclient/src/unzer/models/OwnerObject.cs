/*
 * Owner person inside CompanyInfo; birthdate is kept as an unparsed string.
 */
namespace mimevel.apiclient.unzer.models
{
    public class OwnerObject
    {
        #region Properties

        public string firstname { get; set; }
        public string lastname { get; set; }
        public string birthdate { get; set; }

        #endregion
    }
}
