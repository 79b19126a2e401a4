/*
 * Wraps a payment provider's REST API: each public request method makes one call and maps the JSON
 * reply onto a response class from the sibling namespaces. The HTTP verb, path template, content
 * type, log level and whether a bearer token is needed are given only in each method's
 * APIClientRequest attribute. The method body adds path and query parameters and, for writes, the
 * serialized payload. Init sets the base URL, credentials and push URL from the settings. The
 * access token is the shared state: AddAuthToRequest calls Authenticate while the token is empty
 * and otherwise reuses it, and ReplacePathParameters fills in the API version.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Runtime.CompilerServices;
using mimevel.apiclient.secupay.oauth.token.post;
using mimevel.apiclient.secupay.payment.@get;
using mimevel.apiclient.secupay.payment.cancel.post;
using mimevel.apiclient.secupay.payment.contract.clone.post;
using mimevel.apiclient.secupay.payment.contract.@get;
using mimevel.apiclient.secupay.payment.contracts.@get;
using mimevel.apiclient.secupay.payment.customer.put;
using mimevel.apiclient.secupay.payment.customer.post;
using mimevel.apiclient.secupay.payment.customers.@get;
using mimevel.apiclient.secupay.payment.container.put;
using mimevel.apiclient.secupay.payment.container.post;
using mimevel.apiclient.secupay.payment.containers.@get;
using mimevel.apiclient.secupay.payment.post;
using mimevel.apiclient.secupay.payments.@get;
using mimevel.apiclient.secupay.payment.customer.@get;
using mimevel.common;
using mimevel.interfaces;
using P = mimevel.apiclient.secupay.payment;
using Cu = mimevel.apiclient.secupay.payment.customer;
using Co = mimevel.apiclient.secupay.payment.container;
using Cs = mimevel.apiclient.secupay.payment.contract;
using Mv2 = mimevel.apiclient.secupay;

namespace mimevel.apiclient.secupay
{
    /// <summary>
    /// Reading calls log only on errors, while create, update, clone, cancel and delete calls log
    /// every request, as their attributes state. Every request method is marked NoInlining, which
    /// keeps it as its own frame on the call stack instead of letting the runtime merge it into its
    /// caller.
    /// </summary>
    public class SecuPayClient : APIClient, IAPIClient
    {
        /// <summary>
        /// InterfaceName returns this value, so it is the name the client reports and the one used
        /// in the authentication error message.
        /// </summary>
        public const string INTERFACE_NAME = "secupay";

        /// <summary>
        /// Key in the settings dictionary given to Init; its value goes through MakeBool and
        /// decides between the testing host and the live host as the base URL.
        /// </summary>
        public const string SETTING_USE_TEST_SYSTEM = "useTestSystem";

        /// <summary>
        /// Keys for the OAuth client credentials; Init copies their values into clientId and
        /// clientSecret, and IsAvailable needs both of them to be non-empty.
        /// </summary>
        public const string SETTING_CLIENT_ID = "client_id";

        public const string SETTING_CLIENT_SECRET = "client_secret";

        public const string SETTING_SUCCESS_URL = "successURL";

        public const string SETTING_ERROR_URL = "errorURL";

        public const string SETTING_COMPANY = "company";

        public const string SETTING_PAYMENT_TYPE = "paymentType";

        /// <summary>
        /// Init copies this key's value into paymentPushURL, which the PaymetPushURL property
        /// exposes.
        /// </summary>
        public const string SETTING_PAYMENT_PUSH_URL = "paymentPushURL";

        public const string SETTING_BANKCONTAINERFIELDID = "bankContainerFieldID";

        public const string SETTING_CUSTOMER_SECUPAY_FIELDID = "customerSecupayFieldID";

        public const string SETTING_PRODUCT_SECUPAY_FIELDID = "produktSecupayFieldID";

        public const string SETTING_PRODUCT_SECUPAY_CONTRACT_FIELDID = "produktSecupayContractFieldID";

        public const string SETTING_ADDITIONAL_SECUPAY_CUSTOMER_PREFIXES = "additionalSecupayCustomerPrefixes";

        public const string PAYMENTMETHOD_DIRECTDEBIT = "Secupaydebits";

        public const string PAYMENTMETHOD_PREPAY = "Secupayprepays";

        protected const string DEFAULT_ENCODING = "UTF-8";

        /// <summary>
        /// ReplacePathParameters puts this in place of every {version} placeholder, so each api
        /// path becomes api/v2/...
        /// </summary>
        protected const string API_VERSION = "v2";

        /// <summary>
        /// Set only in Init. It stays false when the settings have no test-system key, and false
        /// selects the live base URL.
        /// </summary>
        protected bool useTestSystem;
        protected string? clientId;
        protected string? clientSecret;
        /// <summary>
        /// Bearer token from the last Authenticate call. It is null until that call, and
        /// AddAuthToRequest calls Authenticate only while the token is empty.
        /// </summary>
        protected string? authToken;
        protected string? paymentPushURL;
        /// <summary>
        /// Holds the subType argument passed to Init.
        /// </summary>
        protected string? subType = null;

        public override string InterfaceName
        {
            get { return INTERFACE_NAME; }
        }

        /// <summary>
        /// Passes the settings and partner name straight to the base class; the fields of this
        /// class are filled by the Init override, not here.
        /// </summary>
        public SecuPayClient(Dictionary<string, object> settings, string partnerName) : base(settings, partnerName) { }

        ////////////////////////////////////////////////////////////////////////////////////////////////
        // Properties
        ////////////////////////////////////////////////////////////////////////////////////////////////

        public string? PaymetPushURL {
            // Null unless Init found the push URL key in the settings.
            get {
                return paymentPushURL;
            }
        }

        public bool UsesTestSystem {
            get {
                return useTestSystem;
            }
        }

        ////////////////////////////////////////////////////////////////////////////////////////////////
        // Anfragen an die API
        ////////////////////////////////////////////////////////////////////////////////////////////////



        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("POST", "/oauth/token", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = false)]
        public oauth.token.post.Response Authenticate()
        {
            // Builds a client_credentials grant whose body carries the real id and secret.
            oauth.token.post.Request payload = new oauth.token.post.Request("client_credentials", clientId, clientSecret);
            // The string argument is made from a second request whose secret is replaced by a
            // mask, so that text never holds the secret. The attribute marks this call as needing
            // no auth, because this is the call that obtains the token.
            oauth.token.post.Response resp = APIClientRequest.Get(this)
                .FetchJsonObject<oauth.token.post.Response>(this.SerializeObjectToJson(payload), this.SerializeObjectToJsonString(new oauth.token.post.Request("client_credentials", clientId, "xxxxxxxx")));

            // AddAuthToRequest reuses the cached value for all later authenticated calls until
            // Authenticate runs again.
            authToken = resp.access_token;

            // An empty token raises APIClientException instead of returning. authToken has already
            // been overwritten with that empty value, so the next authenticated request tries
            // Authenticate again.
            if (authToken.IsEmpty()) {
                throw new APIClientException($"Could not authenticate for the {InterfaceName} service");
            }

            return resp;
        }

        /// <summary>
        /// Convenience overload. -1 fails both the count and offset checks for a value above zero,
        /// so neither parameter is sent, and the three string filters are passed as null.
        /// </summary>
        public payment.customers.@get.Response GetCustomers()
        {
            return GetCustomers(-1, -1, null, null, null);
        }

        /// <summary>
        /// Each filter is added only when set. Count and offset are sent only when above zero, so 0
        /// or a negative value leaves them out. Fields, q and sort are sent only when non-empty.
        /// Example: count 50, offset 100, sort null adds only count=50 and offset=100. The other
        /// list methods repeat this pattern.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("GET", "api/{version}/Payment/Customers", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public payment.customers.@get.Response GetCustomers(int count, int offset, string? fields, string? query, string? sort)
        {
            APIClientRequest cr = APIClientRequest.Get(this);

            if (count > 0) {
                cr.AddQueryParam("count", count, false);
            }

            if (offset > 0) {
                cr.AddQueryParam("offset", offset, false);
            }

            if (fields.IsNotEmpty()) {
                cr.AddQueryParam("fields", fields, false);
            }

            if (query.IsNotEmpty()) {
                cr.AddQueryParam("q", query, false);
            }

            if (sort.IsNotEmpty()) {
                cr.AddQueryParam("sort", sort, false);
            }

            return cr.FetchJsonObject<payment.customers.@get.Response>();
        }

        /// <summary>
        /// customerId fills the {customerId} segment of the path template.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("GET", "api/{version}/Payment/Customers/{customerId}", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public payment.customer.@get.Response GetCustomer(string customerId) {
            APIClientRequest cr = APIClientRequest.Get(this);

            cr.AddPathParam("customerId", customerId);

            return cr.FetchJsonObject<payment.customer.@get.Response>();
        }

        /// <summary>
        /// Serializes the payload twice, once as the JSON body and once as a string, and passes
        /// relation on to the request. The update, clone and create-payment methods follow the same
        /// pattern.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("POST", "api/{version}/Payment/Customers", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public payment.customer.post.Response CreateCustomer(object relation, payment.customer.post.Request payload)
        {
            return APIClientRequest.Get(this, relation)
                .FetchJsonObject<payment.customer.post.Response>(this.SerializeObjectToJson(payload), this.SerializeObjectToJsonString(payload));
        }

        /// <summary>
        /// Same as CreateCustomer, with the customer id also filled into the path.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("PUT", "api/{version}/Payment/Customers/{customerId}", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public payment.customer.put.Response UpdateCustomer(object relation, string customerId, payment.customer.put.Request payload)
        {
            APIClientRequest cr = APIClientRequest.Get(this, relation);

            cr.AddPathParam("customerId", customerId);

            return cr.FetchJsonObject<payment.customer.put.Response>(this.SerializeObjectToJson(payload), this.SerializeObjectToJsonString(payload));
        }

        /// <summary>
        /// Sends DELETE for the given customer id and reads the reply as an array of customer
        /// records.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("DELETE", "api/{version}/Payment/Customers/{customerId}", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public payment.customer.@get.Response[] DeleteCustomer(object relation, string customerId)
        {
            APIClientRequest cr = APIClientRequest.Get(this);

            cr.AddPathParam("customerId", customerId);

            return cr.FetchJsonObject<payment.customer.@get.Response[]>();
        }


        /// <summary>
        /// Lists containers with the same optional count, offset, fields, q and sort filters as
        /// GetCustomers.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("GET", "api/{version}/Payment/Containers", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public payment.containers.@get.Response GetContainers(int count, int offset, string? fields, string? query, string? sort)
        {
            APIClientRequest cr = APIClientRequest.Get(this);

            if (count > 0) {
                cr.AddQueryParam("count", count, false);
            }

            if (offset > 0) {
                cr.AddQueryParam("offset", offset, false);
            }

            if (fields.IsNotEmpty()) {
                cr.AddQueryParam("fields", fields, false);
            }

            if (query.IsNotEmpty()) {
                cr.AddQueryParam("q", query, false);
            }

            if (sort.IsNotEmpty()) {
                cr.AddQueryParam("sort", sort, false);
            }

            return cr.FetchJsonObject<payment.containers.@get.Response>();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("GET", "api/{version}/Payment/Containers/{containerId}", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public payment.container.@get.Response GetContainer(string containerId) {
            APIClientRequest cr = APIClientRequest.Get(this);

            cr.AddPathParam("containerId", containerId);
            
            return cr.FetchJsonObject<payment.container.@get.Response>();
        }

        /// <summary>
        /// The request carries a customer id, a type and a private bank account, and the reply is a
        /// full container record.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("POST", "api/{version}/Payment/Containers", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public payment.container.post.Response CreateContainer(object relation, payment.container.post.Request payload)
        {
            return APIClientRequest.Get(this, relation)
                .FetchJsonObject<payment.container.post.Response>(this.SerializeObjectToJson(payload), this.SerializeObjectToJsonString(payload));
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("PUT", "api/{version}/Payment/Containers/{containerId}", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public payment.container.put.Response UpdateContainer(object relation, string containerId, payment.container.put.Request payload)
        {
            APIClientRequest cr = APIClientRequest.Get(this, relation);

            cr.AddPathParam("containerId", containerId);

            return cr.FetchJsonObject<payment.container.put.Response>(this.SerializeObjectToJson(payload), this.SerializeObjectToJsonString(payload));
        }

        /// <summary>
        /// Container counterpart of DeleteCustomer: a DELETE by id, with the reply read as an array
        /// of container records.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("DELETE", "api/{version}/Payment/Containers/{containerId}", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public payment.container.@get.Response[] DeleteContainer(object relation, string containerId)
        {
            APIClientRequest cr = APIClientRequest.Get(this);

            cr.AddPathParam("containerId", containerId);

            return cr.FetchJsonObject<payment.container.@get.Response[]>();
        }


        /// <summary>
        /// Lists contracts with the shared filter scheme.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("GET", "api/{version}/Payment/Contracts", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public payment.contracts.@get.Response GetContracts(int count, int offset, string? fields, string? query, string? sort)
        {
            APIClientRequest cr = APIClientRequest.Get(this);

            if (count > 0) {
                cr.AddQueryParam("count", count, false);
            }

            if (offset > 0) {
                cr.AddQueryParam("offset", offset, false);
            }

            if (fields.IsNotEmpty()) {
                cr.AddQueryParam("fields", fields, false);
            }

            if (query.IsNotEmpty()) {
                cr.AddQueryParam("q", query, false);
            }

            if (sort.IsNotEmpty()) {
                cr.AddQueryParam("sort", sort, false);
            }

            return cr.FetchJsonObject<payment.contracts.@get.Response>();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("GET", "api/{version}/Payment/Contracts/{contractId}", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public payment.contract.@get.Response GetContract(string contractId) {
            APIClientRequest cr = APIClientRequest.Get(this);

            cr.AddPathParam("contractId", contractId);
            
            return cr.FetchJsonObject<payment.contract.@get.Response>();
        }

        /// <summary>
        /// Clones the contract named by contractId. The payload gives the project, bank data,
        /// pay-in flag and push URL, and the reply is a contract record.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("POST", "api/{version}/Payment/Contracts/{contractId}/clone", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public payment.contract.clone.post.Response CloneContract(object relation, string contractId, payment.contract.clone.post.Request payload)
        {
            APIClientRequest cr = APIClientRequest.Get(this, relation);

            cr.AddPathParam("contractId", contractId);

            return cr.FetchJsonObject<payment.contract.clone.post.Response>(this.SerializeObjectToJson(payload), this.SerializeObjectToJsonString(payload));
        }


        /// <summary>
        /// The path segment is whatever paymentMethod.ToString() yields, followed by the payment
        /// id. The overload that takes only an id goes through Transactions instead.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("GET", "api/{version}/Payment/{paymentMethod}/{paymentId}", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public payment.@get.Response GetPayment(PaymentMethod paymentMethod, string paymentId) {
            APIClientRequest cr = APIClientRequest.Get(this);

            cr.AddPathParam("paymentMethod", paymentMethod.ToString());
            cr.AddPathParam("paymentId", paymentId);

            return cr.FetchJsonObject<payment.@get.Response>();
        }

        /// <summary>
        /// Lists payments from Payment/Transactions. GetTransactionPayments sends exactly the same
        /// request and returns the same type.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("GET", "api/{version}/Payment/Transactions", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public payments.@get.Response GetPayments(int count, int offset, string? fields, string? query, string? sort)
        {
            APIClientRequest cr = APIClientRequest.Get(this);

            if (count > 0) {
                cr.AddQueryParam("count", count, false);
            }

            if (offset > 0) {
                cr.AddQueryParam("offset", offset, false);
            }

            if (fields.IsNotEmpty()) {
                cr.AddQueryParam("fields", fields, false);
            }

            if (query.IsNotEmpty()) {
                cr.AddQueryParam("q", query, false);
            }

            if (sort.IsNotEmpty()) {
                cr.AddQueryParam("sort", sort, false);
            }

            return cr.FetchJsonObject<payments.@get.Response>();
        }

        /// <summary>
        /// The payload is declared as the abstract Request, so a concrete subclass such as
        /// PayInRequest or PayOutRequest must be passed. The method's ToString text picks the path
        /// segment.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("POST", "api/{version}/Payment/{paymentMethod}", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public payment.post.Response CreatePayment(object relation, PaymentMethod paymentMethod, payment.post.Request payload)
        {
            APIClientRequest cr = APIClientRequest.Get(this, relation);

            cr.AddPathParam("paymentMethod", paymentMethod.ToString());

            return cr.FetchJsonObject<payment.post.Response>(this.SerializeObjectToJson(payload), this.SerializeObjectToJsonString(payload));
        }

        /// <summary>
        /// With a null payload, the request is made through the FetchJsonObject overload that sends
        /// no body. Otherwise the payload is serialized as the body, like the other writing calls.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("POST", "api/{version}/Payment/{paymentMethod}/{paymentId}/cancel", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public payment.cancel.post.Response CancelPayment(object relation, PaymentMethod paymentMethod, string paymentId, payment.cancel.post.Request? payload)
        {
            APIClientRequest cr = APIClientRequest.Get(this, relation);

            cr.AddPathParam("paymentMethod", paymentMethod.ToString());
            cr.AddPathParam("paymentId", paymentId);

            if (payload == null) {
                return cr.FetchJsonObject<payment.cancel.post.Response>();
            } else {
                return cr.FetchJsonObject<payment.cancel.post.Response>(this.SerializeObjectToJson(payload), this.SerializeObjectToJsonString(payload));
            }
        }

        /// <summary>
        /// Looks a payment up by id alone under Payment/Transactions, so no payment method is
        /// needed.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("GET", "api/{version}/Payment/Transactions/{paymentId}", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public payment.@get.Response GetPayment(string paymentId) {
            APIClientRequest cr = APIClientRequest.Get(this);

            cr.AddPathParam("paymentId", paymentId);

            return cr.FetchJsonObject<payment.@get.Response>();
        }

        /// <summary>
        /// Same path, filters and response type as GetPayments.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("GET", "api/{version}/Payment/Transactions", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public payments.@get.Response GetTransactionPayments(int count, int offset, string? fields, string? query, string? sort)
        {
            APIClientRequest cr = APIClientRequest.Get(this);

            if (count > 0) {
                cr.AddQueryParam("count", count, false);
            }

            if (offset > 0) {
                cr.AddQueryParam("offset", offset, false);
            }

            if (fields.IsNotEmpty()) {
                cr.AddQueryParam("fields", fields, false);
            }

            if (query.IsNotEmpty()) {
                cr.AddQueryParam("q", query, false);
            }

            if (sort.IsNotEmpty()) {
                cr.AddQueryParam("sort", sort, false);
            }

            return cr.FetchJsonObject<payments.@get.Response>();
        }

        /// <summary>
        /// Cancels by payment id alone under the Transactions path. A null payload is handled the
        /// same way as in the method-based overload.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [APIClientRequest("POST", "api/{version}/Payment/Transactions/{paymentId}/cancel", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public payment.cancel.post.Response CancelPayment(object relation, string paymentId, payment.cancel.post.Request? payload)
        {
            APIClientRequest cr = APIClientRequest.Get(this, relation);

            cr.AddPathParam("paymentId", paymentId);

            if (payload == null) {
                return cr.FetchJsonObject<payment.cancel.post.Response>();
            } else {
                return cr.FetchJsonObject<payment.cancel.post.Response>(this.SerializeObjectToJson(payload), this.SerializeObjectToJsonString(payload));
            }
        }


        /// <summary>
        /// Checks only that both credentials are set; it neither contacts the API nor looks at the
        /// token.
        /// </summary>
        public override bool IsAvailable()
        {
            return (clientId.IsNotEmpty() && clientSecret.IsNotEmpty());
        }


        /// <summary>
        /// Authenticates lazily: the first authenticated request, and any request made while the
        /// token is empty, triggers Authenticate before the bearer header is added. If Authenticate
        /// throws, no header is added and the exception propagates out of this method.
        /// </summary>
        public override void AddAuthToRequest(WebRequest request) {
            if (authToken.IsEmpty()) {
                Authenticate();
            }

            AddBearerAuthToRequest(request, authToken);
        }

        /// <summary>
        /// Only {version} is handled here. Example: api/{version}/Payment/Customers becomes
        /// api/v2/Payment/Customers, while {customerId} and other placeholders are left as they
        /// are.
        /// </summary>
        public override string ReplacePathParameters(string basePath)
        {
            basePath = basePath.Replace("{version}", API_VERSION);

            return basePath;
        }

        protected override void Init(Dictionary<string, object> settings, string subType)
        {
            // Base initialisation runs before this class reads its own keys.
            base.Init(settings, subType);

            object? setting;

            if (settings.TryGetValue(SETTING_USE_TEST_SYSTEM, out setting)) {
                useTestSystem = setting.MakeBool();
            }

            // The testing host is chosen only when the flag is true; a missing key or false gives
            // the live host.
            if (useTestSystem) {
                // Testbetrieb
                baseUrl = "https://connect-testing.secupay-ag.de/";
            } else {
                // Normal-Betrieb
                baseUrl = "https://connect.secucard.com/";
            }

            // Absent keys leave the credentials at their previous value, which is null on a new
            // client.
            if (settings.TryGetValue(SETTING_CLIENT_ID, out setting)) {
                clientId = setting.MakeText();
            }

            if (settings.TryGetValue(SETTING_CLIENT_SECRET, out setting)) {
                clientSecret = setting.MakeText();
            }

            if (settings.TryGetValue(SETTING_PAYMENT_PUSH_URL, out setting)) {
                paymentPushURL = setting.MakeText();
            }

            this.subType = subType;
        }

    }
}
