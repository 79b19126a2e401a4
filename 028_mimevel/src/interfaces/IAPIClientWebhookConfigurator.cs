using System;
using System.Collections.Generic;
using mimevel.interfaces;

namespace mimevel.interfaces
{
    /// <summary>
    /// Extends an API client with webhook management on the partner host.
    /// </summary>
    public interface IAPIClientWebhookConfigurator : IAPIClient
    {

        /// <summary>
        /// List supported Webhook Types by the Host of the API
        /// </summary>
        Dictionary<string, Dictionary<string, string>> ListWebhookTypes();

        /// <summary>
        /// List currently registered/configured Webhooks
        /// </summary>
        clWebhookInformation[] ListRegisteredWebhooks();

        /// <summary>
        /// Load required Webhook infos from the server
        /// </summary>
        /// <param name="strWebhookId">Webhook ID</param>
        clWebhookInformation GetWebhook(string strWebhookId);

        /// <summary>
        /// Requests the Webhook information from the Server based on its type
        /// </summary>
        /// <param name="strWebhookType">Webhook Identifier</param>
        clWebhookInformation GetWebhookByWebhookType(object strWebhookType);

        /// <summary>
        /// Registers a Webhook on the Server
        /// </summary>
        /// <param name="oWebhook">Webhook information</param>
        clWebhookInformation RegisterWebhook(clWebhookInformation oWebhook);

        /// <summary>
        /// Updates an existing Webhook on the Server
        /// </summary>
        /// <param name="oWebhook">Webhook information</param>
        clWebhookInformation UpdateWebhook(clWebhookInformation oWebhook);

        /// <summary>
        /// Deletes a registered Webhook type (e.g. "vehicle")
        /// </summary>
        /// <param name="strWeebhookType">Webhook Type of the WebHook(s) that should be deleted</param>
        bool DeleteWebhookType(string strWeebhookType);

        /// <summary>
        /// Deletes a specific Webhook
        /// </summary>
        bool DeleteWebhook(string strWeebhookId);

        /// <summary>
        /// Deletes all Webhooks.
        /// </summary>
        bool DeleteWebhooks();
    }
}
