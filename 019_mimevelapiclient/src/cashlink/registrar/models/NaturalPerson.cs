/*
 * Personal details for an investor. birth_date uses APIClientRequest's DateOnlyJsonConverter, and
 * country carries the same whole-value, three-capital-letter pattern as LegalPerson.
 */
using System;
using System.ComponentModel.DataAnnotations;

using Newtonsoft.Json;

namespace mimevel.apiclient.cashlink.registrar.models
{
    public class NaturalPerson
    {
        /// <summary>
        /// The pattern must match the whole value, so M, D, MR, MS, DR and DS pass while MRS or
        /// lower case fail. It applies only when data annotations are validated.
        /// </summary>
        [RegularExpression("[MD][RS]?", ErrorMessage = "MR; MS; D")]
        public string salutation { get; set; }
        public string forename { get; set; }
        public string surname { get; set; }
        [JsonConverter(typeof(APIClientRequest.DateOnlyJsonConverter))]
        public DateTime? birth_date { get; set; }
        public string birth_place { get; set; }
        public string citizenship { get; set; }
        public string street { get; set; }
        public string city { get; set; }
        public string zip { get; set; }
        [RegularExpression("[A-Z]{3}", ErrorMessage = "3 digit country code")]
        public string country { get; set; }
        public string phone { get; set; }
    }
}
