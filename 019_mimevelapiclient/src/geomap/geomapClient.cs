/*
 * Calls the geomap SSO endpoint using a partner name and secret read from settings. Init runs the
 * base setup, stores both settings and fixes baseUrl to the geomap host. IsAvailable checks that
 * all three values are non-empty. GetUserGeomapData puts the credentials into the caller's
 * request, serializes it, masks the secret and serializes it again, then sends both strings.
 */
using System.Collections.Generic;
using System.Net.Http;
using System.Runtime.CompilerServices;
using mimevel.interfaces;
using mimevel.apiclient.mimevelSign.model;
using mimevel.common;

namespace mimevel.apiclient.geomap
{
    public class GeoMapClient : APIClient, IAPIClient
    {
        protected string partner;
        protected string partnerSecret;


        #region SETTINGS
        public override string InterfaceName => "geomap";

        public string SETTING_URL = "url";
        public string SETTING_PARTNER = "partner";
        public string SETTING_PARTNER_SECRET = "partnerSecret";
        #endregion

        #region URLs
        protected const string BASE_URL_GEO_MAP = "https://app.geomap.immo/";

        #endregion


        #region INIT

        #region CONSTRUCTORS
        public GeoMapClient(Dictionary<string, object> settings, string partnerName)
            : base(settings, partnerName)
        { }
        #endregion

        #region CHECK&INIT


        public override bool IsAvailable()
        {
            // This is false while either setting is missing or empty, because Init leaves the
            // field null when its key is absent.
            return (!string.IsNullOrEmpty(baseUrl))
                && (!string.IsNullOrEmpty(partner))
                && (!string.IsNullOrEmpty(partnerSecret));

        }

        protected override void Init(Dictionary<string, object> settings, string subType)
        {
            base.Init(settings, subType);

            object option = null;
            if (settings.TryGetValue(SETTING_PARTNER, out option))
            {
                partner = mdCommonTypes.MakeText(option);
            }
            if (settings.TryGetValue(SETTING_PARTNER_SECRET, out option))
            {
                partnerSecret = mdCommonTypes.MakeText(option);
            }

            // This runs after base.Init, so the constant replaces whatever baseUrl the base setup
            // left.
            baseUrl = BASE_URL_GEO_MAP;
        }
        #endregion

        #endregion

        #region METHODS
        /// <summary>
        /// NoInlining keeps this method as its own frame at run time.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("POST", "/service/auth/sso", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = false)]
        public service.auth.sso.post.Response GetUserGeomapData(service.auth.sso.post.Request request)
        {
            request.partner = partner;
            request.partnerSecret = partnerSecret;

            var data = SerializeObjectToJson(request);

            // After this line the caller's request object keeps ANONYMISE_TOKEN as its
            // partnerSecret. Only data carries the real secret.
            request.partnerSecret = ANONYMISE_TOKEN;
            return APIClientRequest.Get(this).FetchJsonObject<service.auth.sso.post.Response>(data, SerializeObjectToJsonString(request));
        }
        #endregion

    }
}
