/*
 * Describes one status entry from the NExt status endpoint. status.get.Response inherits all its
 * members, and GetStatus and GetStatusByCorrelationId return arrays of it.
 */
using System;

namespace mimevel.apiclient.next.models
{
    public class Status
    {
        public Status()
        {

        }
        
        public class businessKey
        {
            public string statusKey { get; set; }
        }

        public string statusMainTyp { get; set; }

        public string statusSubTyp { get; set; }

        public string statusValue { get; set; }

        /// <summary>
        /// Ties the entry to an upload: NExtClient.Upload returns the Location header value as the
        /// correlation ID, and GetStatusByCorrelationId passes it as the correlationId query
        /// parameter.
        /// </summary>
        public string correlationId { get; set; }

        /// <summary>
        /// These DateTime fields are non-nullable, so on a new instance any field not yet set reads
        /// DateTime.MinValue.
        /// </summary>
        public DateTime createdAt { get; set; }

        public class statusOwner
        {
            public String ownerTyp { get; set; }
            public String reference_BK_Id { get; set; }
        }

        public string description { get; set; }

        public string dateiname { get; set; }

        public class techEinreicherUnternehmenBusinessKey
        {
            public string nextId { get; set; }
        }
        public class nutzerBusinessKey
        {
            public string userId { get; set; }
        }

        public DateTime einreichungsZeitpunkt { get; set; }
        /// <summary>
        /// An int cannot hold sizes above int.MaxValue bytes.
        /// </summary>
        public int dateiGroesseByte { get; set; }
        public Boolean istTechnischerNutzer { get; set; }
        public DateTime correlatedActionAt { get; set; }
        public string lastExecStatusSubTypForMainTyp { get; set; }
        public string descriptionEN { get; set; }
        public DateTime originalDatum { get; set; }
        public string originalDateiart { get; set; }
    }
}
