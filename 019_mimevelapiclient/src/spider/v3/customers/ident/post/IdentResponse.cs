/*
 * Request and result shared by StartCustomersIdentVideo and StartCustomersIdentOnline, each
 * started for the listed customer references.
 */
using System;
using System.Collections.Generic;

namespace mimevel.apiclient.spider.v3.customers.ident.post
{
    public class Request
    {
        /// <summary>
        /// Starts empty so callers can add references without creating the list first.
        /// </summary>
        public List<String> references { get; set; } = new();
        public String overridingInvitationUrl { get; set; }
        /// <summary>
        /// Defaults to false, so no invitation is asked for unless the caller sets it.
        /// </summary>
        public Boolean sendInvitation { get; set; } = false;
    }
    public class Response : List<SessionInitiationResponse>
    {
    }

    public class SessionInitiationResponse
    {
        public String reference { get; set; } // Customer reference
        public String state { get; set; } // PREPARED, INITIATED, INVITED
        public String sessionUrl { get; set; }
        /// <summary>
        /// Uses this namespace's own DocumentVersionLocator, a separate class from the one in
        /// documents with the same three fields.
        /// </summary>
        public List<DocumentVersionLocator> locators { get; set; } = new();
    }

    public class DocumentVersionLocator
    {
        public String reference { get; set; }
        public String document { get; set; }
        public String version { get; set; }
    }
}
