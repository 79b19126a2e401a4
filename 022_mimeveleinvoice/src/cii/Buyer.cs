/*
 * Flattens a buyer trade party from the parsed invoice into plain identifier, name and address
 * properties, copying each sub-node only when it is present so that absent parts stay at their
 * defaults.
 */
using System;

namespace mimevel.einvoice.cii
{
    [Serializable()]
    public class Buyer
    {
        public String GeneralID { get; set; }
        /// <summary>
        /// Holds a number, not a string, and stays 0 when the buyer has no global ID node.
        /// </summary>
        public double GlobalID { get; set; }
        public String Name { get; set; }
        public String LineOne { get; set; }
        public String LineTwo { get; set; }
        public String PostcodeCode { get; set; }
        public String CityName { get; set; }
        public String CountryID { get; set; }

        public Buyer(Invoice.BuyerTradeParty buyer)
        {
            InitializeBasic(buyer);
        }

        private void InitializeBasic(Invoice.BuyerTradeParty buyer)
        {
            if (!(buyer == null))
            {
                if (!(buyer.ID == null))
                {
                    GeneralID = buyer.ID;
                }
                if (!(buyer.GlobalID == null))
                {
                    GlobalID = buyer.GlobalID.Text;
                }
                // Name needs no null guard of its own, since only a property of the non-null buyer
                // is read.
                Name = buyer.Name;
                if (!(buyer.PostalTradeAddress == null))
                {
                    LineOne = buyer.PostalTradeAddress.LineOne;
                    LineTwo = buyer.PostalTradeAddress.LineTwo;
                    PostcodeCode = buyer.PostalTradeAddress.PostcodeCode;
                    CityName = buyer.PostalTradeAddress.CityName;
                    CountryID = buyer.PostalTradeAddress.CountryID;
                }
            }
        }
    }
}
