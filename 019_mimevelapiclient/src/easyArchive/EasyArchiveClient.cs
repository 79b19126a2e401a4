/*
 * Wraps the EasyArchive content REST API: the apicalls region holds one thin method per endpoint,
 * and the public helpers above it chain those calls into upload, update, download, search, delete
 * and rename flows. A document is tied to a mimevel ID through a configurable field
 * (mimevelIdFieldName). Search followed by GetSearchResult polling turns such an ID into a
 * document and attachment pair, which DownloadDocByMimevelId caches as "documentId+attachmentId"
 * in a static dictionary shared by all instances. Settings are read in Init, and requests get
 * Basic auth, an x-login-user header and keep-alive turned off. Calls to UploadDoc from any
 * instance run one at a time under a static lock.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.WebSockets;
using System.Runtime.CompilerServices;
using mimevel.apiclient.easyArchive.api.content;
using mimevel.apiclient.easyArchive.api.content.@get;
using mimevel.apiclient.easyArchive.api.content.docs;
using mimevel.apiclient.easyArchive.api.content.docs.@get;
using mimevel.apiclient.easyArchive.api.content.docs.patch;
using mimevel.apiclient.easyArchive.api.content.docs.post;
using mimevel.apiclient.easyArchive.api.content.docs.put;
using mimevel.apiclient.easyArchive.api.content.files.upload.post;
using mimevel.apiclient.easyArchive.api.content.results.info.@get;
using mimevel.apiclient.easyArchive.api.content.search.post;
using mimevel.apiclient.easyArchive.api.content.user.@get;
using mimevel.apiclient.easyArchive.models;
using mimevel.common;
using mimevel.interfaces;
using V = mimevel.apiclient.easyArchive.api.content.files.upload;

namespace mimevel.apiclient.easyArchive
{
    public class EasyArchiveClient : APIClient, IAPIClient
    {
        /// <summary>
        /// Returned by InterfaceName.
        /// </summary>
        public const string INTERFACE_NAME = "EasyArchive";

        /// <summary>
        /// The SETTING_ constants are the keys Init looks up in the settings dictionary, and every
        /// one of them is optional.
        /// </summary>
        public const string SETTING_CLIENT_ID = "user";

        public const string SETTING_CLIENT_SECRET = "password";

        public const string SETTING_BASE_URL = "endpoint";

        public const string SETTING_STORE = "store";

        public const string SETTING_MIMEVEL_ID_FIELDNAME = "mimevelIdFieldName";

        /// <summary>
        /// Header name that AddHeadersToRequest fills with clientId.
        /// </summary>
        public const string HEADER_X_LOGIN_USER = "x-login-user";

        protected const string API_VERSION = "v1";

        protected string clientId;

        protected string clientSecret;

        protected string store;

        protected DateTime lastalive;

        /// <summary>
        /// Name of the archive field that holds the mimevel ID. Searches use it as both condition
        /// and column, and UploadDoc, UpdateDoc and ChangeID write it. Init replaces this default
        /// when the mimevelIdFieldName setting is present.
        /// </summary>
        protected string mimevelIdFieldName = "ExtDocumentID";

        /// <summary>
        /// Static, so the lock in UploadDoc covers every instance and not just one client.
        /// </summary>
        protected static object LockObject = new object();

        /// <summary>
        /// Maps a mimevel ID to "documentId+attachmentId". It is static, so all instances share
        /// it, and entries are never removed.
        /// </summary>
        private static Dictionary<string, string> CacheMimevelIdToEasyDocumentReference = new Dictionary<string, string>();

        private static Dictionary<string, int> CachePathToEasyDocumentReference = new Dictionary<string, int>();

        public EasyArchiveClient(Dictionary<string, object> settings, string partnerName)
        : base(settings, partnerName)
        {
        }

        /// <summary>
        /// Builds the same settings dictionary that Init reads, using the literal key names that
        /// the SETTING_ constants hold, with "mimevel" as the partner name.
        /// </summary>
        public EasyArchiveClient(string url, string user, string pass, string store)
        : base(new Dictionary<string, object> {
            { "endpoint", url },
            { "user", user },
            { "password", pass },
            { "store", store }
        }, "mimevel")
        {
        }

        public override string InterfaceName
        {
            get { return INTERFACE_NAME; }
        }

        public string MimevelIdFieldName
        {
            get { return mimevelIdFieldName; }
        }

        /// <summary>
        /// Only URL, user and password are checked, so an empty store does not make the client
        /// unavailable.
        /// </summary>
        public override bool IsAvailable()
        {
            return mdCommonTools.IsNotEmpty(baseUrl) && mdCommonTools.IsNotEmpty(clientId) && mdCommonTools.IsNotEmpty(clientSecret);
        }

        /// <summary>
        /// The base behaviour runs first, then Basic credentials built from clientId and
        /// clientSecret are added.
        /// </summary>
        public override void AddAuthToRequest(System.Net.WebRequest request)
        {
            base.AddAuthToRequest(request);
            AddBasicAuthToRequest(request, clientId, clientSecret);
        }

        /// <summary>
        /// Dictionary.Add throws ArgumentException if x-login-user is already in colHeaders. The
        /// logged copy of the header is marked with InterfaceLogHeaderAction.Mask.
        /// </summary>
        public override void AddHeadersToRequest(Dictionary<string, string> colHeaders, List<LogHeader> colLogHeaders)
        {
            colHeaders.Add(HEADER_X_LOGIN_USER, clientId);
            colLogHeaders.Add(new LogHeader(HEADER_X_LOGIN_USER, clientId, InterfaceLogHeaderAction.Mask));
        }

        /// <summary>
        /// Keep-alive is turned off only for HttpWebRequest, so each such call closes its
        /// connection afterwards; other WebRequest types are left as they are.
        /// </summary>
        public override void ManipulateRequest(System.Net.WebRequest oRequest)
        {
            if (oRequest is System.Net.HttpWebRequest)
                ((System.Net.HttpWebRequest)oRequest).KeepAlive = false;
        }

        /// <summary>
        /// Uploads the bytes, then creates a document in the configured store. Its
        /// mimevelIdFieldName field holds xpectoid, and its only attachment refers to the upload.
        /// Returns (document id, first attachment id). A failed upload is retried by calling the
        /// method again with trials + 1. The C# lock is reentrant, so the recursive call does not
        /// block on itself. Starting from 0, this allows up to 11 upload attempts before the last
        /// exception is rethrown. Only the Upload step is retried, so a failure in CreateDoc
        /// propagates at once.
        /// </summary>
        public Tuple<string, string> UploadDoc(string xpectoid, byte[] fileData, string fileName, string comment, int trials = 0)
        {
            lock (LockObject)
            {
                // Only the part after the last slash is sent; for example "in/sub/a.pdf" becomes
                // "a.pdf", and a name without slashes stays as it is.
                string onlyName = fileName.Split('/').Last();
                api.content.files.upload.post.Response uploadResponse = null;
                try
                {
                    uploadResponse = Upload(fileData, onlyName);
                }
                catch
                {
                    if (trials >= 10)
                        throw;
                    return UploadDoc(xpectoid, fileData, fileName, comment, trials + 1);
                }

                var docPayload = new api.content.docs.post.Request();
                docPayload.store = store;
                docPayload.fields = new Dictionary<string, object>();
                docPayload.fields[mimevelIdFieldName] = xpectoid;
                var attachment = new Attachment();
                attachment.uploadId = uploadResponse.uploadId;
                attachment.name = onlyName;
                attachment.contentType = GetMimeType(fileName);
                docPayload.attachments = new List<Attachment>();
                docPayload.attachments.Add(attachment);
                var response = CreateDoc(docPayload);
                // The response is expected to list the one attachment that was sent, so index 0 is
                // its id.
                return new Tuple<string, string>(response.id, response.attachments[0].id);
            }
        }

        /// <summary>
        /// Replaces the attachment of an existing document. The text before the last '+' in
        /// xpectoid is the document reference, so "D1+A7" targets D1. With no '+', Substring gets
        /// length -1 and throws ArgumentOutOfRangeException. The full xpectoid, not just the
        /// document part, is written into mimevelIdFieldName. Unlike UploadDoc, this runs without
        /// the lock and without retries.
        /// </summary>
        public Tuple<string, string> UpdateDoc(string xpectoid, byte[] fileData, string fileName, string comment)
        {
            var documentReference = xpectoid.Substring(0, xpectoid.LastIndexOf('+'));
            string onlyName = fileName.Split('/').Last();
            var uploadResponse = Upload(fileData, onlyName);

            // The current document is read so that its fields can be sent back in the PUT with
            // only the mimevel ID field changed.
            var docResponse = GetDoc(documentReference);

            var payload = new api.content.docs.put.Request();
            payload.store = store;
            // This is the dictionary from the GET response itself, and it is modified in place.
            payload.fields = docResponse.fields;
            payload.fields[mimevelIdFieldName] = xpectoid;
            var attachment = new Attachment();
            attachment.uploadId = uploadResponse.uploadId;
            attachment.name = onlyName;
            payload.attachments = new List<Attachment>();
            payload.attachments.Add(attachment);
            UpdateDoc(docResponse.id, payload);
            // Both ids come from the document as it was read before the PUT; the PUT response is
            // not used.
            return new Tuple<string, string>(docResponse.id, docResponse.attachments[0].id);
        }

        public byte[] DownloadDocByFilename(string filepath, string mimevelId)
        {
            // The first 10 characters of the path are skipped, and the path must then split into
            // exactly three parts. For example a 10-character prefix followed by "D1/A7/x.pdf"
            // downloads attachment A7 of D1. Any other shape falls back to a lookup by mimevelId.
            // A path shorter than 10 characters throws.
            var filename = filepath.Substring(10).Split('/');
            if (filename.Length == 3)
            {
                var documentReference = filename[0];
                var attachmentId = filename[1];
                return GetAttachment(documentReference, attachmentId);
            }

            return DownloadDocByMimevelId(mimevelId);
        }

        /// <summary>
        /// Resolves mimevelId to a document and attachment, either from the cache or by a search,
        /// then downloads that attachment's bytes. A search result is cached only when it yields
        /// exactly one document with exactly one attachment. No match, several matches, or zero or
        /// several attachments throw APIClientException and cache nothing. A cached entry is reused
        /// without asking the archive again.
        /// </summary>
        public byte[] DownloadDocByMimevelId(string mimevelId)
        {
            string completeDocRef;
            if (!CacheMimevelIdToEasyDocumentReference.TryGetValue(mimevelId, out completeDocRef))
            {
                var payload = new api.content.search.post.Request();
                payload.stores.Add(store);
                payload.columns = new List<string>();
                payload.columns.Add(mimevelIdFieldName);
                payload.conditions = new Condition();
                payload.conditions.Add(mimevelIdFieldName, mimevelId);
                var response = Search(payload);
                // While the search is not completed, each round sleeps 100 ms and then fetches the
                // result by resultId. This happens at most 10 times, so there is about one second
                // of waiting. After that, the code goes on with whatever items the last response
                // holds.
                for (int i = 0; !response.completed && (i < 10); i++, response = GetSearchResult(response.resultId))
                {
                    System.Threading.Thread.Sleep(100);
                }
                if (response.items.Count == 0)
                {
                    throw new APIClientException("xpectoid " + mimevelId + " not found in easy archive");
                }
                else if (response.items.Count == 1)
                {
                    if (response.items[0].attachments.Count == 0)
                    {
                        throw new APIClientException("document with mimevelId " + mimevelId + " has no attachment");
                    }
                    else if (response.items[0].attachments.Count == 1)
                    {
                        // Stored as "documentId+attachmentId", for example "D1+A7", which is the
                        // same form that is split below.
                        CacheMimevelIdToEasyDocumentReference[mimevelId] = response.items[0].id + "+" + response.items[0].attachments[0].id;
                        completeDocRef = CacheMimevelIdToEasyDocumentReference[mimevelId];
                    }
                    else
                    {
                        throw new APIClientException("document with mimevelId " + mimevelId + " has more than one attachment");
                    }
                }
                else
                {
                    throw new APIClientException("more than one entry for xpectoid " + mimevelId + " in easy archive");
                }
            }

            // split documentReference and attachmentId
            var documentReference = completeDocRef.Substring(0, completeDocRef.LastIndexOf('+'));
            var attachmentId = completeDocRef.Substring(completeDocRef.LastIndexOf('+') + 1);
            return GetAttachment(documentReference, attachmentId);
        }

        /// <summary>
        /// Returns null when there is no match, when there are several matches, or when Search
        /// returns null. Unlike DownloadDocByMimevelId, it does not use the cache.
        /// </summary>
        public Item FindItemByMimevelId(string mimevelId)
        {
            var payload = new api.content.search.post.Request();
            payload.stores.Add(store);
            payload.columns = new List<string>();
            payload.columns.Add(mimevelIdFieldName);
            payload.conditions = new Condition();
            payload.conditions.Add(mimevelIdFieldName, mimevelId);
            var response = Search(payload);
            if (response != null)
            {
                // Uses the same polling as DownloadDocByMimevelId: up to 10 rounds of 100 ms each.
                for (int i = 0; !response.completed && (i < 10); i++, response = GetSearchResult(response.resultId))
                {
                    System.Threading.Thread.Sleep(100);
                }
                // Zero items and several items both lead to null, so callers cannot tell them
                // apart.
                if (response.items.Count == 1)
                {
                    return response.items[0];
                }
            }

            return null;
        }

        /// <summary>
        /// Returns false when FindItemByMimevelId finds no single match. Otherwise it deletes the
        /// whole document by its archive id and returns true.
        /// </summary>
        public bool DeleteDocument(string mimevelId)
        {
            var item = FindItemByMimevelId(mimevelId);
            if (item != null)
            {
                DeleteDoc(item.id);
                return true;
            }
            return false;
        }

        /// <summary>
        /// Moves the mimevel ID of one document from webFullID1 to webFullID2. It PATCHes all of
        /// the document's current fields back with only mimevelIdFieldName changed. It does nothing
        /// when webFullID1 has no single match.
        /// </summary>
        public void ChangeID(string webFullID1, string webFullID2)
        {
            var item = FindItemByMimevelId(webFullID1);
            if (item != null)
            {
                var doc = GetDoc(item.id);
                var payload = new api.content.docs.patch.Request();
                payload.store = store;
                payload.fields = doc.fields;
                payload.fields[mimevelIdFieldName] = webFullID2;
                UpdateDocOnlyContentInPayload(item.id, payload);
            }
        }

        /// <summary>
        /// Returns the fields dictionary of the GET response, so edits to it reach the archive only
        /// through a later call such as UpdateMetaData.
        /// </summary>
        public Dictionary<string, object> GetMetaData(string documentReference)
        {
            var doc = GetDoc(documentReference);
            return doc.fields;
        }

        /// <summary>
        /// Only newFields is put into the PATCH payload, and store and attachments stay unset.
        /// Unlike ChangeID, the existing fields are not read and merged in first.
        /// </summary>
        public void UpdateMetaData(string documentReference, Dictionary<string, object> newFields)
        {
            var payload = new api.content.docs.patch.Request();
            payload.fields = newFields;
            UpdateDocOnlyContentInPayload(documentReference, payload);
        }

        #region apicalls

        /// <summary>
        /// Each method in this region builds one request with APIClientRequest.Get(this). Its verb,
        /// path template and content type are named in the attribute above the method, and
        /// AddPathParam fills the {name} placeholders of that template. NoInlining keeps each
        /// method as its own call frame. With logout left at true, the query gets logout=True,
        /// because bool.ToString yields "True"; passing false leaves the parameter out.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("GET", "/api/content", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public api.content.@get.Response Content(bool logout = true)
        {
            // TestConnection uses this call only to see whether it throws.
            var request = APIClientRequest.Get(this);
            if (logout)
                request.AddQueryParam("logout", logout.ToString(), false);
            var response = request.FetchJsonObject<api.content.@get.Response>();
            return response;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("POST", "/api/content/files/upload", "application/octet-stream", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public api.content.files.upload.post.Response Upload(byte[] fileData, string fileName, bool logout = true)
        {
            var request = APIClientRequest.Get(this);
            // The content type is set per file from its name via GetMimeType rather than being
            // fixed.
            request.ContentType = GetMimeType(fileName);
            if (logout)
                request.AddQueryParam("logout", logout.ToString(), false);
            // The raw bytes are the body. The second argument gets only their count in
            // parentheses, for example "(2048)", where the JSON calls pass a text form of the
            // payload.
            var response = request.FetchJsonObject<api.content.files.upload.post.Response>(fileData, "(" + fileData.Length.ToString() + ")");
            return response;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("POST", "/api/content/docs", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public api.content.docs.post.Response CreateDoc(api.content.docs.post.Request payload, bool logout = true)
        {
            var request = APIClientRequest.Get(this);
            if (logout)
                request.AddQueryParam("logout", logout.ToString(), false);
            // The payload is serialized twice: once for the body and once as a string for the
            // second argument.
            var response = request.FetchJsonObject<api.content.docs.post.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
            return response;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("PUT", "/api/content/docs/{documentReference}", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public api.content.docs.put.Response UpdateDoc(string documentReference, api.content.docs.put.Request payload, bool logout = true)
        {
            var request = APIClientRequest.Get(this);
            request.AddPathParam("documentReference", documentReference);
            if (logout)
                request.AddQueryParam("logout", logout.ToString(), false);
            var response = request.FetchJsonObject<api.content.docs.put.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
            return response;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("PATCH", "/api/content/docs/{documentReference}", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public api.content.docs.patch.Response UpdateDocOnlyContentInPayload(string documentReference, api.content.docs.patch.Request payload, bool logout = true)
        {
            var request = APIClientRequest.Get(this);
            request.AddPathParam("documentReference", documentReference);
            if (logout)
                request.AddQueryParam("logout", logout.ToString(), false);
            var response = request.FetchJsonObject<api.content.docs.patch.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
            return response;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("GET", "/api/content/docs/{documentReference}", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public api.content.docs.post.Response GetDoc(string documentReference, bool logout = true)
        {
            var request = APIClientRequest.Get(this);
            request.AddPathParam("documentReference", documentReference);
            if (logout)
                request.AddQueryParam("logout", logout.ToString(), false);
            // The docs.get.Response is returned as its base type docs.post.Response, from which it
            // derives without adding members.
            var response = request.FetchJsonObject<api.content.docs.@get.Response>();
            return response;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("DELETE", "/api/content/docs/{documentReference}", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public void DeleteDoc(string documentReference, bool logout = true)
        {
            var request = APIClientRequest.Get(this);
            request.AddPathParam("documentReference", documentReference);
            if (logout)
                request.AddQueryParam("logout", logout.ToString(), false);
            // Only the status code is fetched; no body is read and nothing is returned.
            request.FetchStatusCode();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("GET", "/api/content/docs/{documentReference}/attachments/{id}", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public byte[] GetAttachment(string documentReference, string attachmentId, bool logout = true)
        {
            var request = APIClientRequest.Get(this);
            request.AddPathParam("documentReference", documentReference);
            request.AddPathParam("id", attachmentId);
            if (logout)
                request.AddQueryParam("logout", logout.ToString(), false);
            // The attachment content comes back as raw bytes, not JSON.
            var response = request.FetchBinary();
            return response;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("POST", "/api/content/search", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public api.content.search.post.Response Search(api.content.search.post.Request payload, bool textmarker = false, int maxhits = 2000, int pagesize = 50, bool logout = true, bool newestversion = false)
        {
            // Optional query parameters are added only when they differ from their defaults. For
            // example, pagesize 50 adds nothing, while pagesize 100 adds pagesize=100.
            var request = APIClientRequest.Get(this);
            if (textmarker != false)
                request.AddQueryParam("textmarker", textmarker.ToString(), false);
            if (maxhits != 2000)
                request.AddQueryParam("maxhits", maxhits, false);
            if (pagesize != 50)
                request.AddQueryParam("pagesize", pagesize, false);
            if (logout)
                request.AddQueryParam("logout", logout.ToString(), false);
            if (newestversion != false)
                request.AddQueryParam("newestversion", newestversion.ToString(), false);
            var response = request.FetchJsonObject<api.content.search.post.Response>(SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
            return response;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("GET", "/api/content/results/{resultid}", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public api.content.results.info.@get.Response GetSearchResult(string resultid, bool logout = true)
        {
            // Returns a subtype of the search response, so the polling loops can assign it back to
            // the variable that holds the Search result.
            var request = APIClientRequest.Get(this);
            request.AddPathParam("resultid", resultid);
            if (logout)
                request.AddQueryParam("logout", logout.ToString(), false);
            var response = request.FetchJsonObject<api.content.results.info.@get.Response>();
            return response;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("GET", "/api/content/results/{resultid}/pages/{pagenum}", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public api.content.results.info.@get.Response GetSearchResultPage(string resultid, string pagenum, bool logout = true)
        {
            // Fetches one page of a search result into the same response type as GetSearchResult;
            // pagenum is passed as text.
            var request = APIClientRequest.Get(this);
            request.AddPathParam("resultid", resultid);
            request.AddPathParam("pagenum", pagenum);
            if (logout)
                request.AddQueryParam("logout", logout.ToString(), false);
            var response = request.FetchJsonObject<api.content.results.info.@get.Response>();
            return response;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("GET", "/api/content/user", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public api.content.user.@get.Response GetUser(bool logout = true)
        {
            var request = APIClientRequest.Get(this);
            // Unlike the other calls, logout is always added here, as "True" or "False".
            request.AddQueryParam("logout", logout.ToString(), false);
            var response = request.FetchJsonObject<api.content.user.@get.Response>();
            return response;
        }

        #endregion

        #region initialize

        /// <summary>
        /// A missing key leaves the field as it was, so mimevelIdFieldName keeps "ExtDocumentID"
        /// unless it is overridden. Values pass through mdCommonTypes.MakeText before they are
        /// stored.
        /// </summary>
        protected override void Init(Dictionary<string, object> settings, string partnerName)
        {
            base.Init(settings, partnerName);

            object value = null;
            if (settings.TryGetValue(SETTING_BASE_URL, out value))
            {
                baseUrl = mdCommonTypes.MakeText(value);
            }
            if (settings.TryGetValue(SETTING_CLIENT_ID, out value))
            {
                clientId = mdCommonTypes.MakeText(value);
            }
            if (settings.TryGetValue(SETTING_CLIENT_SECRET, out value))
            {
                clientSecret = mdCommonTypes.MakeText(value);
            }
            if (settings.TryGetValue(SETTING_STORE, out value))
            {
                store = mdCommonTypes.MakeText(value);
            }
            if (settings.TryGetValue(SETTING_MIMEVEL_ID_FIELDNAME, out value))
            {
                mimevelIdFieldName = mdCommonTypes.MakeText(value);
            }
        }

        #endregion

        #region methods

        /// <summary>
        /// Returns false without sending a request when the user or password is empty. Otherwise it
        /// calls Content and reports false on any exception. Unlike IsAvailable, the base URL is
        /// not checked here.
        /// </summary>
        public bool TestConnection()
        {
            if (mdCommonTools.IsEmpty(clientId) || mdCommonTools.IsEmpty(clientSecret))
            {
                return false;
            }

            try
            {
                var result = Content();
            }
            catch (Exception)
            {
                return false;
            }

            return true;
        }

        #endregion
    }
}
