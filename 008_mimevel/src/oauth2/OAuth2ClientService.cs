/*
 * Keeps an OAuth2 session for a service whose base URLs, client IDs, callback URL, device ID and
 * integrity token come from subclasses. A login with the password grant stores an access token,
 * then a timer and EnsureAuthTokenValid refresh it through the token endpoint. Calls to the token
 * endpoint carry Basic credentials built from the client ID and the lif file contents, while other
 * service calls carry the access token in a header and are retried once a 401 has triggered a
 * refresh. A login must succeed before authorized requests, scope extension or logout, because all
 * of them read the stored token or the timer that login creates.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Net;
using System.Threading;
using System.Timers;
using System.Web;
using mimevel.common;
using mimevel.common.http;

namespace mimevel.oauth2
{
    public abstract class OAuth2ClientService : HttpAndRestHelpers
    {
        public class OAuth2Exception : Exception
        {
            public OAuth2Exception(string message, Exception innerException) : base(message, innerException)
            {
            }

            public OAuth2Exception(string message) : base(message)
            {
            }
        }

        protected abstract string GetIntegrityToken();
        protected abstract void SaveIntegrityToken(string token);
        public abstract string GetBaseUrl(string service);
        protected abstract string GetDevId();
        protected abstract string GetAppId();
        protected abstract string GetCallbackUrl();
        protected abstract string GetDeviceId();

        /// <summary>
        /// By default every scope except "safe" asks for the integrity token; it is consulted only
        /// in ExtendLoginScope.
        /// </summary>
        protected virtual bool RequiresHighAuthLevel(string scope)
        {
            return "safe" != scope;
        }

        private string authorizationToken;
        /// <summary>
        /// Local deadline (now plus tokenRefreshInterval) after which EnsureAuthTokenValid
        /// refreshes before a request.
        /// </summary>
        private DateTime authorizationValidUntil;
        /// <summary>
        /// Set from the server's expires_in on each token response.
        /// </summary>
        private DateTime authorizationAvailableUntil;
        private string username;
        private string password;
        private bool authenticationLevelIsHigh;

        /// <summary>
        /// Both the refresh timer period and the local validity window; the timer keeps the value
        /// it had when it was first created.
        /// </summary>
        public TimeSpan tokenRefreshInterval = new TimeSpan(0, 10, 0);

        private List<string> currentScopes = new List<string>();

        private string lifFileContents;

        System.Threading.Timer refreshTimer;

        public OAuth2ClientService(string username, string password, string lifFileContents)
        {
            this.username = username;
            this.password = password;
            this.lifFileContents = lifFileContents;
        }

        public List<string> CurrentScopes
        {
            get { return currentScopes; }
        }

        /// <summary>
        /// Example: path "tokens" gives base + "/tokens"; a null path gives the bare base URL.
        /// </summary>
        protected string MakeApiUrl(string service, string path)
        {
            var url = GetBaseUrl(service);
            if (null == path)
                return url;
            if (!path.StartsWith("/"))
                path = "/" + path;
            return url + path;
        }

        public bool LoginByResourceOwnerPasswordCredentialsGrant(string scopes, bool needHighAuthLevel)
        {
            // Username and password are URL-encoded, but scopes are inserted as given, so they
            // must already be form-safe.
            var requestBody = "grant_type=password&username=" + UrlEncode(username) + "&password=" + UrlEncode(password) + "&scope=" + scopes;
            // The integrity token is fetched only for a high level; if the subclass returns null
            // or empty, device_id and integrity_token are omitted and the session is recorded as
            // not high.
            var token = needHighAuthLevel ? GetIntegrityToken() : null;
            var useToken = !string.IsNullOrEmpty(token);
            if (useToken)
                requestBody += "&device_id=" + UrlEncode(GetDeviceId()) + "&integrity_token=" + UrlEncode(token);
            var response = PerformRequestWithAuthHeader("/oauth2/tokens", requestBody);
            var httpResponse = response.response;

            // HTTP errors already surface as OAuth2Exception from PerformRequestWithAuthHeader, so
            // this branch only sees statuses that did not raise.
            if (httpResponse.StatusCode == HttpStatusCode.OK)
            {
                // Scopes are appended, not replaced, so repeated logins can add duplicate entries.
                currentScopes.AddRange(SplitScopes(scopes));
                processAuthTokenResponse((Dictionary<string, object>)response.json);
                authenticationLevelIsHigh = useToken;
                return true;
            }

            throw new OAuth2Exception("Login failed with status " + httpResponse.StatusCode + ":" + httpResponse.StatusDescription);
        }

        public bool LoggedIn => authorizationToken != null;

        private void processAuthTokenResponse(Dictionary<string, object> result)
        {
            var access_token = (string)result["access_token"];
            this.authorizationToken = access_token;
            // expires_in must be a boxed long for this cast to work; for example 1800 yields now
            // plus 30 minutes.
            authorizationAvailableUntil = DateTime.Now.AddSeconds((int)(long)result["expires_in"]);
            authorizationValidUntil = DateTime.Now.Add(tokenRefreshInterval);

            // The lock makes sure only one timer is created; later token responses, including
            // refreshes, reuse it. It first fires after one interval.
            lock (this)
            {
                if (refreshTimer == null)
                {
                    refreshTimer = new System.Threading.Timer(Timer_RefreshToken, null, tokenRefreshInterval, tokenRefreshInterval);
                }
            }
        }

        /// <summary>
        /// Runs on a thread-pool thread every tokenRefreshInterval, independent of request traffic.
        /// </summary>
        private void Timer_RefreshToken(object state)
        {
            RefreshToken();
        }

        public void PerformLoginTokenRefreshWhenNecessary()
        {
            EnsureAuthTokenValid();
        }

        /// <summary>
        /// Any 401 refreshes the token and returns true so the caller retries; other statuses
        /// return false. The response must be an HttpWebResponse.
        /// </summary>
        protected bool HandleLoginExpiredResponses(WebResponse response)
        {
            if (((HttpWebResponse)response).StatusCode == HttpStatusCode.Unauthorized)
            {
                RefreshToken();
                return true;
            }
            return false;
        }

        public void RefreshToken()
        {
            // The current access token is sent as the refresh token, without URL encoding.
            var requestBody = "grant_type=refresh_token&refresh_token=" + authorizationToken;
            var response = PerformRequestWithAuthHeader("/oauth2/tokens/", requestBody);
            processAuthTokenResponse((Dictionary<string, object>)response.json);
        }

        /// <summary>
        /// Needs a prior login, since refreshTimer is only created there; the timer is stopped
        /// first so it cannot refresh while logging out.
        /// </summary>
        public void Logout()
        {
            refreshTimer.Dispose();
            refreshTimer = null;
            var requestBody = "access_token=" + authorizationToken;
            var response = PerformOAuth2AuthorizedRestRequest("/oauth2/tokens/logout", requestBody);
            authorizationToken = null;
        }

        /// <summary>
        /// Handles one scope per call; a scope already held returns before any request is made.
        /// </summary>
        public void ExtendLoginScope(string newScope)
        {
            var scopesNotYetContained = new List<string>();
            if (!currentScopes.Contains(newScope))
                scopesNotYetContained.Add(newScope);

            bool requestedScopeRequiresHighAuth = this.RequiresHighAuthLevel(newScope);

            if (scopesNotYetContained.Count == 0)
                return;
            // request additional scopes
            EnsureAuthTokenValid();

            var redirectUrl = GetCallbackUrl();

            // Scope is inserted unencoded; state is the fixed value "unused".
            string requestBody = "response_type=code&client_id=" + UrlEncode(GetClientID()) + "&state=unused&scope=" + newScope + "&access_token=" + UrlEncode(this.authorizationToken) + "&redirect_uri=" + UrlEncode(redirectUrl);
            string token = null;
            if (requestedScopeRequiresHighAuth)
                token = this.GetIntegrityToken();
            if (!string.IsNullOrEmpty(token))
                requestBody += "&device_id=" + UrlEncode(GetDeviceId()) + "&integrity_token=" + UrlEncode(token);
            try
            {

                var request = CreateOAuthLoginRequestWithAuthHeader("/oauth2/auth/extension", "application/x-www-form-urlencoded;charset=UTF-8");
                // Auto-redirect is off so the 302 Found stays visible and its Location can be read
                // rather than followed.
                request.AllowAutoRedirect = false;
                var response = HttpAndRestHelpers.SendRequest(request, requestBody);

                if (response.StatusCode == HttpStatusCode.Found)
                {
                    var redirectUri = new Uri(response.Headers["Location"]);
                    // Splits the redirect query into name/value pairs, e.g.
                    // "?code=abc&state=unused" gives code=abc, state=unused; a part without '='
                    // maps to null.
                    Dictionary<string, string> HeaderResponse = redirectUri.Query.TrimStart('?').Split('&')
                    .ToDictionary(x => x.Split('=')[0], x =>
                    {
                        if (!x.Contains('=')) return null;
                        return x.Split('=')[1];
                    });

                    // The scope counts as granted only on a 302; any other status throws with the
                    // response body.
                    currentScopes.AddRange(scopesNotYetContained);
                }
                else
                {
                    string errorText = HttpAndRestHelpers.ReadResponseBody(response);
                    throw new OAuth2Exception("Error extending scope " + newScope + ": " + errorText);
                }
            }
            catch (WebException ex)
            {
                // After a 401 the token is refreshed and the whole extension is requested again.
                if (HandleLoginExpiredResponses(ex.Response))
                    ExtendLoginScope(newScope);
                else
                    throw;
            }

            return;
        }

        protected string GetClientID()
        {
            // Example: dev ID "d1" and app ID "a1" give "d1,a1", later URL-encoded for the Basic
            // header.
            return GetDevId() + "," + GetAppId();
        }

        protected void EnsureAuthTokenValid()
        {
            if (null == authorizationToken)
                throw new OAuth2Exception("login must be called first");
            // Local time, matching the local timestamps set in processAuthTokenResponse.
            var utcNow = DateTime.Now;
            if (authorizationValidUntil <= utcNow)
                RefreshToken();
        }

        private HttpWebRequest CreateOAuthLoginRequestWithAuthHeader(string requestPath, string contentType)
        {
            var encClientID = UrlEncode(GetClientID());
            var lifFileContents = UrlEncode(this.lifFileContents);
            // Basic credentials are the base64 of "encodedClientID:encodedLifContents".
            var clientCredentials = encodeBase64(encClientID + ":" + lifFileContents);
            var request = HttpAndRestHelpers.CreateHttpWebRequest(MakeApiUrl("login", requestPath));
            request.ContentType = contentType;
            request.Headers.Add("Authorization", "Basic " + clientCredentials);
            request.Method = "POST";
            return request;
        }

        private RestResponse PerformRequestWithAuthHeader(string requestPath, string requestBody)
        {
            var request = CreateOAuthLoginRequestWithAuthHeader(requestPath, "application/x-www-form-urlencoded;charset=UTF-8");
            try
            {
                var postResult = HttpAndRestHelpers.SendRestfulRequest(request, requestBody);
                // The parsed body comes from SendRestfulRequest; GetResponse supplies the status
                // and headers for RestResponse.
                return new RestResponse((HttpWebResponse)request.GetResponse(), postResult);
            }
            catch (WebException eException)
            {
                // Every WebException becomes an OAuth2Exception carrying the response body, or the
                // exception message when there is no body.
                string responseContents = HttpAndRestHelpers.ReadResponseBody(eException.Response);
                if (responseContents == null)
                    responseContents = eException.Message;
                Trace.WriteLine("response=" + responseContents);
                throw new OAuth2Exception(responseContents, eException);
            }
        }

        private RestResponse PerformOAuth2AuthorizedRestRequest(string servicePath, string requestBody)
        {
            return this.SendAuthorizedRestRequest("POST", "login", servicePath, "application/x-www-form-urlencoded;charset=UTF-8", requestBody, null);
        }

        protected RestResponse SendAuthorizedRestRequest(string method, string service, string servicePath, string contentType, string requestBody, IEnumerable<string[]> requestHeaders)
        {
            // Checked before the request is built so that a due refresh puts the new token into
            // the header.
            EnsureAuthTokenValid();
            var request = CreateAuthorizedRestRequest(method, service, servicePath, contentType);
            if (null != requestHeaders)
            {
                foreach (var eachHeader in requestHeaders)
                {
                    request.Headers.Add(eachHeader[0], eachHeader[1]);
                }
            }

            var restRequestResult = HttpAndRestHelpers.SendRestfulRequest(request, requestBody);

            try
            {
                return new RestResponse((HttpWebResponse)request.GetResponse(), restRequestResult);
            }
            catch (WebException ex)
            {
                // On a 401 the token is refreshed and the request is rebuilt and resent with the
                // same arguments.
                if (HandleLoginExpiredResponses(ex.Response))
                    return SendAuthorizedRestRequest(method, service, servicePath, contentType, requestBody, requestHeaders);
                else
                    throw;
            }
        }

        protected HttpWebRequest CreateAuthorizedRestRequest(string method, string service, string servicePath, string contentType)
        {
            if (string.IsNullOrEmpty(authorizationToken))
            {
                throw new OAuth2Exception("Access-token is empty. Need to Login");
            }
            var request = HttpAndRestHelpers.CreateHttpWebRequest(MakeApiUrl(service, servicePath));
            // The token goes in the x-epost-access-token header, not in Authorization.
            request.Headers.Add("x-epost-access-token", authorizationToken);
            request.Method = method;
            request.ContentType = contentType;
            return request;
        }

        protected static string[] SplitScopes(string scopes)
        {
            // Example: "a, b,c" becomes "a,b,c", then "a+b+c", then [a, b, c].
            return scopes.Replace(" ", "").Replace(",", "+").Split('+');
        }

        #region url encode
        protected static string UrlEncode(string str)
        {
            return encodeWWWFormUrlrfc6749AppendixB(str);
        }

        /// <summary>
        /// HttpUtility.UrlEncode writes spaces as '+', as form encoding expects.
        /// </summary>
        protected static string encodeWWWFormUrlrfc6749AppendixB(string str)
        {
            return System.Web.HttpUtility.UrlEncode(str);
        }
        #endregion


    }
};
