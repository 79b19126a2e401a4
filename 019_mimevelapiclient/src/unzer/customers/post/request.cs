/*
 * Holds the body for creating an Unzer customer, with the nested address and company types taken
 * from the Unzer models namespace.
 */
using mimevel.apiclient.unzer.models;

namespace mimevel.apiclient.unzer.customers.post
{
    /// <summary>
    /// Body for creating a customer; unset members are left out of the JSON.
    /// </summary>
    public class Request
    {
        #region Properties

        /// <summary>
        /// Both ids are free text; nothing here checks or fills them.
        /// </summary>
        public string id { get; set; }
        public string customerId { get; set; }
        public string firstname { get; set; }
        public string lastname { get; set; }
        public string salutation { get; set; }
        /// <summary>
        /// Kept as text, so the date passes through in whatever format the caller writes, with no
        /// conversion.
        /// </summary>
        public string birthDate { get; set; }
        public string company { get; set; }
        public string email { get; set; }
        public string phone { get; set; }
        public string mobile { get; set; }
        public string language { get; set; }
        /// <summary>
        /// Stays null unless set, like the company block below.
        /// </summary>
        public ShippingAddress shippingAddress { get; set; }
        public CompanyInfo companyInfo { get; set; }
        #endregion
    }
}
