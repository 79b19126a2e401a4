/*
 * Wraps the REST interface of the ELO archive server: each core method carries its route in an
 * APIClientRequest attribute, serializes a request object to JSON, posts it and returns the
 * deserialized response. Helper methods chain those calls into document upload, update, download,
 * path lookup and metadata edits. Authentication is lazy: AddAuthToRequest logs in when no session
 * cookie is held, probes the session with Alive once a minute has passed, and attaches the cookie
 * and approval header to each authenticated request. Server constants are fetched once per
 * instance on first use and supply the flag values most requests carry. Two static caches map IDs
 * and paths to ELO object IDs so repeated lookups can skip a server round trip.
 */
using Newtonsoft.Json;

using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;

using mimevel.apiclient;
using mimevel.apiclient.elo;
using mimevel.apiclient.elo.alive.post;
using mimevel.apiclient.elo.checkinDocEnd.post;
using mimevel.apiclient.elo.checkinDocMask.post;
using mimevel.apiclient.elo.checkinSord.post;
using mimevel.apiclient.elo.checkinSordPath.post;
using mimevel.apiclient.elo.checkoutDocMask.post;
using mimevel.apiclient.elo.checkoutSord.post;
using mimevel.apiclient.elo.checkoutSordPath.post;
using mimevel.apiclient.elo.copySord.post;
using mimevel.apiclient.elo.createDoc.post;
using mimevel.apiclient.elo.deleteSord.post;
using mimevel.apiclient.elo.findFirstSords.post;
using mimevel.apiclient.elo.findNextSords.post;
using mimevel.apiclient.elo.getConstants.post;
using mimevel.apiclient.elo.login.post;
using mimevel.apiclient.elo.models;
using mimevel.apiclient.elo.upload.post;
using mimevel.common;
using mimevel.interfaces;
using Sord = mimevel.apiclient.elo.models.Sord;

namespace mimevel.apiclient.elo
{
    /// <summary>
    /// Class for communication with the ELO archive service
    /// </summary>
    public class EloClient : APIClient, IAPIClient
    {
        #region CONSTANTS

        public const string INTERFACE_NAME = "EloClient";


        /// <summary>
        /// Setting name for the user name
        /// </summary>
        public const string SETTING_CLIENT_ID = "user";

        /// <summary>
        /// Setting name for the password
        /// </summary>
        public const string SETTING_CLIENT_SECRET = "password";

        /// <summary>
        /// Setting name for the base url
        /// </summary>
        public const string SETTING_BASE_URL = "endpoint";

        /// <summary>
        /// Setting name for the mask name (all mimevel files will use this mask)
        /// </summary>
        public const string SETTING_MASK_NAME = "maskname";

        /// <summary>
        /// Fieldname of MimeVelID in the form
        /// </summary>
        public const string ELO_FIELDNAME_MIMEVEL_ID = "MIMEVEL_ID";

        /// <summary>
        /// ID of the archive root folder
        /// </summary>
        public const int ELO_PARENTOBJ_ID = 1;

        #endregion

        #region CONST/VARIABLE INITIALISATION

        protected const string API_VERSION = "v1";

        protected string clientId;

        protected string clientSecret;

        /// <summary>
        /// Session cookie taken from the Set-Cookie header of the login response; an empty value
        /// makes AddAuthToRequest log in before the next authenticated request.
        /// </summary>
        protected string token;

        /// <summary>
        /// Value of the ELO-Approved login response header, sent back as the elo-approved header
        /// alongside the cookie.
        /// </summary>
        protected string tokenEloApproved;

        /// <summary>
        /// Backing field for constants; stays null until the first read of that property.
        /// </summary>
        protected mimevel.apiclient.elo.getConstants.post.Response _constants;

        /// <summary>
        /// Lazily loads the server constants with one GetConstants call per instance and reuses the
        /// result afterwards. Because GetConstants is marked AuthNeeded = false, reading this
        /// property from inside an authenticated request build does not depend on a session.
        /// </summary>
        protected mimevel.apiclient.elo.getConstants.post.Response constants
        {
            get
            {
                if (_constants == null)
                {
                    _constants = GetConstants();
                }
                return _constants;
            }
        }


        /// <summary>
        /// Mask ID passed to createDoc for new documents; Init sets it to "mimevel" when the
        /// setting is missing or blank.
        /// </summary>
        protected string maskName;

        /// <summary>
        /// Time of the last confirmed session, set by Authenticate and by a successful liveness
        /// probe; AddAuthToRequest compares it against a one-minute window.
        /// </summary>
        protected DateTime lastalive;

        /// <summary>
        /// Maps both the MIMEVEL ID and the document GUID to the ELO objId, filled by CheckinDocEnd
        /// and read by UpdateDoc and DownloadDocByMimevelId. It is static, so all EloClient
        /// instances in the process share it.
        /// </summary>
        private static Dictionary<string, string> CacheMimevelIdToEloObjID = new Dictionary<string, string>();

        /// <summary>
        /// Maps the path string exactly as passed to CheckPath onto the folder objId, so "a/b" and
        /// "/a/b" are separate entries. Static and shared by all instances.
        /// </summary>
        private static Dictionary<string, int> CachePathToEloObjID = new Dictionary<string, int>();

        #endregion
        #region CONSTRUCTORS

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="settings"></param>
        /// <param name="partnerName"></param>
        public EloClient(Dictionary<string, object> settings, string partnerName)
            : base(settings, partnerName)
        {
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="url"></param>
        /// <param name="user"></param>
        /// <param name="pass"></param>
        public EloClient(string url, string user, string pass, string mask)
            : this(new Dictionary<string, object>()
        {
            {SETTING_BASE_URL, url},
            {SETTING_CLIENT_ID, user},
            {SETTING_CLIENT_SECRET, pass},
            {SETTING_MASK_NAME, mask}

        }, "mimevel")
        { }
        #endregion

        #region PROPERTIES

        /// <summary>
        /// Interface name
        /// </summary>
        public override string InterfaceName
        {
            get { return INTERFACE_NAME; }
        }

        #endregion

        #region API-Methods (CORE)
        /// <summary>
        /// Authenticate
        /// </summary>
        [APIClientRequest("POST", "/rest/IXServicePortIF/login", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = false)]
        public mimevel.apiclient.elo.login.post.Response Authenticate()
        {
            // Login is marked AuthNeeded = false, so this request is sent without the cookie it is
            // about to obtain.
            var req = APIClientRequest.Get(this);
            byte[] loginrequest = SerializeObjectToJson(new mimevel.apiclient.elo.login.post.Request()
            {
                userName = clientId,
                userPwd = clientSecret
            });

            // The second argument is a text form of the request body; it is built from a separate
            // Request whose password is replaced by a placeholder, so the real secret appears only
            // in the serialized bytes.
            var response = req.FetchJsonObject<mimevel.apiclient.elo.login.post.Response>(loginrequest, SerializeObjectToJsonString(new mimevel.apiclient.elo.login.post.Request() { userName = clientId, userPwd = "xxxxxxxx" }));

            // The session is carried in response headers rather than in the JSON body, so both
            // headers are read after the call.
            var headers = req.GetResponseHeader();
            headers.TryGetValue("Set-Cookie", out token);
            headers.TryGetValue("ELO-Approved", out tokenEloApproved);
            // Both values are required; if either header is missing the client throws instead of
            // leaving a half-set session, and lastalive is not updated.
            if (mdCommonTools.IsEmpty(token) || mdCommonTools.IsEmpty(tokenEloApproved))
            {
                throw new APIClientException(string.Format("Could not authenticate for the {0} service", InterfaceName));
            }
            lastalive = DateTime.Now;
            return response;
        }

        /// <summary>
        /// Send Alive signal
        /// </summary>
        [APIClientRequest("POST", "/rest/IXServicePortIF/alive", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public mimevel.apiclient.elo.alive.post.Response Alive()
        {
            // Sends an empty request; TestConnection treats a response with an empty exception
            // field as a live session.
            var req = APIClientRequest.Get(this);
            byte[] jn = SerializeObjectToJson(new mimevel.apiclient.elo.alive.post.Request() );
            var returnvalue = req.FetchJsonObject<mimevel.apiclient.elo.alive.post.Response>(jn, SerializeObjectToJsonString(new mimevel.apiclient.elo.alive.post.Request()));

            return returnvalue;
        }

        /// <summary>
        /// Get the server constants
        /// </summary>
        [APIClientRequest("POST", "/rest/IXServicePortIF/getConstants", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = false)]
        public getConstants.post.Response GetConstants()
        {
            // Needs no session, which lets the constants property load it while another request is
            // still adding its authentication.
            var req = APIClientRequest.Get(this);
            byte[] jn = SerializeObjectToJson(new mimevel.apiclient.elo.getConstants.post.Request() );
            var returnvalue = req.FetchJsonObject<mimevel.apiclient.elo.getConstants.post.Response>(jn, SerializeObjectToJsonString(new mimevel.apiclient.elo.getConstants.post.Request()));

            return returnvalue;
        }


        /// <summary>
        /// Create Document step 1 (step 2 is to upload bytes, step 3 is to upload meta data)
        /// </summary>
        [APIClientRequest("POST", "/rest/IXServicePortIF/createDoc", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public createDoc.post.Response CreateDoc()
        {
            // Step one of the upload chain in UploadDoc; the returned sord is passed on to
            // CheckinDocEnd.
            var req = APIClientRequest.Get(this);
            // The parent folder is a per year-and-month subfolder under "mimevel-spool", looked up
            // or created through CheckPath with autoCreate true; .Value is read directly, so a
            // null from CheckPath would throw here.
            var newdoc =new createDoc.post.Request()
            {
                parentId = CheckPath("mimevel-spool/" + DateTime.Now.ToString("yyyyMM"), true).Value,
                editInfoZ = constants.result.EDIT_INFO.mbSord,
                maskId = maskName

            };
            byte[] jn = SerializeObjectToJson(newdoc);
            var returnvalue = req.FetchJsonObject<mimevel.apiclient.elo.createDoc.post.Response>(jn, SerializeObjectToJsonString(newdoc));

            return returnvalue;
        }


        /// <summary>
        /// Create Document step 2 -> Upload the bytes to the server.
        /// </summary>
        [APIClientRequest("POST", "/rest/BUtility/upload", "application/octet-stream", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public upload.post.Response Upload(byte[] fileData)
        {
            // The raw bytes are the body (octet-stream route), and only "(length)" is passed as
            // the text form, for example "(2048)" for a 2048-byte file.
            var req = APIClientRequest.Get(this);
            // The streamId in the response links these bytes to the CheckinDocEnd call that
            // follows.
            var returnvalue = req.FetchJsonObject<mimevel.apiclient.elo.upload.post.Response>(fileData, "(" + (fileData.Length).ToString() + ")");

            return returnvalue;
        }
        /// <summary>
        /// Create Document step 3 -> Upload the meta data.
        /// </summary>
        [APIClientRequest("POST", "/rest/IXServicePortIF/checkinDocEnd", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public checkinDocEnd.post.Response CheckinDocEnd(mimevel.apiclient.elo.models.Sord sord, string xpectoid, string streamID, string fileName, string comment)
        {
            // Completes a document: it binds the uploaded stream to the sord, writes the file name
            // and MIMEVEL ID index fields, then caches the resulting objId.
            var req = APIClientRequest.Get(this);
            var request = new checkinDocEnd.post.Request()
            {
                sord = sord,
                sordZ = constants.result.SORD.mbAll,
                unlockZ = constants.result.LOCK.NO
            };

            // Indexes docs[0], so the Request type must already provide a document with at least
            // one docs entry.
            request.document.docs[0].comment = comment;
            // An extension is only set when the name contains a dot; "Report.PDF" gives "pdf"
            // because the name is lower-cased and the leading dot trimmed.
            if (mdCommonTypes.MakeText(fileName).Contains("."))
            {
                request.document.docs[0].ext = System.IO.Path.GetExtension(fileName.ToLower()).TrimStart('.').ToLower();
            }
            request.document.docs[0].contentType = GetMimeType(fileName);
            request.document.docs[0].fileData.stream.streamId = streamID;
            // These changes to sord are made before the request is serialized below, so the name,
            // date and index fields go out with this call.
            sord.name = fileName;
            sord.XDateIso = DateTime.UtcNow.ToString("yyyy-MM-dd-HH-mm-ss"); 
            // Filename index line; its id and name come from the server's DOC_MASK_LINE constants.
            sord.objKeys.Add(
                new Sord.ObjKey
                {
                    id = constants.result.DOC_MASK_LINE.ID_FILENAME,
                    name = constants.result.DOC_MASK_LINE.NAME_FILENAME,
                    data = new List<string>() { fileName }
                });
            // The MIMEVEL_ID line is added by name only, with no line id; FindFirstSords(string)
            // later searches this field.
            sord.objKeys.Add(
                new Sord.ObjKey
                {
                    name = ELO_FIELDNAME_MIMEVEL_ID,
                    data = new List<string>() { xpectoid }
                });
            byte[] byteArray = SerializeObjectToJson(request);
            var returnvalue = req.FetchJsonObject<mimevel.apiclient.elo.checkinDocEnd.post.Response>(byteArray, SerializeObjectToJsonString(request));
            // Both the MIMEVEL ID and the GUID of the first returned doc point to the same objId,
            // so later lookups by either key skip the search.
            CacheMimevelIdToEloObjID[xpectoid] = returnvalue.result.objId;
            CacheMimevelIdToEloObjID[returnvalue.result.docs.First().guid] = returnvalue.result.objId;

            return returnvalue;
        }

        /// <summary>
        /// Put a PATH string into ELO and returns all created objIds
        /// </summary>
        /// <param name="path"></param>
        [APIClientRequest("POST", "/rest/IXServicePortIF/checkinSordPath", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public checkinSordPath.post.Response CheckinSordPath(string path)
        {
            var req = APIClientRequest.Get(this);

            // Starts at parentId 1, the archive root, so the path is always taken as absolute.
            var request = new checkinSordPath.post.Request()
            {
                parentId = 1,
                sordZ = constants.result.EDIT_INFO.mbSord,
                sords = new List<SimpleSord>()
            }; 
            // Splits on both separator kinds and drops empty parts: "a//b\\c" becomes the three
            // folders a, b and c.
            foreach (string part in path.Split(new[] { '/', '\\' }, StringSplitOptions.RemoveEmptyEntries))
            {
                request.sords.Add(new SimpleSord() { name = part });
            }

            // The response result is a list of object IDs for the path parts; CheckPath takes its
            // last entry as the deepest folder.
            var returnvalue = req.FetchJsonObject<checkinSordPath.post.Response>(SerializeObjectToJson(request), SerializeObjectToJsonString(request));

            return returnvalue;
        }

        /// <summary>
        /// Request a Sord by PATH
        /// </summary>
        /// <param name="objId"></param>
        [APIClientRequest("POST", "/rest/IXServicePortIF/checkoutSordPath", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public checkoutSordPath.post.Response CheckoutSordPath(string objId)
        {
            var req = APIClientRequest.Get(this);
            // inclRefPaths asks the server to include reference paths in the returned sord.
            var returnvalue = new checkoutSordPath.post.Request()
            {
                objId = objId,
                csi = new checkoutSordPath.post.Csi()
                {
                    inclRefPaths = true
                }
            };
            var resp = req.FetchJsonObject<checkoutSordPath.post.Response>(SerializeObjectToJson(returnvalue), SerializeObjectToJsonString(returnvalue));
            return resp;
        }

        /// <summary>
        /// Request a Sord by GUID
        /// </summary>
        /// <param name="objId"></param>
        [APIClientRequest("POST", "/rest/IXServicePortIF/checkoutSord", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public checkoutSord.post.Response CheckoutSord(string objId)
        {
            var req = APIClientRequest.Get(this);
            // Accepts any ID form the server resolves, including the "ARCPATH:" strings built by
            // CheckoutSordForPath and CheckPath; lockZ NO checks the sord out without locking it.
            var returnvalue = new checkoutSord.post.Request()
            {
                objId = objId,
                editInfoZ = constants.result.EDIT_INFO.mbSordContentStream,
                lockZ = constants.result.LOCK.NO
            };
            var resp = req.FetchJsonObject<checkoutSord.post.Response>(SerializeObjectToJson(returnvalue), SerializeObjectToJsonString(returnvalue));
            return resp;
        }

        /// <summary>
        /// Converts a slash path into the ARCPATH form and checks it out by that key. For "docs/x"
        /// the string becomes "ARCPATH:/docs/x" and then "ARCPATH:¶docs¶x".
        /// </summary>
        public checkoutSord.post.Response CheckoutSordForPath(string path)
        {
            string objpath = "ARCPATH:";
            // A leading separator is kept as-is, and a missing one is added, so both "docs/x" and
            // "/docs/x" give the same key.
            if (path.StartsWith("/") || path.StartsWith("\\"))
            {
                objpath += path;
            }
            else
            {
                objpath += "/" + path;
            }
            // Only path separators are replaced; the "ARCPATH:" prefix has no slash and stays
            // unchanged.
            objpath = objpath.Replace('/', '¶').Replace('\\', '¶');
            return CheckoutSord(objpath);
        }

        /// <summary>
        /// Updates the Sord and unlocks it. 
        /// You can update the metadata using this method and also move it to another folder with this call.
        /// </summary>
        /// <param name="sord"></param>
        [APIClientRequest("POST", "/rest/IXServicePortIF/checkinSord", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public checkinSord.post.Response CheckinSord(Sord sord)
        {
            // Writes back the full sord (SORD.mbAll), including objKeys, name and mask.
            // UpdateMetaData relies on this after editing a checked-out sord.
            var req = APIClientRequest.Get(this);
            var request = new checkinSord.post.Request()
            {
                sord = sord,
                unlockZ = constants.result.LOCK.NO,
                sordZ = constants.result.SORD.mbAll

            };

            var returnvalue = req.FetchJsonObject<checkinSord.post.Response>(SerializeObjectToJson(request), SerializeObjectToJsonString(request));
            return returnvalue;
        }

        /// <summary>
        /// "Move" a file from one spot to another
        /// </summary>
        /// <param name="objId"></param>
        /// <param name="newFolderObjId"></param>
        [APIClientRequest("POST", "/rest/IXServicePortIF/copySord", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public copySord.post.Response MoveSord(string objId, string newFolderObjId)
        {
            var req = APIClientRequest.Get(this);
            // Same copySord route as ReferenceSord; only the COPY_SORD.MOVE flag makes this a move
            // rather than a reference.
            var returnvalue = new copySord.post.Request()
            {
                objId = objId,
                copySordZ = constants.result.COPY_SORD.MOVE,
                newParentId = newFolderObjId,
            };

            var resp = req.FetchJsonObject<copySord.post.Response>(SerializeObjectToJson(returnvalue), SerializeObjectToJsonString(returnvalue));
            return resp;
        }

        /// <summary>
        /// Create a symlink
        /// </summary>
        /// <param name="objId"></param>
        /// <param name="newFolderObjId"></param>
        [APIClientRequest("POST", "/rest/IXServicePortIF/copySord", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public copySord.post.Response ReferenceSord(string objId, string newFolderObjId)
        {
            var req = APIClientRequest.Get(this);
            // Uses COPY_SORD.REFERENCE, so the sord gains an additional parent entry under
            // newFolderObjId.
            var returnvalue = new copySord.post.Request()
            {
                objId = objId,
                copySordZ = constants.result.COPY_SORD.REFERENCE,
                newParentId = newFolderObjId,
            };

            var resp = req.FetchJsonObject<copySord.post.Response>(SerializeObjectToJson(returnvalue), SerializeObjectToJsonString(returnvalue));
            return resp;
        }

        /// <summary>
        /// Finds a Sord by a given query
        /// </summary>
        /// <param name="xpectoid"></param>
        public findFirstSords.post.Response FindFirstSords(string xpectoid)
        {
            // Searches the MIMEVEL_ID index field for the given value, the same field
            // CheckinDocEnd writes.
            var query = new findFirstSords.post.QueryObject()
            {
                searchField = "INDEXFIELD",
                indexFieldKey = ELO_FIELDNAME_MIMEVEL_ID,
                fieldType = "tokenized"
            };
            // Writes into query.value, so QueryObject must already create that nested object.
            query.value.value = xpectoid;
            return FindFirstSords(new mimevel.apiclient.elo.findFirstSords.post.QueryObject[] { query });
        }

        /// <summary>
        /// Finds a Sord by a given query
        /// </summary>
        /// <param name="query"></param>
        public findFirstSords.post.Response FindFirstSords(findFirstSords.post.QueryObject[] query)
        {
            // Wraps the query objects in an ESearch request; the queryOperator and its list must
            // already exist in SearchParams for AddRange to work.
            var request = new findFirstSords.post.Request()
            {
                findInfo = new findFirstSords.post.FindInfo
                {
                    findByESearch = new findFirstSords.post.FindByESearch()
                    {
                        searchParams = new findFirstSords.post.SearchParams()
                    }
                }
            };
            // Several query objects land in one list under a single queryOperator.
            request.findInfo.findByESearch.searchParams.queryOperator.queryObjectList.AddRange(query);
            return FindFirstSords(request);
        }

        /// <summary>
        /// Finds a Sord by a given query
        /// </summary>
        /// <param name="req"></param>
        [APIClientRequest("POST", "/rest/IXServicePortIF/findFirstSords", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public findFirstSords.post.Response FindFirstSords(findFirstSords.post.Request req)
        {
            var reqres = APIClientRequest.Get(this);
            // The request is sent as passed, with no extra settings.
            var sordrequest = req;
            var returnvalue = reqres.FetchJsonObject<findFirstSords.post.Response>(SerializeObjectToJson(sordrequest), SerializeObjectToJsonString(sordrequest));
            return returnvalue;
        }

        /// <summary>
        /// Finds a Sord by a given query
        /// </summary>
        /// <param name="req"></param>
        [APIClientRequest("POST", "/rest/IXServicePortIF/findNextSords", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public findFirstSords.post.Response FindNextSords(findNextSords.post.Request req)
        {
            // Follows up a findFirstSords search; the response is read into the findFirstSords
            // Response type.
            var reqres = APIClientRequest.Get(this);
            var sordrequest = req;
            var returnvalue = reqres.FetchJsonObject<findFirstSords.post.Response>(SerializeObjectToJson(sordrequest), SerializeObjectToJsonString(sordrequest));
            return returnvalue;
        }

        /// <summary>
        /// Delete a sord by it's ObjID
        /// </summary>
        /// <param name="objID"></param>
        [APIClientRequest("POST", "/rest/IXServicePortIF/deleteSord", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public mimevel.apiclient.elo.deleteSord.post.Response DeleteSord(string objID)
        {
            var req = APIClientRequest.Get(this);
            // deleteFinally false asks the server for a non-final delete; GetMetaData and GetPath
            // return null for sords flagged deleted.
            var sordrequest = new mimevel.apiclient.elo.deleteSord.post.Request()
            {
                deleteoptions =
                {
                    deleteFinally = false
                },
                unlockZ = constants.result.LOCK.NO,
                objId = objID
            };
            var returnvalue = req.FetchJsonObject<mimevel.apiclient.elo.deleteSord.post.Response>(SerializeObjectToJson(sordrequest), SerializeObjectToJsonString(sordrequest));
            return returnvalue;
        }

        /// <summary>
        /// Set the Doc mask.
        /// </summary>
        /// <param name="req"></param>
        [APIClientRequest("POST", "/rest/IXServicePortIF/checkinDocMask", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public checkinDocMask.post.Response CheckinDocMask(checkinDocMask.post.Request req)
        {
            // Sends the caller's mask definition as it stands.
            var reqres = APIClientRequest.Get(this);
            var returnvalue = reqres.FetchJsonObject<checkinDocMask.post.Response>(SerializeObjectToJson(req), SerializeObjectToJsonString(req));
            return returnvalue;
        }


        /// <summary>
        /// Loads a document mask by ID with all its members (DOC_MASK.mbAll) and without locking
        /// it.
        /// </summary>
        [APIClientRequest("POST", "/rest/IXServicePortIF/checkoutDocMask", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public checkoutDocMask.post.Response CheckoutDocMask(string maskId)
        {
            var reqres = APIClientRequest.Get(this);
            var query = new checkoutDocMask.post.Request()
            {
                maskId = maskId,
                docMaskZ = constants.result.DOC_MASK.mbAll,
                lockZ = constants.result.LOCK.NO
            };
            var returnvalue = reqres.FetchJsonObject<checkoutDocMask.post.Response>(SerializeObjectToJson(query), SerializeObjectToJsonString(query));
            return returnvalue;
        }

        #endregion
        #region API-Methods (Helper)
        /// <summary>
        /// Upload a file. Returns the GUID and the objId of the Document as tuple.
        /// </summary>
        /// <param name="fileData"></param>
        public Tuple<string, string> UploadDoc(string xpectoid, byte[] fileData, string fileName, string comment)
        {
            //Request Upload
            var up = CreateDoc();
            // Order matters: CreateDoc supplies the sord, Upload the streamId, and CheckinDocEnd
            // needs both.
            var uploaded = Upload(fileData);
            // Only the part after the last '/' becomes the document name: "in/2/a.pdf" gives
            // "a.pdf"; backslashes are not split.
            var fname = fileName.Split('/').Last();
            var cde = CheckinDocEnd(up.result.sord, xpectoid, uploaded.result.streamId, fname, comment);
            // Returns the GUID from the createDoc sord and the objId from the check-in, in that
            // order.
            return new Tuple<string, string>(up.result.sord.guid, cde.result.objId);
        }

        /// <summary>
        /// Updates a document. Returns the GUID and the objId.
        /// </summary>
        /// <param name="fileData"></param>
        public Tuple<string, string> UpdateDoc(string xpectoid, byte[] fileData, string fileName, string comment)
        {
            // Resolves the objId from the cache first and falls back to an index search on
            // MIMEVEL_ID, taking the first hit.
            string sordID;
            if (!CacheMimevelIdToEloObjID.TryGetValue(xpectoid, out sordID))
            {
                var foundrequest = FindFirstSords(xpectoid);
                if (foundrequest.result.sords == null || foundrequest.result.sords.Count == 0)
                {
                    // No cached ID and no search hit yields null rather than an exception.
                    return null;
                }
                sordID = foundrequest.result.sords.First().id.ToString();
            }
            // Reuses the existing sord instead of creating a new one, then runs the same upload
            // and check-in steps as UploadDoc.
            var upd = CheckoutSord(sordID);
            var uploaded = Upload(fileData);
            var fname = fileName.Split('/').Last();

            var cde = CheckinDocEnd(upd.result.sord, xpectoid, uploaded.result.streamId, fname, comment);
            return new Tuple<string, string>(upd.result.sord.guid, cde.result.objId);
        }

        /// <summary>
        /// Check a path to see if it exsits within the archive
        /// </summary>
        /// <param name="path"></param>
        public int? CheckPath(string path, bool bAutoCreate = false)
        {
            // Returns a cached folder ID without contacting the server.
            if (CachePathToEloObjID.ContainsKey(path))
            {
                return CachePathToEloObjID[path];
            }

            string objpath = "ARCPATH:";
            if (path.StartsWith("/") || path.StartsWith("\\"))
            {
                objpath += path;
            }
            else
            {
                objpath += "/" + path;
            }
            objpath = objpath.Replace('/', '¶').Replace('\\', '¶');
            // Checks out the folder by its ARCPATH form; a non-null result counts as existing, and
            // its id is cached.
            var tmpchk = CheckoutSord(objpath);
            if (tmpchk != null && tmpchk.result != null)
            {
                CachePathToEloObjID[path] = tmpchk.result.sord.id;
                return CachePathToEloObjID[path];
            }
            else if (bAutoCreate)
            {
                // With autoCreate, the path is created through CheckinSordPath and the last
                // returned ID, the deepest folder, is cached and returned.
                CachePathToEloObjID[path] = CheckinSordPath(path).result.Last();
                return CachePathToEloObjID[path];
            }
            else
            {
                // Not found and not auto-created: returns null and caches nothing, so the next
                // call asks the server again.
                return null;
            }
        }

        /// <summary>
        /// Downloads the actual document using the objID
        /// </summary>
        /// <param name="objId"></param>
        public byte[] DownloadDocByEloObjId(string objId)
        {
            // First checks out the sord to learn its current stream URL, then fetches the bytes
            // with an authenticated GET.
            var req = CheckoutSord(objId);
         // The stream URL from the sord is appended to "/rest/", so it is treated as relative to
         // the REST base.
         var webreq = new APIClientRequest("GET", "/rest/" + req.result.sord.docVersion.fileData.stream.url, RequestLogLevel.OnlyErrors) { AuthNeeded = true };
            webreq.SetApiClient(this);

            return webreq.FetchBinary();
        }

        /// <summary>
        /// Downloads the actual document using the xpectoid
        /// </summary>
        /// <param name="xpectoid"></param>
        public byte[] DownloadDocByMimevelId(string xpectoid)
        {
            // Same lookup as UpdateDoc: cache first, then MIMEVEL_ID search, with null when
            // neither finds the document.
            string sordID;
            if (!CacheMimevelIdToEloObjID.TryGetValue(xpectoid, out sordID))
            {
                var foundrequest = FindFirstSords(xpectoid);
                if (foundrequest.result.sords == null || foundrequest.result.sords.Count == 0)
                {
                    return null;
                }
                sordID = foundrequest.result.sords.First().id.ToString();
            }
            return DownloadDocByEloObjId(sordID);
        }

        /// <summary>
        /// Downloads the document based on an ELO-SchemeDoc://?arcpath=/path/to/doc/guid&path=guid (or http url) 
        /// </summary>
        /// <param name="strFilePath">Url</param>
        /// <returns>The file content or null</returns>
        public byte[] DownloadDocByFilename(string strFilePath, string xpectoid)
        {
            // Drops the first nine characters and splits the rest on '/'; strings shorter than
            // nine characters make Substring throw.
            var pathsplit = strFilePath.Substring(9).Split('/');
            int i = 0;
            // Exactly three parts with an integer in the middle select the objId path: "x/123/y"
            // gives objId 123. Any other shape falls back to the MIMEVEL ID.
            if (pathsplit.Length == 3 && int.TryParse(pathsplit[pathsplit.GetUpperBound(0) - 1], out i))
            {
                return DownloadDocByEloObjId(i.ToString());
            }
            else
            {
                return DownloadDocByMimevelId(xpectoid);
            }
        }

        /// <summary>
        /// Get the meta data
        /// </summary>
        /// <param name="objId"></param>
        public Dictionary<string, string> GetMetaData(string objId)
        {
            // Returns null when the checkout yields no result, otherwise reads the keys from the
            // checked-out sord.
            var file = this.CheckoutSord(objId);
            if (file.result == null)
            {
                return null;
            }

            return GetMetaData(file.result.sord);
        }

        /// <summary>
        /// Get the meta data
        /// </summary>
        /// <param name="sord"></param>
        public Dictionary<string, string> GetMetaData(Sord sord)
        {
            // Deleted sords give null rather than their keys.
            if (sord.deleted)
            {
                return null;
            }
            // Each index line becomes name → first value; lines without data map to null, and a
            // repeated name keeps the value of its last line.
            var returnvalue = new Dictionary<string, string>();
            foreach (var key in sord.objKeys)
            {
                if (key.data == null || key.data.Count == 0)
                {
                    returnvalue[key.name] = null;
                }
                else
                {
                    returnvalue[key.name] = key.data.First();
                }
            }
            return returnvalue;
        }

        /// <summary>
        /// Get path by objID
        /// </summary>
        /// <param name="objId"></param>
        public string GetPath(string objId)
        {
            // Reads file.result.sord without a null check, unlike the metadata overload.
            var file = this.CheckoutSord(objId);
            return GetPath(file.result.sord);
        }

        /// <summary>
        /// Get path by Sord
        /// </summary>
        /// <param name="sord"></param>
        public string GetPath(mimevel.apiclient.elo.models.Sord sord)
        {
            // Builds the path by walking parent IDs upward until the parent is the archive root
            // (ID 1), with one CheckoutSord call per level.
            if (sord.deleted)
            {
                return null;
            }
            // The root itself is never added: a document "c.pdf" in folder b inside folder a under
            // the root gives "a/b/c.pdf".
            string path = sord.name;
            while (sord.parentId != ELO_PARENTOBJ_ID)
            {
                var parsord = CheckoutSord(sord.parentId.ToString());
                // If a parent cannot be loaded, the part collected so far is returned.
                if (parsord == null || parsord.result == null || parsord.result.sord == null)
                {
                    return path;
                }
                sord = parsord.result.sord;
                path = sord.name + "/" + path;
            }
            return path;
        }


        /// <summary>
        /// Update the meta data fields
        /// </summary>
        /// <param name="objId"></param>
        /// <param name="meta"></param>
        public bool UpdateMetaData(string objId, Dictionary<string, string> meta)
        {
            // Checks out the sord, edits its index lines in memory, then writes everything back
            // with one CheckinSord call.
            var file = this.CheckoutSord(objId);
            foreach (var kvp in meta)
            {
                // An existing line is matched by name and its data replaced with a single value;
                // unknown names are appended as new lines without a line id.
                var updkey = file.result.sord.objKeys.FirstOrDefault(k => k.name == kvp.Key);
                if (updkey == null)
                {
                    file.result.sord.objKeys.Add(
                        new Sord.ObjKey() { name = kvp.Key, data = new List<string>() { kvp.Value } });
                }
                else
                {
                    updkey.data = new List<string>() { kvp.Value };
                }
                // Setting the filename field also renames the sord, so its name and filename index
                // value stay in step.
                if (kvp.Key == constants.result.DOC_MASK_LINE.NAME_FILENAME)
                {
                    file.result.sord.name = kvp.Value;
                }
            }
            var filechanged = CheckinSord(file.result.sord);
            // Success means a non-null response whose numeric result is above zero.
            return filechanged != null && filechanged.result > 0;
        }

        /// <summary>
        /// Update the meta data fields
        /// </summary>
        /// <param name="objId"></param>
        /// <param name="meta"></param>
        public bool UpdateMetaData(string objId, Dictionary<string, string> meta, int mask, string maskName)
        {
            // Same key handling as the two-argument overload, plus it sets the mask fields before
            // check-in.
            var file = this.CheckoutSord(objId);
            foreach (var kvp in meta)
            {
                var updkey = file.result.sord.objKeys.FirstOrDefault(k => k.name == kvp.Key);
                if (updkey == null)
                {
                    file.result.sord.objKeys.Add(
                        new Sord.ObjKey() { name = kvp.Key, data = new List<string>() { kvp.Value } });
                }
                else
                {
                    updkey.data = new List<string>() { kvp.Value };
                }
                if (kvp.Key == constants.result.DOC_MASK_LINE.NAME_FILENAME)
                {
                    file.result.sord.name = kvp.Value;
                }
            }
            // The mask is set after all keys are written, so both changes go out in the same
            // CheckinSord call.
            file.result.sord.maskName = maskName;
            file.result.sord.mask = mask;

            var filechanged = CheckinSord(file.result.sord);

            return filechanged != null && filechanged.result > 0;
        }
        #endregion
        #region CONNECTION CHECK

        /// <summary>
        /// Indicates, if the service is available and correctly configured
        /// </summary>
        public override bool IsAvailable()
        {
            // Only checks that the settings are present; it sends no request.
            return mdCommonTools.IsNotEmpty(baseUrl) && mdCommonTools.IsNotEmpty(clientId) && mdCommonTools.IsNotEmpty(clientSecret);
        }

        #endregion
        #region AUTH

        /// <summary>
        /// Adds Authentication information to a request
        /// </summary>
        /// <param name="request">Request</param>
        public override void AddAuthToRequest(WebRequest request)
        {
            // Logs in on first use, when no cookie is held yet.
            base.AddAuthToRequest(request);
            if (mdCommonTools.IsEmpty(token))
            {
                Authenticate();
            }
            // Alive is itself an authenticated request and passes through here; skipping the check
            // for "/alive" keeps the liveness probe from calling itself.
            if (!request.RequestUri.AbsolutePath.Contains("/alive"))
            {
                // The lock makes concurrent requests on this instance run the one-minute check one
                // at a time, so the session is not probed or renewed twice at once.
                lock (this)
                {
                    // After more than a minute since the last confirmed session, a failed Alive
                    // probe triggers a fresh login, which replaces token and tokenEloApproved
                    // before they are added below.
                    if ((DateTime.Now - lastalive) > new TimeSpan(0, 1, 0))
                    {
                        if (TestConnection())
                        {
                            lastalive = DateTime.Now;
                        }
                        else
                        {
                            Authenticate();
                        }

                    }
                }
            }
            // The headers are added last, so they carry any token renewed above.
            AddHeaderAuthToRequest(request, "Cookie", token);
            AddHeaderAuthToRequest(request, "elo-approved", tokenEloApproved);
        }

        #endregion
        #region INIT

        /// <summary>
        /// Init
        /// </summary>
        /// <param name="settings"></param>
        /// <param name="partnerName"></param>
        protected override void Init(Dictionary<string, object> settings, string partnerName)
        {
            base.Init(settings, partnerName);

            object objValue = null;

            // Each setting is read only when present; missing keys leave the field unchanged.
            if (settings.TryGetValue(SETTING_BASE_URL, out objValue))
            {
                this.baseUrl = mdCommonTypes.MakeText(objValue);
            }
            if (settings.TryGetValue(SETTING_CLIENT_ID, out objValue))
            {
                this.clientId = mdCommonTypes.MakeText(objValue);
            }
            if (settings.TryGetValue(SETTING_CLIENT_SECRET, out objValue))
            {
                this.clientSecret = mdCommonTypes.MakeText(objValue);
            }
            if (settings.TryGetValue(SETTING_MASK_NAME, out objValue))
            {
                this.maskName = mdCommonTypes.MakeText(objValue);
            }

            // If no mask is configured, or the setting is blank, the mask "mimevel" is used.
            if (string.IsNullOrWhiteSpace(maskName))
            {
                maskName = "mimevel";
            }
        }



        #endregion
        #region CONNECTION CHECK

        /// <summary>
        /// Tests the connection
        /// </summary>
        public bool TestConnection()
        {
            // Without a token there is no session to probe, so this returns false without a
            // request.
            if (mdCommonTools.IsEmpty(token))
            {
                return false;
            }
            try
            {
                // Any exception from the call, for example a rejected session, is reported as
                // false instead of being thrown.
                var alive = Alive();
                return string.IsNullOrEmpty(alive.exception);
            }
            catch (Exception)
            {
                return false;
            }
        }

        #endregion

        #region Legacy Helper

        /// <summary>
        /// Deletes the first sord whose MIMEVEL_ID field matches; when nothing matches it returns
        /// quietly.
        /// </summary>
        public void DeleteDoc(string webFullID)
        {
            var srd = this.FindFirstSords(webFullID);
            if (srd.result.sords == null || srd.result.sords.Count == 0)
            {
                return;
            }
            DeleteSord(srd.result.sords.First().id.ToString());
        }

        /// <summary>
        /// Renames a MIMEVEL ID: it reads all index values of the first match, replaces MIMEVEL_ID
        /// with the new ID and writes the whole set back through UpdateMetaData.
        /// </summary>
        public void ChangeID(string webFullID1, string webFullID2)
        {
            var srd = this.FindFirstSords(webFullID1);
            if (srd.result.sords == null || srd.result.sords.Count == 0)
            {
                return;
            }
            // Uses the sord from the search result directly, so no extra checkout is needed to
            // read the values.
            var data = GetMetaData(srd.result.sords.First());
            data[ELO_FIELDNAME_MIMEVEL_ID] = webFullID2;
            UpdateMetaData(srd.result.sords.First().id.ToString(), data);
        }

        #endregion

    }
}
