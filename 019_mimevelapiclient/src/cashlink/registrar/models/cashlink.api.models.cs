/*
 * Registrar data shapes for people, bank details, money amounts and documents. Several string
 * fields carry DataAnnotations regex rules. These rules only take effect when a validator is run
 * on the object; they must match the whole value, and null or empty values pass. Birth dates go
 * through APIClientRequest.DateOnlyJsonConverter when serialized with Newtonsoft.Json.
 */
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;
using System;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization.Formatters.Binary;

namespace mimevel.apiclient.cashlink.registrar.models
{
    public class NaturalPerson
    {
        /// <summary>
        /// Nullable, so a person without a birth date can be sent; the converter handles its JSON
        /// form.
        /// </summary>
        [JsonConverter(typeof(APIClientRequest.DateOnlyJsonConverter))]
        public DateTime? birth_date { get; set; }

        public string natural_person_id { get; set; }
        public string forename { get; set; }

        public string surname { get; set; }
        public string street { get; set; }
        public string zip { get; set; }
        public string city { get; set; }

        /// <summary>
        /// The whole value must be exactly three uppercase letters A to Z. For example, DEU passes,
        /// while de and DEUT fail.
        /// </summary>
        [RegularExpression("[A-Z]{3}", ErrorMessage = "3 digit country code")]
        public string country { get; set; }
        public string title { get; set; }
        public string phone { get; set; }
        public string email { get; set; }
        public string citizenship { get; set; }
        public string birth_place { get; set; }
        public string occupation { get; set; }
        public string occupation_description { get; set; }
        public string educational_qualification { get; set; }
        /// <summary>
        /// Accepts M or D, optionally followed by R or S. So M, D, MR, MS, DR and DS pass, while
        /// MRS fails.
        /// </summary>
        [RegularExpression("[MD][RS]?", ErrorMessage = "MR; MS; D")]
        public string salutation { get; set; }
    }

    public class Communication
    {
        public string email { get; set; }
        public bool email_confirmed { get; set; }
    }

    public class Address
    {
        public string network { get; set; }
        public string address { get; set; }
    }

    /// <summary>
    /// The amount is kept as a string, with a separate decimals count and a currency. Disagio and
    /// ExemptionOrderAmount share this exact layout.
    /// </summary>
    public class AccruedInterest
    {
        public string amount { get; set; }
        public int decimals { get; set; }
        public string currency { get; set; }
    }

    public class BankAccount
    {
        public string account_holder { get; set; }

        public string bank { get; set; }

        public string bic { get; set; }

        [RegularExpression("[A-Z]{3}", ErrorMessage = "3 digit country code")]
        public string country { get; set; }

        /// <summary>
        /// The same three-uppercase-letter rule as country, applied here to the currency, for
        /// example EUR.
        /// </summary>
        [RegularExpression("[A-Z]{3}", ErrorMessage = "3 digit currency")]
        public string currency { get; set; }

        public string iban { get; set; }
    }

    public class Disagio
    {
        public string amount { get; set; }
        public int decimals { get; set; }
        public string currency { get; set; }
    }

    public class ExemptionOrderAmount
    {
        public string amount { get; set; }
        public int decimals { get; set; }
        public string currency { get; set; }
    }

    /// <summary>
    /// Has the same person fields as NaturalPerson, but adds person_id and nationality and drops
    /// citizenship, email and occupation_description.
    /// </summary>
    public class BenefitingPerson
    {
        public string person_id { get; set; }

        [RegularExpression("[MD][RS]?", ErrorMessage = "MR; MS; D")]
        public string salutation { get; set; }
        public string forename { get; set; }
        public string surname { get; set; }
        public string street { get; set; }
        public string zip { get; set; }
        public string city { get; set; }

        [RegularExpression("[A-Z]{3}", ErrorMessage = "3 digit country code")]
        public string country { get; set; }
        public string title { get; set; }
        public string phone { get; set; }
        public string nationality { get; set; }

        [JsonConverter(typeof(APIClientRequest.DateOnlyJsonConverter))]
        public DateTime? birth_date { get; set; }
        public string birth_place { get; set; }
        public string occupation { get; set; }
        public string educational_qualification { get; set; }
    }

    /// <summary>
    /// Document metadata; created_at is nullable, so a missing timestamp stays null.
    /// </summary>
    public class Document
    {
        public string id { get; set; }
        public string path { get; set; }
        public DateTime? created_at { get; set; }
        public string name { get; set; }
    }
}
