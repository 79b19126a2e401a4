/*
 * A data class for a signing case read back: case status, signed documents, signers, accounting
 * and custom data. created, validUntil and storeUntil are kept as strings, not parsed as DateTime
 * values.
 */
using System.Collections.Generic;
using mimevel.apiclient.ident.postident.models;

namespace mimevel.apiclient.ident.postident.signingcase.get {
    public class Response {
        public string caseId { get; set; }
        public string caseStatus { get; set; }
        public string created { get; set; }
        public List<SignedDocument> signedDocuments { get; set; }
        public AccountingData accountingData { get; set; }
        public CustomData customData { get; set; }
        public string referenceId { get; set; }
        public List<Signer> signers { get; set; }
        public string validUntil { get; set; }
        public string storeUntil { get; set; }
    }
}
