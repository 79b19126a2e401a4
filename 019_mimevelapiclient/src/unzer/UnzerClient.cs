/*
 * Wraps a remote payment REST API as an APIClient subclass. Each endpoint method carries an
 * APIClientRequest attribute naming the HTTP verb, a path template starting with "{version}", the
 * content type and a log level. The method gets a request from APIClientRequest.Get(this), fills
 * path or query parameters, and parses the JSON reply into one of the response types aliased
 * above. Init reads the keys and flags from the settings dictionary, and IsAvailable needs both
 * keys and the sub type before the client counts as usable. For each request, AddAuthToRequest
 * chooses the public or the private key and ReplacePathParameters fills in the version. The
 * webhook section turns the raw webhook endpoints into clWebhookInformation objects and keeps a
 * static catalogue of event names shared by all instances.
 */
using System;
using System.Collections.Generic;
using System.Net;
using mimevel.common;
using AuthorizeGetJSONResponse = mimevel.apiclient.unzer.payment.authorize.get.Response;
using AuthorizePostJSONResponse = mimevel.apiclient.unzer.payment.authorize.post.Response;
using AuthorizeCancelPostJSONResponse = mimevel.apiclient.unzer.payment.authorize.cancel.post.Response;
using AuthorizeCancelPostJSONRequest = mimevel.apiclient.unzer.payment.authorize.cancel.post.Request;
using AuthorizeCancelGetJSONResponse = mimevel.apiclient.unzer.payment.authorize.cancel.get.Response;
using CancelPostJSONResponse = mimevel.apiclient.unzer.payment.charge.cancel.post.Response;
using CancelPostJSONRequest = mimevel.apiclient.unzer.payment.charge.cancel.post.Request;
using CancelGetJSONResponse = mimevel.apiclient.unzer.payment.charge.cancel.get.Response;
using ChargeGetJSONResponse = mimevel.apiclient.unzer.payment.charge.get.Response;
using ChargePostJSONResponse = mimevel.apiclient.unzer.payment.charge.post.Response;
using ChargePostJSONRequest = mimevel.apiclient.unzer.payment.charge.post.Request;
using CardPostJSONResponse = mimevel.apiclient.unzer.types.card.post.Response;
using CardPostJSONRequest = mimevel.apiclient.unzer.types.card.post.Request;
using CardGetJSONResponse = mimevel.apiclient.unzer.types.card.get.Response;
using SofortPostJSONResponse = mimevel.apiclient.unzer.types.sofort.post.Response;
using SofortGetJSONResponse = mimevel.apiclient.unzer.types.sofort.get.Response;
using PayPalPostJSONResponse = mimevel.apiclient.unzer.types.paypal.post.Response;
using PayPalPostJSONRequest = mimevel.apiclient.unzer.types.paypal.post.Request;
using PayPalGetJSONResponse = mimevel.apiclient.unzer.types.paypal.get.Response;
using CustomerJSONResponse = mimevel.apiclient.unzer.customers.get.Response;
using PostJSONResponse = mimevel.apiclient.unzer.customers.post.Response;
using PostJSONRequest = mimevel.apiclient.unzer.customers.post.Request;
using PutJSONResponse = mimevel.apiclient.unzer.customers.put.Response;
using PutJSONRequest = mimevel.apiclient.unzer.customers.put.Request;
using PaymentJSONResponse = mimevel.apiclient.unzer.payment.@get.Response;
using WebhookGetJSONResponse = mimevel.apiclient.unzer.webhook.get.Response;
using WebhookPostJSONresponse = mimevel.apiclient.unzer.webhook.post.Response;
using WebhookPostJSonRequest = mimevel.apiclient.unzer.webhook.post.Request;
using WebhookPutJSONResponse = mimevel.apiclient.unzer.webhook.put.Response;
using WebhookPutJSONRequest = mimevel.apiclient.unzer.webhook.put.Request;
using WebhookBundleResponse = mimevel.apiclient.unzer.webhooks.get.Response;
using DeleteJSONResponse = mimevel.apiclient.unzer.webhook.delete.Response;
using DeleteBundleResponse = mimevel.apiclient.unzer.webhooks.delete.Response;


namespace mimevel.apiclient.unzer
{
    // see https://docs.unzer.com/reference/api-reference/

    public class UnzerClient : APIClient, mimevel.interfaces.IAPIClient, mimevel.interfaces.IAPIClientWebhookConfigurator
    {
        /// <summary>
        /// Value returned by the InterfaceName override.
        /// </summary>
        public const string INTERFACE_NAME = "Unzer";

        /// <summary>
        /// Settings key read in Init; its value is converted with mdCommonTypes.MakeBool and stored
        /// in useTestSystem.
        /// </summary>
        public const string SETTING_USE_TESTSYSTEM = "useTestSystem";

        // those are mandatory
        public const string SETTING_PUBLIC_KEY = "publicKey";

        /// <summary>
        /// Settings key for the secret that signs most requests in AddAuthToRequest; if this key or
        /// the public key is missing from the settings, IsAvailable reports false.
        /// </summary>
        public const string SETTING_PRIVATE_KEY = "privateKey";
        /// <summary>
        /// Callback parameter names, matching the event, paymentId and publicKey query keys in the
        /// URL pattern described at RegisterWebhook; CALLBACK_KEY_PAYMENTID is also reused as the
        /// "{paymentId}" path placeholder name in the payment endpoints.
        /// </summary>
        public const string CALLBACK_KEY_EVENT = "event";
        public const string CALLBACK_KEY_PUBLICKEY = "publicKey";
        public const string CALLBACK_KEY_RETRIEVEURL = "retrieveUrl";
        public const string CALLBACK_KEY_PAYMENTID = "paymentId";
        /// <summary>
        /// Event categories; ListWebhookTypes uses each one both as a key on its own and as the
        /// prefix of "category.action" keys such as "charge.failed".
        /// </summary>
        public const string CALLBACK_TYPE_AUTHORIZE = "authorize";
        public const string CALLBACK_TYPE_CHARGE = "charge";
        public const string CALLBACK_TYPE_CHARGEBACK = "chargeback";
        public const string CALLBACK_TYPE_CUSTOMER = "customer";
        public const string CALLBACK_TYPE_PAYMENT = "payment";
        public const string CALLBACK_TYPE_SHIPMENT = "shipment";
        public const string CALLBACK_TYPE_PAYOUT = "payout";
        public const string CALLBACK_TYPE_TYPES = "types";
        /// <summary>
        /// Action suffixes of event names; ListWebhookTypes writes its suffixes as literals with
        /// the same text, for example ".succeeded", rather than using these constants.
        /// </summary>
        public const string CALLBACK_ACTION_CANCELED = "canceled";
        public const string CALLBACK_ACTION_CREATED = "created";
        public const string CALLBACK_ACTION_CHARGE_BACK = "chargeback"; 
        public const string CALLBACK_ACTION_COMPLETED = "completed";
        public const string CALLBACK_ACTION_DELETED = "deleted";
        public const string CALLBACK_ACTION_FAILED = "failed";
        public const string CALLBACK_ACTION_PARTLY = "partly";
        public const string CALLBACK_ACTION_PAYMENT_REVIEW = "payment_review";
        public const string CALLBACK_ACTION_PENDING = "pending";
        public const string CALLBACK_ACTION_SUCCEEDED = "succeeded";
        public const string CALLBACK_ACTION_UPDATED = "updated";

        /// <summary>
        /// ReplacePathParameters puts this in place of "{version}" in every attribute path, so
        /// "{version}/payments/charges" becomes "v1/payments/charges"; the customer test in
        /// AddAuthToRequest matches the literal "v1/customers/", so the two must change together.
        /// </summary>
        protected const string API_VERSION = "v1";
        /// <summary>
        /// Set in Init only when the settings contain the key; otherwise it keeps its default of
        /// false.
        /// </summary>
        protected bool useTestSystem;
        /// <summary>
        /// Both keys are loaded in Init; publicKey signs the POSTs that match the rule in
        /// AddAuthToRequest, and privateKey signs every other request.
        /// </summary>
        protected string publicKey;
        protected string privateKey;
        /// <summary>
        /// Taken from the subType argument of Init; in this class it is read only by IsAvailable.
        /// </summary>
        protected string subType;

        /// <summary>
        /// Static, so a single catalogue is shared by every instance; it stays null until the first
        /// ListWebhookTypes call. Keys are event names, and each value maps a language code ("en")
        /// to a description.
        /// </summary>
        private static Dictionary<string, Dictionary<string, string>> types = null;

        /// <summary>
        /// The body is empty; settings are read in the Init override, not here.
        /// </summary>
        public UnzerClient(Dictionary<string, object> settings, string partnerName) : base(settings, partnerName)
        {
        }

        /// <summary>
        /// Fixed name for this client, taken from INTERFACE_NAME.
        /// </summary>
        public override string InterfaceName
        {
            get { return INTERFACE_NAME; }
        }

        /// <summary>
        /// Reads the key pair resource; the attribute sets logging to errors only.
        /// </summary>
        [APIClientRequest("GET", "{version}/keypair", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public mimevel.apiclient.unzer.keypair.get.Response GetKeyPair()
        {
            // A call to FetchJsonObject without arguments sends no body and parses the reply into
            // the requested type.
            return APIClientRequest.Get(this)
                .FetchJsonObject<mimevel.apiclient.unzer.keypair.get.Response>();
        }

        /// <summary>
        /// Same pattern as GetKeyPair, but for the "keypair/types" resource.
        /// </summary>
        [APIClientRequest("GET", "{version}/keypair/types", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public mimevel.apiclient.unzer.keypair.types.get.Response GetDetails()
        {
            return APIClientRequest.Get(this)
                .FetchJsonObject<mimevel.apiclient.unzer.keypair.types.get.Response>();
        }


        /// <summary>
        /// Requires public key, private key and sub type all to be non-empty; a missing settings
        /// key leaves its field null and makes this false.
        /// </summary>
        public override bool IsAvailable()
        {
            return mdCommonTools.IsNotEmpty(publicKey) && mdCommonTools.IsNotEmpty(privateKey) && mdCommonTools.IsNotEmpty(subType);
        }

        /// <summary>
        /// Picks the HTTP basic auth secret for each request by inspecting the absolute path and
        /// verb of the request that is already built.
        /// </summary>
        public override void AddAuthToRequest(WebRequest request)
        {
            // Starts from the private key, which stays in use unless the test below matches.
            string secret = privateKey;
            // backdoor: POST-Calls to "types" must be done with publicKey.
            // After that, private key rules again
            // customers with POST must also use public key
            string url = request.RequestUri.AbsolutePath;
            // The path and the upper-cased verb are checked together. Example: a POST to
            // "/v1/types/card" contains "/types/" and switches to the public key, while a PUT to
            // "/v1/types/card/abc" or a GET to "/v1/customers/abc" keeps the private key.
            if ((url.Contains("/types/") && request.Method.ToUpper().Equals("POST")) || 
                (url.Contains("v1/customers/") && request.Method.ToUpper().Equals("POST")))
            {
                secret = publicKey;
            }

            // AddBasicAuthToRequest is inherited from the base class; the chosen key is the only
            // credential passed to it.
            AddBasicAuthToRequest(request, secret);
        }

        /// <summary>
        /// Only "{version}" is replaced here; other placeholders such as "{paymentId}" are not
        /// touched by this method.
        /// </summary>
        public override string ReplacePathParameters(string basePath)
        {
            // Example: "{version}/webhooks/{eventId}" becomes "v1/webhooks/{eventId}".
            basePath = basePath.Replace("{version}", API_VERSION);
            return basePath;
        }

        #region Webhooks

        /// <summary>
        /// Builds the static catalogue on the first call and returns that same dictionary object on
        /// every later call, so a caller that edits the result changes it for all instances.
        /// </summary>
        public Dictionary<string, Dictionary<string, string>> ListWebhookTypes()
        {
            if (types == null)
            {
                // Dictionary.Add throws on a duplicate key, so every event name added below must
                // be unique.
                types = new Dictionary<string, Dictionary<string, string>>();
                // "all" is the only top-level key not built from a CALLBACK_TYPE constant.
                types.Add("all", new Dictionary<string, string>
                {
                    {"en", "Triggers a notification for all events."}
                });
                types.Add(CALLBACK_TYPE_AUTHORIZE, new Dictionary<string, string>
                {
                    {"en", "Triggers a notification for all authorization related events."}
                });
                // Composite keys join a category and an action with a dot, here giving
                // "authorize.succeeded".
                types.Add(CALLBACK_TYPE_AUTHORIZE + ".succeeded", new Dictionary<string, string>
                {
                    {"en", "Triggers a notification for successful authorization creation events only."}
                });
                types.Add(CALLBACK_TYPE_AUTHORIZE + ".failed", new Dictionary<string, string>
                {
                    {"en", "Triggers a notification for failed authorization events only."}
                });
                types.Add(CALLBACK_TYPE_AUTHORIZE + ".pending", new Dictionary<string, string>
                {
                    {
                        "en",
                        "Triggers a notification for pending authorization events only.\nFor example, an authorization, that needs the customers' payment confirmation."
                    }
                });
                types.Add(CALLBACK_TYPE_AUTHORIZE + ".canceled", new Dictionary<string, string>
                {
                    {"en", "Triggers a notification for canceled authorization events only."}
                });
                // The charge entries mirror the authorize ones: the bare category plus succeeded,
                // failed, pending and canceled.
                types.Add(CALLBACK_TYPE_CHARGE, new Dictionary<string, string>
                {
                    {"en", "Triggers a notification for all charge related events."}
                });
                types.Add(CALLBACK_TYPE_CHARGE + ".succeeded", new Dictionary<string, string>
                {
                    {"en", "Triggers a notification for successful charge events only."}
                });
                types.Add(CALLBACK_TYPE_CHARGE + ".failed", new Dictionary<string, string>
                {
                    {"en", "Triggers a notification for failed charge events only."}
                });
                types.Add(CALLBACK_TYPE_CHARGE + ".pending", new Dictionary<string, string>
                {
                    {"en", "Triggers a notification for pending charge events only."}
                });
                types.Add(CALLBACK_TYPE_CHARGE + ".canceled", new Dictionary<string, string>
                {
                    {"en", "Triggers a notification for canceled charge events only."}
                });
                // chargeback is a top-level key with no action variants; "payment.chargeback",
                // added further down, is a separate key.
                types.Add(CALLBACK_TYPE_CHARGEBACK, new Dictionary<string, string>
                {
                    {"en", "Triggers a notification for chargeback events only."}
                });
                // "types" matches the path segment that the card and other payment type creation
                // endpoints post to.
                types.Add(CALLBACK_TYPE_TYPES, new Dictionary<string, string>
                {
                    {"en", "Triggers a notification for all payment resource creation events."}
                });
                // Customer actions are created, deleted and updated, unlike the result-style
                // actions used for authorize and charge.
                types.Add(CALLBACK_TYPE_CUSTOMER, new Dictionary<string, string>
                {
                    {"en", "Triggers a notification for all customer resource related events."}
                });
                types.Add(CALLBACK_TYPE_CUSTOMER + ".created", new Dictionary<string, string>
                {
                    {"en", "Triggers a notification for successful customer creation events only."}
                });
                types.Add(CALLBACK_TYPE_CUSTOMER + ".deleted", new Dictionary<string, string>
                {
                    {"en", "Triggers a notification for successful customer deletion events only."}
                });
                types.Add(CALLBACK_TYPE_CUSTOMER + ".updated", new Dictionary<string, string>
                {
                    {"en", "Triggers a notification for successful customer update events only."}
                });
                // The payment actions name a state of the payment rather than the outcome of one
                // operation, for example "payment.partly" for a partly charged payment.
                types.Add(CALLBACK_TYPE_PAYMENT, new Dictionary<string, string>
                {
                    {"en", "Triggers a notification for all payment related events."}
                });
                types.Add(CALLBACK_TYPE_PAYMENT + ".pending", new Dictionary<string, string>
                {
                    {"en", "Triggers a notification when a payment is in pending state."}
                });
                types.Add(CALLBACK_TYPE_PAYMENT + ".completed", new Dictionary<string, string>
                {
                    {"en", "Triggers a notification when a payment is in completed state."}
                });
                types.Add(CALLBACK_TYPE_PAYMENT + ".canceled", new Dictionary<string, string>
                {
                    {"en", "Triggers a notification when a payment is in canceled state."}
                });
                types.Add(CALLBACK_TYPE_PAYMENT + ".partly", new Dictionary<string, string>
                {
                    {"en", "Triggers a notification when a payment is in partly charged state."}
                });
                types.Add(CALLBACK_TYPE_PAYMENT + ".payment_review", new Dictionary<string, string>
                {
                    {"en", "Triggers a notification when a payment is in payment review state."}
                });
                types.Add(CALLBACK_TYPE_PAYMENT + ".chargeback", new Dictionary<string, string>
                {
                    {"en", "Triggers a notification when a payment is in chargeback state."}
                });
                // shipment has no action variants.
                types.Add(CALLBACK_TYPE_SHIPMENT, new Dictionary<string, string>
                {
                    {"en", "Triggers a notification when a shipment is called."}
                });
                // payout has only succeeded and failed variants, with no pending or canceled.
                types.Add(CALLBACK_TYPE_PAYOUT, new Dictionary<string, string>
                {
                    {"en", "Triggers a notification for all payout related events."}
                });
                types.Add(CALLBACK_TYPE_PAYOUT + ".succeeded", new Dictionary<string, string>
                {
                    {"en", "Triggers a notification for successful payout events only."}
                });
                types.Add(CALLBACK_TYPE_PAYOUT + ".failed", new Dictionary<string, string>
                {
                    {"en", "Triggers a notification for failed payout events only."}
                });
            }

            // Returns the shared instance, not a copy.
            return types;
        }

        /// <summary>
        /// Converts the raw webhook list into clWebhookInformation objects that carry id, event
        /// name and URL, in the order the response lists them.
        /// </summary>
        public clWebhookInformation[] ListRegisteredWebhooks()
        {
            // Each call makes one GET and nothing is cached, so every call sees the server's
            // current list.
            WebhookBundleResponse response = GetWebhooks();
            // The list collects the converted hooks before they are returned as an array.
            List<clWebhookInformation> webhooks = new List<clWebhookInformation>();
            // If the response's events collection is null, foreach throws; an empty collection
            // gives an empty array.
            foreach (WebhookGetJSONResponse hook in response.events)
            {
                // The reply field is written "@event" because event is a C# keyword.
                webhooks.Add(new clWebhookInformation(hook.id, hook.@event, hook.url));
            }

            // The caller gets a new array on each call.
            return webhooks.ToArray();
        }

        /// <summary>
        /// Returns information of all registered webhooks
        /// </summary>
        /// <returns></returns>
        [APIClientRequest("GET", "{version}/webhooks", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public WebhookBundleResponse GetWebhooks()
        {
            // GET on the webhook collection, logged only on errors.
            return APIClientRequest.Get(this)
                .FetchJsonObject<WebhookBundleResponse>();
        }

        /// <summary>
        /// Fetches a single webhook by id and wraps it the same way ListRegisteredWebhooks wraps
        /// each entry.
        /// </summary>
        public clWebhookInformation GetWebhook(string webhookId)
        {
            // The webhookId becomes the "{eventId}" path value in GetWebhookDetails.
            WebhookGetJSONResponse webhook = GetWebhookDetails(webhookId);
            return new clWebhookInformation(webhook.id, webhook.@event, webhook.url);
        }

        /// <summary>
        /// Returns details of specific webhook
        /// </summary>
        /// <param name="eventId"></param>
        /// <returns></returns>
        [APIClientRequest("GET", "{version}/webhooks/{eventId}", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public WebhookGetJSONResponse GetWebhookDetails(string eventId)
        {
            // Builds the request for the path in the attribute above.
            var request = APIClientRequest.Get(this);
            // The id fills the "{eventId}" placeholder of the attribute path.
            request.AddPathParam("eventId", eventId);
            return request.FetchJsonObject<WebhookGetJSONResponse>();
        }

        /// <summary>
        /// looks for a webhook of a specific type and returns the webhook information if exists. null otherwise
        /// </summary>
        /// <param name="webhookType"></param>
        /// <returns></returns>
        public clWebhookInformation GetWebhookByWebhookType(object webhookType)
        {
            // A linear scan over a freshly fetched list, costing one GET per call; if several
            // hooks share the event name, the first one listed is returned.
            foreach (clWebhookInformation webhook in ListRegisteredWebhooks())
            {
                // MakeText turns WebhookType into a string, and string.Equals(object) is true only
                // when webhookType is a string with the same case-sensitive text; an argument of
                // any other type never matches.
                if (mdCommonTypes.MakeText(webhook.WebhookType).Equals(webhookType))
                {
                    return webhook;
                }
            }

            // null means no registered webhook has that event name.
            return null;
        }

        /// <summary>
        /// will create a webhook. The URL the webhook is created with, SHOULD look like this:
        /// callback.example/alias?event={$event}&amp;paymentId={$paymentId}&amp;publicKey={$publicKey}
        /// </summary>
        /// <param name="webhook"></param>
        /// <returns></returns>
        public clWebhookInformation RegisterWebhook(clWebhookInformation webhook)
        {
            // Only URL and event name are copied into the request; the Id of the passed object is
            // not sent.
            WebhookPostJSonRequest request = new WebhookPostJSonRequest();
            request.url = webhook.WebhookUrl;
            request.@event = webhook.WebhookType;

            // The create response is not read, so the object returned below is the input unchanged
            // and does not receive an id assigned by the server.
            CreateWebHook(request);

            return webhook;
        }

        /// <summary>
        /// Creates a new webhook
        /// </summary>
        /// <param name="payload"></param>
        /// <returns></returns>
        [APIClientRequest("POST", "{version}/webhooks", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public WebhookPostJSONresponse CreateWebHook(WebhookPostJSonRequest payload)
        {
            // The payload is serialized twice: as JSON bytes for the body and as a JSON string
            // passed next to them.
            var request = APIClientRequest.Get(this);
            return request.FetchJsonObject<WebhookPostJSONresponse>(
                SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        }


        /// <summary>
        /// Sends event name and URL under the webhook's Id and returns the input object; nothing
        /// from the PUT response is copied back.
        /// </summary>
        public clWebhookInformation UpdateWebhook(clWebhookInformation oWebhook)
        {
            WebhookPutJSONRequest jsonRequest = new WebhookPutJSONRequest();
            jsonRequest.@event = oWebhook.WebhookType;
            jsonRequest.url = oWebhook.WebhookUrl;
            // oWebhook.Id becomes the "{eventId}" path value, so it must hold the id the server
            // knows the hook by.
            UpdateWebHook(oWebhook.Id, jsonRequest);
            return oWebhook;
        }

        /// <summary>
        /// Updates a specific webhook
        /// </summary>
        /// <param name="eventId"></param>
        /// <param name="payload"></param>
        /// <returns></returns>
        [APIClientRequest("PUT", "{version}/webhooks/{eventId}", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public WebhookPutJSONResponse UpdateWebHook(string eventId, WebhookPutJSONRequest payload)
        {
            // PUT requests are logged on every call, per the attribute.
            var request = APIClientRequest.Get(this);
            // eventId fills the "{eventId}" placeholder.
            request.AddPathParam("eventId", eventId);
            // Same two-form serialization as CreateWebHook: bytes for the body plus a JSON string.
            return request.FetchJsonObject<WebhookPutJSONResponse>(
                SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        }


        /// <summary>
        /// deletes the first webhook of a specified type
        /// </summary>
        /// <param name="webhookType"></param>
        /// <returns></returns>
        public bool DeleteWebhookType(string webhookType)
        {
            // Fetches the list once and deletes at most one hook, the first whose event name
            // matches; other hooks with the same name stay registered.
            foreach (clWebhookInformation webhook in ListRegisteredWebhooks())
            {
                // Same string comparison as GetWebhookByWebhookType, but the parameter here is
                // typed string.
                if (mdCommonTypes.MakeText(webhook.WebhookType).Equals(webhookType))
                {
                    DeleteWebhook(webhook.Id);
                    // true after the first delete; false below means no hook with that event name
                    // was found.
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// deletes a specific webhook
        /// </summary>
        /// <param name="webhookId"></param>
        /// <returns></returns>
        public bool DeleteWebhook(string webhookId)
        {
            // The DELETE response is discarded; true is returned whenever the request returns
            // without throwing.
            DeleteWebHookRequest(webhookId);
            return true;
        }

        /// <summary>
        /// Deletes specific webhook
        /// </summary>
        /// <param name="eventId"></param>
        /// <returns></returns>
        [APIClientRequest("DELETE", "{version}/webhooks/{eventId}", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public DeleteJSONResponse DeleteWebHookRequest(string eventId)
        {
            // DELETE on "{version}/webhooks/{eventId}" with the id filled in; no body is sent.
            var request = APIClientRequest.Get(this);
            request.AddPathParam("eventId", eventId);
            return request.FetchJsonObject<DeleteJSONResponse>();
        }

        /// <summary>
        /// Deletes all webhooks
        /// </summary>
        /// <returns></returns>
        public bool DeleteWebhooks()
        {
            // Same pattern as DeleteWebhook: true whenever DeleteAllWebhooks returns normally.
            DeleteAllWebhooks();
            return true;
        }

        /// <summary>
        /// Deletes all Webhooks
        /// </summary>
        /// <returns></returns>
        [APIClientRequest("DELETE", "{version}/webhooks", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public DeleteBundleResponse DeleteAllWebhooks()
        {
            // DELETE on the collection path with no id, issued as a single request.
            return APIClientRequest.Get(this)
                .FetchJsonObject<DeleteBundleResponse>();
        }

        #endregion

        #region Payment

        /// <summary>
        /// Status of a payment: „Not Yet Charged“
        /// Arbitrary unique value. An automatically generated value will be created if not submitted
        /// </summary>
        [APIClientRequest("POST", "{version}/payments/authorize", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public AuthorizePostJSONResponse AuthorizePayment(mimevel.apiclient.unzer.payment.authorize.post.Request payload)
        {
            // Authorization POST, logged on every request; the payload goes out as body bytes and
            // is also passed as a JSON string.
            var request = APIClientRequest.Get(this);
            return request.FetchJsonObject<AuthorizePostJSONResponse>(
                SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        }

        /// <summary>
        /// Status of a payment: „Not Yet Charged“
        /// Arbitrary unique value. An automatically generated value will be created if not submitted
        /// </summary>
        [APIClientRequest("GET", "{version}/payments/authorize", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public AuthorizeGetJSONResponse GetAuthorizedPayment(string uniqueId)
        {
            // uniqueId is sent as a query parameter, not in the path.
            var request = APIClientRequest.Get(this);
            request.AddQueryParam("uniqueId", uniqueId, false);
            return request.FetchJsonObject<AuthorizeGetJSONResponse>();
        }


        /// <summary>
        /// Returns a Charge object if successful.
        /// Returns an Authorize object if not successful. Contains card related Authorization.
        /// </summary>
        [APIClientRequest("GET", "{version}/payments/{paymentId}/authorize/{authorizeId}", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public AuthorizeGetJSONResponse GetAuthorizedPaymentByAuthId(string paymentId, string authorizeId)
        {
            // CALLBACK_KEY_PAYMENTID works as the parameter name because its text "paymentId"
            // equals the "{paymentId}" placeholder; authorizeId fills the second placeholder.
            var request = APIClientRequest.Get(this);
            request.AddPathParam(CALLBACK_KEY_PAYMENTID, paymentId);
            request.AddPathParam("authorizeId", authorizeId);
            return request.FetchJsonObject<AuthorizeGetJSONResponse>();
        }

        /// <summary>
        /// Cancels an authorization with a JSON body; unlike the charge cancel POSTs, this one is
        /// logged only on errors.
        /// </summary>
        [APIClientRequest("POST", "{version}/payments/{paymentId}/authorize/{authorizeId}/cancels", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public AuthorizeCancelPostJSONResponse CancelAuthorizedPayment(string paymentId, string authorizeId, AuthorizeCancelPostJSONRequest payload)
        {
            // Both ids must be filled before the fetch, or the placeholders stay in the path.
            var request = APIClientRequest.Get(this);
            request.AddPathParam(CALLBACK_KEY_PAYMENTID, paymentId);
            request.AddPathParam("authorizeId", authorizeId);
            return request.FetchJsonObject<AuthorizeCancelPostJSONResponse>(
                SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        }

        /// <summary>
        /// Returns details of an authorization cancellation.
        /// </summary>
        [APIClientRequest("GET", "{version}/payments/{paymentId}/authorize/{authorizeId}/cancels/{cancelId}", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public AuthorizeCancelGetJSONResponse GetCanceldAuthorizedPayment(string paymentId, string authorizeId, string cancelId)
        {
            // Fills three placeholders: paymentId, authorizeId and cancelId.
            var request = APIClientRequest.Get(this);
            request.AddPathParam(CALLBACK_KEY_PAYMENTID, paymentId);
            request.AddPathParam("authorizeId", authorizeId);
            request.AddPathParam("cancelId", cancelId);
            return request.FetchJsonObject<AuthorizeCancelGetJSONResponse>();
        }

        /// <summary>
        /// Charge POST, logged on every request.
        /// </summary>
        [APIClientRequest("POST", "{version}/payments/charges", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public ChargePostJSONResponse ChargePayment(ChargePostJSONRequest payload)
        {
            var request = APIClientRequest.Get(this);
            return request.FetchJsonObject<ChargePostJSONResponse>(
                SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        }

        /// <summary>
        /// Looks up a charge by its own id alone, with no payment id in the path.
        /// </summary>
        [APIClientRequest("GET", "{version}/payments/charges/{id}", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public ChargeGetJSONResponse GetChargedPaymentUniqueId(string id)
        {
            var request = APIClientRequest.Get(this);
            request.AddPathParam("id", id);
            return request.FetchJsonObject<ChargeGetJSONResponse>();
        }

        /// <summary>
        /// GET on the charges collection of one payment; the reply is parsed as a single charge
        /// response.
        /// </summary>
        [APIClientRequest("GET", "{version}/payments/{paymentId}/charges", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public ChargeGetJSONResponse GetFirstChargedPayment(string paymentId)
        {
            var request = APIClientRequest.Get(this);
            request.AddPathParam(CALLBACK_KEY_PAYMENTID, paymentId);
            return request.FetchJsonObject<ChargeGetJSONResponse>();
        }

        /// <summary>
        /// Looks up one charge inside a payment using both ids.
        /// </summary>
        [APIClientRequest("GET", "{version}/payments/{paymentId}/charges/{chargeId}", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public ChargeGetJSONResponse GetChargedPayment(string paymentId, string chargeId)
        {
            var request = APIClientRequest.Get(this);
            request.AddPathParam(CALLBACK_KEY_PAYMENTID, paymentId);
            request.AddPathParam("chargeId", chargeId);
            return request.FetchJsonObject<ChargeGetJSONResponse>();
        }

        /// <summary>
        /// This overload POSTs a cancel against the charges collection of a payment, with no charge
        /// id, and returns a cancel response.
        /// </summary>
        [APIClientRequest("POST", "{version}/payments/{paymentId}/charges/cancels", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public CancelPostJSONResponse GetFirstChargedPayment(string paymentId, CancelPostJSONRequest payload)
        {
            // Only the payment id goes into the path; the cancel details travel in the body.
            var request = APIClientRequest.Get(this);
            request.AddPathParam(CALLBACK_KEY_PAYMENTID, paymentId);
            return request.FetchJsonObject<CancelPostJSONResponse>(
                SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        }

        /// <summary>
        /// The placeholder here is spelled "chargedId", and AddPathParam below must use exactly
        /// that spelling to fill it.
        /// </summary>
        [APIClientRequest("POST", "{version}/payments/{paymentId}/charges/{chargedId}/cancels", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public CancelPostJSONResponse GetFirstChargedPayment(string paymentId, string chargedId, CancelPostJSONRequest payload)
        {
            var request = APIClientRequest.Get(this);
            request.AddPathParam(CALLBACK_KEY_PAYMENTID, paymentId);
            request.AddPathParam("chargedId", chargedId);
            return request.FetchJsonObject<CancelPostJSONResponse>(
                SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        }

        /// <summary>
        /// Reads one cancel of a charge, using the same "chargedId" placeholder spelling as the
        /// cancel POST.
        /// </summary>
        [APIClientRequest("GET", "{version}/payments/{paymentId}/charges/{chargedId}/cancels/{cancelId}", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public CancelGetJSONResponse getCanceldChargedPayment(string paymentId, string chargedId, string cancelId)
        {
            var request = APIClientRequest.Get(this);
            request.AddPathParam(CALLBACK_KEY_PAYMENTID, paymentId);
            request.AddPathParam("chargedId", chargedId);
            request.AddPathParam("cancelId", cancelId);
            return request.FetchJsonObject<CancelGetJSONResponse>();
        }

        /// <summary>
        /// Gets du details of a specific payment
        /// </summary>
        /// <param name="paymentId"></param>
        /// <returns></returns>
        [APIClientRequest("GET", "{version}/payments/{paymentId}", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public PaymentJSONResponse GetPaymentById(string paymentId)
        {
            // Fetches a payment by id; unlike most reads here, this GET is logged on every
            // request.
            var request = APIClientRequest.Get(this);
            request.AddPathParam(CALLBACK_KEY_PAYMENTID, paymentId);
            return request.FetchJsonObject<PaymentJSONResponse>();
        }

        #endregion

        #region PaymentTypes

        /// <summary>
        /// Creates a card payment type; this is a POST to a "/types/" path, so AddAuthToRequest
        /// signs it with the public key.
        /// </summary>
        [APIClientRequest("POST", "{version}/types/card", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public CardPostJSONResponse CreateCreditCardPayment(CardPostJSONRequest payload)
        {
            var request = APIClientRequest.Get(this);
            // The body bytes are produced before the masking below, so the request carries the
            // real number and cvc.
            byte[] body = SerializeObjectToJson(payload);
            // The caller's own payload object is overwritten, so after the call it holds the X
            // placeholders. The JSON text passed next is built from this masked state, and reusing
            // the same payload for another call would send the placeholders.
            payload.number = "XXXXXXXXXXXX";
            payload.cvc = "XXXX";
            var result = request.FetchJsonObject<CardPostJSONResponse>(body, SerializeObjectToJsonString(payload));
            return result;
        }

        /// <summary>
        /// PUT with a card payload, using the same mask-after-serialize order as creation; since it
        /// is a PUT, it is signed with the private key.
        /// </summary>
        [APIClientRequest("PUT", "{version}/types/card/{paymentId}", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public CardPostJSONResponse UpdateCreditCardPayment(string paymentId, CardPostJSONRequest payload)
        {
            var request = APIClientRequest.Get(this);
            request.AddPathParam(CALLBACK_KEY_PAYMENTID, paymentId);
            // As in creation, the body is serialized before number and cvc are replaced.
            byte[] body = SerializeObjectToJson(payload);
            payload.number = "XXXXXXXXXXXX";
            payload.cvc = "XXXX";
            return request.FetchJsonObject<CardPostJSONResponse>(body, SerializeObjectToJsonString(payload));
        }

        /// <summary>
        /// Reads a card type; the id fills the "{paymentId}" placeholder.
        /// </summary>
        [APIClientRequest("GET", "{version}/types/card/{paymentId}", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public CardGetJSONResponse GetCreditCardPayment(string paymentId)
        {
            var request = APIClientRequest.Get(this);
            request.AddPathParam(CALLBACK_KEY_PAYMENTID, paymentId);
            return request.FetchJsonObject<CardGetJSONResponse>();
        }

        /// <summary>
        /// POST with no payload: FetchJsonObject is called without body arguments, so nothing is
        /// serialized.
        /// </summary>
        [APIClientRequest("POST", "{version}/types/sofort", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public SofortPostJSONResponse CreateSofortPayment()
        {
            var request = APIClientRequest.Get(this);
            return request.FetchJsonObject<SofortPostJSONResponse>();
        }

        /// <summary>
        /// Reads that type by id via the "{paymentId}" placeholder.
        /// </summary>
        [APIClientRequest("GET", "{version}/types/sofort/{paymentId}", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public SofortGetJSONResponse GetSofortPayment(string paymentId)
        {
            var request = APIClientRequest.Get(this);
            request.AddPathParam(CALLBACK_KEY_PAYMENTID, paymentId);
            return request.FetchJsonObject<SofortGetJSONResponse>();
        }

        /// <summary>
        /// Another POST under "/types/", so it is also signed with the public key.
        /// </summary>
        [APIClientRequest("POST", "{version}/types/paypal", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public PayPalPostJSONResponse CreatePayPalPayment(PayPalPostJSONRequest payload)
        {
            var request = APIClientRequest.Get(this);
            return request.FetchJsonObject<PayPalPostJSONResponse>(
                SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        }

        /// <summary>
        /// Read counterpart of CreatePayPalPayment, logged only on errors.
        /// </summary>
        [APIClientRequest("GET", "{version}/types/paypal/{paymentId}", "application/json", RequestLogLevel.OnlyErrors, AuthNeeded = true)]
        public PayPalGetJSONResponse GetPayPalPayment(string paymentId)
        {
            var request = APIClientRequest.Get(this);
            request.AddPathParam(CALLBACK_KEY_PAYMENTID, paymentId);
            return request.FetchJsonObject<PayPalGetJSONResponse>();
        }

        #endregion

        #region Customers Management

        /// <summary>
        /// Reads a customer; logged on every request.
        /// </summary>
        [APIClientRequest("GET", "{version}/customers/{customerId}", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public CustomerJSONResponse GetCustomer(string customerId)
        {
            var request = APIClientRequest.Get(this);
            request.AddPathParam("customerId", customerId);
            return request.FetchJsonObject<CustomerJSONResponse>();
        }

        /// <summary>
        /// Creates a customer entity 
        /// </summary>
        [APIClientRequest("POST", "{version}/customers", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public PostJSONResponse CreateCustomer(PostJSONRequest payload)
        {
            // The payload is serialized twice: bytes for the body and a JSON string passed next to
            // them.
            var request = APIClientRequest.Get(this);
            return request.FetchJsonObject<PostJSONResponse>(
                SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        }

        /// <summary>
        /// PUT on one customer; customerId fills the placeholder.
        /// </summary>
        [APIClientRequest("PUT", "{version}/customers/{customerId}", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public PutJSONResponse UpdateCustomer(string customerId, PutJSONRequest payload)
        {
            var request = APIClientRequest.Get(this);
            request.AddPathParam("customerId", customerId);
            return request.FetchJsonObject<PutJSONResponse>(
                SerializeObjectToJson(payload), SerializeObjectToJsonString(payload));
        }

        /// <summary>
        /// A DELETE with no typed reply: FetchBinary is called and its result discarded, so success
        /// shows only as returning without an exception.
        /// </summary>
        [APIClientRequest("DELETE", "{version}/customers/{customerId}", "application/json", RequestLogLevel.EveryRequest, AuthNeeded = true)]
        public void DeleteCustomer(string customerId)
        {
            var request = APIClientRequest.Get(this);
            request.AddPathParam("customerId", customerId);
            request.FetchBinary();
        }

        #endregion

        /// <summary>
        /// Calls base.Init first, then reads this client's settings; a key missing from the
        /// settings leaves its field unchanged.
        /// </summary>
        protected override void Init(Dictionary<string, object> settings, string subType)
        {
            // Runs first, so the baseUrl assigned below replaces any value the base set.
            base.Init(settings, subType);

            object val;
            // TryGetValue avoids a KeyNotFoundException when a setting is missing; the same val
            // variable is reused for each lookup.
            if (settings.TryGetValue(SETTING_USE_TESTSYSTEM, out val))
            {
                useTestSystem = mdCommonTypes.MakeBool(val);
            }

            // Live-System only
            baseUrl = @"https://api.unzer.com/";

            // mandatory
            if (settings.TryGetValue(SETTING_PUBLIC_KEY, out val))
            {
                // MakeText turns whatever object the settings hold into the key string.
                publicKey = mdCommonTypes.MakeText(val);
            }
            if (settings.TryGetValue(SETTING_PRIVATE_KEY, out val))
            {
                privateKey = mdCommonTypes.MakeText(val);
            }

            // Stored even when the keys are missing; IsAvailable checks all three.
            this.subType = subType;
        }
    }
}
