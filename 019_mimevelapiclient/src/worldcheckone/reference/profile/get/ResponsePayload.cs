/*
 * Data holders for a reference profile reply: the entity's id, category, creation date and gender,
 * with arrays of web links, details, country links, names, addresses, events and sources.
 */
using System;

namespace mimevel.apiclient.worldcheckone.reference.profile.get
{
    public class Response
    {
        public String entityId { get; set; }
        public String category { get; set; }
        public DateTime creationDate { get; set; }
        public WebLink[] weblinks { get; set; }
        public Detail[] details { get; set; }
        public CountryLink[] countryLinks { get; set; }
        public Name[] names { get; set; }
        public String gender { get; set; }
        public Address[] addresses { get; set; }
        public Event[] events { get; set; }
        public Source[] sources { get; set; }
    }

    public class WebLink
    {
        public String uri { get; set; }
    }

    public class Detail
    {
        public String detailType { get; set; }
        public String text { get; set; }
    }

    public class CountryLink
    {
        public String type { get; set; }
        public Country country { get; set; }
    }

    /// <summary>
    /// Country, LanguageCode and SourceType each wrap a single name string instead of being plain
    /// strings.
    /// </summary>
    public class Country
    {
        public String name { get; set; }
    }

    public class Name
    {
        public String type { get; set; }
        public String lastName { get; set; }
        public String givenName { get; set; }
        public String fullName { get; set; }
        public String prefix { get; set; }
        public LanguageCode languageCode { get; set; }
    }

    public class LanguageCode
    {
        public String name { get; set; }
    }

    public class Address
    {
        public String street { get; set; }
        public String postCode { get; set; }
        public String city { get; set; }
        public String region { get; set; }
    }

    public class Event
    {
        public String type { get; set; }
        /// <summary>
        /// Kept as a string, unlike creationDate, so partial or differently formatted dates are not
        /// parsed.
        /// </summary>
        public String fullDate { get; set; }
        /// <summary>
        /// An event reuses the Address type for its address.
        /// </summary>
        public Address address { get; set; }
    }

    public class Source
    {
        public SourceType type { get; set; }
    }

    public class SourceType
    {
        public String name { get; set; }
    }
}
