/*
 * Data classes for creating an identification case. The Request holds custom data, process
 * settings, contact data, a provided identity document and an optional driving licence. The
 * Response returns the new case id, its expiry and a web start link. The constructors create the
 * nested objects a caller usually fills, so fields such as contactDataProvided.address.city can be
 * set without null checks. The identity document keeps its dates as strings, which setter methods
 * fill in yyyy-MM-dd form.
 */
using System;
using mimevel.apiclient.ident.postident.models;

namespace mimevel.apiclient.ident.postident.identcase.create {
    public class Request {

        /// <summary>
        /// Creates four of the five nested objects. drivingLicenceProvided stays null until a
        /// caller assigns it.
        /// </summary>
        public Request() {
            this.customData = new CustomData();
            this.contactDataProvided = new ContactData();
            this.processData = new ProcessData();
            this.identificationDocumentProvided = new IdentificationDocumentProvided();
        }

        public CustomData customData { get; set; }
        public ProcessData processData { get; set; }
        public ContactData contactDataProvided { get; set; }
        public IdentificationDocumentProvided identificationDocumentProvided { get; set; }
        public DrivingLicenceProvided drivingLicenceProvided { get; set; }
    }

    /// <summary>
    /// This class, not the abstract base, is the one Request.processData uses, because types in the
    /// enclosing namespace take precedence over the using directive. It adds one MultiPlatformUrl
    /// for each callback property, and every callback stays null unless set.
    /// </summary>
    public class ProcessData : mimevel.apiclient.ident.postident.models.ProcessData {
        public MultiPlatformUrl callbckUrlCouponRequested { get; set; }
        public MultiPlatformUrl callbackUrlReviewPending { get; set; }
        public MultiPlatformUrl callbackUrlIncomplete { get; set; }
        public MultiPlatformUrl callbackUrlSuccess { get; set; }
        public MultiPlatformUrl callbackUrlDeclined { get; set; }
        public MultiPlatformUrl callBackURLCancelledAndClosed { get; set; }
    }

    /// <summary>
    /// This class shares its name with models.ContactData but is a separate class. It adds title,
    /// names and a pre-created address, and Request.contactDataProvided resolves to it.
    /// </summary>
    public class ContactData {
        public ContactData() {
            this.address = new Address();
        }

        public string title { get; set; }
        public string firstName { get; set; }
        public string lastName { get; set; }
        public string mobilePhone { get; set; }
        public string email { get; set; }
        public string epost { get; set; }
        public Address address { get; set; }
    }

    public class IdentificationDocumentProvided {
        public IdentificationDocumentProvided() {
            this.address = new Address();
        }

        public int? type { get; set; }
        public string number { get; set; }
        public string firstName { get; set; }
        public string lastName { get; set; }
        public string birthName { get; set; }
        public string birthDate { get; set; }
        public string birthPlace { get; set; }
        public string nationality { get; set; }
        public Address address { get; set; }
        public string dateIussed { get; set; }
        public string dateOfExpiry { get; set; }
        public string authority { get; set; }
        public string placeOfIssue { get; set; }
        public string countryOfDocument { get; set; }

        /// <summary>
        /// A null argument leaves the current birthDate string unchanged rather than clearing it.
        /// Otherwise the time of day is dropped and the date becomes a four-digit year, two-digit
        /// month and two-digit day joined by hyphens.
        /// </summary>
        public void setBirthDate(System.DateTime? birthDate) {
            if (birthDate != null) {
                this.birthDate = birthDate.Value.ToString("yyyy-MM-dd");
            }
        }

        /// <summary>
        /// Fills dateIussed in the same yyyy-MM-dd form as birthDate, and null is likewise ignored.
        /// </summary>
        public void setDateIussed(System.DateTime? dateIssued) {
            if (dateIssued != null) {
                this.dateIussed = dateIssued.Value.ToString("yyyy-MM-dd");
            }
        }
        public void setDateOfExpiry(System.DateTime? dateOfExpiry) {
            if (dateOfExpiry != null) {
                this.dateOfExpiry = dateOfExpiry.Value.ToString("yyyy-MM-dd");
            }
        }
    }

    /// <summary>
    /// Unlike IdentificationDocumentProvided, the dates here are DateTime? values rather than
    /// preformatted strings. There is no constructor, so drivingLicenceClasses starts null.
    /// </summary>
    public class DrivingLicenceProvided {
        public string number { get; set; }
        public string firstName { get; set; }
        public string lastName { get; set; }
        public string birthName { get; set; }
        public string birthDate { get; set; }
        public string birthPlace { get; set; }
        public DateTime? dateIssued { get; set; }
        public DateTime? dateOfExpiry { get; set; }
        public string authority { get; set; }
        public string countryOfDocument { get; set; }
        public string restrictions { get; set; }
        public DrivingLicenceClassesProvided[] drivingLicenceClasses { get; set; }
    }

    public class DrivingLicenceClassesProvided {
        public string className { get; set; }
        public DateTime? dateissued { get; set; }
        public DateTime? dateOfExpiry { get; set; }
        public string restrictions { get; set; }
    }

    /// <summary>
    /// Only webStart is a member of the response. PostIdentCaseMobileStart is declared as a nested
    /// type, but no property of Response uses it.
    /// </summary>
    public class Response {
        public string caseId { get; set; }
        public DateTime validUntil { get; set; }
        public PostIdentCaseWebStart webStart { get; set; }

        public class PostIdentCaseWebStart {
            public string caseURL { get; set; }
        }

        public class PostIdentCaseMobileStart {
            public string caseUrlSchema { get; set; }
            public string packageName { get; set; }
        }
    }

}
