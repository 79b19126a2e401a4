/*
 * Wraps the public CoinGecko REST API through the shared APIClient request flow: each endpoint
 * method gets an APIClientRequest tied to its attribute's verb and path template, adds path or
 * query values, and deserializes the JSON reply. ReplacePathParameters fills {version}. Init pins
 * the free base URL and refuses to run when the Environment setting is PRODUCTION.
 */
using mimevel.common;
using mimevel.interfaces;
using System;
using System.Collections.Generic;
using mimevel.apiclient.coingecko.coin.get;

namespace mimevel.apiclient.coingecko
{
    public class CoinGeckoClient : APIClient, IAPIClient
    {
        private const string BASE_URL_FREE_PRODUCTION = "https://api.coingecko.com";
        private const string API_VERSION = "v3";

        public CoinGeckoClient(Dictionary<string, object> settings, string partnerName) : base(settings, partnerName)
        {

        }
        public override string InterfaceName => INTERFACE_NAME;

        public const string INTERFACE_NAME = "CoinGecko";

        /// <summary>
        /// The free URL needs no credentials, so the client is usable once Init has set the URL.
        /// </summary>
        public override bool IsAvailable()
        {
            return !string.IsNullOrEmpty(baseUrl);
        }

        /// <summary>
        /// The list call reuses the coin.get Response type from the imported namespace, and JSON
        /// properties missing from each list entry keep their default values.
        /// </summary>
        [APIClientRequest("GET", "/api/{version}/coins/list", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public Response[] CoinList()
        {
            APIClientRequest apiClientRequest = APIClientRequest.Get(this);
            Response[] returnObject = apiClientRequest.FetchJsonObject<Response[]>();
            return returnObject;
        }
        
        [APIClientRequest("GET", "/api/{version}/coins/{id}", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public mimevel.apiclient.coingecko.coin.get.Response CoinInfo(string id)
        {
            APIClientRequest apiClientRequest = APIClientRequest.Get(this);
            // {id} is bound here for each call rather than in ReplacePathParameters, which only
            // substitutes {version}.
            apiClientRequest.AddPathParam("id", id);
            mimevel.apiclient.coingecko.coin.get.Response returnObject = apiClientRequest.FetchJsonObject<mimevel.apiclient.coingecko.coin.get.Response>();
            return returnObject;
        }
        
        [APIClientRequest("GET", "/api/{version}/coins/{id}/history", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public mimevel.apiclient.coingecko.coin.get.Response CoinInfoHistory(string id, DateTime historyDate, string localization = null)
        {
            APIClientRequest apiClientRequest = APIClientRequest.Get(this);
            apiClientRequest.AddPathParam("id", id);
            // The format is day, month, then four-digit year, each part zero-padded, so the fifth
            // of March is sent as 05-03 followed by the year.
            apiClientRequest.AddQueryParam("date", historyDate.ToString("dd-MM-yyyy"), false);
            mimevel.apiclient.coingecko.coin.get.Response returnObject = apiClientRequest.FetchJsonObject<mimevel.apiclient.coingecko.coin.get.Response>();
            return returnObject;
        }
        
        public override void AddAuthToRequest(System.Net.WebRequest oRequest)
        {
            base.AddAuthToRequest(oRequest);
            if (baseUrl.StartsWith(BASE_URL_FREE_PRODUCTION))
            {
                //No auth needed because of the free access
            }
        }


        public override string ReplacePathParameters(string basePath)
        {
            // Example: "/api/{version}/coins/list" becomes "/api/v3/coins/list".
            basePath = basePath.Replace("{version}", API_VERSION);
            return basePath;
        }

        protected override void Init(Dictionary<string, object> settings, string partnerName)
        {
            base.Init(settings, partnerName);

            // No URL is read from settings; the free endpoint is always used, and IsAvailable
            // tests this value.
            this.baseUrl = BASE_URL_FREE_PRODUCTION;
            // The comparison is exact and case-sensitive, so only the text PRODUCTION stops setup;
            // any other value lets Init complete.
            if (mdCommonTypes.MakeText(Globals.Settings.GetMimevelSetting("Environment")).Equals("PRODUCTION"))
                throw new APIClientException("Coingecko with free Production URL not allowed in PRODUCTION");

            
        }
    }
}
