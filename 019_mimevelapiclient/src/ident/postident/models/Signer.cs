/*
 * One signer as returned in a signing case response, with contact, identity and document results.
 * created and modified are strings. The identification, signing and terms acceptance times are
 * non-nullable DateTime, so an absent time reads as DateTime.MinValue. signedDocuments holds int
 * values rather than SignedDocument objects.
 */
using System;
using System.Collections.Generic;

namespace mimevel.apiclient.ident.postident.models
{
    public class Signer {
        public string signerNumber { get; set; }
        public string identCaseId { get; set; }
        public string created { get; set; }
        public string modified { get; set; }
        public DateTime identificationTime { get; set; }
        public string identificationMethod { get; set; }
        public DateTime signingTime { get; set; }
        public DateTime termsAndConditionsAcceptedTime { get; set; }
        public bool notifyUserAboutSigningState { get; set; }
        public string signerStatus { get; set; }
        public ResultContactData signerContactData { get; set; }
        public ResultIdentityData identityData { get; set; }
        public ResultIdentificationDocument identificationDocument { get; set; }
        public List<int> signedDocuments { get; set; }
    }
}
