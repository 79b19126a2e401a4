using System.Collections.Generic;
using System.Net.Http;

using mimevel.apiclient.campaignmonitor.model;
using Newtonsoft.Json;

namespace mimevel.apiclient.campaignmonitor.transactional.smartEmail.post
{
    /// <summary>
    /// Body for sending a transactional smart e-mail.
    /// </summary>
    public class Request
    {
        /// <summary>
        /// The recipient email addresses
        /// </summary>
        public string[] To { get; set; }

        /// <summary>
        /// The email addresses to be cc'd
        /// </summary>
        public object CC { get; set; }

        /// <summary>
        /// The email addresses to be bcc'd
        /// </summary>
        public string[] BCC { get; set; }

        /// <summary>
        /// The file attachments
        /// </summary>
        public Attachment[] Attachments { get; set; }

        /// <summary>
        /// The data that will be used when substituting values into the transactional email that have been defined in the built with the on-screen designer.
        /// </summary>
        public Dictionary<string, string> Data { get; set; }

        /// <summary>
        /// The bool defaults to false, so it is always serialized even when never set.
        /// </summary>
        public bool AddRecipientsToList { get; set; }

        /// <summary>
        /// Defaults to "Unchanged", so the consent value is sent even when the caller never sets
        /// it.
        /// </summary>
        private string _consentToTrack = "Unchanged";

        public string ConsentToTrack 
        { 
            get 
            {
                return this._consentToTrack;
            } 
            set 
            {
                this._consentToTrack = value;
            } 
        }
    }
}
