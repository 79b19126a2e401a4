/*
 * Wraps the identification service's REST API for identifications, their documents and document
 * definitions. Init reads the settings and picks test or production base and redirect URLs.
 * ReplacePathParameters then fills {version} with v1 and {CUSTOMER} with the company id in each
 * attribute path. The login token is shared across calls: Authenticate stores it,
 * CheckAndRenewAuth calls Authenticate only while it is empty, AddAuthToRequest sends it as the
 * X-API-LOGIN-TOKEN header and AddHeadersToRequest logs it as a hidden header. Each API method
 * builds an APIClientRequest from its attribute, adds path parameters and fetches JSON, bytes or
 * nothing.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Net;
using System.Runtime.CompilerServices;
using Newtonsoft.Json;
using mimevel.common;
using mimevel.interfaces;
using mimevel.apiclient.ident.idnow.ident.create;
using mimevel.apiclient.ident.idnow.ident.get;
using mimevel.apiclient.ident.idnow.document.get;
using mimevel.apiclient.ident.idnow.document.post;
using mimevel.apiclient.ident.idnow.model;
using mimevel.apiclient.ident.idnow.login;
using mimevel.apiclient.ident.idnow.documentdefinition.get;
using mimevel.apiclient.ident.idnow.documentdefinition.post;

namespace mimevel.apiclient.ident.idnow
{
	public class IDnowClient : APIClient, IAPIClient
	{
		public const string INTERFACE_NAME						= "IDnow";
		public const string SETTING_USE_TESTSYSTEM				= "useTestSystem";
		public const string SETTING_COMPANY_ID					= "CompanyID";
		public const string SETTING_API_KEY						= "APIKey";
		public const string SETTING_SUCCESS_URL					= "successURL";
		public const string SETTING_ERROR_URL					= "errorURL";
		public const string SETTING_APPLY_USER_DATA				= "applyResultData";
		public const string SETTING_APPLY_USER_DATA_PERSON		= "applyResultDataPerson";
		public const string SETTING_APPLY_USER_DATA_IDENTIFICATION	= "applyResultDataIdentification";

		public const string IDENT_RESULT_ABORTED					= "ABORTED";
		public const string IDENT_RESULT_CANCELED					= "CANCELED";
		public const string IDENT_RESULT_SUCCESS					= "SUCCESS";
		public const string IDENT_RESULT_SUCCESS_DATA_CHANGED		= "SUCCESS_DATA_CHANGED";
		public const string IDENT_RESULT_FRAUD_SUSPICION_CONFIRMED	= "FRAUD_SUSPICION_CONFIRMED";
		public const string IDENT_RESULT_FRAUD_SUSPICION_PENDING	= "FRAUD_SUSPICION_PENDING";
		public const string IDENT_RESULT_REVIEW_PENDING				= "REVIEW_PENDING";

		public const string IDENT_DOC_PASSPORT						       = "PASSPORT";
		public const string IDENT_DOC_IDCARD						           = "IDCARD";
		public const string IDENT_DOC_RESIDENCE_PERMIT				     = "RESIDENCE_PERMIT";
		public const string IDENT_DOC_DRIVERS_LICENSE				       = "DRIVERS_LICENSE";

		public const string BASE_URL_PRODUCTION                  = "https://gateway.idnow.de";
		public const string BASE_URL_TEST                        = "https://gateway.test.idnow.de";
		/// <summary>
		/// Only CreateAutomatedTestIdent uses this, and it applies it to that one request whatever
		/// useTestSystem says.
		/// </summary>
		public const string BASE_URL_AUTOMATED_TEST              = "https://api.test.idnow.de";


		public const string BASE_REDIRECT_URL_PRODUCTION         = "https://go.idnow.de/";
		public const string BASE_REDIRECT_URL_TEST               = "https://go.test.idnow.de/";

		protected const string API_VERSION  						         = "v1";


		/// <summary>
		/// Init picks this together with baseUrl, and GetRedirectURL builds links from it.
		/// </summary>
		protected string baseRedirectUrl;
		protected bool useTestSystem;
		protected string companyId;
		protected string apiKey;
		protected string successUrl;
		protected string errorUrl;

		/// <summary>
		/// Only Authenticate assigns this. While it is empty, CheckAndRenewAuth logs in and
		/// AddAuthToRequest throws.
		/// </summary>
		protected string authToken;
		protected bool applyResultData;
		protected bool applyResultDataPerson;
		protected bool applyResultDataIdentification;

		public IDnowClient(Dictionary<string, object> settings, string partnerName) : base(settings, partnerName)
		{
		}

		public override string InterfaceName
		{
			get
			{
				return IDnowClient.INTERFACE_NAME;
			}

		}

		#region API METHODS

		/// <summary>
		/// Starts an identification on the configured base URL. CreateIdent_Int does the checks.
		/// </summary>
		public mimevel.apiclient.ident.idnow.ident.create.Response CreateIdent(string transactionNumber, mimevel.apiclient.ident.idnow.ident.create.Request payload, object relation)
		{
			return CreateIdent_Int(transactionNumber, payload, relation);
		}

		// creates ident using the testsystem even when client is configured with production url
		public mimevel.apiclient.ident.idnow.ident.create.Response CreateAutomatedTestIdent(string transactionNumber, mimevel.apiclient.ident.idnow.ident.create.Request payload, object relation)
		{
			return CreateIdent_Int(transactionNumber, payload, relation, true);
		}

		/// <summary>
		/// AuthNeeded is false because this call is what obtains the token. The path becomes
		/// /api/v1/{company id}/login.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		[APIClientRequest("POST", "/api/{version}/{CUSTOMER}/login", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = false)]
		public mimevel.apiclient.ident.idnow.login.Response Authenticate()
		{
			// The real key goes in the body. The second argument, the string form, is built from a
			// copy with a placeholder key, so that text never carries the key.
			mimevel.apiclient.ident.idnow.login.Response login = APIClientRequest.Get(this).FetchJsonObject<mimevel.apiclient.ident.idnow.login.Response>(
				this.SerializeObjectToJson(new mimevel.apiclient.ident.idnow.login.Request(this.apiKey)),
				this.SerializeObjectToJsonString(new mimevel.apiclient.ident.idnow.login.Request("xxxxxxxx")));

			// The token is stored before it is checked. A reply without authToken therefore leaves
			// the field empty, and the throw below reports the failed login.
			authToken = login.authToken;
			if (mdCommonTools.IsEmpty(authToken))
			{
				throw new APIClientException(String.Format("Could not authenticate for the {0} service", this.InterfaceName));
			}
			return login;
		}

		/// <summary>
		/// Every request here is logged, not only failures.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		[APIClientRequest("POST", "/api/{version}/{CUSTOMER}/identifications/{TRANSACTION-NUMBER}/start", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
		private mimevel.apiclient.ident.idnow.ident.create.Response CreateIdent_Int(string transactionNumber, mimevel.apiclient.ident.idnow.ident.create.Request payload, object relation, bool createAutomatedTest = false)
		{
			// The number must be one or more letters, digits, underscores or hyphens. ORDER_42-a
			// passes, while an empty string or one with a space or slash fails with
			// ArgumentException before any request is made.
			if(!isTransactionNumberFormat(transactionNumber)) {
        throw new ArgumentException("transactionNumber allows only following characters: \"a-zA-Z0-9_-\" (Invalid transactionNumber: "+transactionNumber+")");
      }
		
			APIClientRequest cb = APIClientRequest.Get(this, relation);
			if (createAutomatedTest)
			{
				// Only this request's base URL changes; the client's baseUrl stays as Init set it.
				cb.SetBaseUrl(BASE_URL_AUTOMATED_TEST);
			}
			// This fills the {TRANSACTION-NUMBER} placeholder, while {version} and {CUSTOMER} come
			// from ReplacePathParameters.
			cb.AddPathParam("TRANSACTION-NUMBER", transactionNumber);
			// The payload is serialized twice: once as the request body and once as a string
			// passed alongside it.
			return cb.FetchJsonObject<mimevel.apiclient.ident.idnow.ident.create.Response>(this.SerializeObjectToJson(payload), this.SerializeObjectToJsonString(payload));

		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		[APIClientRequest("GET", "/api/{version}/{CUSTOMER}/identifications/{TRANSACTION-NUMBER}", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
		public mimevel.apiclient.ident.idnow.ident.get.Response GetIdent(string transactionNumber, object relation)
		{
			APIClientRequest cb = APIClientRequest.Get(this, relation);
			cb.AddPathParam("TRANSACTION-NUMBER", transactionNumber);
			return cb.FetchJsonObject<mimevel.apiclient.ident.idnow.ident.get.Response>();
		}

		[APIClientRequest("GET", "/api/{version}/{CUSTOMER}/identifications/{TRANSACTION-NUMBER}.zip", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
		public byte[] DownloadIdentZip(string href, object relation)
		{
			APIClientRequest cb = APIClientRequest.Get(this, relation);
			// The caller's href becomes the request path, so this method never fills the
			// transaction-number placeholder from the attribute.
			cb.SetPath(href);
			return cb.FetchBinary();

		}

		// https://documentation.idnow.de/rest/v1/reference/#DocumentDefinitionApi_getDocumentDefinitions
		[APIClientRequest("GET", "/api/{version}/{CUSTOMER}/documentdefinitions", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
		public mimevel.apiclient.ident.idnow.documentdefinition.get.Response[] GetDocumentDefinitions()
		{
			// The service's JSON array is read straight into an array of definitions.
			return APIClientRequest.Get(this).FetchJsonObject<mimevel.apiclient.ident.idnow.documentdefinition.get.Response[]>();
		}

		// https://documentation.idnow.de/rest/v1/reference/#DocumentDefinitionApi_getDocumentDefinition
		[APIClientRequest("GET", "/api/{version}/{CUSTOMER}/documentdefinitions/{identifier}", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
		public mimevel.apiclient.ident.idnow.documentdefinition.get.Response GetDocumentDefinition(string identifier)
		{
			APIClientRequest cb = APIClientRequest.Get(this);
			cb.AddPathParam("identifier", identifier);
			return cb.FetchJsonObject<mimevel.apiclient.ident.idnow.documentdefinition.get.Response>();
		}

		// https://documentation.idnow.de/rest/v1/reference/#DocumentDefinitionApi_createDocumentDefinition
		[APIClientRequest("POST", "/api/{version}/{CUSTOMER}/documentdefinitions", RequestLogLevel.EveryRequest, AuthNeeded = true, ContentType = "application/json")]
		public void CreateDocumentDefinition(mimevel.apiclient.ident.idnow.documentdefinition.post.Request payload, object relation)
		{
			APIClientRequest cb = APIClientRequest.Get(this, relation);
			// The reply bytes are fetched only to complete the request and are then discarded.
			cb.FetchBinary(this.SerializeObjectToJson(payload), this.SerializeObjectToJsonString(payload));
		}

		// https://documentation.idnow.de/rest/v1/reference/#DocumentDefinitionApi_updateDocumentDefinition
		[APIClientRequest("POST", "/api/{version}/{CUSTOMER}/documentdefinitions/{identifier}/data", RequestLogLevel.EveryRequest, AuthNeeded = true, ContentType = "application/json")]
		public void UpdateDocumentDefinition(string identifier, mimevel.apiclient.ident.idnow.documentdefinition.post.Request payload, object relation)
		{
			APIClientRequest cb = APIClientRequest.Get(this, relation);
			cb.AddPathParam("identifier", identifier);
			cb.FetchBinary(this.SerializeObjectToJson(payload), this.SerializeObjectToJsonString(payload));
		}

		/// <summary>
		/// Uses the same path as UpdateDocumentDefinition but with zip content: the raw bytes and
		/// file name are posted instead of JSON.
		/// </summary>
		[APIClientRequest("POST", "/api/{version}/{CUSTOMER}/documentdefinitions/{identifier}/data", RequestLogLevel.EveryRequest, AuthNeeded = true, ContentType = "application/zip")]
		public void UploadDefaultDocument(object relation, string identifier, byte[] data, string filename)
		{
			APIClientRequest cb = APIClientRequest.Get(this, relation);
			cb.AddPathParam("identifier", identifier);
			cb.FetchBinary(data, filename);
		}

		// https://documentation.idnow.de/rest/v1/reference/#DocumentDefinitionApi_deleteDocumentDefinition
		[APIClientRequest("DELETE", "/api/{version}/{CUSTOMER}/documentdefinitions/{identifier}", RequestLogLevel.EveryRequest, AuthNeeded = true)]
		public void DeleteDocumentDefinition(string identifier)
		{
			APIClientRequest cb = APIClientRequest.Get(this);
			cb.AddPathParam("identifier", identifier);
			// No body is sent, and the reply is discarded.
			cb.FetchBinary();
		}


		// https://documentation.idnow.de/rest/v1/reference/#DocumentApi_getDocument
		[APIClientRequest("GET", "/api/{version}/{CUSTOMER}/identifications/{transactionnumber}/documents/{documentDefinitionIdentifier}", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
		public mimevel.apiclient.ident.idnow.document.get.Response GetDocument(string transactionnumber, string documentDefinitionIdentifier)
		{
			APIClientRequest cb = APIClientRequest.Get(this);
			cb.AddPathParam("transactionnumber", transactionnumber);
			cb.AddPathParam("documentDefinitionIdentifier", documentDefinitionIdentifier);

			return cb.FetchJsonObject<mimevel.apiclient.ident.idnow.document.get.Response>();
		}

		// https://documentation.idnow.de/rest/v1/reference/#DocumentApi_getDocuments
		[APIClientRequest("GET", "/api/{version}/{CUSTOMER}/identifications/{transactionnumber}/documents", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
		public mimevel.apiclient.ident.idnow.document.get.Response[] GetDocuments(string transactionnumber)
		{
			APIClientRequest cb = APIClientRequest.Get(this);
			cb.AddPathParam("transactionnumber", transactionnumber);
			return cb.FetchJsonObject<mimevel.apiclient.ident.idnow.document.get.Response[]>();
		}

		// https://documentation.idnow.de/rest/v1/reference/#DocumentApi_getSignedDocument
		[APIClientRequest("GET", "/api/{version}/{CUSTOMER}/identifications/{transactionnumber}/documents/{documentIdentifier}/signed", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
		public byte[] GetSignedDocument(string transactionnumber, string documentIdentifier)
		{
			APIClientRequest cb = APIClientRequest.Get(this);
			cb.AddPathParam("transactionnumber", transactionnumber);
			cb.AddPathParam("documentIdentifier", documentIdentifier);

			// Returns the signed document as raw bytes rather than parsed JSON.
			return cb.FetchBinary();
		}

		// https://documentation.idnow.de/rest/v1/reference/#DocumentApi_updateSingleDocument
		[APIClientRequest("POST", "/api/{version}/{CUSTOMER}/identifications/{transactionnumber}/documents/{documentIdentifier}", RequestLogLevel.EveryRequest, AuthNeeded = true, ContentType = "application/json")]
		public void UpdateSingleDocument(object relation, string transactionnumber, string documentIdentifier, mimevel.apiclient.ident.idnow.document.post.Request payload)
		{
			APIClientRequest cb = APIClientRequest.Get(this, relation);
			cb.AddPathParam("transactionnumber", transactionnumber);
			cb.AddPathParam("documentIdentifier", documentIdentifier);

			cb.FetchBinary(this.SerializeObjectToJson(payload), this.SerializeObjectToJsonString(payload));
		}

		[APIClientRequest("POST", "/api/{version}/{CUSTOMER}/identifications/{transactionnumber}/documents/{documentIdentifier}/data", RequestLogLevel.EveryRequest, AuthNeeded = true, ContentType = "application/zip")]
		public void UploadSingleDocument(object relation, string transactionnumber, string documentIdentifier, byte[] data, string filename)
		{
			APIClientRequest cb = APIClientRequest.Get(this, relation);
			cb.AddPathParam("transactionnumber", transactionnumber);
			cb.AddPathParam("documentIdentifier", documentIdentifier);

			cb.FetchBinary(data, filename);
		}

		#endregion

		#region Interface IAPIClient methods

		public override bool IsAvailable()
		{
			// Both values are required: the key for login, and the company id for every path.
			return mdCommonTools.IsNotEmpty(companyId) && mdCommonTools.IsNotEmpty(apiKey);
		}

		public override void AddHeadersToRequest(Dictionary<string, string> colHeaders, List<LogHeader> colLogHeaders)
		{
			// Nothing is added before login. The token is logged with the Hide action, not in
			// clear.
			if (mdCommonTools.IsNotEmpty(this.authToken))
			{
				colLogHeaders.Add(new LogHeader("X-API-LOGIN-TOKEN", this.authToken, InterfaceLogHeaderAction.Hide));
			}
		}

		public override void AddAuthToRequest(WebRequest oRequest)
		{
			// The base class's auth runs first. A missing token then stops the request with an
			// APIClientException rather than sending it without the header.
			base.AddAuthToRequest(oRequest);
			if (mdCommonTools.IsEmpty(this.authToken))
			{
				throw new APIClientException("IDnow authToken not set.");
			}
			oRequest.Headers.Add("X-API-LOGIN-TOKEN", this.authToken);
		}

		public override void CheckAndRenewAuth()
		{
			// Logs in only when there is no token; an existing token is reused as it is.
			if (mdCommonTools.IsEmpty(this.authToken))
			{
				Authenticate();
			}
		}

		public override string ReplacePathParameters(string basePath)
		{
			basePath = basePath.Replace("{version}", API_VERSION);
			// For example, with company id demo, /api/{version}/{CUSTOMER}/login becomes
			// /api/v1/demo/login.
			basePath = basePath.Replace("{CUSTOMER}", this.companyId);


			return basePath;
		}

		#endregion

		#region Additional informational methods

		protected override void Init(Dictionary<string, object> settings, string partnerName)
		{
			// base.Init runs first, and baseUrl is then overwritten with the test or production
			// gateway.
			base.Init(settings, partnerName);

			object setting = null;
			if (settings.TryGetValue(SETTING_USE_TESTSYSTEM, out setting))
			{
				this.useTestSystem = setting.MakeBool();
			}
			// useTestSystem defaults to false, so without the setting the production URLs are
			// used.
			if (this.useTestSystem)
			{
				this.baseUrl = BASE_URL_TEST;
				this.baseRedirectUrl = BASE_REDIRECT_URL_TEST;
			}
			else
			{
				this.baseUrl = BASE_URL_PRODUCTION;
				this.baseRedirectUrl = BASE_REDIRECT_URL_PRODUCTION;
			}

			if (settings.TryGetValue(SETTING_USE_TESTSYSTEM, out setting))
			{
				this.useTestSystem = setting.MakeBool();
			}
			// Each setting is read only when present. Absent text stays null and absent flags stay
			// false.
			if (settings.TryGetValue(SETTING_COMPANY_ID, out setting))
			{
				this.companyId = setting.MakeText();
			}
			if (settings.TryGetValue(SETTING_API_KEY, out setting))
			{
				this.apiKey = setting.MakeText();
			}
			if (settings.TryGetValue(SETTING_SUCCESS_URL, out setting))
			{
				this.successUrl = setting.MakeText();
			}
			if (settings.TryGetValue(SETTING_ERROR_URL, out setting))
			{
				this.errorUrl = setting.MakeText();
			}
			if (settings.TryGetValue(SETTING_APPLY_USER_DATA, out setting))
			{
				this.applyResultData = setting.MakeBool();
			}
			if (settings.TryGetValue(SETTING_APPLY_USER_DATA_PERSON, out setting))
			{
				this.applyResultDataPerson = setting.MakeBool();
			}
			if (settings.TryGetValue(SETTING_APPLY_USER_DATA_IDENTIFICATION, out setting))
			{
				this.applyResultDataIdentification = setting.MakeBool();
			}
		}

    /// <summary>
    /// Reports only the overall flag, whereas the two methods below also accept the finer flags.
    /// </summary>
    [Obsolete("use setting for person or identification")]
		public bool IsApplayResultData()
		{
			return this.applyResultData;
		}

		public bool IsApplayResultDataPerson()
    {
      // True when either the person flag or the overall flag is set, so the overall flag turns on
      // both kinds.
      return this.applyResultDataPerson || this.applyResultData;
    }

    public bool IsApplyResultDataIdentification()
    {
      return this.applyResultDataIdentification || this.applyResultData;
    }

		/// <summary>
		/// Returns null for an empty id. On the test system the link is the redirect base plus the
		/// id. Otherwise the company id and an identifications segment sit between them. Trimming
		/// slashes avoids doubled separators, so an id of /abc and one of abc give the same link.
		/// </summary>
		public string GetRedirectURL(string identId)
		{
			if (mdCommonTools.IsEmpty(identId))
			{
				return null;
			}
			if (this.useTestSystem)
			{
				return $"{this.baseRedirectUrl.TrimEnd('/')}/{identId.TrimStart('/')}";
			}
			else
			{
				return $"{this.baseRedirectUrl.TrimEnd('/')}/{this.companyId.TrimEnd('/').TrimStart('/')}/identifications/{identId.TrimStart('/')}";
			}
		}

		/// <summary>
		/// The regex is built on first use and kept for every later call.
		/// </summary>
		private static Regex transactionNumberRegex;
    public static bool isTransactionNumberFormat(string transactionNumber) {
      if(transactionNumberRegex == null) {
        transactionNumberRegex = new Regex(@"^[a-zA-Z_0-9-]+$");
      }

      // A null number makes Regex.IsMatch throw ArgumentNullException.
      return transactionNumberRegex.IsMatch(transactionNumber);
    }
  }
  #endregion
}
