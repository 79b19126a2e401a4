/*
 * Provides a base for partner-specific HTTP API clients. Subclasses supply InterfaceName and
 * IsAvailable and override the empty hooks for auth renewal, headers, signing, request
 * manipulation and path substitution, while this class offers helpers that attach Basic, Bearer,
 * custom-header or proxy settings to a WebRequest. Request bodies come from the JSON and XML
 * serializers, which pass strings through unchanged and cache their settings on the instance, or
 * from the multipart formatter, which looks up each part's content type with GetMimeType. Init
 * stores the partner name and settings dictionary; until it runs, settings stay null and the
 * partner name stays NotDefined.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Xml.Serialization;
using mimevel.interfaces;

namespace mimevel.apiclient
{
    /// <summary>
    /// Abstract, so only subclasses can be created, and each must implement InterfaceName and
    /// IsAvailable; every other member has a usable base behaviour.
    /// </summary>
    public abstract class APIClient : IAPIClient
    {
        /// <summary>
        /// Shared media-type strings; the text/plain, octet-stream and zip constants also serve as
        /// rows in the GetMimeType table, so changing them changes lookup results.
        /// </summary>
        public const String MEDIATYPE_APPLICATION_JSON = "application/json";
        public const String MEDIATYPE_APPLICATION_ZIP = "application/zip";
        public const String MEDIATYPE_MULTIPART = "multipart/form-data";
        public const String MEDIATYPE_OCTETSTREAM = "application/octet-stream";
        public const String MEDIATYPE_TEXT_PLAIN = "text/plain";
        public const String MEDIATYPE_X_WWW_FORM_URLENCODED = "application/x-www-form-urlencoded";

        protected const string ANONYMISE_TOKEN = "XXXXXXXXXXXXXX";

        /// <summary>
        /// Used to turn JSON and passed-through strings into bytes and to decode XML back into a
        /// string, and exposed through the Encoding property; multipart headers and boundaries do
        /// not use it.
        /// </summary>
        protected System.Text.Encoding _encoding = System.Text.Encoding.UTF8;
        /// <summary>
        /// Placeholder kept until Init assigns the real partner name.
        /// </summary>
        protected String _partnerName = "NotDefined";
        public String PartnerName
        {
            get { return _partnerName; }
        }
        public String URL
        {
            get { return baseUrl; }
        }
        public Encoding Encoding
        {
            get { return _encoding; }
        }
        /// <summary>
        /// Exposed by URL; this class never assigns it, so it stays null unless a subclass sets it.
        /// </summary>
        protected String baseUrl;

        /// <summary>
        /// Holds the dictionary reference passed to Init as given, so later changes by the caller
        /// are seen here; null after the parameterless constructor.
        /// </summary>
        protected Dictionary<String, Object> settings = null;

        /// <summary>
        /// Leaves all state at its defaults, so a subclass using this constructor must call Init
        /// itself before settings or PartnerName carry real values.
        /// </summary>
        public APIClient()
        {
        }
        /// <summary>
        /// Calls the virtual Init, so a subclass override runs before that subclass's own
        /// constructor body has executed.
        /// </summary>
        public APIClient(Dictionary<String, Object> settings, string partnerName)
        {
            Init(settings, partnerName);
        }

        /// <summary>
        /// Calls Services.APIClientLogger() on every read instead of caching the result; subclasses
        /// may override to supply their own logger.
        /// </summary>
        public virtual IAPIClientLogger LogProvider 
        { 
            get { return Services.APIClientLogger(); }
        }

        /// <summary>
        /// The base version only triggers CheckAndRenewAuth, so an override that still wants token
        /// renewal must call the base method or CheckAndRenewAuth itself.
        /// </summary>
        public virtual void AddAuthToRequest(WebRequest oRequest)
        {
            CheckAndRenewAuth();
        }

        /// <summary>
        /// Created lazily on first JSON serialization and reused by both JSON helpers; it drops
        /// null-valued properties from the output.
        /// </summary>
        private JsonSerializerSettings jsonSerializerSettings = null;

        /// <summary>
        /// Created lazily by whichever XML helper runs first and reused afterwards: UTF-8, with XML
        /// declaration, indented.
        /// </summary>
        private System.Xml.XmlWriterSettings xmlSerializerSettings = null;

        public abstract string InterfaceName { get; }
        public abstract bool IsAvailable();

        /// <summary>
        /// Registers the credentials in a new cache only for the request's own URI and the Basic
        /// scheme, replacing any credentials already on the request.
        /// </summary>
        protected void AddBasicAuthToRequest(WebRequest request, string userName, string pwd)
        {
            CredentialCache credentialCache = new CredentialCache();
            credentialCache.Add(request.RequestUri,
                                "Basic",
                                new NetworkCredential(userName, pwd)
                                );
            request.Credentials = credentialCache;
        }

        /// <summary>
        /// Basic auth with the token as the user part and an empty password.
        /// </summary>
        protected void AddBasicAuthToRequest(WebRequest request, string token)
        {
            AddBasicAuthToRequest(request, token, "");
        }

        /// <summary>
        /// Adds the header directly, so for token abc the request carries Authorization: Bearer
        /// abc.
        /// </summary>
        protected void AddBearerAuthToRequest(WebRequest request, string token)
        {
            request.Headers.Add("Authorization", "Bearer " + token);
        }

        /// <summary>
        /// Null header name or value is replaced by an empty string before adding.
        /// </summary>
        protected void AddHeaderAuthToRequest(WebRequest request, string header, string value)
        {
            request.Headers.Add(header ?? "", value ?? "");
        }

        /// <summary>
        /// Replaces any proxy already set on the request with one for the given address.
        /// </summary>
        protected void AddProxyToRequest(WebRequest request, string proxyAddress)
        {
            request.Proxy = new WebProxy(proxyAddress);
        }

        /// <summary>
        /// The base version leaves both collections untouched.
        /// </summary>
        public virtual void AddHeadersToRequest(Dictionary<String, String> colHeaders, List<LogHeader> colLogHeaders)
        {
            // Base method. Intentionally empty for base partner.
        }

        public virtual void CheckAndRenewAuth()
        {
            // Base method. This will be overridden by child classes, when necessary.
        }

        /// <summary>
        /// This function is used to sign webrequests to their apropiate checksum for corresponding partners. the function in the base class is empty and serves as a placeholder.
        /// </summary>
        /// <param name="oRequest">WebRequest oRequest the request object we want to sign.</param>
        /// <param name="arrPayload">Byte[] the payload of the request.</param>
        public virtual void SignRequest(WebRequest oRequest, Byte[] arrPayload)
        {
            // Base method. This will be overridden by child classes, when necessary.
        }

        /// <summary>
        /// This function is used to manipulate web requests as needed and bring it to their apropiate format for the corresponding partners. The function in the base class is empty and serves as a placeholder.
        /// </summary>
        /// <param name="oRequest">WebRequest oRequest the request object we want to manipulate.</param>
        public virtual void ManipulateRequest(WebRequest oRequest)
        {
            // Base method. This will be overridden by child classes, when necessary.
        }

        /// <summary>
        /// DebuggerStepThrough makes the debugger step over this helper. A string is treated as
        /// ready-made JSON and only encoded with _encoding, so it is not quoted or escaped a second
        /// time.
        /// </summary>
        [DebuggerStepThrough]
        protected Byte[] SerializeObjectToJson(object data)
        {
            if (data is string)
                return _encoding.GetBytes(((string)data));
            if (jsonSerializerSettings == null)
            {
                jsonSerializerSettings = new Newtonsoft.Json.JsonSerializerSettings();
                jsonSerializerSettings.NullValueHandling = NullValueHandling.Ignore;
            }
            // For an object with Name = "x" and Note = null this yields the bytes of {"Name":"x"},
            // since null properties are ignored.
            return _encoding.GetBytes(JsonConvert.SerializeObject(data, jsonSerializerSettings));
        }

        /// <summary>
        /// Same rules as SerializeObjectToJson but returns the text without encoding it; a string
        /// argument comes back as the same string.
        /// </summary>
        [DebuggerStepThrough]
        protected String SerializeObjectToJsonString(object data)
        {
            if (data is string)
                return (String)data;
            if (jsonSerializerSettings == null)
            {
                jsonSerializerSettings = new Newtonsoft.Json.JsonSerializerSettings();
                jsonSerializerSettings.NullValueHandling = NullValueHandling.Ignore;
            }
            return JsonConvert.SerializeObject(data, jsonSerializerSettings);
        }

        /// <summary>
        /// A string argument is returned as its _encoding bytes. Otherwise the value is written as
        /// XML through XmlSerializer into memory and the raw UTF-8 bytes of that buffer are
        /// returned.
        /// </summary>
        [DebuggerStepThrough]
        protected Byte[] SerializeObjectToXML<T>(T data)
        {
            if (data is string)
                return _encoding.GetBytes(data.ToString());
            // These settings are shared with SerializeObjectToXMLString, so changing them here
            // affects both helpers.
            if (xmlSerializerSettings == null)
            {
                xmlSerializerSettings = new System.Xml.XmlWriterSettings();
                xmlSerializerSettings.Encoding = System.Text.Encoding.UTF8;
                xmlSerializerSettings.OmitXmlDeclaration = false;
                xmlSerializerSettings.Indent = true;
            }
            using (MemoryStream objMemoryStream = new MemoryStream())
            {
                // The writer follows xmlSerializerSettings, so the bytes are UTF-8 with an XML
                // declaration no matter what _encoding holds.
                System.Xml.XmlWriter xmlWriter = System.Xml.XmlWriter.Create(
                    objMemoryStream, xmlSerializerSettings);
                // The serializer is built from the compile-time type T, not from the runtime type
                // of data.
                System.Xml.Serialization.XmlSerializer serializer = new XmlSerializer(typeof(T));
                serializer.Serialize(xmlWriter, data);
                return objMemoryStream.ToArray();
            }
        }

        [DebuggerStepThrough]
        protected String SerializeObjectToXMLString<T>(T data)
        {
            if (data is string)
                return data.ToString();
            if (xmlSerializerSettings == null)
            {
                xmlSerializerSettings = new System.Xml.XmlWriterSettings();
                xmlSerializerSettings.Encoding = System.Text.Encoding.UTF8;
                xmlSerializerSettings.OmitXmlDeclaration = false;
                xmlSerializerSettings.Indent = true;
            }
            using (MemoryStream objMemoryStream = new MemoryStream())
            {
                System.Xml.XmlWriter xmlWriter = System.Xml.XmlWriter.Create(
                    objMemoryStream, xmlSerializerSettings);
                System.Xml.Serialization.XmlSerializer serializer = new XmlSerializer(typeof(T));
                serializer.Serialize(xmlWriter, data);
                // The buffer holds UTF-8 written by the XmlWriter, and it is decoded with
                // _encoding, which agrees with it while _encoding keeps its UTF-8 default.
                return _encoding.GetString(objMemoryStream.ToArray());
            }
        }

        /// <summary>
        /// One part of a multipart body: form field name, raw content and file name. The
        /// constructor stores the given array itself rather than a copy, and the fields are
        /// readonly.
        /// </summary>
        public class MultiPartItem
        {
            public readonly byte[] data;
            public readonly string formItemName;
            public readonly string fileName;

            public MultiPartItem(string formItemName, byte[] data, string fileName)
            {
                this.formItemName = formItemName;
                this.data = data;
                this.fileName = fileName;
            }
        }
        /// <summary>
        /// Wraps a single file in a one-item list for FormatItemsAsMultipartData; the form field
        /// name falls back to the file name, so ("b", bytes, "a.txt") gives a part named a.txt.
        /// </summary>
        [DebuggerStepThrough]
        protected Byte[] FormatFileAsMultipartData(string boundary, byte[] data, string fileName, string formItemName = null)
        {
            List<MultiPartItem> items = new List<MultiPartItem>();
            items.Add(new MultiPartItem(formItemName ?? fileName , data, fileName));
            return FormatItemsAsMultipartData(boundary, items);
        }


        /// <summary>
        /// Writes every item as a boundary line, a Content-Disposition header and its raw data,
        /// then the closing boundary. For boundary b and one item named f with file a.txt holding
        /// hi, the result is CRLF--b CRLF, the header with filename="a.txt" and Content-Type:
        /// text/plain, a blank line, hi, then CRLF--b--.
        /// </summary>
        [DebuggerStepThrough]
        protected Byte[] FormatItemsAsMultipartData(string boundary, List<MultiPartItem> formItems)
        {
            // Each opening boundary starts with CRLF, so the previous part's data ends right
            // before it without an extra line break; the first part thus also begins with a CRLF.
            const string format = "\r\n--{0}\r\n";
            byte[] boundarybytes = System.Text.Encoding.ASCII.GetBytes(String.Format(format, boundary));

            // The closing delimiter adds two dashes after the boundary and has no trailing line
            // break.
            string footTemplate = "\r\n--{0}--";
            byte[] boundaryfoot = System.Text.Encoding.ASCII.GetBytes(String.Format(footTemplate, boundary));
            using (MemoryStream objMemoryStream = new MemoryStream())
            {
                foreach (var file in formItems)
                {
                    // Write Boundary for request.
                    objMemoryStream.Write(boundarybytes, 0, boundarybytes.Length);

                    // Write formItem-data.
                    string contentType;
                    string header = "";
                    // Only a file name containing a dot counts as a file: it gets a filename
                    // attribute and a Content-Type from GetMimeType, e.g. a.txt gives text/plain.
                    // A name without a dot is sent as a plain form field with no content type. A
                    // null fileName throws here.
                    if (file.fileName.Contains("."))
                    {
                        contentType = GetMimeType(file.fileName);
                        header = "Content-Disposition: form-data; name=\"" + file.formItemName + "\"; filename=\"" + file.fileName + "\"\r\nContent-Type: " + contentType + "\r\n\r\n";
                    }
                    else
                    {
                        header = "Content-Disposition: form-data; name=\"" + file.formItemName + "\"\r\n\r\n";
                    }
                    // Encoding.UTF8 is the static property of System.Text.Encoding, not the
                    // instance Encoding property, so headers are always UTF-8.
                    byte[] headerBytes = Encoding.UTF8.GetBytes(header);
                    objMemoryStream.Write(headerBytes, 0, headerBytes.Length);
                    // Item data is copied as-is, with no encoding or escaping.
                    objMemoryStream.Write(file.data, 0, file.data.Length);
                }
                // Written once after all items; with an empty list the body holds only this
                // closing delimiter.
                objMemoryStream.Write(boundaryfoot, 0, boundaryfoot.Length);
                // MemoryStream.ToArray still works after Close, so the bytes can be read after
                // closing.
                objMemoryStream.Close();
                Byte[] arrPayload = objMemoryStream.ToArray();
                return arrPayload;
            }
        }

        /// <summary>
        /// Replaces ${variabelname} in the path. The base implementation returns the path unchanged.
        /// </summary>
        /// <param name="basePath">The basePath with ${variabelname} in it.</param>
        /// <returns>string</returns>
        public virtual string ReplacePathParameters(string basePath)
        {
            return basePath;
        }

        /// <summary>
        /// Gets MimeType of the file.
        /// </summary>
        /// <param name="fileName">name of the file.</param>
        /// <returns>MIME Type.</returns>
        public static string GetMimeType(string fileName)
        {
            // Looks up the type and discards the extension found.
            string xs;
            return GetMimeType(fileName, out xs);
        }

        /// <summary>
        /// Gets MimeType of the file.
        /// </summary>
        /// <param name="fileName">Name of the file.</param>
        /// <param name="strExt">Out Parameter: FileExtension of a file.</param>
        /// <returns>MIME Type.</returns>
        public static string GetMimeType(string fileName, out string strExt)
        {
            // The extension stays empty when fileName is null or empty, and the result is then
            // application/unknown.
            strExt = "";
            if (!String.IsNullOrEmpty(fileName))
            {
                // Each row pairs a MIME type with a comma-separated list of lowercase extensions.
                // The scan stops at the first row whose list contains the extension, so docx
                // resolves to application/msword and xls to application/vnd.ms-excel, because
                // those rows come before the later ones that also list them.
                string[,] arrMimeTypes = {
                                            {"text/html","htm,html"}
                                             ,{MEDIATYPE_TEXT_PLAIN,"txt"}
                                             ,{"application/x-javascript","js"}
                                             ,{"application/json","json"}
                                             ,{"text/css","css"}
                                             ,{"text/richtext","rtx"}
                                             ,{"text/tab-separated-values","tsv"},
                                            {"text/x-setext","etx"},
                                            {"text/x-speech","talk"},
                                            {"application/java-archive","jar"},
                                            {"application/msword","doc,docx"},
                                            {"application/vnd.ms-excel","xls,xlw,xla,xlc,xlm,xlt"},
                                            {"application/vnd.ms-powerpoint","ppt,pps,pot"},
                                            {"application/vnd.ms-project","mpp"},
                                            {"application/x-msaccess","mdb"},
                                            {"application/x-mspublisher","pub"},
                                            {"application/x-msschedule","scd"},
                                            {"application/winhlp","hlp"},
                                            {"application/x-mscardfile","crd"},
                                            {"application/x-msclip","clp"},
                                            {"application/x-msmediaview","m13,m14"},
                                            {"application/x-msmetafile","wmf"},
                                            {"application/x-msmoney","mny"},
                                            {"application/x-msterminal","trm"},
                                            {"application/x-mswrite","wri"},
                                            {MEDIATYPE_OCTETSTREAM,"bin,exe"},
                                            {"application/astound","asd,asn"},
                                            {"application/fastman","lcc"},
                                            {"application/font-tdpfr","pfr"},
                                            {"application/mac-binhex40","hqx"},
                                            {"application/mbedlet","mbd"},
                                            {"application/oda","oda"},
                                            {"application/pdf","pdf"},
                                            {"application/postscript","ai,eps,ps"},
                                            {"application/rtf","rtf"},
                                            {"application/studiom","smp"},
                                            {"application/timbuktu","tbt"},
                                            {"application/vnd.openxmlformats-officedocument.spreadsheetml.sheet","xlsx"},
                                            {"application/vnd.openxmlformats-officedocument.wordprocessingml.document","docx"},
                                            {"application/x-asap","asp"},
                                            {"application/x-crossword","puz"},
                                            {"application/x-csh","csh"},
                                            {"application/x-director","dir,dxr,dcr"},
                                            {"application/x-dwf","dwf"},
                                            {"application/x-dot","dot"},
                                            {"application/x-dvi","dvi"},
                                            {"application/x-earthtime","etc"},
                                            {"application/x-envoy","evy"},
                                            {"application/x-excel","xls,xlc,xll,xlm,xlw"},
                                            {"application/x-gtar","gtar"},
                                            {"application/x-hdf","hdf"},
                                            {"application/x-latex","latex"},
                                            {"application/x-maker","fm"},
                                            {"application/x-mif","mif,mi"},
                                            {"application/x-mocha","mocha,moc"},
                                            {"application/x-NET-Install","ins"},
                                            {"application/x-netcdf","nc,cdf"},
                                            {"application/x-ns-proxy-autoconfig","proxy"},
                                            {"application/x-salsa","slc"},
                                            {"application/x-sh","sh"},
                                            {"application/x-shar","shar"},
                                            {"application/x-shockwave-flash","swf"},
                                            {"application/x-sprite","spr,sprite"},
                                            {"application/x-stuffit","sit"},
                                            {"application/x-tar","tar"},
                                            {"application/x-tcl","tcl"},
                                            {"application/x-tex","tex"},
                                            {"application/x-texinfo","texinfo,texi"},
                                            {"application/x-timbuktu","tbp"},
                                            {"application/x-tkined","tki,tkined"},
                                            {"application/x-troff-man","man"},
                                            {"application/x-troff-me","me"},
                                            {"application/x-troff-ms","ms"},
                                            {"application/x-troff","t,tr,roff"},
                                            {"application/x-wais-source","src"},
                                            {"application/font-woff","woff"},
                                            {MEDIATYPE_APPLICATION_ZIP,"zip"},
                                            {"audio/basic","au,snd"},
                                            {"audio/echospeech","es,esl"},
                                            {"audio/midi","midi,mid"},
                                            {"audio/x-aiff","aif,aiff,aifc"},
                                            {"audio/x-wav","wav"},
                                            {"audio/x-pn-realaudio","ra,ram"},
                                            {"audio/x-pn-realaudio-plugin","rpm,rm"},
                                            {"audio/x-pac","pac"},
                                            {"audio/x-epac","pae"},
                                            {"audio/x-mpeg","mp3"},
                                            {"image/x-djvu","djv,djvu"},
                                            {"image/x-iw44","iw4,iw44"},
                                            {"image/fif","fif"},
                                            {"image/gif","gif"},
                                            {"image/ief","ief"},
                                            {"image/ifs","ifs"},
                                            {"image/jpeg","jpeg,jpg,jpe"},
                                            {"image/png","png"},
                                            {"image/svg+xml","svg"},
                                            {"image/tiff","tiff,tif"},
                                            {"image/vnd","dwg,svf"},
                                            {"image/wavelet","wi"},
                                            {"image/bmp","bmp"},
                                            {"image/x-cmu-raster","ras"},
                                            {"image/x-portable-anymap","pnm"},
                                            {"image/x-portable-bitmap","pbm"},
                                            {"image/x-portable-graymap","pgm"},
                                            {"image/x-portable-pixmap","ppm"},
                                            {"image/x-rgb","rgb"},
                                            {"image/x-xbitmap","xbm"},
                                            {"image/x-xpixmap","xpm"},
                                            {"image/x-xwindowdump","xwd"},
                                            {"image/x-rush","uff"},
                                            {"i-world/i-vrml","ivr"},
                                            {"ulead/vrml","uvr"},
                                            {"video/isivideo","fvi"},
                                            {"video/mpeg","mpeg,mpg,mpe"},
                                            {"video/msvideo","avi"},
                                            {"video/x-ms-asf","asf,asx"},
                                            {"video/quicktime","qt,mov"},
                                            {"video/vivo","viv,vivo"},
                                            {"video/wavelet","wv"},
                                            {"video/x-sgi-movie","movie"},
                                            {"x-world/x-svr","svr"},
                                            {"x-world/x-vrml","wrl"},
                                            {"x-world/x-vrt","vrt"},
                                            {"x-conference/x-cooltalk","ice"},
                                            {"text/xml","xml"},
                                            {"application/vnd.ms-outlook","msg"}
                        };
                // Lower-cases the name before taking the extension and strips the dot, so
                // Report.PDF gives pdf and archive.tar.gz gives gz; a name with no extension gives
                // an empty string.
                strExt = System.IO.Path.GetExtension(fileName.ToLower()).TrimStart(new char[] { '.' });

                // Linear scan over all rows, splitting each row's list and requiring an exact
                // match of the whole extension, so pd would not match pdf.
                for (var i = arrMimeTypes.GetLowerBound(0); i <= arrMimeTypes.GetUpperBound(0); i++)
                    if (arrMimeTypes[i, 1].Split(',').Contains(strExt))
                        return arrMimeTypes[i, 0];
            }
            // Returned both for empty input and for any extension not in the table, such as gz.
            return "application/unknown";
        }

        /// <summary>
        /// Overridable; an override should still set _partnerName and settings, either by calling
        /// this base method or by assigning them itself, since PartnerName and the settings field
        /// depend on it.
        /// </summary>
        protected virtual void Init(Dictionary<String, Object> settings, string partnerName)
        {
            this._partnerName = partnerName;
            this.settings = settings;
        }
    }
}
