/*
 * Holds a buyer's identifiers, name, postal address and contact details, filled from either a CII
 * buyer trade party or a UBL customer party. Each constructor copies only the source fields that
 * exist and leaves the rest null. Contact fields are filled only from UBL, and LineTwo only from
 * CII.
 */
using mimevel.common;
using mimevel.einvoice.cii;

namespace mimevel.einvoice
{
  public class Buyer
  {
    public string GeneralID { get; set; }
    public string GlobalID { get; set; }
    public string Name { get; set; }
    public string LineOne { get; set; }
    public string LineTwo { get; set; }
    public string PostCode { get; set; }
    public string CityName { get; set; }
    public string CountryID { get; set; }
    public string ContactName { get; set; }
    public string EMail { get; set; }
    public string TelephoneNumber { get; set; }
    public string MobilePhoneNumber { get; set; }
    public string Fax { get; set; }

    /// <summary>
    /// A null party yields an object with every property null.
    /// </summary>
    public Buyer(cii.Invoice.BuyerTradeParty buyer)
    {
      InitializeBasic(buyer);
    }

    public Buyer(ubl.CustomerPartyType buyer)
    {
      if (buyer != null)
      {
        if (buyer.CustomerAssignedAccountID != null)
        { 
          // The customer-assigned account ID goes into GeneralID and the supplier-assigned one
          // into GlobalID.
          GeneralID = buyer.CustomerAssignedAccountID.Value;
        }
        if (buyer.SupplierAssignedAccountID != null)
        { 
          GlobalID = buyer.SupplierAssignedAccountID.Value;
        }

        if (buyer.Party != null)
        {
          if ((buyer.Party.PartyName != null) && (buyer.Party.PartyName.Length > 0))
          {
            // Only the first party name is used.
            Name = buyer.Party.PartyName[0].Name.Value;
          }

          if (buyer.Party.PostalAddress != null)
          {
            LineOne = buyer.Party.PostalAddress.StreetName?.Value;
            // The building number is appended after a space, so "Main St" and "12" give "Main St
            // 12".
            if (mdCommonTools.IsNotEmpty(buyer.Party.PostalAddress.BuildingNumber?.Value))
            { 
              LineOne += " " + buyer.Party.PostalAddress.BuildingNumber?.Value;
            }

            PostCode = buyer.Party.PostalAddress.PostalZone?.Value;
            CityName = buyer.Party.PostalAddress.CityName?.Value;
            CountryID = buyer.Party.PostalAddress.Country?.IdentificationCode?.Value;
          }

          if (buyer.Party.Contact != null)
          {
            ContactName = buyer.Party.Contact.Name?.Value;
            EMail = buyer.Party.Contact.ElectronicMail?.Value;
            TelephoneNumber = buyer.Party.Contact.Telephone?.Value;
            Fax = buyer.Party.Contact.Telefax?.Value;
          }
        }
      }
    } // Buyer

    /// <summary>
    /// Used by the CII constructor; maps the trade address lines one-to-one.
    /// </summary>
    private void InitializeBasic(cii.Invoice.BuyerTradeParty buyer)
    {
      if (buyer != null)
      {
        if (buyer.ID != null)
        { 
          GeneralID = buyer.ID;
        }

        if (buyer.GlobalID != null)
        { 
          // GlobalID takes only the Text part of the source identifier.
          GlobalID = mdCommonTypes.MakeText(buyer.GlobalID.Text);
        }

        Name = buyer.Name;

        if (buyer.PostalTradeAddress != null)
        {
          LineOne = buyer.PostalTradeAddress.LineOne;
          LineTwo = buyer.PostalTradeAddress.LineTwo;
          PostCode = buyer.PostalTradeAddress.PostcodeCode;
          CityName = buyer.PostalTradeAddress.CityName;
          CountryID = buyer.PostalTradeAddress.CountryID;
        }
      }
    } // InitializeBasic

  } // Buyer
}
