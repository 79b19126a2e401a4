using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using System.Net;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using mimevel.common.csharp;
using mimevel.common.http;

namespace mimevel.ePostApi
{
    // See https://api.epost.docuguide.com/api/knowledge/Api%20Dokumentation%202021_07_27.pdf

    public class ePostApi : HttpAndRestHelpers
    {
        public bool DeleteAfterSent = true;
        private string vendorID;
        private string ekp;
        private string password;
        private string secret;
        private SystemType targetSystem;
        private string vendorSubId;
        private string authorizationToken;
        #region ePost custom headers
        private const string EPostHeader_ContentSource = "Content-Source";
        #endregion


        /// <summary>
        /// Does not log in. Login must be called before any authorized request, or
        /// CreateAuthorizedRestRequest throws.
        /// </summary>
        public ePostApi(string vendorID, string ekp, SystemType targetSystem)
        {
            this.ekp = ekp;
            this.vendorID = vendorID;
            this.targetSystem = targetSystem;
            vendorSubId = null;
        }

        /// <summary>
        /// Logs in immediately. An empty password or secret, or a failed web call, throws from the
        /// constructor.
        /// </summary>
        public ePostApi(string vendorID, string ekp, string password, string secret, SystemType targetSystem) : this(vendorID, ekp, targetSystem)
        {
            Login(password, secret);
        }

        public string MakeUrl(string apiPath)
        {
            string url = "https://api.epost.docuguide.com/api/";
            return url + apiPath;
        }

        /// <summary>
        /// Returns true whenever the request call returns. Failures show up only as exceptions.
        /// </summary>
        public bool RequestPasswordChangeSMS()
        {
            var request = CreateHttpWebRequest("https://api.epost.docuguide.com/api/Login/smsRequest");
            request.Method = "POST";
            request.ContentType = "application/json";
            var requestBody = new JObject(
                new JProperty("vendorID", "YOUR_VENDOR_ID"),
                new JProperty("ekp", ekp)
            );
            SendRestfulRequest(request, requestBody.ToString());
            return true;
        }

        public string SetPassword(string newPassword, string smsCode)
        {
            var request = CreateHttpWebRequest("https://api.epost.docuguide.com/api/Login/setPassword");
            request.Method = "POST";
            request.ContentType = "application/json";
            request.Accept = "application/json";
            var requestBody = new JObject(
                new JProperty("vendorID", "YOUR_VENDOR_ID"),
                new JProperty("ekp", ekp),
                new JProperty("newPassword", newPassword),
                new JProperty("smsCode", smsCode)
            );
            var responseJson = ReadResponseBody(SendRequest(request, requestBody.ToString()));
            // The service answers with a bare JSON string, so the whole body is parsed as one
            // token and cast to string.
            return (string)JToken.Parse(responseJson);
        }

        /// <summary>
        /// The password and secret are stored so that a 401 later can trigger a silent re-login.
        /// </summary>
        public bool Login(string password, string secret)
        {
            if (string.IsNullOrEmpty(password) || string.IsNullOrEmpty(secret))
                throw new EPostException("password and secret must not be empty");
            this.password = password;
            this.secret = secret;
            return Login();
        }

        /// <summary>
        /// Web errors are turned into EPostException. Any other error is shown through
        /// Tools.ShowError and reported as false.
        /// </summary>
        private bool Login()
        {
            try
            {
                var request = CreateHttpWebRequest("https://api.epost.docuguide.com/api/Login");
                request.Method = "POST";
                request.ContentType = "application/json";
                var requestBody = new JObject(
                    new JProperty("vendorID", vendorID),
                    new JProperty("ekp", ekp),
                    new JProperty("secret", secret),
                    new JProperty("password", password),
                    new JProperty("vendorSubID", vendorSubId),
                    new JProperty("tokenDuration", 600)
                );
                var responseJson = SendRestfulRequest(request, requestBody.ToString());
                // Only the token is stored. A missing "token" field leaves it null, and
                // IsAuthorized then reports false.
                authorizationToken = (string)responseJson["token"];
                return true;
            }
            catch (Exception ex)
            {
                if (ex is WebException wex)
                    throw EPostException.FromWebException(wex);
                Tools.ShowError(ex.Message);
                return false;
            }
        }

        public bool IsAuthorized
        {
            get { return !string.IsNullOrEmpty(authorizationToken); }
        }

        protected HttpWebRequest CreateAuthorizedRestRequest(string method, string apiPath)
        {
            if (string.IsNullOrEmpty(authorizationToken))
            {
                throw new EPostException("Access-token is empty. Need to Login");
            }
            var request = CreateHttpWebRequest(MakeUrl(apiPath));
            request.Headers.Add("Authorization", "Bearer " + authorizationToken);
            request.Method = method;
            request.ContentType = "application/json";
            return request;
        }

        #region upload letter

        /// <summary>
        /// UploadLetter accepts only none. Every other mode throws before anything is sent.
        /// </summary>
        public enum EinschreibenModus
        {
            [Description("NO")]
            none,
            standard,
            submissionOnly,
            addresseeOnly,
            withReturnReceipt,
            addresseeOnlyWithReturnReceipt
        }

        public class EPostLetter
        {
            public string fileName;   // { type: string, maxLength: 255, nullable: false }
            public string data;
            public bool isColor;      // { type: boolean, nullable: false, required: false }
            public bool isDuplex;     // { type: boolean, nullable: false, required: false }
            public int batchID;      // { type: integer, int32, nullable: false, required: false }
            public bool testFlag;     // { type: boolean, nullable: true }
            public string testEMail;  // { type: string, maxLength: 80, nullable: true }
            public bool testShowRestrictedArea;// { type: boolean, nullable: false, required: false }
            public bool coverLetter;  // { type: boolean, nullable: false, required: false }
            public string coverData;  // { type: string, maxLength: 2730000, nullable: true }
            public string addressLine1;// { type: string, maxLength: 80, nullable: false }
            public string addressLine2;// { type: string, maxLength: 80, nullable: false }
            public string addressLine3;// { type: string, maxLength: 80, nullable: false }
            public string addressLine4;// { type: string, maxLength: 80, nullable: false }
            public string addressLine5;// { type: string, maxLength: 80, nullable: false }
            public string zipCode;    // { type: string, maxLength: 80, nullable: false }
            public string city;       // { type: string, maxLength: 80, nullable: false }
            public string country;    // { type: string, maxLength: 3, nullable: false }
            public string senderAdressLine1;// { type: string, maxLength: 80, nullable: true }
            public string senderStreet;// { type: string, maxLength: 80, nullable: true }
            public string senderZipCode;// { type: string, maxLength: 80, nullable: true }
            public string senderCity; // { type: string, maxLength: 80, nullable: true }
            public string custom1;    // { type: string, maxLength: 80, nullable: true }
            public string custom2;    // { type: string, maxLength: 80, nullable: true }
            public string custom3;    // { type: string, maxLength: 80, nullable: true }
            public string custom4;    // { type: string, maxLength: 80, nullable: true }
            public string custom5;    // { type: string, maxLength: 80, nullable: true }
        }

        public enum SystemType
        {
            Test,
            Live,
            PostOne
        }

        /// <summary>
        /// The statusID values of LetterStatus along the way of a letter.
        /// </summary>
        public enum LetterState
        {
            atAPIProvider = 1,
            processing = 2,
            atPrintPartner = 3,
            inPrint = 4,
            errorDuringProcessing = 5
        }
        public class LetterInfo
        {
            public string LetterID;
            public DateTime Datum;
        }

        /// <summary>
        /// The flags combine. TestMode | ShowRestrictedArea is 3, which sets both testFlag and
        /// testShowRestrictedArea.
        /// </summary>
        [Flags]
        public enum enTestFlags
        {
            None = 0,
            noFlags = None,
            TestMode = 0x01,
            ShowRestrictedArea = 0x02
        }
        public string UploadLetter(byte[] pdf, LetterRecipient letterRecipient, int batchID, string uploadID, enTestFlags testFlags, bool color, bool duplex, EinschreibenModus einschreiben)
        {
            var addressLines = letterRecipient.GetAddressLines();
            return UploadLetter(pdf, addressLines.ToArray(), letterRecipient.zipCode, letterRecipient.city, letterRecipient.countryISO3166_1, batchID, uploadID, testFlags, color, duplex, einschreiben);
        }

        /// <summary>
        /// Needs at least two address lines, or indexing throws. Each line is cut to the
        /// 80-character field limit. Lines 3 to 5 become null when absent or empty, and null fields
        /// are then left out of the JSON.
        /// </summary>
        public string UploadLetter(byte[] pdf, string[] addressLabelLines, string zipCode, string city, string countryISO3166_1, int batchID, string uploadID, enTestFlags testFlags, bool color, bool duplex, EinschreibenModus einschreiben)
        {
            EPostLetter eLetter = new EPostLetter();
            // The file name comes from uploadID. The service rejects duplicate file names (E309),
            // so uploadID should be unique for each letter.
            eLetter.fileName = "mimevel_" + uploadID + ".pdf";
            eLetter.batchID = batchID;
            eLetter.data = EncodeBase64(pdf);
            eLetter.testFlag = (0 != (testFlags & enTestFlags.TestMode));
            eLetter.testShowRestrictedArea = (0 != (testFlags & enTestFlags.ShowRestrictedArea));
            eLetter.coverLetter = false;
            eLetter.addressLine1 = addressLabelLines[0].Substring(0, Math.Min(addressLabelLines[0].Length, 80));
            eLetter.addressLine2 = addressLabelLines[1].Substring(0, Math.Min(addressLabelLines[1].Length, 80));
            eLetter.addressLine3 = 2 < addressLabelLines.Length && !string.IsNullOrEmpty(addressLabelLines[2]) ? addressLabelLines[2].Substring(0, Math.Min(addressLabelLines[2].Length, 80)) : null;
            eLetter.addressLine4 = 3 < addressLabelLines.Length && !string.IsNullOrEmpty(addressLabelLines[3]) ? addressLabelLines[3].Substring(0, Math.Min(addressLabelLines[3].Length, 80)) : null;
            eLetter.addressLine5 = 4 < addressLabelLines.Length && !string.IsNullOrEmpty(addressLabelLines[4]) ? addressLabelLines[4].Substring(0, Math.Min(addressLabelLines[4].Length, 80)) : null;
            eLetter.zipCode = zipCode;
            eLetter.city = city;
            // The service limits the country field to 3 characters and stores it uppercased. A
            // null country stays null and is omitted.
            eLetter.country = countryISO3166_1?.ToUpper();

            if (EinschreibenModus.none != einschreiben)
                throw new EPostException("Einschreiben not yet supported");

            // The API takes an array of letters, so the single letter is wrapped. The reply is
            // read by index 0 to match.
            string strJson = JsonConvert.SerializeObject(new EPostLetter[] { eLetter }, Formatting.Indented, new JsonSerializerSettings { NullValueHandling = NullValueHandling.Ignore });
            try
            {
                var request = CreateEBriefPostRequest("Letter");
                var response = ReadRestfulResponseAsJson(SendRequest(request, strJson.ToString()));
                var pdfSoll = (string)response[0]["filename"];
                return (string)response[0]["letterID"];
            }
            catch (WebException eWex)
            {
                // After a 401, a successful re-login repeats the whole upload. If the re-login
                // fails, or for any other status, an EPostException is thrown.
                if (HandleLoginExpiredResponses(eWex.Response))
                {
                    return UploadLetter(pdf, addressLabelLines, zipCode, city, countryISO3166_1, batchID, uploadID, testFlags, color, duplex, einschreiben);
                }
                else
                    throw EPostException.FromWebException(eWex);
            }
        }

        /// <summary>
        /// Polls up to 150 times, 200 ms apart, about 30 s in all, waiting for status 2. If status
        /// 2 never comes, the test result is still requested after the last attempt.
        /// </summary>
        public byte[] DownloadTestResult(string strLetterID)
        {
            // Recommendation: Test results should only be queried after the status "Testdruck erzeugt" (status ID =2) 
            // and recommended for the Duration Of 15-20 seconds.
            int attempts = 150; // limit waiting to 30 seconds total (150*200ms)
            JToken restTestResult;
            do
            {
                Thread.Sleep(200);
                var resultResponse = ReadRestfulResponseAsJson((HttpWebResponse)CreateEBriefGetRequest("Letter/" + strLetterID).GetResponse());
                var statusID = resultResponse.Value<int>("statusID");
                if (statusID == 2)
                    break;  // Okay, we can have our test results.
                Trace.WriteLine("Waiting for status 2 of letter " + strLetterID + ". statusID=" + resultResponse["statusID"]?.ToString() + ", statusMessage:" + resultResponse["statusDetails"]?.ToString());
            } while (0 < --attempts);
            restTestResult = ReadRestfulResponseAsJson((HttpWebResponse)CreateEBriefGetRequest("Letter/TestResult?letterID=" + strLetterID).GetResponse());
            return DecodeBase64(restTestResult.Value<string>("data"));
        }
        #endregion upload letter

        /// <summary>
        /// True only for a 401 followed by a successful re-login. Callers then repeat their
        /// request.
        /// </summary>
        protected bool HandleLoginExpiredResponses(WebResponse response)
        {
            return ((HttpWebResponse)response).StatusCode == HttpStatusCode.Unauthorized && Login();
        }

        protected string PerformAuthorizedEPostRestRequestAsJsonText(string method, string apiPath, JObject requestBody, IEnumerable<string[]> requestHeaders)
        {
            var request = CreateAuthorizedRestRequest(method, apiPath);
            return ReadResponseBody(SendRequest(request, toJson(requestBody)));
        }

        private HttpWebRequest CreateEBriefGetRequest(string apiPath)
        {
            return CreateAuthorizedRestRequest("GET", apiPath);
        }

        private HttpWebRequest CreateEBriefPostRequest(string apiPath)
        {
            return CreateAuthorizedRestRequest("POST", apiPath);
        }

        /// <summary>
        /// Uses ordinal string equality. A null value passes only when a null is among the allowed
        /// values.
        /// </summary>
        private static void EnsureOneOf(string value, params string[] allowedValues)
        {
            foreach (var allowedValue in allowedValues)
            {
                if (value == allowedValue)
                    return;
            }
            throw new EPostException("value " + value + " is not allowed. Allowed values: " + string.Join(", ", allowedValues));
        }

        private RestResponse PerformRequestWithAuthHeader(string requestPath, string requestBody)
        {
            var request = CreateRequestWithAuthHeader(requestPath);
            try
            {
                var postResult = SendRestfulRequest(request, requestBody);
                return new RestResponse((HttpWebResponse)request.GetResponse(), postResult);
            }
            catch (WebException eException)
            {
                string responseContents = ReadResponseBody(eException.Response);
                if (responseContents == null)
                    responseContents = eException.Message;
                Trace.WriteLine("response=" + responseContents);
                throw new EPostException(responseContents, eException);
            }
        }

        private HttpWebRequest CreateRequestWithAuthHeader(string requestPath)
        {
            var request = CreateHttpWebRequest(MakeUrl(requestPath));
            request.ContentType = "application/json";
            request.Headers.Add("Authorization", "Bearer " + authorizationToken);
            request.Method = "POST";
            return request;
        }

        /// <summary>
        /// Headers are [name, value] pairs. After a 401 and a re-login, the request is rebuilt and
        /// sent again.
        /// </summary>
        protected RestResponse SendAuthorizedRestRequest(string method, string apiPath, string requestBody, IEnumerable<string[]> requestHeaders)
        {
            var request = CreateAuthorizedRestRequest(method, apiPath);
            if (null != requestHeaders)
            {
                foreach (var eachHeader in requestHeaders)
                {
                    request.Headers.Add(eachHeader[0], eachHeader[1]);
                }
            }

            var restRequestResult = SendRestfulRequest(request, requestBody);

            try
            {
                return new RestResponse((HttpWebResponse)request.GetResponse(), restRequestResult);
            }
            catch (WebException ex)
            {
                if (HandleLoginExpiredResponses(ex.Response))
                    return SendAuthorizedRestRequest(method, apiPath, requestBody, requestHeaders);
                else
                    throw;
            }
        }


        #region Error- And Status Query

        public LetterStatus QueryLetterStatus(int nLetterID)
        {
            var responseJson = PerformAuthorizedEPostRestRequestAsJsonText("GET", "Letter/" + nLetterID, null, null);
            return JsonConvert.DeserializeObject<LetterStatus>(responseJson);
        }

        public class EPostError
        {
            public string level;       // { type: string, required: true, response: true }
            public string code;        // { type: string, required: true, response: true }
            public string description;// { type: string, response: true }

            public class ePostErrors : Dictionary<string, string>
            {
                static public ePostErrors Instance = new ePostErrors();
                /// <summary>
                /// Throws KeyNotFoundException for a code missing from the table.
                /// </summary>
                static public string Translate(string code)
                {
                    return Instance[code];
                }

                public static bool IsError(string code)
                {
                    return code.StartsWith("E");
                }

                public static bool IsWarning(string code)
                {
                    return code.StartsWith("W");
                }

                public static bool IsInfo(string code)
                {
                    return code.StartsWith("I");
                }


                /// <summary>
                /// Texts containing "{Platzhalter für Fehlerdetails}" are templates. The detail the
                /// service sends belongs where the placeholder stands.
                /// </summary>
                ePostErrors()
                {
                    Add("E001", "Ungültige Zugangsdaten - Bitte überprüfen Sie Ihre Anmeldedaten");
                    Add("E002", "Ungültige Zugangsdaten - VendorSubID ungültig");
                    Add("E003", "Zu viele SMS Anfragen - Es wurden innerhalb kurzer Zeit zu viele SMS-Codes angefordert. Die Anfrage über diese Kennung ist für 15 min blockiert.");
                    Add("E004", "Diese EKP wurde von der Deutsche Post AG gesperrt");
                    Add("E101", "Ungültiges Token - Abgelaufen");
                    Add("E201", "Ungültige Statusabfrage - Es wurde keine Sendung über dieses Suchkriterium gefunden");
                    Add("E203", "Adress-Metadaten: Abweichungen festgestellt"); // Dokumentiert, aber im Testsystem nicht gesehen
                    Add("E301", "Kein PDF-Format erkannt");
                    Add("E302", "Erkannte Verletzung des DVF Sperrbereich"); // Vollständiger Fehlertext: Erkannte Verletzung des DVF Sperrbereich rot/grün. Gilt nur für DVF Workflows. Info Hier finden Sie im Downloadbereich den DVF-Leitfaden von der Deutsche Post AG.
                    Add("E303", "Maximale Dateigröße von 20 MB überschritten");
                    Add("E304", "Maximale Seitenanzahl von 94 Seiten überschritten");
                    Add("E305", "Ungültiger Ländercode: {Platzhalter für Fehlerdetails}"); // Vollständiger Fehlertext: Ungültiger Ländercode: [Länder Iso Code] 
                    Add("E306", "Ungültiges Format der Empfängeradresse erkannt");
                    Add("E307", "1. Seite im Querformat eingeliefert - Dateiname: {Platzhalter für Fehlerdetails}");
                    Add("E308", "Kein DinA4 Format - Dateiname: {Platzhalter für Fehlerdetails}");
                    Add("E309", "Dublette bei eingelieferten Dateinamen erkannt - {Platzhalter für Fehlerdetails}"); // Vollständiger Fehlertext: Dublette bei eingelieferten Dateinamen erkannt - Die Kommunikationsschnittstelle unterstützt keine Dubletten von Dateinamen. Die Datei wird nicht eingelesen und bleibt im Einlieferungsverzeichnis bestehen. Stellen Sie sicher, dass Sie ausschließlich eindeutige Dateinamen verwenden.
                    Add("E311", "Unzulässige Kombination: Einschreiben und Ausland");
                    Add("E312", "Unzulässige Kombination: Dublex + Einschreiben");
                    Add("E313", "Verletzung des Letter-Schemas: {Platzhalter für Fehlerdetails}");
                    Add("E314", "Maximale Deckblatt-Dateigröße von 1 MB überschritten");
                    Add("E315", "Fehler in Sendungsverarbeitung: {Platzhalter für Fehlerdetails}");
                    Add("E316", "Fehler bei Sendungsupload: {Platzhalter für Fehlerdetails}");
                    Add("E317", "Unzulässiges Einschreiben-Format in Feld RegisteredLetter: {Platzhalter für Fehlerdetails}");
                    Add("E318", "Ablehnung in Druckzentrum: {Platzhalter für Fehlerdetails}");
                    Add("E319", "EKP ist nicht für das Druckzentrum freigegeben. Ein Live-Versand ist aktuell noch nicht möglich.");
                    Add("E320", "Die maximal zulässige Menge an Testsendungen pro Tag wurde erreicht. Es sind heute keine weiteren Testsendungen möglich");
                    Add("E321", "(Überholt) Es wurden nicht alle notwendigen Rückschein-Adressfelder für Einschreiben per Rückschein angegeben");
                    Add("E322", "Zu hohe Abfragefrequenz von Letter-Status Anfragen. Die Mindestdauer zwischen 2 Statusabfragen liegt bei 5 Sekunden.");
                    Add("E323", "Kein Inhalt im Empfängerbereich der PDF erkannt (Weiße Fläche)");
                    Add("E399", "Allgemeiner Fehler: "); // Vollständiger Fehlertext: Allgemeiner Fehler: [Text der Fehlermeldung] - Für weitere Informationen wenden Sie sich an [VENDOR...
                    Add("E501", "API-Status: Inaktiv ");
                    Add("E601", "PlugIn Fehler: ");
                    Add("E900", "Unspezifizierter Fehler: ");


                    Add("W101", "PDF/A Konvertierungswarnungen: {Platzhalter für Fehlerdetails}"); // Vollständiger Fehlertext: PDF/A Konvertierungswarnungen: [Detaillierung der Fehlermeldung] Hinweis: Falls jeweils nur eine Katagorie betroffen ist, muss die Option 'Verfahren + Absenderzeile' gewählt werden. Bei beiden Katagorie deaktivieren Sie die Priorisierung.
                    Add("W201", "Überschreitung Adressbereich: {Platzhalter für Fehlerdetails}");
                    Add("W203", "Adress-Metadaten: Abweichungen festgestellt"); // Dokumentiert, aber im Testbetrieb noch nicht gesehen
                    Add("W220", "Die angegeben Daten zum Rückschein von Einschreiben werden mit dem 01.10.2022 nur noch automatisch aus dem Sichtfenster des Briefes ermittelt. Dies gilt insbesondere für die Rücksendeadresse aus der im Sichtfenster ermittelbaren Absenderzeile. Mögliche explizite Angaben werden ab diesem Zeitpunkt nicht mehr verwendet.");
                    Add("W202", "Überschreitung Sperrfläche Links: Dieser Bereich wird im Druckzentrum geweißt");
                    Add("W301", "Senderadresse nicht vorhanden");

                    Add("I101", "Zusatzoption: PDF -> PDFA Konvertierung");
                    Add("I501", "API-Status: OK");
                    Add("I601", "PlugIn Info");
                    Add("I701", "Track And Trace Statusmeldung");
                    Add("I751", "Statusmeldung zum Zielgebiet");
                }
            }
        }

        public class LetterStatus
        {
            public int letterID;           // { type: integer, int32, response: true, example: 1234 }
            public string fileName;        // { type: string, response: true, nullable: true, example: mustermann_musterfrau_23-06-200_27-0000.pdf }
            public int statusID;           // { type: integer, int32, response: true, example: 4 }
            public string statusDetails;   // { type: string, response: true, nullable: true, example: Produktion abgeschlossen }
            public DateTime createdDate;    // { type: string,response: true, required: false}
            /// <summary>
            /// Null dates in the JSON leave these nullable fields unset instead of failing to
            /// convert.
            /// </summary>
            [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
            public DateTime? processedDate;    // { type: string,response: true, required: false}
            [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
            public DateTime? printUploadDate;    // { type: string,response: true, required: false}
            [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
            public DateTime? printFeedbackDate;    // { type: string,response: true, required: false}
            public bool testFlag;          // { type: boolean, response: true, nullable: true, example: true }
            public string testEMail;       // { type: string, response: true, nullable: true, example: mustermann.mustermann@example.de }
            public bool testShowRestrictedArea;    // { type: boolean, response: true, nullable: true, example: false }
            public string registeredLetter;// { type: string, response: true, nullable: true, example: withreturnreceipt }
            public string registeredLetterID; // { type: string, response: true, nullable: true, example: RR678043673DE }
            public int batchID;            // { type: integer, int32, response: true, nullable: true, example: 1234 }
            public bool coverLetter;       // { type: boolean, response: true, nullable: true, example: false }
            public int noOfPages;          // { type: integer, int32, response: true, nullable: true, example: 3 }
            public string subVendorID;     // { type: string, response: true, nullable: true, example: KF0123456 }
            public string custom1;         // { type: string, response: true, nullable: true, example: Referenz PDF1 Seite 1-6- }
            public string custom2;         // { type: string, response: true, nullable: true, example: Referenz PDF1 Seite 7-8- }
            public string custom3;         // { type: string, response: true, nullable: true, example: Kunden_Nr_1234- }
            public string custom4;         // { type: string, response: true, nullable: true, example: Kunden_Nr_5678- }
            public string custom5;         // { type: string, response: true, nullable: true, example: Kunden_Nr_91011- }
            public string zipCode;         // { type: string, response: true, nullable: true, example: D - 80333 }
            public string city;            // { type: string, response: true, nullable: true, example: München }
            public string country;         // { type: string, response: true, nullable: true, example: Deutschland }
            public bool isColor;           // { type: boolean, response: true, nullable: true, example: true }
            public bool isDuplex;          // { type: boolean, response: true, nullable: true, example: true }
            public EPostError[] errorList; // { type: array, items: {schema: error}, response: true }
        }
        #endregion
    }
}
