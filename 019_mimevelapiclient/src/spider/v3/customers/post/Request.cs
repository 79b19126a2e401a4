/*
 * Body shapes for Customers (POST customers/simple): an abstract base with contact, address and
 * activation fields, specialised by Person and Organisation, plus the created-customer Response.
 * reference.get.Response derives from Request, and the read Person and Organisation reuse Name,
 * Date and OrganisationIdentification. A field changed here therefore changes both the body sent
 * and the customer read back.
 */
using System;
using System.Collections.Generic;

namespace mimevel.apiclient.spider.v3.customers.post
{
    public abstract class Request
    {
        public String reference { get; set; }
        /// <summary>
        /// GetCustomer reads this same field and builds a Person when it equals PERSON and an
        /// Organisation for any other value.
        /// </summary>
        public String type { get; set; }
        /// <summary>
        /// Has no initializer, unlike the other lists, so it stays null unless assigned.
        /// </summary>
        public List<String> addresses { get; set; }
        public List<String> countriesOfResidence { get; set; } = new List<String>();
        public List<String> emails { get; set; } = new List<String>();
        public List<String> telephones { get; set; } = new List<String>();
        public List<StructuredAddress> structuredAddresses { get; set; } = new List<StructuredAddress>();
        /// <summary>
        /// SpiderClient defines MALE, FEMALE and UNKNOWN constants for this field.
        /// </summary>
        public String gender { get; set; }
        public String title { get; set; }
        public String preferredLanguage { get; set; }
        /// <summary>
        /// Nullable, so an unset date stays null instead of becoming DateTime.MinValue.
        /// </summary>
        public DateTime? activationDate { get; set; }
        public DateTime? deactivationDate { get; set; }
    }

    public class Person : Request
    {
        public List<Name> names { get; set; } = new List<Name>();
        public List<Date> datesOfBirth { get; set; } = new List<Date>();
        public List<String> citizenships { get; set; } = new List<String>();
    }

    public class Organisation : Request
    {
        /// <summary>
        /// Organisation names are plain strings, while Person names are first and last name pairs.
        /// </summary>
        public List<String> names { get; set; } = new List<String>();
        public List<OrganisationIdentification> identifications { get; set; } = new List<OrganisationIdentification>();
    }

    public class Name
    {
        public String firstName { get; set; }
        public String lastName { get; set; }
    }

    /// <summary>
    /// Date of birth kept as separate parts; the ranges below are documentation only, and no code
    /// here checks them.
    /// </summary>
    public class Date
    {
        /// <summary>
        /// 1970..2100
        /// </summary>
        public Int32 year { get; set; }

        /// <summary>
        /// 1..12
        /// </summary>
        public Int32 month { get; set; }

        /// <summary>
        /// 1..31
        /// </summary>
        public Int32 day { get; set; }
    }

    public class StructuredAddress
    {
        /// <summary>
        /// SpiderClient's ADDRESS_TYPE_BASIC constant holds a value for this field.
        /// </summary>
        public String type { get; set; }
        public String addition { get; set; }
        public String postBoxNumber { get; set; }
        public String street { get; set; }
        public String houseNumber { get; set; }
        public String houseKey { get; set; }
        public String zipCode { get; set; }
        public String city { get; set; }
        public String countryCode { get; set; }
    }

    /// <summary>
    /// type and value are public fields, not properties, so whether they serialize depends on the
    /// serializer's field settings.
    /// </summary>
    public class OrganisationIdentification
    {
        /// <summary>
        /// "ERROR,TAX_ID,TRADE_REGISTER_ID,OTHER"
        /// </summary>
        public String type;
        public String value;
    }

    /// <summary>
    /// Returned by Customers; customerReference is the value the GET customer calls take as
    /// reference.
    /// </summary>
    public class Response
    {
        public String customerReference { get; set; }
        public Int32 customerId { get; set; }
        public Int32 customerVersionId { get; set; }
    }
}
