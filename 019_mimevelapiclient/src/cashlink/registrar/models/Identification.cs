/*
 * Identity document record for a person. It holds the document type, number and issuer, its
 * validity bounds, the identity provider and legitimation references, and the verification time,
 * status and url. The two validity bounds use APIClientRequest's DateOnlyJsonConverter, while
 * verified_at gets the default DateTime handling. All three are nullable, so absent values stay
 * null.
 */
using System;

using Newtonsoft.Json;

namespace mimevel.apiclient.cashlink.registrar.models
{
    public class Identification
    {
        public string id { get; set; }

        public string person_id { get; set; }

        public string document_type { get; set; }

        public string document_id { get; set; }

        public string document_issuer { get; set; }

        [JsonConverter(typeof(APIClientRequest.DateOnlyJsonConverter))]
        public DateTime? document_valid_from { get; set; }

        [JsonConverter(typeof(APIClientRequest.DateOnlyJsonConverter))]
        public DateTime? document_valid_to { get; set; }

        public string identity_provider { get; set; }

        public string legitimation_process_id { get; set; }

        public string legitimation_protocol_id { get; set; }

        public Document legitimation_protocol { get; set; }

        public System.Nullable<System.DateTime> verified_at { get; set; }

        public string status { get; set; }

        public string url { get; set; }
    }
}
