/*
 * Turns failed ePost HTTP calls into EPostException and models a letter recipient's address. A
 * WebException goes to FromWebException, which reads the response body, traces it, passes it to
 * Tools.ShowError and hands it to FromJson. FromJson tries to read that text as an EPostError, and
 * keeps the raw text as the message if it can't. LetterRecipient checks and stores address parts,
 * splits German street strings and builds address lines.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Web;
using System.Text.RegularExpressions;

using Newtonsoft.Json;

using mimevel.common.http;
using mimevel.common.csharp;

namespace mimevel.ePostApi
{
    public class EPostException : Exception
    {
        public EPostException(string message) : base(message)
        {
        }

        public EPostException(string message, Exception ex) : base(message, ex)
        {
        }

        internal static EPostException FromWebException(WebException ex)
        {
            string responseText = HttpAndRestHelpers.ReadResponseBody(ex.Response);
            // When the body reader yields null, the exception's own message is used, so FromJson
            // gets a string from this path.
            if (responseText == null) responseText = ex.Message;
            System.Diagnostics.Trace.WriteLine("errorText=" + responseText);

            Tools.ShowError(ex.Message + ":" + responseText);
            return FromJson(responseText, ex);
        }

        internal static EPostException FromJson(string responseText, Exception ex)
        {
            // Text that is not JSON of this shape throws, and the empty catch keeps the raw text
            // as the message; e.g. {"level":"Error","code":"X1","description":"bad"} becomes
            // "Error: X1 bad".
            try
            {
                var error = Newtonsoft.Json.JsonConvert.DeserializeObject<ePostApi.EPostError>(responseText);
                responseText = $"{error.level}: {error.code} {error.description}";
            }
            catch
            {
            }
            if (ex != null)
                return new EPostException(responseText, ex);
            else
                return new EPostException(responseText);
        }
    }

    public class LetterRecipient
    {
        public string company;
        public string firstName;
        public string lastName;
        public string co;
        public string addressAddOn;
        public string streetName;
        public string zipCode;
        public string city;
        public string countryISO3166_1;

        public LetterRecipient(string salutation, string title,
            string firstName, string lastName, string company, string addressAddOn,
            string streetNameAndHouseNumber, string zipCode, string city, string countryISO3166_1)
        {
            // Zip code and city must be non-empty or construction fails; every other part may be
            // null.
            if (String.IsNullOrEmpty(zipCode))
                throw new EPostException("zipCode darf nicht leer sein");
            if (String.IsNullOrEmpty(city))
                throw new EPostException("city darf nicht leer sein");

            this.addressAddOn = addressAddOn;
            this.city = city;
            this.company = company;
            this.firstName = firstName;
            this.lastName = lastName;
            this.streetName = streetNameAndHouseNumber;
            this.zipCode = zipCode;
            // "de" becomes "DE"; null stays null.
            this.countryISO3166_1 = countryISO3166_1?.ToUpper();
        }

        /// <summary>
        /// Group 1 takes letters, spaces, hyphens and slashes; group 2 takes digits, slashes or
        /// hyphens, then optional spaces and lowercase letters.
        /// </summary>
        static Regex regexGermanStreetHouseNumber = new Regex(@"([\p{L} \-/]+) +([0-9/\-]+ *[a-z]*)");

        public static (string streetName, string houseNumber) ParseGermanStreet(string streetNameWithHouseNumber)
        {
            // The match is not anchored: "Hauptstraße 12a" gives ("Hauptstraße", "12a"), while
            // "Postfach" has no digits and comes back whole with an empty house number.
            var m = regexGermanStreetHouseNumber.Match(streetNameWithHouseNumber);

            if (m != null && m.Success)
                return (m.Groups[1].Value, m.Groups[2].Value);
            else
                return (streetNameWithHouseNumber, "");
        }

        public string[] GetAddressLines()
        {
            List<string> lines = new List<string>();
            if (!String.IsNullOrEmpty(company)) lines.Add(company);
            // The name line is always added; with both names empty it is a single space. Zip code
            // and city are not part of these lines.
            lines.Add(string.Format("{0} {1}", this.firstName, this.lastName));
            if (!String.IsNullOrEmpty(co)) lines.Add(co);
            if (!String.IsNullOrEmpty(addressAddOn)) lines.Add(addressAddOn);
            lines.Add(streetName);
            return lines.ToArray();
        }
    }
}
