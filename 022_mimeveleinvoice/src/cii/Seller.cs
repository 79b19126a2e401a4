/*
 * Copies the seller party of a cross-industry invoice into flat string properties, plus a numeric
 * GlobalID. A null party leaves everything at defaults. Contact and postal address are optional
 * groups. The tax registration is read unconditionally.
 */
using System;

namespace mimevel.einvoice.cii
{
    [Serializable]
    public class Seller
    {
        public string ID { get; set; }
        public double GlobalID { get; set; }
        public string Name { get; set; }
        public string CompleteNumber { get; set; }
        public string Email { get; set; }
        public string LineOne { get; set; }
        public string PostcodeCode { get; set; }
        public string CityName { get; set; }
        public string CountryID { get; set; }
        public string TaxID { get; set; }



        public Seller(Invoice.SellerTradeParty seller)
        {
            InitializeBasic(seller);
        }

        private void InitializeBasic(Invoice.SellerTradeParty seller)
        {
            if (seller != null)
            {
                if (seller.ID != null)
                {
                    ID = seller.ID;
                }
                if (seller.GlobalID != null)
                {
                    // When the party has no GlobalID, this property stays 0.
                    GlobalID = seller.GlobalID.Text;
                }
                Name = seller.Name;
                if (seller.DefinedTradeContact != null)
                {
                    // Once a contact exists, both its telephone and email parts are dereferenced,
                    // so both must be present.
                    CompleteNumber = seller.DefinedTradeContact.TelephoneUniversalCommunication.CompleteNumber;
                    Email = seller.DefinedTradeContact.EmailURIUniversalCommunication.URIID;
                }
                if (seller.PostalTradeAddress != null)
                {
                    LineOne = seller.PostalTradeAddress.LineOne;
                    PostcodeCode = seller.PostalTradeAddress.PostcodeCode;
                    CityName = seller.PostalTradeAddress.CityName;
                    CountryID = seller.PostalTradeAddress.CountryID;
                }

                // No null check here: a seller without SpecifiedTaxRegistration or its ID throws a
                // NullReferenceException.
                TaxID = seller.SpecifiedTaxRegistration.ID.Text;
            }
        }
    }
}
