/*
 * Data classes for creating a signing case. Request holds custom data, process settings, the
 * documents and the signers. Response returns the case id and, for each signer, a signer number
 * with web start links. Constructors create nested objects and empty lists, so callers can add
 * documents and signers directly. A signer refers to a document through the int documentToSign.
 * Dates are stored as yyyy-MM-dd strings filled by setter methods.
 */
using System;
using System.Collections.Generic;
using mimevel.apiclient.ident.postident.models;

namespace mimevel.apiclient.ident.postident.signingcase.post {
    public class Request {

        public Request() {
            this.customData = new CustomData();
            // Here ProcessData resolves to the signing-specific class in this namespace, not to
            // the abstract base in models.
            this.processData = new ProcessData();
            this.documents = new List<Document>();
            this.signers = new List<Signer>();
        }

        public CustomData customData { get; set; }
        public ProcessData processData { get; set; }
        public List<Document> documents { get; set; }
        public List<Signer> signers { get; set; }
    }




    public class ProcessData : mimevel.apiclient.ident.postident.models.ProcessData {
        public string caseName { get; set; }
        public string validUntil { get; set; }
        public string phoneNumberClientCustomerService { get; set; }
        public MultiPlatformUrl callbackUrlSigningDeclined { get; set; }
        public bool userMustConfirmHavingReadDocuments { get; set; }
        public string noteClientCustomerService { get; set; }
        public int signingButtonLabel { get; set; }

        /// <summary>
        /// A null argument leaves validUntil unchanged. Otherwise the time of day is dropped and
        /// the date becomes a four-digit year, two-digit month and two-digit day.
        /// </summary>
        public void setValidUntil(DateTime? validUntil) {
            if (validUntil != null) {
                this.validUntil = validUntil.Value.ToString("yyyy-MM-dd");
            }
        }
    }

    public class Document {
        public string name { get; set; }
        public string referenceId { get; set; }
        public bool hasToBeSigned { get; set; }
        public string mimeType { get; set; }
        public string fileName { get; set; }
        public string documentData { get; set; }
        public string signatureFieldName { get; set; }
        public SignatureStampPosition signatureStampPosition { get; set; }
    }

    /// <summary>
    /// Shared by Document and SignersDocumentInfo, so a stamp position can be given on a document
    /// or on a signer's entry for that document.
    /// </summary>
    public class SignatureStampPosition {
        public int pageNumber { get; set; }
        public int left { get; set; }
        public int top { get; set; }
    }

    /// <summary>
    /// The constructor creates models.ContactData, the local IdentityData and an empty
    /// documentsToSign list. callbackUrlSigningSuccess stays null until set.
    /// </summary>
    public class Signer {
        public Signer() {
            this.contactData = new ContactData();
            this.identityData = new IdentityData();
            this.documentsToSign = new List<SignersDocumentInfo>();
        }

        public ContactData contactData { get; set; }
        public IdentityData identityData { get; set; }
        public MultiPlatformUrl callbackUrlSigningSuccess { get; set; }
        public List<SignersDocumentInfo> documentsToSign { get; set; }
    }

    public class IdentityData {
        public IdentityData() {
            this.address = new Address();
        }

        public string title { get; set; }
        public string firstName { get; set; }
        public string lastName { get; set; }
        public string birthName { get; set; }
        public string birthDate { get; set; }
        public string birthPlace { get; set; }
        public string nationality { get; set; }
        public Address address { get; set; }
        public bool identityVerified { get; set; }

        /// <summary>
        /// Like the other date setters, it ignores null and otherwise writes the date in yyyy-MM-dd
        /// form, dropping the time of day.
        /// </summary>
        public void setBirthDate(System.DateTime? birthDate) {
            if (birthDate != null) {
                this.birthDate = birthDate.Value.ToString("yyyy-MM-dd");
            }
        }
    }

    /// <summary>
    /// documentToSign names a document by an int rather than by a reference to a Document object.
    /// </summary>
    public class SignersDocumentInfo {
        public int documentToSign { get; set; }
        public string signatureFieldName { get; set; }
        public SignatureStampPosition signatureStampPosition { get; set; }
    }

    /// <summary>
    /// signers is a public field that the constructor creates as an empty list, while caseId is a
    /// property.
    /// </summary>
    public class Response {
        public List<SingleSigner> signers;

        public Response() {
            this.signers = new List<SingleSigner>();
        }

        public String caseId { get; set; }
    }

    /// <summary>
    /// The constructor creates webStart, so its URLs can be read or set without a null check.
    /// </summary>
    public class SingleSigner {
        public SingleSigner() {
            this.webStart = new SignWebStart();
        }

        public int signerNumber { get; set; }
        public SignWebStart webStart { get; set; }
    }

    public class SignWebStart {
        public string caseURL { get; set; }
        public string resumeCaseURL { get; set; }
        public string redirectTokenSecret { get; set; }
    }

}
