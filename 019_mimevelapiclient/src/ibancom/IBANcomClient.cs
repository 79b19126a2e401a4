/*
 * Builds query-string requests against the IBAN lookup service. Init sets the fixed base URL and
 * reads the API key, and IsAvailable needs that key. Each API method forces the shared format
 * field to xml and lets AddDefaultQueryArguments add the key and format. It then adds its own
 * arguments, restores the field and fetches the reply as a string. ReplacePathParameters fills
 * {version} in the attribute paths, so the IBAN check goes to /api/v4/iban/.
 */
using System;
using System.Collections.Generic;
using System.Security.Cryptography.X509Certificates;
using System.Runtime.CompilerServices;

using Newtonsoft.Json.Linq;

using mimevel.common;
using mimevel.interfaces;


namespace mimevel.apiclient.ibancom
{
	public class IBANcomClient : APIClient, IAPIClient
	{
		// setting args
		public const string SETTING_API_KEY = "API_key";
		public const string SETTING_FORMAT = "Format";

		// default arguments for IBAN REST API url
		public const string INTERFACE_NAME = "IBANcom";
		protected const string REQUEST_ARG_FORMAT = "format";
		protected const string REQUEST_ARG_API_KEY = "api_key";
		protected const string REQUEST_ARG_IBAN = "iban";
		protected const string REQUEST_ARG_COUNTRY = "country";
		protected const string REQUEST_ARG_BANKCODE = "bankcode";
		protected const string REQUEST_ARG_BRANCH = "branch";
		protected const string REQUEST_ARG_ACCOUNT = "account";
		protected const string REQUEST_ARG_CHECKDIGITS = "cd";
		protected const string REQUEST_ARG_PREFIX = "prefix";
		protected const string REQUEST_ARG_BIC = "bic";
		// specific implementation vars
		protected string api_key;
		protected const string BASE_URL = "https://api.iban.com/clients";
		protected const string API_VERSION = "v4";


		public override bool IsAvailable()
		{
			return mdCommonTools.IsNotEmpty(this.api_key);
		}
    /// <summary>
    /// Every request reads this through AddDefaultQueryArguments. The API methods set it to xml
    /// only while they build their query. Field initializers run before the base constructor, so it
    /// already holds xml whenever Init runs.
    /// </summary>
    protected string format = "xml";

		public IBANcomClient(Dictionary<string, object> settings, string partnerName) : base(settings, partnerName)
		{
		}

		public override string InterfaceName
		{
			get
			{
				return IBANcomClient.INTERFACE_NAME;
			}

		}

		#region API METHODS

		[MethodImpl(MethodImplOptions.NoInlining)]
		[APIClientRequest("POST", "/api/{version}/iban/", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
		public string CheckIbanXML(string iban)
		{
			// The old value is saved so the xml override does not outlive this call. Restoring it
			// before FetchString does no harm, because the format argument is already on the
			// request.
			string tmpFormat = this.format;
			this.format = "xml";
			APIClientRequest request = APIClientRequest.Get(this);
			AddDefaultQueryArguments(request);
      request.AddQueryParam(REQUEST_ARG_IBAN, iban, false);
			this.format = tmpFormat;
			return request.FetchString();
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		[APIClientRequest("POST", "/api/calc-api.php", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
		public string CalculateIbanXML(string country, string accountNo, string bankCode, string branch = null, string checkDigits = null, string prefix = null)
		{
			string tmpFormat = this.format;
			this.format = "xml";
			APIClientRequest request = APIClientRequest.Get(this);
			AddDefaultQueryArguments(request);
      request.AddQueryParam(REQUEST_ARG_COUNTRY, country, false);
      request.AddQueryParam(REQUEST_ARG_ACCOUNT, accountNo, false);
			// Optional parts are sent only when they are not empty. A null or blank bank code,
			// branch, check digits or prefix leaves the argument out rather than sending it empty.
			if (mdCommonTools.IsNotEmpty(bankCode))
      {				
        request.AddQueryParam(REQUEST_ARG_BANKCODE, bankCode, false);
			}					
			if (mdCommonTools.IsNotEmpty(branch))
      {				
        request.AddQueryParam(REQUEST_ARG_BRANCH, branch, false);
			}
      if (mdCommonTools.IsNotEmpty(checkDigits))
      {
        request.AddQueryParam(REQUEST_ARG_CHECKDIGITS, checkDigits, false);
      }
      if (mdCommonTools.IsNotEmpty(prefix))
      {
        request.AddQueryParam(REQUEST_ARG_PREFIX, prefix, false);
      }
      this.format = tmpFormat;
			return request.FetchString();
		}

    [MethodImpl(MethodImplOptions.NoInlining)]
    [APIClientRequest("POST", "/api/calc-api.php", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
    public string CalculateBicXML(string bic)
    {
      string tmpFormat = this.format;
      this.format = "xml";
      APIClientRequest request = APIClientRequest.Get(this);
      AddDefaultQueryArguments(request);      
      // With no BIC, the query carries only the key and the format.
      if (mdCommonTools.IsNotEmpty(bic))
      {
        request.AddQueryParam(REQUEST_ARG_BIC, bic, false);
      }     
      this.format = tmpFormat;
      return request.FetchString();
    }

    #endregion

    public override string ReplacePathParameters(string basePath)
		{
			// Only the {version} placeholder is replaced. The calc-api.php path has none and
			// passes through unchanged.
			basePath = basePath.Replace("{version}", API_VERSION);

			return basePath;
		}

    private void AddDefaultQueryArguments(APIClientRequest request)
    {
      // The key goes first, then the format. The format value is whatever this.format holds at
      // call time, which is why the API methods set it before calling.
      request.AddQueryParam(REQUEST_ARG_API_KEY, this.api_key, true);
      request.AddQueryParam(REQUEST_ARG_FORMAT, this.format, false);
    }

		protected override void Init(Dictionary<string, object> settings, string partnerName)
		{
			base.Init(settings, partnerName);
			// This is set after base.Init, so requests use this fixed URL.
			this.baseUrl = BASE_URL;
			object setting = null;
			// Without this setting, api_key stays null and IsAvailable reports false.
			if (settings.TryGetValue(SETTING_API_KEY, out setting))
			{
				this.api_key = setting.MakeText();
			}
		}
	}
}
