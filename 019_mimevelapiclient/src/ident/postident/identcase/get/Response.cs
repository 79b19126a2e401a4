/*
 * Data classes for reading back an identification case. Response bundles the case status, the
 * original order data, the primary identification result, accounting data and checked contact
 * data. Most checked values are wrapped in ResultValue, which pairs a value with a status string.
 * Records, status codes, counters and timestamps are plain types. The result tree nests from
 * IdentificationResult into document, driving licence, record and additional data objects. No
 * class here has a constructor, so nested objects and arrays stay null unless filled.
 */
using System;
using mimevel.apiclient.ident.postident.models;

namespace mimevel.apiclient.ident.postident.identcase.get {
    public class Response {
        public string caseId { get; set; }
        public CaseStatus caseStatus { get; set; }
        /// <summary>
        /// Reuses identcase.create.Request, so the returned order data has the same shape as the
        /// data that was sent when the case was created.
        /// </summary>
        public ident.postident.identcase.create.Request orderData { get; set; } // IDENT_2013
        public IdentificationResult primaryIdent { get; set; }
        public AccountingData accountingData { get; set; } // IDENT_2010
        public ContactDataResult contactData { get; set; } // IDENT_2012
    }








    /// <summary>
    /// The timestamps are nullable, so an absent validUntil, created or modified value stays null
    /// instead of becoming DateTime.MinValue.
    /// </summary>
    public class CaseStatus {       // IDENT_2011
        public string status { get; set; }
        public bool archived { get; set; }
        public DateTime? validUntil { get; set; }
        public DateTime? created { get; set; }
        public DateTime? modified { get; set; }
    }



    public class IdentificationResult { // IDENT_2012
        public string identificationMethod { get; set; }
        public PostIdentIdentificationStatus identificationStatus { get; set; }
        public IdentificationDocumentResult identificationDocument { get; set; }
        public DrivingLicenceResult drivingLicence { get; set; }
        public RecordResult[] records { get; set; }
        public AdditionalDataBasic additionalDataBasic { get; set; }
        public AdditionalDataVideo additionalDataVideo { get; set; }
        public AdditionalDataEid additionalDataEid { get; set; }
    }

    /// <summary>
    /// subStatus and subStatusReason each pair a numeric code with a description through
    /// StatusCode, whose code is a long rather than an int.
    /// </summary>
    public class PostIdentIdentificationStatus {            // IDENT_2011
        public string status { get; set; }
        public StatusCode subStatus { get; set; }
        public StatusCode subStatusReason { get; set; }
        public DateTime? identificationTime { get; set; }
        public DateTime? created { get; set; }
        public DateTime? modified { get; set; }
    }

    public class StatusCode {
        public long code { get; set; }
        public string description { get; set; }
    }



    /// <summary>
    /// Every field except records is a ResultValue, so each checked document attribute carries its
    /// own status beside its value.
    /// </summary>
    public class IdentificationDocumentResult { // IDENT_2012
        public RecordResult[] records { get; set; }
        public ResultValue type { get; set; }
        public ResultValue number { get; set; }
        public ResultValue firstName { get; set; }
        public ResultValue lastName { get; set; }
        public ResultValue birthName { get; set; }
        public ResultValue birthDate { get; set; }
        public ResultValue birthPlace { get; set; }
        public ResultValue nationality { get; set; }
        public ResultValue dateIssued { get; set; }
        public ResultValue dateOfExpiry { get; set; }
        public ResultValue authority { get; set; }
        public ResultValue placeOfIssue { get; set; }
        public ResultValue countryOfDocument { get; set; }
    }



    /// <summary>
    /// Every field is a plain string, including the validation status, sub status and remark. It
    /// therefore carries no ResultValue wrapping, unlike the document fields.
    /// </summary>
    public class RecordResult { // IDENT_2012
        public string recordId { get; set; }
        public string belongsTo { get; set; }
        public string type { get; set; }
        public string validationStatus { get; set; }
        public string validationSubStatus { get; set; }
        public string validationRemark { get; set; }
        public string mimeType { get; set; }
        public string fileName { get; set; }
        public string documentData { get; set; }
    }



    public class ContactDataResult { // IDENT_2012
        public ResultValue salutation { get; set; }
        public ResultValue title { get; set; }
        public ResultValue firstName { get; set; }
        public ResultValue lastName { get; set; }
        public AddressResult address { get; set; }
    }

    /// <summary>
    /// Has the same fields as models.Address, each wrapped in ResultValue. models.ResultAddress has
    /// no appendix, so the two are not interchangeable.
    /// </summary>
    public class AddressResult { // IDENT_2012
        public ResultValue streetAddress { get; set; }
        public ResultValue appendix { get; set; }
        public ResultValue postalCode { get; set; }
        public ResultValue city { get; set; }
        public ResultValue country { get; set; }
    }



    public class AdditionalDataEid { // IDENT_2014
        public string dkk { get; set; }
    }



    /// <summary>
    /// Mirrors create.DrivingLicenceProvided with ResultValue fields, but has no birthName or
    /// birthDate.
    /// </summary>
    public class DrivingLicenceResult {
        public ResultValue number { get; set; }
        public ResultValue firstName { get; set; }
        public ResultValue lastName { get; set; }
        public ResultValue birthPlace { get; set; }
        public ResultValue dateIssued { get; set; }
        public ResultValue dateOfExpiry { get; set; }
        public ResultValue authority { get; set; }
        public ResultValue countryOfDocument { get; set; }
        public ResultValue restrictions { get; set; }
        public DrivingLicenceClassesResult[] drivingLicenceClasses { get; set; }
    }

    public class DrivingLicenceClassesResult {
        public ResultValue className { get; set; }
        public ResultValue dateissued { get; set; }
        public ResultValue dateOfExpiry { get; set; }
        public ResultValue restrictions { get; set; }
    }



    /// <summary>
    /// The counters are non-nullable ints, so an absent count reads as 0. Each matching last
    /// timestamp is nullable and stays null when absent.
    /// </summary>
    public class AdditionalDataBasic { // IDENT_2014
        public int couponDownloadCount { get; set; }
        public DateTime? couponDownloadLastTimestamp { get; set; }
        public int couponByPiApprRequestCount { get; set; }
        public DateTime? couponByPiApprRequestLastTimestamp { get; set; }
        public int couponByEmailReqeustCount { get; set; }
        public DateTime? couponByEmailRequestLastimestamp { get; set; }
        public int couponByMailRequestCount { get; set; }
        public DateTime? couponByMailRequestLastTimestamp { get; set; }
        public string postOffice { get; set; }
        public string postOfficeStreetAddress { get; set; }
        public string postOfficeCity { get; set; }
        public string checkoutNote { get; set; }
        public IdCardReaderCheck idCardReaderCheck { get; set; } // from IDENT_2041 on
    }

    /// <summary>
    /// checkedCategories is a public field rather than a property, unlike the members of most
    /// classes here.
    /// </summary>
    public class IdCardReaderCheck { // IDENT_2041
        public IDCardReaderCheckCategory[] checkedCategories;
    }

    public class IDCardReaderCheckCategory { // IDENT_2041
        public string name { get; set; }
        public string status { get; set; }
        public FailedCheckOfIdCardReader[] failedCheckOfIdCardReader { get; set; }
    }
    public class FailedCheckOfIdCardReader { // IDENT_2041

        public string checkName { get; set; }

        public string subCheckName { get; set; }
        /// <summary>
        /// Each entry is a pair of key and value strings.
        /// </summary>
        public AdditionalInformationForIdCardCheck[] additioanlInformation { get; set; }
    }

    public class AdditionalInformationForIdCardCheck { // IDENT_2041
        public string key { get; set; }
        public string value { get; set; }
    }



    /// <summary>
    /// auditTrailItems is a public field, while the two service strings are properties.
    /// </summary>
    public class AdditionalDataVideo { // IDENT_2014
        public AuditTrailItemResult[] auditTrailItems;
        public string identificationServciceCenter { get; set; }
        public string identificationAgentAlias { get; set; }
    }

    /// <summary>
    /// identReviews is a public field. timestamp and code have explicit defaults of null and 0,
    /// which match the defaults their types would have anyway.
    /// </summary>
    public class AuditTrailItemResult { // IDENT_2026
        public IdentReviewsResultItem[] identReviews;

        public DateTime? timestamp { get; set; } = null;
        public int code { get; set; } = 0;
    }

    public class IdentReviewsResultItem { // IDENT_2026

        public int identReviewCount { get; set; }

        public string identReviewServiceCenter { get; set; }

        public string identReviewAgentAlias { get; set; } = null;
    }

}
