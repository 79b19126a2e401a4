/*
 * One subscriber's record, returned by GetSubscriber and used for each entry in a list page's
 * Result. Joined date, date, state, email client and consent are all held as plain strings.
 */
using Newtonsoft.Json;

using System.Collections.Generic;

using mimevel.apiclient.campaignmonitor.model;

namespace mimevel.apiclient.campaignmonitor.subscribers.get
{
    public class Response
    {
        public string EmailAddress { get; set; }

        public string Name { get; set; }

        public string ListJoinedDate { get; set; }

        public string Date { get; set; }

        public string State { get; set; }

        public List<CustomField> CustomFields { get; set; }

        public string ReadsEmailWith { get; set; }

        public string ConsentToTrack { get; set; }
    }
}
